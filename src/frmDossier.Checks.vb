' Supports the dossier form by prefilling it from a sales order, loading combo choices and
' settings, checking required fields, and checking the dossier code on sales documents.
' RemplissageChamps reads one order and relies on LoadStaticInfos filling the combos before it
' selects values in them. loadParams copies the stored dossier settings into form data sources.
' checkDossierVentes is shared, so it can run for other forms: it first spreads the header dossier
' code to the lines, then validates that code against the dossier table. CheckSaisie and
' DossierValid answer yes/no style questions for the form's own save logic.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One_Tools

Partial Public Class frmDossier

#Region "Déclarations"

#End Region

    Private Sub RemplissageChamps(ByVal sDocEntry As String)
        Try
            ' Switches the form to new mode first, so the values set below go into an empty
            ' record. Nothing else is filled when the order key is not found.
            setNewMode()
            Dim osDos As SAPbobsCOM.Documents
            osDos = SBOcomp.GetBusinessObject(BoObjectTypes.oOrders)
            If (osDos.GetByKey(sDocEntry)) Then
                Dim oRecordSet As SAPbobsCOM.Recordset
                oRecordSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                ' The left join to CRD1 keeps only ship-to addresses ('S'). If the customer has
                ' several, DoQuery returns several rows and the fields below read only the first.
                ' CInt puts only a number into the SQL text.
                Dim sRequete As String = "SELECT T0.""DocNum"", T0.""CardCode"", T0.""CardName"", T1.""CntctPrsn"", T0.""DocDueDate"", T0.""SlpCode"", T2.""Address"" " &
                                            "FROM ORDR T0 LEFT JOIN OCRD T1 ON T0.""CardCode"" = T1.""CardCode""" &
                                            " LEFT JOIN CRD1 T2 ON T1.""CardCode"" = T2.""CardCode"" AND T2.""AdresType"" = 'S'" &
                                            " WHERE T0.""DocEntry"" = " & CInt(sDocEntry)
                oRecordSet.DoQuery(sRequete)

                ' The order matters here. LoadStaticInfos must fill the combo valid values before
                ' Select is called on them. LoadContacts must run after the customer code is
                ' written, because it works from that customer.
                LoadCodeDossier()
                SboFormItems.Item("tLibDos").Specific.Value = ""
                LoadStaticInfos()
                CType(SboFormItems.Item("cTypeDoss").Specific, SAPbouiCOM.ComboBox).Select(typeDossierCmd, SAPbouiCOM.BoSearchKey.psk_ByValue)
                SboFormItems.Item("tCodeCli").Specific.Value = oRecordSet.Fields.Item("CardCode").Value.ToString
                SboFormItems.Item("tLibCli").Specific.Value = oRecordSet.Fields.Item("CardName").Value.ToString
                LoadInfosClients((SboFormItems.Item("tCodeCli").Specific.Value).ToString)
                LoadContacts()
                ' The contact is matched by description, because CntctPrsn holds the contact's
                ' name and not the combo value.
                CType(SboFormItems.Item("cContact").Specific, SAPbouiCOM.ComboBox).Select(oRecordSet.Fields.Item("CntctPrsn").Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Select("O", SAPbouiCOM.BoSearchKey.psk_ByValue)
                Dim oDate As Date = Date.Now
                ' The dossier starts today. It ends on the order's due date.
                SboFormItems.Item("tDebDos").Specific.Value = Date2Str(oDate)
                oDate = oRecordSet.Fields.Item("DocDueDate").Value
                SboFormItems.Item("tFinDos").Specific.Value = Date2Str(oDate)
                CType(SboFormItems.Item("cAdresDos").Specific, SAPbouiCOM.ComboBox).Select(oRecordSet.Fields.Item("Address").Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                InfosAdresse()

                CType(SboFormItems.Item("cComercial").Specific, SAPbouiCOM.ComboBox).Select(oRecordSet.Fields.Item("SlpCode").Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
            End If
        Catch ex As Exception
            LogError("RemplissageChamps", ex, "")
        End Try
    End Sub

    Public Sub loadParams()
        With clsParamGeneraux.DossiersParams
            If (.isDefined) Then
                ' IIf turns each boolean setting into the "Y"/"N" form the checkbox data sources
                ' hold. When the settings are not defined, the data sources keep their current
                ' values.
                SboUserDataSources.Item("ValAchat").ValueEx = IIf(.AchSto, "Y", "N")
                SboUserDataSources.Item("ValFrais").ValueEx = IIf(.Frais, "Y", "N")
                SboUserDataSources.Item("ValActClot").ValueEx = IIf(.ActClot, "Y", "N")
                SboUserDataSources.Item("ValActCour").ValueEx = IIf(.ActCour, "Y", "N")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Validates the header dossier code of a document form. bubbleevent is left untouched when the
    ''' header code is empty. It is set True before validation and turned False only by a failed
    ''' check. The line matrix defaults to "38". For matrix "39" the item column is "2" instead of
    ''' "1".
    ''' </summary>
    Public Shared Sub checkDossierVentes(ByVal pFormUID As String, ByRef bubbleevent As Boolean, Optional ByVal pLigneMatrixUID As String = "38")

        Try
            Dim sCodeDossier As String
            sCodeDossier = SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(0).GetValue("U_IXVINOR_Dossier", 0).Trim

            If sCodeDossier.Length = 0 Then Exit Sub

            Dim oMtx As SAPbouiCOM.Matrix
            oMtx = SBOforms.Item(pFormUID).Items.Item(pLigneMatrixUID).Specific
            Dim ocolDos As SAPbouiCOM.Column
            ocolDos = oMtx.Columns.Item("U_IXVINOR_Dossier")

            ' Vérifier si dossier Header n'est pas affecté à toutes les lignes du document
            Dim ocolItem As SAPbouiCOM.Column
            ocolItem = oMtx.Columns.Item(IIf(pLigneMatrixUID = "39", "2", "1"))
            For idx As Integer = 1 To oMtx.VisualRowCount Step 1
                ' The comparison is trimmed and case-insensitive, so "d001 " on a line matches
                ' header "D001". Rows with an empty item cell are ignored. The first row that
                ' differs triggers a single update pass, and then Exit For ends the scan.
                If CType(ocolItem.Cells.Item(idx).Specific, SAPbouiCOM.EditText).Value <> "" And CType(ocolDos.Cells.Item(idx).Specific, SAPbouiCOM.EditText).Value.ToUpper.Trim() <> sCodeDossier.ToUpper.Trim() Then

                    Dim bAsk4DocHeaderLine2LinesFlag As Boolean = clsParamGeneraux.MessageDossierHeaderToLines
                    Dim rep As Integer
                    ' Without the prompt setting, only blank dossier cells receive the header
                    ' code. With the prompt, Yes overwrites every visible row and No leaves all
                    ' lines unchanged.
                    Dim modeApplyHeader2Lines As en_ModeApplyCodeDossierHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.WithoutCodeOnly

                    If bAsk4DocHeaderLine2LinesFlag Then

                        rep = SBOapp.MessageBox("Les lignes du documents n'ont pas toutes le dossier de l'entête. Voulez-vous mettre à jour les lignes du document ?", 1, "Oui", "Non")
                        If rep = 1 Then
                            modeApplyHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.All
                        Else
                            modeApplyHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.None
                        End If
                    End If
                    If modeApplyHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.None Then Exit For
                    For idl As Integer = 1 To oMtx.VisualRowCount

                        ' A cell that refuses the value is skipped silently, so one locked row
                        ' does not stop the others.
                        Try
                            If modeApplyHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.All OrElse (modeApplyHeader2Lines = en_ModeApplyCodeDossierHeader2Lines.WithoutCodeOnly AndAlso CType(ocolDos.Cells.Item(idl).Specific, SAPbouiCOM.EditText).Value = "") Then
                                CType(ocolDos.Cells.Item(idl).Specific, SAPbouiCOM.EditText).Value = sCodeDossier
                            End If
                        Catch ex As Exception

                        End Try

                    Next

                    Exit For

                End If

            Next
            bubbleevent = True

            Select Case SBOforms.Item(pFormUID).TypeEx

                ' These form types get the header-to-lines update but no validation against the
                ' dossier table.
                Case "60092", "181", "141", "65301", "65309", "182", "143", "142", "720", "721", "940"

                    GoTo FIN

            End Select

            If sCodeDossier.Length > 0 Then
                Dim RcSet As SAPbobsCOM.Recordset
                RcSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                Try
                    'check if dossier Code is Valid code
                    If clsParamGeneraux.isControleVente Then
                        RcSet.DoQuery("SELECT ""U_CardCode"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & sCodeDossier.Replace("'", "''") & "'")
                        ' In sales-control mode the dossier must exist and its U_CardCode must
                        ' equal the value in the form's item "4". Otherwise the code only has to
                        ' exist, and "RAZ" is accepted even though it is not in the table. Single
                        ' quotes are doubled before they go into the SQL.
                        If RcSet.EoF OrElse RcSet.Fields.Item(0).Value <> CType(SBOforms.Item(pFormUID).Items.Item("4").Specific, SAPbouiCOM.EditText).Value Then
                            SBOapp.MessageBox("Le code dossier renseigné pour ce document n'est pas valide.", , "Ok")
                            bubbleevent = False
                        End If
                    Else
                        RcSet.DoQuery("SELECT 1 FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & sCodeDossier.Replace("'", "''") & "'")
                        If RcSet.EoF AndAlso (sCodeDossier.Trim.ToUpper = "RAZ") = False Then
                            SBOapp.MessageBox("Le code dossier renseigné n'éxiste pas.", , "Ok")
                            bubbleevent = False
                        End If
                    End If
                    RcSet = Nothing
                Catch ex As Exception
                    RcSet = Nothing
                    ' The exception is rethrown after the recordset is released. The outer handler
                    ' then logs it, and bubbleevent stays True.
                    Throw
                End Try
            End If
FIN:
        Catch ex As Exception
            LogError("frmDossier.CheckDossierVentes", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each Champ_Obligatoires entry has the form "itemUID:label". For example, "tLibDos:Libellé"
    ''' checks item tLibDos and returns "Libellé" if it is blank. The first letter of the UID picks
    ''' the test: "t" means a trimmed empty edit text, and "c" means a combo with nothing selected.
    ''' Other prefixes are never reported. The label of the first missing field is returned. An
    ''' empty string means every field is filled, or an error occurred; an entry with no colon makes
    ''' Substring throw, which ends here.
    ''' </summary>
    Public Function CheckSaisie() As String
        Try
            Dim sChampItem As String
            Dim itemSAP As SAPbouiCOM.Item

            For Each sChamp As String In Champ_Obligatoires
                sChampItem = sChamp.Substring(0, sChamp.IndexOf(":"))

                itemSAP = SboFormItems.Item(sChampItem)


                Select Case sChampItem.Substring(0, 1).ToLower
                    Case "t"
                        If CType(itemSAP.Specific, SAPbouiCOM.IEditText).Value.Trim = "" Then
                            Return sChamp.Substring(sChamp.IndexOf(":") + 1)
                        End If
                    Case "c"
                        If CType(itemSAP.Specific, SAPbouiCOM.IComboBox).Selected Is Nothing Then
                            Return sChamp.Substring(sChamp.IndexOf(":") + 1)
                        End If
                End Select

            Next
            Return String.Empty
        Catch ex As Exception
            LogError("frmDossier.CheckSaisie", ex, "")
        End Try

        Return String.Empty
    End Function

#Region "Ancien CheckDossier"

    'check if Dossier (Project) is already used or valid
    Private Shared Function DossierValid(ByVal codeDossier As String) As Boolean
        ' Returns True only for a code that is not yet in the dossier table, is not empty, and is
        ' at most 8 characters long. "ABC" when absent gives True, and "ABCDEFGHI" (9 characters)
        ' gives False. The query uses the trimmed code, but the length test counts the untrimmed
        ' one. On an error the function returns its default, False.
        Try
            Dim oRs As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery("Select 1 from ""@IXVINOR_DOSSIER"" where ""Code""='" & codeDossier.Trim.Replace("'", "''") & "'")
            DossierValid = oRs.EoF AndAlso codeDossier <> "" AndAlso Not codeDossier.Length > 8
        Catch ex As Exception
            LogError("frmDossier.DossierValid", ex, "")
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Each combo is filled only while it has no valid values, so calling this again does not add
    ''' duplicates.
    ''' </summary>
    Public Sub LoadStaticInfos()
        Try
            Dim oCombo As SAPbouiCOM.ComboBox
            Dim oRs As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oCombo = SboFormItems.Item("cStatDos").Specific
            With oCombo.ValidValues
                If .Count = 0 Then
                    .Add("W", "Non accepté")
                    .Add("O", "En cours")
                    .Add("A", "Annulé")
                    .Add("C", "Cloturé")
                    oRs.DoQuery("Select ""Code"", ""Name"" from ""@IXVINOR_DOSSIERSTATUS""")
                    While Not oRs.EoF
                        ' User-defined statuses get a "U" prefix, so a table code can never
                        ' collide with the built-in W/O/A/C values.
                        .Add("U" + oRs.Fields.Item("Code").Value, oRs.Fields.Item("Name").Value)
                        oRs.MoveNext()
                    End While
                End If
            End With

            ' Only new records default to "En cours". Existing records keep their stored status.
            If SboForm.Mode = BoFormMode.fm_ADD_MODE Then
                oCombo.SelectExclusive("O", BoSearchKey.psk_ByValue)
            End If
            LoadTypeDoc()
            oCombo = SboFormItems.Item("cProjet").Specific
            If oCombo.ValidValues.Count = 0 Then
                ' Inactive projects that some dossier still references stay in the list, so those
                ' dossiers can still show their project.
                SBOTools.UI.ComboBox.LoadValidValuesByXML(Me.FormUid, "cProjet", "select ""PrjCode"", ""PrjName"" from OPRJ where ""Active""='Y' or ""PrjCode"" in (Select ""U_CodeProjet"" from ""@IXVINOR_DOSSIER"")", False)
            End If

            oCombo = SboFormItems.Item("cTypeDoss").Specific
            If oCombo.ValidValues.Count = 0 Then
                SBOTools.UI.ComboBox.LoadValidValuesByXML(Me.FormUid, "cTypeDoss", "select ""Code"", ""Name"" from ""@IXVINOR_DOSSIERSTYPE""", False)
            End If
            oCombo = SboFormItems.Item("cComercial").Specific
            If oCombo.ValidValues.Count = 0 Then
                SBOTools.UI.ComboBox.LoadValidValuesByXML(Me.FormUid, "cComercial", "select ""SlpCode"", ""SlpName"" from OSLP", False)
            End If
            oCombo = SboFormItems.Item("cTyMargDoc").Specific
            If oCombo.ValidValues.Count = 0 Then
                oCombo.ValidValues.Add("17", "Commande")
                oCombo.ValidValues.Add("23", "Devis")
            End If
            oCombo = SboFormItems.Item("cRegMethod").Specific
            If oCombo.ValidValues.Count = 0 Then
                oCombo.ValidValues.Add("Aucun", "Articles")
                oCombo.ValidValues.Add("Four", "Codes fournisseur")
                oCombo.ValidValues.Add("FrnName", "Noms fournisseur")
                oCombo.ValidValues.Add("Projet", "Code projet")
                oCombo.ValidValues.Add("Profit", "Centre de profit")
                oCombo.ValidValues.Add("GrpArt", "Groupe article")
                Dim sNomSpec As String = clsParamGeneraux.SpecRegrName
                ' The "Spec" grouping option appears only when a name for it is configured.
                If sNomSpec <> "" Then
                    oCombo.ValidValues.Add("Spec", sNomSpec)
                End If
            End If

            'Combo Box cTmp g1
            oCombo = SboFormItems.Item("cTmpG1").Specific
            If oCombo.ValidValues.Count = 0 Then
                oCombo.ValidValues.Add("CardCode", "Partenaire")
                oCombo.ValidValues.Add("Statut", "Statut")
                oCombo.ValidValues.Add("Salarie", "Salarie")
                oCombo.ValidValues.Add("Date", "Date Début")
                ' The empty value labelled "Sélectionner" lets a grouping level be left unset. The
                ' same five options are repeated for all three grouping levels.
                oCombo.ValidValues.Add("", "Sélectionner")

            End If
            'Combo Box cTmp g2
            oCombo = SboFormItems.Item("cTmpG2").Specific
            If oCombo.ValidValues.Count = 0 Then
                oCombo.ValidValues.Add("CardCode", "Partenaire")
                oCombo.ValidValues.Add("Statut", "Statut")
                oCombo.ValidValues.Add("Salarie", "Salarie")
                oCombo.ValidValues.Add("Date", "Date Début")
                oCombo.ValidValues.Add("", "Sélectionner")

            End If
            'Combo Box cTmp g3
            oCombo = SboFormItems.Item("cTmpG3").Specific
            If oCombo.ValidValues.Count = 0 Then
                oCombo.ValidValues.Add("CardCode", "Partenaire")
                oCombo.ValidValues.Add("Statut", "Statut")
                oCombo.ValidValues.Add("Salarie", "Salarie")
                oCombo.ValidValues.Add("Date", "Date Début")
                oCombo.ValidValues.Add("", "Sélectionner")

            End If
            LoadService(FormUid, "cService", "cOwner")
        Catch ex As Exception
            LogError("frmDossier.LoadStaticInfos", ex, "")
        End Try

    End Sub


End Class
