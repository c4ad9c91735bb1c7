' Sets up how the add-in plugs into the Business One client: it builds the SQL list of object
' codes the current user may see, registers formatted searches for the "dossier" fields, and loads
' the UI event filter from two text files. It also holds form helpers: filling activity durations,
' filling department and manager combos, and routing form data events to the assistant forms. Most
' routines read or write module-wide state (SBOcomp, SBOapp, SBOforms, ListObjAccess, SearchLevel,
' FormType_Recherche_Dossier). SQL text is written for one dialect and passed through
' TransformReqForCompatibility when IsB1HVersion is False. LoadFilters depends on
' GetInternalKeyQuery to add the search form type to its filter.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml
Imports SAPbobsCOM
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools
Imports SD_One_Tools.clsParamGeneraux
Imports SAPbouiCOM
Imports System.Data.Odbc
Imports SD_One_Tools.clsParamTab

Partial Module modSDOne

    'Instance des utilitaire

    'Accès à la base de données SBO

    ' String contenant la liste des objets SBO qui seront intercepté par notre application

    Private Sub LoadAuthorisations()
        ' Builds ListObjAccess, a quoted comma-separated list meant for an SQL IN clause. The
        ' Hashtable maps a system permission ID (key) to a code (value). For each permission the
        ' user holds, both the code and the code followed by "D" are added: permission "54"
        ' granted gives "'17','17D'". ListObjAccess is only appended to here, so any earlier
        ' content is kept.
        Dim objAuthorisation As New Hashtable
        Dim objCompBob As SAPbobsCOM.SBObob
        Dim objCompRS As SAPbobsCOM.Recordset
        Dim Level As Integer
        objCompBob = SBOcomp.GetBusinessObject(BoObjectTypes.BoBridge)

        ' ListObjAccess always starts with '-2','-3'. '-1' is added only for users with full
        ' IXVINOR_Achat_Valo rights.
        ListObjAccess &= "'-2','-3'"
        ' The first group of permissions is checked only for users whose IXVINOR_Achat_Valo right
        ' is "F". Some entries are added only above a given SBOcomp.Version.
        If SBOTools.HasAuth("IXVINOR_Achat_Valo") = "F" Then
            If SBOcomp.Version >= "881000" Then
                objAuthorisation.Add("939", "540000006")
            End If
            objAuthorisation.Add("63", "22")
            objAuthorisation.Add("64", "20")
            If SBOcomp.Version >= "930000" Then
                objAuthorisation.Add("2061", "234000032")
            End If
            objAuthorisation.Add("65", "21")
            objAuthorisation.Add("66", "18")
            ' Trailing hyphens are kept in the output: a granted "67" appends "'19-','19-D'".
            objAuthorisation.Add("67", "19-")
            objAuthorisation.Add("507", "204")
            objAuthorisation.Add("77", "46")
            objAuthorisation.Add("1043", "1470000113")
            ListObjAccess &= ", '-1'"
        End If


        ' This second group is checked for every user, whatever their IXVINOR_Achat_Valo right.
        objAuthorisation.Add("54", "17")
        objAuthorisation.Add("53", "23")
        objAuthorisation.Add("55", "15")
        If SBOcomp.Version >= "930000" Then
            objAuthorisation.Add("2060", "234000031")
        End If
        objAuthorisation.Add("56", "16")
        objAuthorisation.Add("57", "13")
        objAuthorisation.Add("60", "14-")
        objAuthorisation.Add("506", "203")
        objAuthorisation.Add("75", "24")
        objAuthorisation.Add("95", "67")
        objAuthorisation.Add("93", "59")
        objAuthorisation.Add("94", "60")


        ' Hashtable enumeration does not follow insertion order, so the codes appear in
        ' ListObjAccess in no fixed order.
        For Each number As String In objAuthorisation.Keys
            objCompRS = objCompBob.GetSystemPermission(SBOcomp.UserName, number)
            ' Only permissions that convert to "R" or "F" count. Any other permission value adds
            ' nothing.
            If objCompBob.ConvertEnumValueToValidValue("BoPermission", objCompRS.Fields(0).Value) = "R" OrElse _
               objCompBob.ConvertEnumValueToValidValue("BoPermission", objCompRS.Fields(0).Value) = "F" Then
                If ListObjAccess <> "" Then
                    ListObjAccess &= " , "
                End If
                ListObjAccess &= "'" & objAuthorisation.Item(number).ToString & "','" & objAuthorisation.Item(number).ToString & "D'"
            End If
        Next


        If ListObjAccess = "" Then
            ListObjAccess = "0"
        End If

        ' accesTache is only ever set to True here. A user without "F" keeps whatever value it
        ' already had.
        If SBOTools.HasAuth("IXVINOR_Tache") = "F" Then
            accesTache = True
        End If

        'verif des priviléges des niveaux de recherche
        Level = SD_One_Tools.clsParamGeneraux.NbNiveau
        ' A level of -1 or below leaves the advanced search off. Otherwise it is switched on only
        ' when IsB1HVersion is False, and then SearchLevel takes the level. When IsB1HVersion is
        ' True, the user gets a status-bar notice instead.
        If Level > -1 Then

            If Not SBOTools.IsB1HVersion() Then
                RechercheActivated = True
                SearchLevel = Level
            Else
                SBOTools.SetStatusBarMessage("La fonction de recherche avancées des articles est désactivé car elle n'est pas compatible avec cette version.", BoMessageTime.bmt_Short, True)
            End If

        End If

        DefaultManual = SD_One_Tools.clsParamGeneraux.isManualDossier

        objCompRS = Nothing
        objCompBob = Nothing
    End Sub
    ''' <summary>
    ''' Registers the dossier formatted searches through CheckFormatedSearch. A header query named
    ''' "Recherche_Dossiers_" plus type is attached to U_IXVINOR_Dossier. When HasLine is True, a
    ''' "…Ligne" query is attached to column items. Every nonzero return from CheckFormatedSearch
    ''' goes to Fatal.
    ''' </summary>
    Private Sub loadRecherches(ByRef tbtmp As SAPbobsCOM.Recordset, ByVal QueryCategorieID As String, _
                  ByVal FormUID As String, ByVal Table As String, ByVal type As String, Optional ByVal IsAchat As Boolean = False, Optional ByVal isStock As Boolean = False, Optional ByVal HasLine As Boolean = True, _
                               Optional ByVal pOverWrite As Boolean = False)
        Dim ReqInit As String = ""
        Dim ReqSelect As String
        Dim Field1 As String, Field2 As String
        Dim qName As String
        Dim extraCondition As String

        qName = "Recherche_Dossiers_" & type

        'construction de la requete
        extraCondition = " AND $[{{TABLE}}.OwnerCode] = ''"
        ' IsAchat takes precedence over isStock. Purchase unions both resource queries and filters
        ' only the second by owner. Sales applies condComm to both parts. Stock uses the OUSR
        ' query alone, with no extra condition.
        If IsAchat Then
            ReqInit = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OHEMOUSR & _
                                " UNION ALL " & My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR & extraCondition
        Else
            If isStock = False Then
                ' Keeps rows whose U_CardCode equals the document's CardCode. All rows are kept
                ' when any @IXVINOR_PARAMGENERAUX row has U_CtrVente = 'N'.
                Dim condComm As String = " AND (""U_CardCode"" = $[{{TABLE}}.CardCode] OR EXISTS(SELECT 1 FROM ""@IXVINOR_PARAMGENERAUX"" WHERE ""U_CtrVente"" = 'N')) "

                ReqInit = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OHEMOUSR & _
                                   condComm & "UNION ALL " & My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR & condComm & extraCondition

            Else
                ReqInit = My.Resources.resSQL_HANA.FMS_LoadRecherche_ListeDossier_OUSR
            End If
        End If

        ' {{TABLE}} becomes "O" plus the table name. For example, "INV" gives "OINV". The line
        ' query below uses the name without the "O".
        ReqInit = TransformReqForCompatibility(ReqInit.Replace("{{TABLE}}", "O" & Table))

        'insetion à partir de la requette principale
        If CheckFormatedSearch(QueryCategorieID, qName, _
                               ReqInit, _
                               FormUID, "U_IXVINOR_Dossier", "-1", _
                               Nothing, pOverWrite) <> 0 Then
            Fatal("Impossible de créer ou modifier la requête '" & qName & "'")
        End If

        ' The line query takes the bare table name for {{TABLE}}. Its compatibility call turns off
        ' the "||" replacement and turns on the removal of "FROM DUMMY".
        If HasLine Then
            'construction de la requète de ligne
            ReqSelect = TransformReqForCompatibility(My.Resources.resSQL_HANA. _
                        FMS_LoadRecherche_DossierLigne.Replace("{{TABLE}}", Table), False, , True)


            ' Outside stock, the same line query is registered twice under one name, on items "38"
            ' and "39". In stock, it goes on item "13", or on "23" when FormUID equals 940. CDbl
            ' makes a non-numeric FormUID throw here.
            If isStock = False Then
                'Insetion du dossier de gestion niveau 1
                Field1 = "38"
                Field2 = "39"
                If CheckFormatedSearch(QueryCategorieID, qName & "Ligne", _
                                       ReqSelect, _
                                       FormUID, Field1, "U_IXVINOR_Dossier", "1", _
                                       pOverWrite) <> 0 Then
                    Fatal("Impossible de créer ou modifier la requête '" & qName & "Ligne'")
                End If

                If CheckFormatedSearch(QueryCategorieID, qName & "Ligne", _
                                   ReqSelect, _
                                   FormUID, Field2, "U_IXVINOR_Dossier", "2", _
                                  pOverWrite) <> 0 Then
                    Fatal("Impossible de créer ou modifier la requête '" & qName & "Ligne'")
                    Exit Sub
                End If
            Else
                If CDbl(FormUID) <> 940 Then
                    Field1 = "13"
                    If CheckFormatedSearch(QueryCategorieID, qName & "Ligne", _
                                        ReqSelect, _
                                        FormUID, Field1, "U_IXVINOR_Dossier", "1", _
                                        pOverWrite) <> 0 Then
                        Fatal("Impossible de créer ou modifier la requête '" & qName & "Ligne'")
                        Exit Sub
                    End If
                Else
                    Field1 = "23"
                    If CheckFormatedSearch(QueryCategorieID, qName & "Ligne", _
                                        ReqSelect, _
                                        FormUID, Field1, "U_IXVINOR_Dossier", "1", _
                                        pOverWrite) <> 0 Then
                        Fatal("Impossible de créer ou modifier la requête '" & qName & "Ligne'")
                    End If
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Any exception from LoadFilters, such as a missing Forms.csv or FORMEVENTS.txt, reaches Fatal
    ''' with its message.
    ''' </summary>
    Private Sub ApplyFilterOnApplication()
        Try
            LoadFilters()
        Catch ex As Exception
            Fatal(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Collects three form lists: the first ";" field of each Forms.csv line not starting with "--"
    ''' ("ABC;x" gives "ABC"), the clsSDImpr form types, and "IXVINOR_Tab" plus each parameter table
    ''' name. It then turns each FORMEVENTS.txt block into one event filter and applies them all at
    ''' once. Collection keys must be unique, so a repeated form type or table name makes Add throw.
    ''' </summary>
    Public Sub LoadFilters()

        Dim fi As SAPbouiCOM.EventFilter = Nothing
        Dim flts As EventFilters = Nothing
        Dim sEvent As String

        Dim forms As New Collection
        Dim FormsAssoc As New Collection


        flts = New EventFiltersClass

        'listing des formulaire
        Dim file As New IO.StreamReader(System.Windows.Forms.Application.StartupPath & "\Forms.csv")
        Dim str As String

        While file.EndOfStream = False
            str = file.ReadLine
            If str.StartsWith("--") Then Continue While
            If forms.Contains(str.Split(";")(0)) = False Then forms.Add(str.Split(";")(0), str.Split(";")(0))
        End While
        file.Close()

        Dim formTypeToListen As New Collection
        For Each ft As String In SD_One_Tools.clsSDImpr.FormTypes
            formTypeToListen.Add(ft, ft)
        Next

        'listing des formulaire utilisateur
        Dim TabUserForm As New Collection
        For Each tnam As String In SD_One_Tools.clsParamTab.TablesName(True)
            Dim formtype As String = "IXVINOR_Tab" & tnam
            TabUserForm.Add(formtype, formtype)
        Next

        file = New IO.StreamReader(System.Windows.Forms.Application.StartupPath & "\FORMEVENTS.txt")

        Try
            Dim lastBlockDone As Boolean = False
            While Not lastBlockDone
                ' At the end of the file a closing header is read, so the last block gets its defaults too.
                lastBlockDone = file.EndOfStream
                ' Reading the synthetic "Events" line at the end of the file makes the header
                ' branch run once more, for the last block.
                str = If(lastBlockDone, "Events", file.ReadLine)
                If str.StartsWith("Events") Then
                    ' sEvent is Nothing until the first header, so no defaults are added yet.
                    ' Lines before the first header are ignored because fi is still Nothing.
                    If sEvent IsNot Nothing Then
                        'on ajoute uniquement les formulaire qui n'on pas déjà été ajourté avec l'ajout réalisé ci dessous

                        If sEvent.StartsWith("et_RIGHT_CLICK") OrElse sEvent.StartsWith("et_CHOOSE_FROM_LIST") OrElse sEvent.StartsWith("et_FORM_CLOSE") Then
                            For Each s As String In forms
                                If FormsAssoc.Contains(s) = False Then
                                    fi.AddEx(s)
                                End If
                            Next
                        End If


                        ' For load, resize and item-pressed filters, every clsSDImpr form type not
                        ' listed in the block is added. Each is also recorded in FormsAssoc, so
                        ' the TabUserForm step below skips it.
                        If sEvent.StartsWith("et_FORM_LOAD") OrElse sEvent.StartsWith("et_FORM_RESIZE") OrElse sEvent.StartsWith("et_ITEM_PRESSED") Then
                            'ajout des formulaires depuis la collection en cours
                            'permet d'éviter de filtrer des formulaires erronés

                            For Each s As String In formTypeToListen
                                If FormsAssoc.Contains(s) = False Then
                                    FormsAssoc.Add(s, s)
                                    fi.AddEx(s.Trim)
                                End If
                            Next
                            ' The internal key of the query "Recherche_Dossiers" in category
                            ' "IXVINOR_Dossiers" becomes a form type: key "12" gives "12-U-R". An
                            ' empty result adds nothing.
                            Dim InternalIDQueryDossier As String = GetInternalKeyQuery("IXVINOR_Dossiers", "Recherche_Dossiers")

                            If InternalIDQueryDossier <> "" Then
                                FormType_Recherche_Dossier = InternalIDQueryDossier & "-U-R"
                                fi.AddEx(FormType_Recherche_Dossier)
                            End If

                        End If

                        ' Click, close and item-pressed filters also get each IXVINOR_Tab form not
                        ' listed in the block. A close filter can therefore receive both the
                        ' Forms.csv forms and these.
                        If sEvent.StartsWith("et_CLICK") OrElse sEvent.StartsWith("et_FORM_CLOSE") OrElse sEvent.StartsWith("et_ITEM_PRESSED") Then
                            For Each s As String In TabUserForm
                                If FormsAssoc.Contains(s) = False Then
                                    fi.AddEx(s.Trim)
                                End If
                            Next
                        End If
                    End If

                    'reinit des formulaire uniquement, si l'on utilise ceux par defaut des form.csv 
                    'ou du tab
                    FormsAssoc.Clear()

                    ' A header line reads "Events <name> <number>": sEvent keeps the text after the
                    ' first space, and the part after its next space is converted to the BoEventTypes
                    ' value. The defaults above are added to the previous block only when the next
                    ' header arrives, or the closing one at the end of the file.
                    If lastBlockDone Then Exit While
                    sEvent = str.Substring(str.IndexOf(" ") + 1)


                    ' The text after the next space must convert to a BoEventTypes value. A
                    ' non-numeric value makes the conversion throw.
                    fi = flts.Add(CType(sEvent.Substring(sEvent.IndexOf(" ")), BoEventTypes))

                ElseIf fi IsNot Nothing Then
                    ' A body line contributes the text after its first ">". A line without ">"
                    ' contributes the whole line. Listing the same form twice in one block makes
                    ' FormsAssoc.Add throw.
                    FormsAssoc.Add(str.Substring(str.IndexOf(">") + 1), str.Substring(str.IndexOf(">") + 1))
                    fi.AddEx(str.Substring(str.IndexOf(">") + 1))
                End If
            End While
            ' The filters only take effect here, after every block has been read. Finally closes
            ' FORMEVENTS.txt even when parsing fails.
            SBOapp.SetFilter(flts)
        Finally
            file.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the activity's start and end dates from items "23" and "125", and its begin and end
    ''' times from OCLG. It returns quietly if either time is not an integer. Menu "6913" is
    ''' activated when unchecked, before the side form is fetched.
    ''' </summary>
    Private Sub UpdateDurationOnActivity(ByVal pformUID As String)
        Try
            Dim objCompBob As SAPbobsCOM.SBObob
            objCompBob = SBOcomp.GetBusinessObject(BoObjectTypes.BoBridge)

            Dim StartDate As Date = objCompBob.Format_StringToDate(SBOforms.Item(pformUID).Items.Item("23").specific.string).Fields.Item(0).Value
            Dim hrDeb As Integer = 0
            If Not Integer.TryParse(SBOforms.Item(pformUID).DataSources.DBDataSources.Item("OCLG").GetValue("BeginTime", 0), hrDeb) Then Exit Sub

            Dim EndDate As Date = objCompBob.Format_StringToDate(SBOforms.Item(pformUID).Items.Item("125").specific.string).Fields.Item(0).Value
            Dim hrFin As Integer = 0
            If Not Integer.TryParse(SBOforms.Item(pformUID).DataSources.DBDataSources.Item("OCLG").GetValue("ENDTime", 0), hrFin) Then Exit Sub

            If Not SBOapp.Menus.Item("6913").Checked Then
                SBOapp.Menus.Item("6913").Activate()
            End If

            Dim formS As SAPbouiCOM.Form
            ' Above version 800200, the side form is reached through UDFFormUID. Otherwise it is
            ' looked up by type -651 and the main form's TypeCount.
            If SBOcomp.Version > 800200 Then
                formS = SBOforms.Item(SBOforms.Item(pformUID).UDFFormUID)
            Else
                formS = SBOforms.GetFormByTypeAndCount(-651, SBOforms.Item(pformUID).TypeCount)
            End If

            ' The three UDFs take FrmSaisieTempsRapide.getValue results, formatted through
            ' Format_MoneyToString. Any exception is swallowed, so fields set before a failure
            ' keep their new values.
            formS.Items.Item("U_IXVINOR_Effectif").Specific.String = objCompBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Effectif", StartDate, hrDeb, EndDate, hrFin), 3).Fields.Item(0).Value
            formS.Items.Item("U_IXVINOR_Trajet").Specific.String = objCompBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Trajet", StartDate, hrDeb, EndDate, hrFin), 3).Fields.Item(0).Value
            formS.Items.Item("U_IXVINOR_Pause").Specific.String = objCompBob.Format_MoneyToString(FrmSaisieTempsRapide.getValue("Pause", StartDate, hrDeb, EndDate, hrFin), 3).Fields.Item(0).Value
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills the Service combo with departments and the Respons combo with employees, then selects
    ''' the employee linked to the current user. Each combo is filled only while it has no valid
    ''' values, so a second call keeps the first lists. Quotes in the user name are doubled before
    ''' it goes into SQL.
    ''' </summary>
    Public Sub LoadService(ByVal pformUID As String, ByVal Service As String, ByVal Respons As String)
        Dim objForm As SAPbouiCOM.Form
        Dim objCombo As SAPbouiCOM.ComboBox
        Dim objRecordSet As SAPbobsCOM.Recordset
        Dim Reqtext As String

        objRecordSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        objRecordSet.DoQuery("select ""U_IXVINOR_AllDossier"", ""Department"" from OUSR where ""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") & "'")
        If Not objRecordSet.EoF Then
            Reqtext = "select ""Code"", ""Name"" from OUDP"
            ' When U_IXVINOR_AllDossier is "N", the list holds only the user's own department. If
            ' the user is not found, the recordset is already at EoF, so no department is added.
            If objRecordSet.Fields.Item("U_IXVINOR_AllDossier").Value.ToString = "N" Then
                Reqtext = "select ""Code"", ""Name"" from OUDP where ""Code""='" & objRecordSet.Fields.Item("Department").Value.ToString.Replace("'", "''") & "'"
            End If
            objRecordSet.DoQuery(Reqtext)
        End If

        objForm = SBOforms.Item(pformUID)

        '@@@@@@@@@@ Récupèration Service @@@@@@@@@@@@
        objForm.Items.Item(Service).DisplayDesc = True
        objCombo = objForm.Items.Item(Service).Specific


        If objCombo.ValidValues.Count = 0 Then
            '@@@@@@@@@@@@ Déparement des ressources 
            While Not objRecordSet.EoF()
                objCombo.ValidValues.Add(objRecordSet.Fields.Item(0).Value.ToString(), objRecordSet.Fields.Item(1).Value.ToString())
                objRecordSet.MoveNext()
            End While
        End If

        ' With a single department, that value is written straight into the combo's bound user
        ' data source. The combo must be bound to a UserDataSource for this to work.
        If objCombo.ValidValues.Count = 1 Then
            objForm.DataSources.UserDataSources.Item(objCombo.DataBind.Alias).ValueEx = objCombo.ValidValues.Item(0).Value.ToString
        End If

        ' @@@@@@@@@@ Récupèration du responsable  @@@@@@@@@@@@@
        objCombo = objForm.Items.Item(Respons).Specific
        If objCombo.ValidValues.Count = 0 Then
            objRecordSet.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While Not objRecordSet.EoF()
                ' Employees are shown as the first name, a space and the upper-cased last name.
                objCombo.ValidValues.Add(objRecordSet.Fields.Item(0).Value.ToString(), _
                      objRecordSet.Fields.Item(1).Value.ToString() & " " & objRecordSet.Fields.Item(2).Value.ToString().ToUpper())
                objRecordSet.MoveNext()
            End While

        End If

        objRecordSet.DoQuery("select ""empID"" from OHEM inner Join OUSR on OUSR.""USERID""=OHEM.""userId"" where OUSR.""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") & "'")
        If Not objRecordSet.EoF Then
            objCombo.SelectExclusive(objRecordSet.Fields.Item(0).Value.ToString(), BoSearchKey.psk_ByValue)
        End If
    End Sub
    ''' <summary>
    ''' After-action events all go to frmAssistantFacturation only. Before-action add and update
    ''' events pass their DocEntry to InitMenuSaut, and every before-action event then reaches
    ''' frmAssistantActivites.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        If BusinessObjectInfo.BeforeAction = False Then
            frmAssistantFacturation.formDataEvent(BusinessObjectInfo.FormUID, BusinessObjectInfo, BubbleEvent)
            Exit Sub
        End If

        If BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_ADD OrElse BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_UPDATE Then
            Dim _DocEntry As String = ""
            Try
                Dim xDom As New XmlDocument
                xDom.InnerXml = BusinessObjectInfo.ObjectKey
                ' An unparsable ObjectKey or a missing DocEntry node is caught, and InitMenuSaut
                ' receives an empty DocEntry.
                _DocEntry = xDom.SelectSingleNode("//DocumentParams//DocEntry").InnerText
            Catch ex As Exception

            End Try
            InitMenuSaut(BusinessObjectInfo.FormUID, _DocEntry)
        End If
        frmAssistantActivites.formDataEvent(BusinessObjectInfo.FormUID, BusinessObjectInfo, BubbleEvent)
    End Sub

    'Démarche qualité
    Public Function GetInternalKeyQuery(ByVal pCategoryName As String, ByVal pQueryName As String) As String
        ' Both names pass through StrClean before being quoted into the query. LoadFilters treats
        ' an empty result as no query found.
        Return SBOTools.GetSelect("SELECT ""IntrnalKey"" FROM OUQR T0 INNER JOIN OQCN T1 ON T0.""QCategory"" = T1.""CategoryId"" WHERE T1.""CatName"" = '" & _
            StrClean(pCategoryName, False) & "' AND T0.""QName"" = '" & StrClean(pQueryName, False) & "'")
    End Function

    ''' <summary>
    ''' Clears the combo, then lists OCLS codes and names of one type. Val turns the type text into
    ''' a number: "12x" gives 12 and "abc" gives 0. ExpandType is set only from version 882000 on.
    ''' </summary>
    Public Sub OCLSToComboBoxWithType(ByRef pComboBox As SAPbouiCOM.ComboBox, ByVal pType As String)
        If SBOcomp.Version >= "882000" Then
            pComboBox.ExpandType = BoExpandType.et_DescriptionOnly
        End If

        SBOTools.ClearComboBox(pComboBox)

        For Each lRow As DataRow In QueryToDataTable(ADOcnSBO, "SELECT ""Code"", ""Name"" FROM OCLS WHERE ""Type"" = " & Val(pType), "").Rows
            pComboBox.ValidValues.Add(lRow("Code").ToString(), lRow("Name").ToString())
        Next

    End Sub

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding an Integer. An unknown name
    ''' gives 0, and a Code that is not an integer makes CInt throw.
    ''' </summary>
    Public Function GetOCLSCodeWithName(ByVal pName As String)
        Dim lResult As String = SBOTools.GetSelect("SELECT ""Code"" FROM OCLS WHERE ""Name"" = '" & StrClean(pName, False) & "'")

        If lResult = "" Then lResult = "0"
        Return CInt(lResult)
    End Function

    ''' <summary>
    ''' Nothing is changed when IsB1HVersion is True. Otherwise each replacement runs only if its
    ''' flag is set. "A || B FROM DUMMY" gives "A + B FROM DUMMY" with the defaults, and "A || B "
    ''' with the flags used for the line query.
    ''' </summary>
    Public Function TransformReqForCompatibility(ByVal pReq As String, Optional ByVal pReplaceDoublePipeToPlus As Boolean = True, Optional ByVal pReplaceNCLOBToNTEXT As Boolean = False, Optional ByVal pReplaceFROMDUMMYToNothing As Boolean = False) As String
        Dim lResult As String = pReq

        If Not SBOTools.IsB1HVersion Then
            If pReplaceDoublePipeToPlus Then lResult = lResult.Replace("||", "+")
            If pReplaceNCLOBToNTEXT Then lResult = lResult.Replace("NCLOB", "NTEXT")
            If pReplaceFROMDUMMYToNothing Then lResult = lResult.Replace("FROM DUMMY", "")
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Registers and immediately prepares the "PrepareListeDoc" statement with one argument,
    ''' initialised to 0. CALL syntax is used when IsB1HVersion is True, and EXEC otherwise.
    ''' </summary>
    Public Sub PrepareStatement_PrepareListDocDossier()
        ' Déclaration du statement pour la préparation
        Dim lARGS As New Collection()

        lARGS.Add(0)
        If SBOTools.IsB1HVersion Then
            ADOTools.Statement.Add("PrepareListeDoc", "CALL ""IXVINOR_SD1_spPrepareListeDocDossier""(?)", ADOcnSBO, lARGS, 60).Prepare()
        Else
            ADOTools.Statement.Add("PrepareListeDoc", "EXEC ""IXVINOR_SD1_spPrepareListeDocDossier"" ?", ADOcnSBO, lARGS, 60).Prepare()
        End If

    End Sub

End Module
