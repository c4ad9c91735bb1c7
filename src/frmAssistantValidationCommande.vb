' Supports a wizard form that turns sales quotations into sales orders in SAP Business One. Load
' opens a separately numbered form instance from an SRF file and fills its combos. Helper
' functions check a quotation's partner against credit and commitment limits, and can retype a
' lead partner before ordering. Others copy the quotation into an order through the DI API, create
' a dossier with a generated code and default fees, and prefill form fields from a configured
' query. The shared counter and the OpeningBP/SavingBP flags are the only state shared between
' calls.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Public Class frmAssistantValidationCommande
    ''' <summary>
    ''' This shared counter gives each opened wizard its own form UID, such as IXVINOR_VCom0 and
    ''' then IXVINOR_VCom1, so several wizards can be open at once.
    ''' </summary>
    Private Shared IXVINOR_AssComVal As Integer = 0
    ''' <summary>
    ''' Public flags raised only while this code opens or saves the business partner form itself;
    ''' the Catch in CheckPartenaire resets both after a failure inside its Try.
    ''' </summary>
    Public Shared OpeningBP As Boolean = False
    Public Shared SavingBP As Boolean = False

    Public Shared Sub Load()
        Dim xmlDoc As New Xml.XmlDocument

        Try
            ' The number is read before it is incremented, so the first wizard gets suffix 0. A
            ' load that fails later still uses up its number.
            Dim formUid As String = "IXVINOR_VCom" & IXVINOR_AssComVal.ToString
            IXVINOR_AssComVal += 1

            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "assComVal.srf")
            ' Setting the form uid in the XML before LoadBatchActions is what lets several
            ' instances of the same SRF exist side by side.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUid

            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            ' The form must exist in SBOforms before LoadStaticInfos runs, because that method
            ' looks the form up by uid.
            LoadSelect(formUid, ">")

            'Chargement des informations statiques du formulaire
            LoadStaticInfos(formUid)

            SBOTools.FormLoadSettings("SD-One", formUid, True, False, "")

        Catch ex As Exception
            ' Any failure is shown in the status bar with its stack trace instead of being
            ' rethrown, so callers never see an exception from Load.
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantValidationCommande.load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the parameters are undefined, when lead blocking is off, or when the
    ''' partner's card type is not "L". Otherwise it either refuses the lead or converts it by
    ''' saving the partner form with type "C" and, optionally, a new code. It returns False whenever
    ''' that conversion does not end with the form in OK mode.
    ''' </summary>
    Private Shared Function CheckPartenaire(ByVal pCardCode As String) As Boolean
        Using oDIManager As New SBOTools.DI.BusinessObjectManager(Nothing)
            With clsParamGeneraux.AssistantValidationCommandeParams
                If .isDefined Then
                    Dim IXVINOR_newCardcode As String = pCardCode

                    If .Bloque_commande_prospect Then
                        If clsOCRD.GetCardType(pCardCode) = "L" Then

                            If .Retype_prospect Then

                                OpeningBP = True
                                ' The form opens before the Try, so the flags and error handling
                                ' below cover only the edits and the save.
                                Dim oForm As SAPbouiCOM.Form = SBOapp.OpenForm(BoFormObjectEnum.fo_BusinessPartner, Nothing, IXVINOR_newCardcode)
                                OpeningBP = False
                                Try
                                    DirectCast(oForm.Items().Item("40").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C", BoSearchKey.psk_ByValue)

                                    If .Recode_prospect Then
                                        ' The configured SQL receives the cleaned card code in
                                        ' place of $[CardCode], and its single result becomes the
                                        ' new code. An empty result leaves item 5 untouched and
                                        ' also skips the database code replacement further down.
                                        IXVINOR_newCardcode = SBOTools.GetSelect(.Recode_prospect_SQL.Replace("$[CardCode]", StrClean(pCardCode, False)))
                                        If IXVINOR_newCardcode <> "" Then
                                            oForm.Items().Item("5").Specific.String = IXVINOR_newCardcode
                                        End If
                                    End If

                                    SavingBP = True
                                    ' Item 1 is the form's main button, so clicking it attempts
                                    ' the save. Success is judged only by the form mode
                                    ' afterwards.
                                    oForm.Items().Item("1").Click()
                                    SavingBP = False

                                    ' OK mode means the save went through. Only then are
                                    ' references to the old code replaced and the form closed.
                                    If oForm.Mode = BoFormMode.fm_OK_MODE Then
                                        If IXVINOR_newCardcode <> "" Then
                                            clsDossier.ReplaceCardCodeInDB(pCardCode, IXVINOR_newCardcode)
                                        End If
                                        oForm.Close()

                                    Else
                                        ' On versions of 900000 and above VisibleEx is also set;
                                        ' the form is then shown so the user can finish the change
                                        ' by hand.
                                        If SBOcomp.Version >= 900000 Then
                                            oForm.VisibleEx = True
                                        End If
                                        oForm.Visible = True
                                        oForm.Select()
                                        SBOapp.MessageBox("Une exception est survenu lors de la modification du code partenaire. Merci de procéder à la mise à jour du code et du type de partenaire manuellement")
                                        Return False
                                    End If
                                Catch ex As Exception
                                    OpeningBP = False
                                    SavingBP = False

                                    If SBOcomp.Version >= 900000 Then
                                        oForm.VisibleEx = True
                                    End If
                                    oForm.Visible = True
                                    oForm.Select()
                                    SBOapp.MessageBox("Une exception est survenu lors de la modification du code partenaire. Merci de procéder à la mise à jour du code et du type de partenaire manuellement")

                                    Return False
                                End Try

                            Else
                                SBOapp.MessageBox("La création d'une commande sur une prospect n'est pas autorisée.")
                                Return False
                            End If

                        End If
                    End If
                End If
            End With
        End Using

        Return True

    End Function

    ''' <summary>
    ''' Créer un dossier type dans SD-One à partir des paramètres donnés
    ''' </summary>
    ''' <param name="CardCode">CardCode du client pour association avec le dossier</param>
    ''' <param name="Projet">Code du projet</param>
    ''' <param name="Service">Code du service</param>
    ''' <param name="LibelleDossier">Libellé du dossier à insérer</param>
    ''' <param name="Commercial">Element saisi à titre informatif</param>
    ''' <param name="codeAdresse">Element saisi à titre informatif</param>
    ''' <param name="adresse">Element saisi à titre informatif</param>
    ''' <param name="pCreerTache">Créer les tâches types</param>
    ''' <returns>String de la clé du dossier créé</returns>
    Public Shared Function CreerDossier(ByVal CardCode As String, _
                                        ByVal Projet As String, _
                                        ByVal Service As String, _
                                        ByVal LibelleDossier As String, _
                                        ByVal Commercial As String, _
                                        ByVal codeAdresse As String, _
                                        ByVal adresse As String, _
                                        ByVal pResponsable As String, _
                                        ByVal pTypeDossier As String, _
                                        Optional ByVal pCreerTache As Boolean = False _
                                        ) As String
        ' Loops until it finds a dossier code not already in @IXVINOR_DOSSIER. The code is the
        ' first three characters of the service Name plus the Next counter left-padded to five
        ' digits; Name "Commercial" with Next "12" gives "Com00012". A Name shorter than three
        ' characters makes Substring throw.
        Dim NouveauDossier As String = ""
        Dim MG2SUDF As String = ""
        Dim oDT2 As SAPbobsCOM.Recordset
        oDT2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim Longueur As Integer
        Dim NextValide As Integer
        Dim oRS As SAPbobsCOM.Recordset
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'génération du code dossier
        Do While NouveauDossier = "" OrElse oRS.EoF = False
            ' oRS is reused for the existence check below, so the loop condition oRS.EoF = False
            ' means "that code already exists". In that case the loop re-reads OUDP after the
            ' counter was advanced.
            oRS.DoQuery("Select * from OUDP where ""Code"" ='" & Replace(Service, "'", "''") & "'")
            ' Without the service or its next number no code can be made, and the loop would never end.
            If oRS.EoF OrElse oRS.Fields.Item("U_IXVINOR_Next").Value.ToString = "" Then Throw New Exception("Service " & Service & " sans prochain numéro de dossier")
            If oRS.EoF = False Then
                MG2SUDF = oRS.Fields.Item("Name").Value.ToString
                NouveauDossier = oRS.Fields.Item("U_IXVINOR_Next").Value.ToString
                Longueur = CInt(oRS.Fields.Item("U_IXVINOR_Cpt").Value)
                ' U_IXVINOR_Cpt is the width of the numeric tail of the 5-character counter, and
                ' NextValide is the length of the prefix before it. For example, Next "AB012" with
                ' Cpt 3 gives prefix "AB" and tail "012", and the next value is "AB013".
                NextValide = CInt(5 - oRS.Fields.Item("U_IXVINOR_Cpt").Value)
                'Verification ...
                oRS.DoQuery("Select 1 from ""@IXVINOR_DOSSIER"" where ""Code"" ='" & MG2SUDF.Substring(0, 3) & NouveauDossier.PadLeft(5, "0"c) & "'")
                If Not oRS.EoF Then
                    ' Advances the service counter in OUDP and leaves NouveauDossier unchanged.
                    ' The next pass re-reads it, so the loop moves forward one number at a time
                    ' past taken codes. A full tail such as "AB999" with Cpt 3 becomes "AB1000".
                    oDT2.DoQuery("Update OUDP set ""U_IXVINOR_Next""='" & NouveauDossier.Substring(0, NextValide) & (Integer.Parse(NouveauDossier.Substring(NextValide, Longueur)) + 1).ToString.PadLeft(Longueur, "0"c) & "' where ""Code"" ='" & Replace(Service, "'", "''") & "'")
                End If
            End If
        Loop

        Dim oDossier As New clsDossier
        oDossier.Code = MG2SUDF.Substring(0, 3) & NouveauDossier.PadLeft(5, "0"c)
        oDossier.CardCode = CardCode
        oDossier.CodeProjet = Projet
        ' Service, Commercial and pResponsable go through CInt, so each must be a numeric string
        ' or an InvalidCastException is raised after the code has been chosen.
        oDossier.Service = CInt(Service)
        oDossier.Libelle = LibelleDossier
        oDossier.DateDebut = Now
        oDossier.Status = "W" 'WIP en cours ou "C" cloturer
        oDossier.Commercial = CInt(Commercial) 'int
        oDossier.CodeAdresse = codeAdresse 'string
        oDossier.Adresse = adresse
        oDossier.Responsable = CInt(pResponsable)
        oDossier.TypeDossier = pTypeDossier

        With clsParamGeneraux.DossiersParams
            If .isDefined Then
                ' The four option flags are stored as "Y"/"N" only when dossier parameters are
                ' defined; otherwise they are not set here.
                oDossier.AchSto = IIf(.AchSto, "Y", "N")
                oDossier.FraisInt = IIf(.Frais, "Y", "N")
                oDossier.ActClot = IIf(.ActClot, "Y", "N")
                oDossier.ActEnCour = IIf(.ActCour, "Y", "N")
            End If
        End With

        oDossier.Add()

        'Incrémentation du prochain dossier...
        clsOUDP.UpdateIXVINORNextInDB(Service, NouveauDossier.Substring(0, NextValide) & (Integer.Parse(NouveauDossier.Substring(NextValide, Longueur)) + 1).ToString.PadLeft(Longueur, "0"c))

        If pCreerTache Then
            ' Task templates are imported only on request, keyed by the new dossier's code and
            ' type.
            clsSuiviTache.ImportTachesForDossierByType(oDossier.Code, oDossier.TypeDossier)
        End If

        'Ajout des frais
        Dim dicFraisTypes As Dictionary(Of String, Double) = clsFraisType.DefaultFraisTypes
        ' Each default fee type becomes one fee row on the new dossier, dated now and priced from
        ' the dictionary value.
        For Each t As String In dicFraisTypes.Keys
            Dim oFrais As New clsFrais
            With oFrais
                .Dossier = MG2SUDF.Substring(0, 3) & NouveauDossier.PadLeft(5, "0"c)
                .DateFrais = Now
                .Type = t
                .Prix = dicFraisTypes(t)

                .InsertInDB()
            End With
        Next

        ' The returned code is the same string used for the fee rows and the existence check.
        Return oDossier.Code
    End Function

    Public Shared Sub LoadStaticInfos(ByVal pFormUid As String)
        Dim oRS As SAPbobsCOM.Recordset
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim cbo As SAPbouiCOM.ComboBox

        ' Each combo is emptied by removing index 0 until no values remain, then refilled, so
        ' repeated calls do not duplicate entries.
        SBOforms.Item(pFormUid).Items.Item("cProjet").DisplayDesc = True
        cbo = SBOforms.Item(pFormUid).Items.Item("cProjet").Specific

        If cbo.ValidValues.Count > 0 Then
            Do While cbo.ValidValues.Count > 0
                'Retirer props adh de la liste
                cbo.ValidValues.Remove(0, BoSearchKey.psk_Index)
            Loop
        End If

        ' Each dictionary key is used as the stored value and its entry as the description shown,
        ' since DisplayDesc is on.
        Dim projects As Dictionary(Of String, String) = clsOPRJ.ProjectsActiveOrInDossier
        For Each prjCode As String In projects.Keys
            cbo.ValidValues.Add(prjCode, projects(prjCode))
        Next

        SBOforms.Item(pFormUid).Items.Item("cTypeDoss").DisplayDesc = True
        cbo = SBOforms.Item(pFormUid).Items.Item("cTypeDoss").Specific

        If cbo.ValidValues.Count > 0 Then
            Do While cbo.ValidValues.Count > 0
                'Retirer props adh de la liste
                cbo.ValidValues.Remove(0, BoSearchKey.psk_Index)
            Loop
        End If

        Dim typesDossiers As Dictionary(Of String, String) = clsDossierType.DossierTypes
        For Each typeDossier As String In typesDossiers.Keys
            cbo.ValidValues.Add(typeDossier, typesDossiers(typeDossier))
        Next

        ' Service and responsible combos are filled together by LoadService, given both item uids.
        LoadService(pFormUid, "cService", "cRespons")

        SBOforms.Item(pFormUid).Items.Item("cSouche").DisplayDesc = True
        cbo = SBOforms.Item(pFormUid).Items.Item("cSouche").Specific
        'Nom de la table en charge de la gestion des séries.
        cbo.ValidValues.LoadSeries("17", SAPbouiCOM.BoSeriesMode.sf_Add)
        Try
            ' Removes the entry with value "-1" when present. The empty Catch covers lists where
            ' it is absent.
            cbo.ValidValues.Remove("-1", SAPbouiCOM.BoSearchKey.psk_ByValue)
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Transformé un devis en commande client.
    ''' </summary>
    ''' <param name="docEntry">Numéro du document dans la base base de données (OQUT)</param>
    ''' <param name="DueDate">Date de livraison indiqué pour la commande </param>
    ''' <returns>Valeur retourné par la transformation</returns>
    Public Shared Function TransformeDevisCommande(ByVal docEntry As String,
                                                   ByVal DueDate As Date,
                                                   Optional ByVal souche As String = Nothing) As Integer
        ' Loads the quotation by DocEntry and builds an order whose lines reference it through
        ' BaseType, BaseEntry and BaseLine. It copies user fields, quantities, line and header
        ' expenses, and special lines, then returns the DI Add result (0 on success). A quotation
        ' that cannot be loaded raises an exception instead.
        Dim oXML As New Xml.XmlDocument
        Dim XMLListe As New ArrayList
        Dim retour As Integer
        Dim oDoc As Documents
        Dim oOrderDoc As Documents

        Dim positionDepenseDivise As Integer = 0

        ' These XML settings are changed on the shared company object and are still set after this
        ' call returns.
        SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True

        oDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
        oOrderDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)

        If oDoc.GetByKey(CInt(docEntry)) Then
            SBOTools.DI.UserFieldsCopy(oDoc, oOrderDoc, True)

            Dim i As Integer
            For i = 0 To oDoc.Lines.Count - 1
                oDoc.Lines.SetCurrentLine(i)
                ' Base references make the DI API take item, price and other values from the
                ' quotation line. Only quantity and user fields are copied explicitly.
                oOrderDoc.Lines.BaseType = BoObjectTypes.oQuotations
                oOrderDoc.Lines.BaseLine = oDoc.Lines.LineNum
                oOrderDoc.Lines.BaseEntry = oDoc.DocEntry
                oOrderDoc.Lines.Quantity = oDoc.Lines.Quantity

                SBOTools.DI.UserFieldsCopy(oDoc.Lines, oOrderDoc.Lines, True)

                'Gestion des divisions de frais appliqués sur la ligne
                positionDepenseDivise = 0
                Dim j As Integer
                For j = 0 To oDoc.Lines.Expenses.Count - 1
                    oDoc.Lines.Expenses.SetCurrentLine(j)

                    If oDoc.Lines.Expenses.ExpenseCode <> 0 Then
                        If positionDepenseDivise <> 0 Then
                            oOrderDoc.Lines.Expenses.Add()
                        End If
                        ' Ties the expense to the order line currently being filled.
                        oOrderDoc.Lines.Expenses.LineNumber = oOrderDoc.Lines.LineNum
                        oOrderDoc.Lines.Expenses.BaseGroup = oDoc.Lines.Expenses.GroupCode
                        oOrderDoc.Lines.Expenses.GroupCode = oDoc.Lines.Expenses.GroupCode

                        positionDepenseDivise += 1
                    End If
                Next

                If oOrderDoc.Lines.Count <> oDoc.Lines.Count Then
                    oOrderDoc.Lines.Add()
                End If
            Next

            'Copie des lignes spéciales de la commande.
            For i = 0 To oDoc.SpecialLines.Count - 1
                oDoc.SpecialLines.SetCurrentLine(i)
                oOrderDoc.SpecialLines.LineType = oDoc.SpecialLines.LineType
                oOrderDoc.SpecialLines.LineText = oDoc.SpecialLines.LineText
                oOrderDoc.SpecialLines.AfterLineNumber = oDoc.SpecialLines.AfterLineNumber
                ' Special lines use the same count comparison to avoid a trailing empty row.
                If oOrderDoc.SpecialLines.Count <> oDoc.SpecialLines.Count Then
                    oOrderDoc.SpecialLines.Add()
                End If
            Next

            'Gestion des divisions de frais
            positionDepenseDivise = 0
            For i = 0 To oDoc.Expenses.Count - 1
                oDoc.Expenses.SetCurrentLine(i)
                If oDoc.Expenses.ExpenseCode <> 0 Then
                    If positionDepenseDivise <> 0 Then
                        oOrderDoc.Expenses.Add()
                    End If
                    ' Header expenses are linked to the quotation's expense rows rather than
                    ' copied value by value.
                    oOrderDoc.Expenses.BaseDocEntry = oDoc.DocEntry
                    oOrderDoc.Expenses.BaseDocLine = oDoc.Expenses.LineNum
                    oOrderDoc.Expenses.BaseDocType = oDoc.DocObjectCode

                    positionDepenseDivise += 1
                End If
            Next
            ' Document and tax dates are set to the current moment; only the due date comes from
            ' the caller.
            oOrderDoc.DocDate = Now
            oOrderDoc.TaxDate = Now
            oOrderDoc.DocDueDate = DueDate
            oOrderDoc.CardCode = oDoc.CardCode
            oOrderDoc.PayToCode = oDoc.PayToCode
            oOrderDoc.DocumentsOwner = oDoc.DocumentsOwner

            ' The series is changed only when a value is passed, and it must be numeric for CInt.
            If souche IsNot Nothing Then
                oOrderDoc.Series = CInt(souche)
            End If

            retour = oOrderDoc.Add
        Else
            Throw New Exception("Entry devis " & docEntry & " inaccessible")
        End If

        Return retour
    End Function

    ''' <summary>
    ''' Runs the checks only when the company restricts orders. It warns for each enabled
    ''' restriction whose calculated value is negative, and returns False only when the user answers
    ''' "Non". A result with other than exactly one row skips the warning and allows the order.
    ''' </summary>
    Private Shared Function CheckRestrictionsQuotation(ByVal pQUTDocEntry As Integer) As Boolean
        Dim qry As String
        Dim adminInfos As SAPbobsCOM.AdminInfo = SBOcomp.GetCompanyService.GetAdminInfo

        If adminInfos.RestrictOrders = SAPbobsCOM.BoYesNoEnum.tYES Then
            Dim checkCredit As Boolean = adminInfos.CreditRestriction = SAPbobsCOM.BoYesNoEnum.tYES
            Dim checkDebt As Boolean = adminInfos.CommitmentRestriction = SAPbobsCOM.BoYesNoEnum.tYES
            ' The database function returns CalculCredit and CalculDebt per partner. COALESCE
            ' turns nulls into 0, which never triggers a warning.
            qry = "SELECT ""CardCode"", ""CardName"", COALESCE(""CalculCredit"", 0) AS ""CalculCredit"", COALESCE(""CalculDebt"", 0) AS ""CalculDebt"" FROM ""OPT1_fn_SD1_AssValidationCmd_MsgRestrictions""(" & ValClean(pQUTDocEntry, False, True, True) & ")"
            Dim restrictionsInfo As System.Data.DataTable = ADOTools.QueryToDataTable(ADOcnSBO, qry, "")

            qry = "SELECT ""CardCode"", ""CardName"", ""DocCur"" FROM ""OQUT"" WHERE ""DocEntry"" = " & ValClean(pQUTDocEntry, False, True, True)
            ' Only the currency is used from this query, and Rows(0) is read without a count
            ' check, so it relies on the quotation existing.
            Dim quotationInfos As System.Data.DataTable = ADOTools.QueryToDataTable(ADOcnSBO, qry, "")

            If restrictionsInfo.Rows.Count = 1 Then
                Dim MsgRestrict As String = ""
                If checkCredit Then
                    Dim calculCredit As Double = restrictionsInfo.Rows(0).Item("CalculCredit")
                    ' A negative value is the amount over the limit. For example, -150 is reported
                    ' as a credit limit exceeded by 150 in the quotation currency.
                    If calculCredit < 0 Then
                        MsgRestrict += GetMsgRestrictions(restrictionsInfo.Rows(0).Item("CardCode"), restrictionsInfo.Rows(0).Item("CardName"), Math.Abs(calculCredit), quotationInfos.Rows(0).Item("DocCur"), en_MsgRestrictionMethod.Credit)
                    End If
                End If
                If checkDebt Then
                    Dim calculDebt As Double = restrictionsInfo.Rows(0).Item("CalculDebt")
                    If calculDebt < 0 Then
                        ' A credit and a debt message are joined by a newline, so both can appear
                        ' in one box.
                        If MsgRestrict <> "" Then MsgRestrict += vbNewLine
                        MsgRestrict += GetMsgRestrictions(restrictionsInfo.Rows(0).Item("CardCode"), restrictionsInfo.Rows(0).Item("CardName"), Math.Abs(calculDebt), quotationInfos.Rows(0).Item("DocCur"), en_MsgRestrictionMethod.Debt)
                    End If
                End If

                If MsgRestrict <> "" Then
                    ' The second button is "Non", so a result of 2 cancels the validation; any
                    ' other answer continues.
                    If SBOapp.MessageBox(MsgRestrict & ControlChars.NewLine & "Voulez-vous poursuivre ?", , "Oui", "Non") = 2 Then
                        Return False
                    End If
                End If
            End If

        End If
        Return True
    End Function

    Private Enum en_MsgRestrictionMethod As Integer
        Credit
        Debt
    End Enum
    ''' <summary>
    ''' Builds the French warning text from the partner, the method and the amount. The amount is
    ''' formatted as a price by the company's SBObob bridge, whose result is a recordset read from
    ''' its first field.
    ''' </summary>
    Private Shared Function GetMsgRestrictions(ByVal pCardCode As String, ByVal pCardName As String, ByVal pPrice As Double, ByVal pCurrency As String, ByVal pMethod As en_MsgRestrictionMethod)
        Dim bob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim msgRestrict As String = """" & pCardCode & " - " & pCardName & """ a dépassé "

        Select Case pMethod
            Case en_MsgRestrictionMethod.Credit
                msgRestrict += "le plafond de crédit "

            Case en_MsgRestrictionMethod.Debt
                msgRestrict += "la limite d'engagement "

        End Select

        msgRestrict += "de " & bob.Format_MoneyToString(pPrice, SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Price).Fields.Item(0).Value.ToString & " " & pCurrency

        Return msgRestrict

    End Function

    ''' <summary>
    ''' Runs only when the service combo is enabled. It runs the configured ASSVCSQL query for the
    ''' quotation and copies each column of the first row into the user data source with the same
    ''' name.
    ''' </summary>
    Private Shared Sub LoadDataFromParams(ByVal pformUID As String, ByVal DocEntry As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pformUID)
        Dim oItem As SAPbouiCOM.Item = oForm.Items.Item("cService")

        If oItem.Enabled Then
            Using oDIManager As New SBOTools.DI.BusinessObjectManager(SBOcomp)
                Dim sql As String = clsParamGeneraux.ASSVCSQL

                If sql <> "" Then
                    Dim rstSQL As SAPbobsCOM.Recordset = oDIManager.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    Try

                        If SBOTools.IsB1HVersion Then
                            ' One branch substitutes the literal entry number into the text; the
                            ' other prepends a T-SQL Declare/Set of @DocEntry, so the same
                            ' configured query works in both. CInt fails on a non-numeric
                            ' DocEntry, and that error is caught below.
                            sql = sql.Replace("@DocEntry", CInt(DocEntry).ToString)
                        Else
                            sql = "Declare @DocEntry as int" & vbNewLine & "Set @DocEntry =" & CInt(DocEntry).ToString & vbNewLine & sql
                        End If
                        rstSQL.DoQuery(sql)
                        If Not rstSQL.EoF Then
                            Dim i As Integer
                            For i = 0 To rstSQL.Fields.Count - 1
                                ' A column name with no matching user data source throws, which
                                ' ends the copy at that column and reports it in the status bar.
                                oForm.DataSources.UserDataSources.Item(rstSQL.Fields.Item(i).Name).ValueEx = rstSQL.Fields.Item(i).Value.ToString
                            Next
                        End If
                    Catch ex As Exception
                        SBOTools.SetStatusBarMessage("SD-One : LoadDataFromParams : " & ex.Message, , True)
                    End Try

                    rstSQL = Nothing
                End If
            End Using
        End If
    End Sub

End Class
