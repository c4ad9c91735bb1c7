' Builds and drives an SAP Business One form for adding a task to a case and recording its
' follow-up row. Load creates a uniquely named form instance from an SRF file and stores the case
' code and the calling form's UID in hidden user data sources. It then fills the combo boxes
' through LoadComboBox. itemEvent routes the form's UI events: picking a parent task proposes an
' order, picking a type reloads the subjects, the choose-from-list copies the partner code, and
' item "1" runs CreationTache. CreationTache adds the task through the DI API, inserts the
' follow-up row with direct SQL, and asks frmDossier to refresh that case's follow-up.
Imports System.Xml
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports IXVINOR_ClassLib
Imports SD_One.modSDOne

Public Class frmCreationTacheDossier

    ''' <summary>
    ''' Counter appended to "IXVINOR_CTD" so each Load gets a distinct form UID: the first call
    ''' gives IXVINOR_CTD0 and the next gives IXVINOR_CTD1. It is shared by all instances and never
    ''' decremented, so no UID is reused while the add-on runs.
    ''' </summary>
    Private Shared IXVINOR_CreaTacheDos As Integer = 0
    ''' <summary>
    ''' Return code and message of the last DI call in CreationTache; shared by every open instance.
    ''' </summary>
    Private Shared lRetCode As Integer = 0
    Private Shared sErr As String = ""

    ''' <summary>
    ''' dossier is the case the task belongs to, and sFormDossier is the UID of the case form
    ''' refreshed after creation. Any exception here is only shown on the status bar.
    ''' </summary>
    Public Shared Sub Load(ByVal dossier As String, ByVal sFormDossier As String)
        Dim xmlDoc As New XmlDocument
        Try
            ' The UID is built before the counter is incremented, so numbering starts at the
            ' counter's initial 0.
            Dim sUidForm As String = "IXVINOR_CTD" + IXVINOR_CreaTacheDos.ToString

            IXVINOR_CreaTacheDos += 1

            ' The XML is edited before LoadBatchActions, so the new uid and the data source sizes
            ' already apply when the form is created.
            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath + "frmCreationTachesDossier.srf")
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sUidForm
            Dim nodes As XmlNode
            ' The sizes of IdTache and TacheSup come from SizeOfCodeTU and the size of Partenaire
            ' from SizeOfCardCode, not from the values written in the SRF file.
            For Each nodes In xmlDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                Select Case nodes.Attributes("uid").Value
                    Case "IdTache", "TacheSup"
                        nodes.Attributes("size").Value = SizeOfCodeTU
                    Case "Partenaire"
                        nodes.Attributes("size").Value = SizeOfCardCode
                End Select
            Next
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            ' The form exists only after LoadBatchActions, so it can be fetched by its UID from
            ' that point.
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sUidForm)

            ' Redraw is suspended while data sources are added and combos are filled, then
            ' released once the partner filter is set.
            oForm.Freeze(True)
            ' codeDoss and formDoss are hidden 20-character values. They must be set before
            ' LoadComboBox, whose first query filters on codeDoss, and CreationTache reads both of
            ' them.
            oForm.DataSources.UserDataSources.Add("codeDoss", BoDataType.dt_SHORT_TEXT, 20)
            oForm.DataSources.UserDataSources.Item("codeDoss").ValueEx = dossier
            oForm.DataSources.UserDataSources.Add("formDoss", BoDataType.dt_SHORT_TEXT, 20)
            oForm.DataSources.UserDataSources.Item("formDoss").ValueEx = sFormDossier

            oForm.EnableMenu("1281", False)
            oForm.EnableMenu("1291", False)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)
            oForm.EnableMenu("1288", False)
            LoadComboBox(sUidForm)
            'Filtre du partenaire
            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            ' The condition limits the CFLPart choose-from-list to business partners whose
            ' CardType equals S.
            oCons = SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions)

            oCon = oCons.Add
            oCon.Alias = "CardType"
            oCon.Operation = BoConditionOperation.co_EQUAL
            oCon.CondVal = "S"

            oForm.ChooseFromLists.Item("CFLPart").SetConditions(oCons)
            oForm.Freeze(False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmCreationTacheDossier.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    ''' <summary>
    ''' Receives the item events of one form instance named by sformUID; exceptions are logged
    ''' instead of being shown to the user.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal sformUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType


                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' The form stays open with what was typed when the task is not created.
                            If CreationTache(sformUID) Then SBOforms.Item(sformUID).Close()
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cFiltre"
                            ' The filter value becomes the parent task, then LoadComboBox runs
                            ' again. Its lists are already filled, so the second run only
                            ' reapplies defaults: the single service, the current user as
                            ' responsible, and type -1.
                            SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Filtre").ValueEx
                            LoadComboBox(sformUID)
                        Case "cTacheSup"
                            ' With no parent task, the order is forced to 0 and its field is
                            ' locked.
                            If SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                                SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                                SBOforms.Item(sformUID).Items.Item("tOrdre").Enabled = False
                            Else
                                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                ' The proposed order is the highest sibling U_Ordre plus 10. For
                                ' example, siblings at 10, 20 and 30 give 40. When the maximum is
                                ' 0 or less, or no row comes back, 10 is used.
                                oRs.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & SBOforms.Item(sformUID).DataSources.UserDataSources.Item("TacheSup").ValueEx.Replace("'", "''") & "'")
                                If Not oRs.EoF Then
                                    If oRs.Fields.Item(0).Value > 0 Then
                                        SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = oRs.Fields.Item(0).Value + 10
                                    Else
                                        SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                                    End If
                                Else
                                    SBOforms.Item(sformUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                                End If
                                SBOforms.Item(sformUID).Items.Item("tOrdre").Enabled = True
                            End If
                        Case "cbType"
                            ' Subjects depend on the chosen type, so cbSujet is refilled on every
                            ' type change.
                            LoadSujet(sformUID)

                    End Select
                Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                    Select Case pEvent.ItemUID
                        Case "tContenus"
                            ' Opens the free-text editor on the current content of tContenus, then
                            ' puts this form in update mode.
                            frmTexteLibre.load(sformUID, pEvent.ItemUID, "", 0, SBOforms.Item(sformUID).Items.Item(pEvent.ItemUID).Specific.value.ToString())
                            SBOforms.Item(sformUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    If pEvent.ItemUID = "tCardCode" Then
                        ' Only the partner field's choose-from-list is handled; other CFL events
                        ' are ignored.
                        ChooseFromList_CodeCli(sformUID, pEvent)
                    End If
            End Select
        Catch ex As Exception
            LogError("frmTaches.itemEvent", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Fills cTacheSup, cbStatus, cService, cRespons and cbType and applies their defaults.
    ''' codeDoss must already hold the case code. Each list is filled only when empty, while the
    ''' default selections are applied on every call.
    ''' </summary>
    Public Shared Sub LoadComboBox(ByVal sFormUID As String)
        Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(sFormUID).Items.Item("cTacheSup").Specific
        Dim sQuery As String
        Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'On charge les tâches supérieures pour le dossier

        sQuery = "SELECT T0.""U_Tache"" AS ""Tache"", CASE WHEN COALESCE(T0.""U_Description"",'') = '' THEN T1.""U_Description"" ELSE T0.""U_Description"" END AS ""Description"" FROM ""@IXVINOR_SUIVITACHE"" T0 INNER JOIN ""@IXVINOR_TACHE"" T1 ON T0.""U_Tache"" = T1.""Code"" WHERE COALESCE(T1.""U_TacheSup"",'') = '' AND T0.""U_Dossier"" = '" + SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.ToString().Replace("'", "''") + "'"
        Rs.DoQuery(sQuery)

        ' As for the lists below, it is filled only when empty, since cFiltre calls this again.
        If oCombo.ValidValues.Count = 0 Then
            While Not Rs.EoF
                oCombo.ValidValues.Add(Rs.Fields.Item("Tache").Value.ToString(), Rs.Fields.Item("Description").Value.ToString())
                Rs.MoveNext()
            End While
        End If
        oCombo = Nothing

        ' Task statuses come from the status user table, with Code as the value and Name as the
        ' label.
        oCombo = SBOforms.Item(sFormUID).Items.Item("cbStatus").Specific
        sQuery = "SELECT ""Code"", ""Name"" FROM ""@IXVINOR_TACHESTATUS"""
        Rs.DoQuery(sQuery)
        If oCombo.ValidValues.Count = 0 Then
            While Not Rs.EoF
                oCombo.ValidValues.Add(Rs.Fields.Item("Code").Value, Rs.Fields.Item("Name").Value.ToString)
                Rs.MoveNext()
            End While
        End If

        'Defaut nouveau service et responsable

        Dim rs2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' A user whose U_IXVINOR_AllDossier is "N" sees only their own department; any other value
        ' shows all departments. If the user is not found, rs2 is at EOF and no department is
        ' added.
        rs2.DoQuery("select ""U_IXVINOR_AllDossier"", ""Department"" from OUSR where ""USER_CODE""='" + SBOcomp.UserName.Replace("'", "''") + "'")

        If Not rs2.EoF Then
            If rs2.Fields.Item("U_IXVINOR_AllDossier").Value.ToString = "N" Then
                rs2.DoQuery("select ""Code"", ""Name"" from OUDP where ""Code""='" + rs2.Fields.Item("Department").Value.ToString.Replace("'", "''") + "'")
            Else
                rs2.DoQuery("select ""Code"", ""Name"" from OUDP")
            End If

        End If
        SBOforms.Item(sFormUID).Items.Item("cService").DisplayDesc = True
        oCombo = SBOforms.Item(sFormUID).Items.Item("cService").Specific
        If oCombo.ValidValues.Count = 0 Then
            While Not rs2.EoF
                oCombo.ValidValues.Add(rs2.Fields.Item(0).Value.ToString, rs2.Fields.Item(1).Value.ToString)
                rs2.MoveNext()
            End While
        End If
        ' When exactly one department is listed, it is written into the combo's bound data source.
        ' A user limited to their own department therefore gets it preselected.
        If oCombo.ValidValues.Count = 1 Then
            SBOforms.Item(sFormUID).DataSources.UserDataSources.Item(oCombo.DataBind.Alias).ValueEx = oCombo.ValidValues.Item(0).Value.ToString
        End If

        oCombo = SBOforms.Item(sFormUID).Items.Item("cRespons").Specific
        If oCombo.ValidValues.Count = 0 Then
            ' Each label is the first name, a space, then the last name in upper case.
            rs2.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")

            While Not rs2.EoF
                oCombo.ValidValues.Add(rs2.Fields.Item(0).Value.ToString, rs2.Fields.Item(1).Value.ToString + " " + rs2.Fields.Item(2).Value.ToString.ToUpper)
                rs2.MoveNext()
            End While
        End If

        ' Preselects the employee linked to the logged-in user through OUSR.USERID = OHEM.userId.
        ' If no employee is linked, the selection is left as it is.
        rs2.DoQuery("select ""empID"" from OHEM inner Join OUSR on OUSR.""USERID""=OHEM.""userId"" where OUSR.""USER_CODE""='" + SBOcomp.UserName.Replace("'", "''") + "'")
        If Not rs2.EoF Then
            oCombo.SelectExclusive(rs2.Fields.Item(0).Value.ToString, BoSearchKey.psk_ByValue)
        End If

        oCombo = SBOforms.Item(sFormUID).Items.Item("cbType").Specific
        If oCombo.ValidValues.Count = 0 Then
            rs2.DoQuery("SELECT ""Code"", ""Name"" FROM OCLT")

            While Not rs2.EoF
                oCombo.ValidValues.Add(rs2.Fields.Item("Code").Value, rs2.Fields.Item("Name").Value)
                rs2.MoveNext()
            End While
        End If
        ' ExpandType is set only when the company version passes this comparison with "882000".
        If SBOcomp.Version >= "882000" Then
            oCombo.ExpandType = BoExpandType.et_DescriptionOnly
        End If
        SBOforms.Item(sFormUID).Items.Item("cbType").DisplayDesc = True

        ' The type is reset to the value -1 on every call, including reloads triggered by cFiltre.
        oCombo.SelectExclusive("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)
    End Sub

    ''' <summary>
    ''' Clears Partenaire, then writes column 0 of each selected row. With several rows the last one
    ''' is kept; with none the field stays empty. The event is cast to ChooseFromListEvent only to
    ''' read the row count.
    ''' </summary>
    Private Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Try
            SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = ""
            If pevent IsNot Nothing Then
                If pevent.SelectedObjects IsNot Nothing Then
                    For i As Integer = 0 To CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                        SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx() = pevent.SelectedObjects.GetValue(0, i)
                    Next
                End If
            End If
        Catch ex As Exception
            LogError("frmTaches.ChooseFromList_Codecli", ex, "")

        End Try
    End Sub
    ''' <summary>
    ''' Validates the input, adds the task, then inserts its follow-up row. On a validation or DI
    ''' failure it returns False after showing a message; True once the task is created.
    ''' </summary>
    Private Shared Function CreationTache(ByVal sFormUID As String) As Boolean
        ' rsimp receives the result recordsets of the date conversions below.
        Dim rsimp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            'On contrôle les infos renseignées
            Dim sTacheSup As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx
            If sTacheSup = "" Then
                SBOTools.SetStatusBarMessage("Veuillez mettre une tâche supérieure.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                ' Leaving without assigning returns the Boolean default False, so itemEvent keeps
                ' the form open.
                Exit Function
            End If
            Dim sTache As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("IdTache").ValueEx
            If sTache = "" Then
                SBOTools.SetStatusBarMessage("Veuillez mettre un code tâche.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Function
            End If
            Dim Libelle As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("LibTache").ValueEx
            ' Only labels longer than 60 characters are refused; exactly 60 is accepted.
            If Libelle.Length > 60 Then
                SBOTools.SetStatusBarMessage("Le libellé de la tâche doit-être inférieure à 60", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Function
            End If
            Dim Commentaire As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("DescTache").ValueEx
            Dim Partenaire As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Partenaire").ValueEx

            ' The partner's contact person is copied into the follow-up row's U_Contact.
            rs.DoQuery("SELECT ""CntctPrsn"" FROM OCRD WHERE ""CardCode""= '" + Partenaire.Replace("'", "''") + "'")
            Dim Contact As String = rs.Fields.Item("CntctPrsn").Value.ToString()

            ' Dates are read as displayed text and converted by SBObob.Format_StringToDate, whose
            ' recordset carries the date in its first field.
            Dim s As String = SBOforms.Item(sFormUID).Items.Item("tDateDeb").Specific.String
            Dim oMyBob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            rsimp = oMyBob.Format_StringToDate(s)
            Dim DateDebPrev As Date = rsimp.Fields(0).Value

            s = SBOforms.Item(sFormUID).Items.Item("tDateFin").Specific.String
            rsimp = oMyBob.Format_StringToDate(s)
            Dim DateFinPrev As Date = rsimp.Fields(0).Value
            s = SBOforms.Item(sFormUID).Items.Item("tDateFinPr").Specific.String
            rsimp = oMyBob.Format_StringToDate(s)
            Dim DateFinPrevPr As Date = rsimp.Fields(0).Value
            Dim Status As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Status").ValueEx
            Dim Service As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Service").ValueEx
            Dim Responsable As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Respons").ValueEx
            Dim Ordre As Integer = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Ordre").Value
            Dim Contenu As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("contenus").ValueEx
            Dim NbActivites As Integer = 0

            ' An empty activity count stays 0 instead of converting an empty value.
            If SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("NbAct").ValueEx <> "" Then
                NbActivites = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("NbAct").Value
            End If

            Dim TypeAct As Integer = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").Value

            ' -1 means no subject was chosen. U_Sujet is then neither set on the task nor listed
            ' in the follow-up insert.
            Dim Sujet As Integer = -1
            If SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Sujet").ValueEx <> "" Then
                Sujet = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Sujet").Value
            End If

            Dim UTab As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_TACHE")
            UTab.Code = sTache
            UTab.Name = sTache
            UTab.UserFields.Fields.Item("U_Description").Value = Libelle
            UTab.UserFields.Fields.Item("U_TacheSup").Value = sTacheSup
            UTab.UserFields.Fields.Item("U_Commentaire").Value = Commentaire
            UTab.UserFields.Fields.Item("U_Partenaire").Value = Partenaire
            ' The task table's U_Ordre is the highest order over all tasks plus 10, not the form's
            ' Ordre, which goes only to the follow-up row. For example, a maximum of 120 stores
            ' "130", and an empty table stores '0'.
            rs.DoQuery("Select cast(coalesce(max(cast(""U_Ordre"" as integer)+10),'0') as varchar(8)) as ""OrdreMax"" FROM ""@IXVINOR_TACHE""")
            UTab.UserFields.Fields.Item("U_Ordre").Value = rs.Fields.Item("OrdreMax").Value
            UTab.UserFields.Fields.Item("U_Service").Value = Service
            UTab.UserFields.Fields.Item("U_Responsable").Value = Responsable
            UTab.UserFields.Fields.Item("U_Contenus").Value = Contenu

            UTab.UserFields.Fields.Item("U_TypeAct").Value = TypeAct
            If Sujet <> -1 Then
                UTab.UserFields.Fields.Item("U_Sujet").Value = Sujet
            End If
            ' If Add fails, the DI error text is shown and the function returns False before any
            ' follow-up row is written.
            lRetCode = UTab.Add()
            If lRetCode <> 0 Then
                SBOcomp.GetLastError(lRetCode, sErr)
                SBOTools.SetStatusBarMessage(sErr, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Function
            End If
            ' Code and Name are both the highest numeric Code plus 1; for example, 41 gives 42.
            ' They are inserted without quotes, as numbers.
            rs.DoQuery("Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)) as ""Code"",cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)) as ""Name"" FROM ""@IXVINOR_SUIVITACHE""")
            Dim sql As String = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"", ""U_ShortDesc"", ""U_Description"", ""U_CardCode"", ""U_Contact"", ""U_DebDate"", ""U_FinDate"", ""U_FinDatePrev"", ""U_Status"", ""U_Commentaires"", ""U_Ordre"", ""U_Service"", ""U_Responsable"", ""U_NbActivites"", ""U_LineNum"", ""U_Type"""
            If Sujet <> -1 Then
                sql += ", ""U_Sujet"""
            End If
            ' Free text goes through Objets.StrClean and codes have their quotes doubled. Dates
            ' are written as yyyyMMdd strings.
            sql += ") VALUES (" + rs.Fields.Item("Code").Value.ToString + ", " + rs.Fields.Item("Name").Value.ToString + ",  '" + SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.Replace("'", "''") + "',  '" + sTache.Replace("'", "''") + "', '" + Objets.StrClean(Libelle, False) + "', '" + Objets.StrClean(Commentaire, False) + "', '" + Partenaire.Replace("'", "''") + "', '" + Contact.Replace("'", "''") + "', '" + Format(DateDebPrev, "yyyyMMdd") + "', '" + Format(DateFinPrev, "yyyyMMdd") + "', '" + Format(DateFinPrevPr, "yyyyMMdd") + "',"
            ' An empty status is stored as NULL rather than an empty string.
            If Status = "" Then
                sql += " NULL,"
            Else
                sql += " '" + Status.Replace("'", "''") + "',"
            End If
            ' The numeric values are prefixed with "0", so an empty Service or Responsable still
            ' gives the literal 0, and 20 becomes 020, the same number.
            sql += " '" + Objets.StrClean(Contenu, False) + "', 0" + Ordre.ToString + ", 0" + Service + ", 0" + Responsable + ", 0" + NbActivites.ToString + ","
            rs.DoQuery("SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""= '" + SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.Replace("'", "''") + "'")
            sql += " 0" + rs.Fields.Item("LineNumMax").Value.ToString + ","
            sql += " 0" + TypeAct.ToString
            If Sujet <> -1 Then
                sql += ", 0" + Sujet.ToString
            End If
            sql += ")"
            rs = Nothing
            ' The row is written through the ADO connection, outside the DI API. If this throws,
            ' the task added by UTab.Add remains and the function returns False from the Catch.
            ADOcnSBO.Execute(sql)
            ' The result is set before the refresh, so an exception raised while refreshing is
            ' logged but the function still returns True and the form closes.
            CreationTache = True
            ' Refreshes the follow-up on the case form whose UID was stored in formDoss at Load,
            ' passing the new task code.
            frmDossier.Shared_LoadSuivi(SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("formDoss").ValueEx, sTache)
        Catch ex As Exception
            LogError("frmCreationTacheDossier.CreationTache", ex, "")
        End Try
        rs = Nothing
        rsimp = Nothing
    End Function

    ''' <summary>
    ''' Fills cbSujet through OCLSToComboBoxWithType with the type value currently held in the Type
    ''' data source.
    ''' </summary>
    Private Shared Sub LoadSujet(ByVal sFormUID As String)
        SBOforms.Item(sFormUID).Items.Item("cbSujet").DisplayDesc = True
        Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(sFormUID).Items.Item("cbSujet").Specific
        OCLSToComboBoxWithType(oCombo, SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").ValueEx)
    End Sub

End Class
