Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Partial Public Class frmDossier

    ''' <summary>
    ''' The case columns (without "U_"), their user data source and kind: A text, N integer, S amount, D date.
    ''' </summary>
    Private Shared ReadOnly ChampsDossier As String() = {"Libelle:Libelle:A", "CardCode:CodeCli:A", "Contact:Contact:N", "CodeAdresse:CodeAdr:A",
        "Adresse:Adresse:A", "CodeProjet:Projet:A", "Service:Service:N", "Responsable:Owner:N", "Commercial:Commerc:N", "TypeDossier:TypeDoss:A",
        "Status:Status:A", "DateDebut:DebDos:D", "DateFin:FinDos:D", "Retenue:Retenue:S", "DateRete:DateRete:D", "AchSto:ValAchat:A",
        "FraisInt:ValFrais:A", "ActClot:ValActClot:A", "ActEnCour:ValActCour:A"}
    ''' <summary>The case user fields (ZU) in the same format, added by LoadZUDossier.</summary>
    Private ReadOnly ChampsZU As New List(Of String)
    ''' <summary>The code proposed by the department counter, and the counter's value once it is used.</summary>
    Private CodeAuto, NextAuto, ServiceAuto As String

    ''' <summary>
    ''' Loads a case into the card. Without a code, the code typed in find mode is searched, "*" being a
    ''' wildcard (nothing typed lists every case). pExact looks the code up as it is. Several matches open the
    ''' pick list; none leaves the card as it is.
    ''' </summary>
    Public Sub LoadDossier(ByVal pCode As String, ByVal pExact As Boolean)
        Try
            If pCode Is Nothing Then pCode = SboUserDataSources.Item("CodeDos").ValueEx
            Dim sCle As String = If(pExact, pCode, If(pCode = "", "%", pCode.Replace("*", "%")))
            Dim rs As ADODB.Recordset = Qry("SELECT ""Code"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" " & If(pExact, "=", "LIKE") & " ? ORDER BY ""Code""", sCle)
            Dim lCodes As New List(Of String)
            While Not rs.EOF
                lCodes.Add(rs.Fields.Item(0).Value.ToString)
                rs.MoveNext()
            End While
            If lCodes.Count = 0 Then
                SBOTools.SetStatusBarMessage("Aucun dossier ne correspond à '" & pCode & "'", BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            If lCodes.Count > 1 Then
                ' The pick list raises SelectCompleted (this card) or SelectComplete_Continue (a new card).
                IXVINOR_Sel += 1
                FrmSelect = New frmSelect("IXVINOR_Sel" & IXVINOR_Sel, FormUid, "Sélection du dossier", "SELECT T0.""Code"", T0.""U_Libelle"" AS ""Libellé"", T0.""U_CardCode"" AS ""Client"", " &
                    "T1.""CardName"" AS ""Nom client"", T0.""U_Status"" AS ""Statut"" FROM ""@IXVINOR_DOSSIER"" T0 LEFT JOIN OCRD T1 ON T1.""CardCode"" = T0.""U_CardCode"" " &
                    "WHERE T0.""Code"" LIKE '" & sCle.Replace("'", "''") & "' ORDER BY T0.""Code""")
                Exit Sub
            End If

            SboForm.Freeze(True)
            rs = Qry("SELECT T0.*, T1.""CardName"" FROM ""@IXVINOR_DOSSIER"" T0 LEFT JOIN OCRD T1 ON T1.""CardCode"" = T0.""U_CardCode"" WHERE T0.""Code"" = ?", lCodes(0))
            SboUserDataSources.Item("CodeDos").ValueEx = lCodes(0)
            ' The customer's lists first: they reset the contact and the salesperson, which the case then sets.
            SboUserDataSources.Item("CodeCli").ValueEx = Texte(rs.Fields.Item("U_CardCode").Value)
            SboUserDataSources.Item("NomCli").ValueEx = Texte(rs.Fields.Item("CardName").Value)
            LoadInfosClients(SboUserDataSources.Item("CodeCli").ValueEx)
            LoadContacts()
            For Each sChamp As String In ChampsDossier.Concat(ChampsZU)
                SboUserDataSources.Item(sChamp.Split(":"c)(1)).ValueEx = Texte(rs.Fields.Item("U_" & sChamp.Split(":"c)(0)).Value)
            Next
            SboFormItems.Item("lCreate").Specific.Caption = Historique("Créé", rs.Fields.Item("U_DateCrea").Value, rs.Fields.Item("U_UserCrea").Value)
            SboFormItems.Item("lUpdate").Specific.Caption = Historique("Modifié", rs.Fields.Item("U_DateMaj").Value, rs.Fields.Item("U_UserMaj").Value)

            SboForm.Mode = BoFormMode.fm_OK_MODE
            SboFormItems.Item("tCodeDos").Visible = True
            SboFormItems.Item("tNewDos").Visible = False
            SboFormItems.Item("cManDoss").Visible = False
            SboFormItems.Item("bNewAct").Enabled = True
            SboFormItems.Item("bActCli").Enabled = True
            LoadSuivi("")
            LoadTemps("Date début")
            LoadFrais()
            LoadPJ()
            LoadMarges(True, False)
            UpdateFormByStatus(SboForm)
            SboForm.Freeze(False)
            ' The open tab is filled again for the new case.
            Select Case SboForm.PaneLevel
                Case 3 : LoadDocuments("")
                Case 7 : LoadSynthese()
                Case 9 : LoadMarges(False, False)
            End Select
        Catch ex As Exception
            SboForm.Freeze(False)
            LogError("frmDossier.LoadDossier", ex, "")
        End Try
    End Sub

    ''' <summary>A column value as its data source takes it: dates yyyyMMdd, numbers with ".", NULL empty.</summary>
    Private Shared Function Texte(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Date Then Return Format(v, "yyyyMMdd")
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>"Créé le 15/03/2024 par manager", or "" when the date is empty.</summary>
    Private Shared Function Historique(sQuoi As String, vDate As Object, vUser As Object) As String
        If vDate Is Nothing OrElse IsDBNull(vDate) Then Return ""
        Return sQuoi & " le " & Format(vDate, "dd/MM/yyyy") & " par " & Texte(vUser)
    End Function

    ''' <summary>A data source value as its column takes it (see ChampsDossier), an empty value as NULL.</summary>
    Private Function Valeur(sChamp As String) As Object
        Dim p() As String = sChamp.Split(":"c)
        Dim v As String = SboUserDataSources.Item(p(1)).ValueEx
        If v = "" Then Return DBNull.Value
        Select Case p(2)
            Case "D" : Return Date.ParseExact(v, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Case "N" : Return CInt(Val(v))
            Case "S", "B" : Return Val(v)
        End Select
        Return v
    End Function

    ''' <summary>
    ''' Saves the card: the case row (added in add mode, with the next number of its department unless the
    ''' code was typed by hand, else updated), then its tasks and expenses, and reloads it. False when a
    ''' mandatory field is empty or the save failed.
    ''' </summary>
    Public Function SaveDossier() As Boolean
        Try
            Dim sManque As String = CheckSaisie()
            If sManque <> "" Then
                SBOapp.MessageBox("Le champ '" & sManque & "' est obligatoire.")
                Return False
            End If
            Dim sCode As String = SboUserDataSources.Item("CodeDos").ValueEx
            Dim lChamps As List(Of String) = ChampsDossier.Concat(ChampsZU).ToList
            Dim lArgs As List(Of Object) = lChamps.Select(Function(c) Valeur(c)).ToList
            Dim sCols As String = String.Join(", ", lChamps.Select(Function(c) """U_" & c.Split(":"c)(0) & """"))
            If SboForm.Mode = BoFormMode.fm_ADD_MODE Then
                lArgs.InsertRange(0, {sCode, sCode})
                lArgs.AddRange({Today, SBOcomp.UserName})
                Qry("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", " & sCols & ", ""U_DateCrea"", ""U_UserCrea"") VALUES (" &
                    String.Join(", ", lArgs.Select(Function(a) "?")) & ")", lArgs.ToArray)
                If sCode = CodeAuto Then Qry("UPDATE OUDP SET ""U_IXVINOR_Next"" = ? WHERE ""Code"" = ?", NextAuto, CInt(ServiceAuto))
                If modeCreation = "Y" Then LierCommande(sCode)
            Else
                lArgs.AddRange({Today, SBOcomp.UserName, sCode})
                Qry("UPDATE ""@IXVINOR_DOSSIER"" SET " & sCols.Replace(""", ", """ = ?, ") & " = ?, ""U_DateMaj"" = ?, ""U_UserMaj"" = ? WHERE ""Code"" = ?", lArgs.ToArray)
            End If
            If Not SaveSuivi() Then Return False
            SaveFrais()
            LoadDossier(sCode, True)
            SBOTools.SetStatusBarMessage("Dossier " & sCode & " enregistré", BoMessageTime.bmt_Short, False)
            Return True
        Catch ex As Exception
            LogError("frmDossier.SaveDossier", ex, "")
        End Try
        Return False
    End Function

    ''' <summary>A case created from a sales order: the order and its lines get the case.</summary>
    Private Sub LierCommande(ByVal sCode As String)
        Dim oCmd As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        If Not oCmd.GetByKey(CInt(docEntryCommande)) Then Exit Sub
        oCmd.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = sCode
        For i As Integer = 0 To oCmd.Lines.Count - 1
            oCmd.Lines.SetCurrentLine(i)
            oCmd.Lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = sCode
        Next
        If oCmd.Update() <> 0 Then SBOTools.SetStatusBarMessage(SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
        modeCreation = "N"
    End Sub

    ''' <summary>
    ''' Proposes the next code of the case's department (of the user's when none is chosen): the first three
    ''' letters of its name and its next number, e.g. "VEN00012". With cManDoss ticked the code is typed.
    ''' </summary>
    Public Sub LoadCodeDossier()
        Try
            CodeAuto = Nothing
            Dim bManuel As Boolean = SboFormItems.Item("cManDoss").Specific.Checked
            SboFormItems.Item("tNewDos").Enabled = bManuel
            SboUserDataSources.Item("CodeDos").ValueEx = ""
            If bManuel Then Exit Sub
            Dim sService As String = SboUserDataSources.Item("Service").ValueEx
            If sService = "" Then sService = Texte(Qry("SELECT ""Department"" FROM OUSR WHERE ""USER_CODE"" = ?", SBOcomp.UserName).Fields.Item(0).Value)
            Dim rs As ADODB.Recordset = Qry("SELECT ""Name"", ""U_IXVINOR_Next"", ""U_IXVINOR_Cpt"" FROM OUDP WHERE ""Code"" = ?", CInt(Val(sService)))
            If rs.EOF Then Exit Sub
            Dim sNext As String = Texte(rs.Fields.Item("U_IXVINOR_Next").Value)
            Dim iCpt As Integer = CInt(rs.Fields.Item("U_IXVINOR_Cpt").Value)
            CodeAuto = Left(Texte(rs.Fields.Item("Name").Value) & "   ", 3) & sNext
            ' The counter is the last iCpt characters: "24001" with 3 becomes "24002".
            NextAuto = Left(sNext, 5 - iCpt) & (CInt(Val(Right(sNext, iCpt))) + 1).ToString.PadLeft(iCpt, "0"c)
            ServiceAuto = sService
            SboUserDataSources.Item("CodeDos").ValueEx = CodeAuto
        Catch ex As Exception
            LogError("frmDossier.LoadCodeDossier", ex, "")
        End Try
    End Sub

    ''' <summary>A closed or cancelled case is read-only but for its status; find and add modes stay editable.</summary>
    Public Sub UpdateFormByStatus(ByVal pForm As SAPbouiCOM.Form)
        Try
            Dim bFerme As Boolean = "CA".Contains(Left(SboUserDataSources.Item("Status").ValueEx & " ", 1))
            For Each sItem As String In {"tLibDos", "cTypeDoss", "tCodeCli", "cContact", "cAdresDos", "cOwner", "cComercial", "tDebDos", "tFinDos",
                                         "tRetenue", "tDateRete", "ZeGridSui", "ZeGridFrai", "bAddPJ"}
                With pForm.Items.Item(sItem)
                    .SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add Or BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
                    .SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, If(bFerme, BoModeVisualBehavior.mvb_False, BoModeVisualBehavior.mvb_True))
                    If pForm.Mode <> BoFormMode.fm_FIND_MODE AndAlso pForm.Mode <> BoFormMode.fm_ADD_MODE Then .Enabled = Not bFerme
                End With
            Next
        Catch ex As Exception
            LogError("frmDossier.UpdateFormByStatus", ex, "")
        End Try
    End Sub

    ''' <summary>The grids take the room the form leaves them.</summary>
    Private Sub ResizeForm()
        Try
            For Each sGrid As String In {"ZeGridSui", "ZeGridTemp", "ZeGridDoc", "ZeGridFrai", "ZeGridPJ", "ZeGridMarg"}
                With SboFormItems.Item(sGrid)
                    .Width = Math.Max(100, SboForm.ClientWidth - .Left - 10)
                    .Height = Math.Max(60, SboForm.ClientHeight - .Top - 40)
                End With
            Next
        Catch ex As Exception
            LogError("frmDossier.ResizeForm", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' One field per case user field (ZU): data source Left("U_" + alias, 10) and edit Left("EDIT" + alias, 10)
    ''' with its label, on the ZU tab or on the general tab, shown when @IXVINOR_DOSSIERZU says so.
    ''' </summary>
    Private Sub LoadZUDossier()
        Try
            Dim rs As ADODB.Recordset = Qry("SELECT T0.""AliasID"", T0.""Descr"", T0.""TypeID"", T0.""EditSize"", COALESCE(T1.""U_IsDisplayed"", 'N') AS ""Aff"", " &
                "COALESCE(T1.""U_IsReadOnly"", 'N') AS ""RO"", COALESCE(T1.""U_DisplayType"", 'ZU') AS ""Onglet"" FROM CUFD T0 LEFT JOIN ""@IXVINOR_DOSSIERZU"" T1 " &
                "ON T1.""U_FieldID"" = T0.""AliasID"" WHERE T0.""TableID"" = '@IXVINOR_DOSSIER' ORDER BY COALESCE(T1.""U_PosX"", 0), T0.""FieldID""")
            Dim iTop As New Dictionary(Of Integer, Integer) From {{1, 335}, {8, 140}}
            While Not rs.EOF
                Dim sAlias As String = rs.Fields.Item("AliasID").Value.ToString
                Dim sType As String = Texte(rs.Fields.Item("TypeID").Value)
                If Not clsDossier.FieldNameList.ToUpper.Contains("'" & sAlias.ToUpper & "'") Then
                    Dim sUds As String = Left("U_" & sAlias, 10)
                    Select Case sType
                        Case "D" : SboUserDataSources.Add(sUds, BoDataType.dt_DATE)
                        Case "N" : SboUserDataSources.Add(sUds, BoDataType.dt_LONG_NUMBER)
                        Case "B" : SboUserDataSources.Add(sUds, BoDataType.dt_SUM)
                        Case "M" : SboUserDataSources.Add(sUds, BoDataType.dt_LONG_TEXT, 254)
                        Case Else : SboUserDataSources.Add(sUds, BoDataType.dt_SHORT_TEXT, Math.Max(1, CInt(Val(Texte(rs.Fields.Item("EditSize").Value)))))
                    End Select
                    ChampsZU.Add(sAlias & ":" & sUds & ":" & sType)
                    Dim iPane As Integer = If(rs.Fields.Item("Onglet").Value.ToString = "GEN", 1, 8)
                    Dim bAff As Boolean = rs.Fields.Item("Aff").Value.ToString = "Y"
                    If bAff AndAlso iPane = 1 Then HasGenZuAdded = True
                    Dim oLbl As SAPbouiCOM.Item = SboFormItems.Add(Left("LZU" & sAlias, 10), BoFormItemTypes.it_STATIC)
                    Dim oEdit As SAPbouiCOM.Item = SboFormItems.Add(Left("EDIT" & sAlias, 10), BoFormItemTypes.it_EDIT)
                    For Each oItem As SAPbouiCOM.Item In {oLbl, oEdit}
                        oItem.Top = iTop(iPane) : oItem.Height = 14 : oItem.FromPane = iPane : oItem.ToPane = iPane : oItem.Visible = bAff
                    Next
                    oLbl.Left = 10 : oLbl.Width = 130 : oLbl.LinkTo = oEdit.UniqueID
                    oLbl.Specific.Caption = rs.Fields.Item("Descr").Value.ToString
                    oEdit.Left = 145 : oEdit.Width = 200
                    oEdit.Specific.DataBind.SetBound(True, "", sUds)
                    oEdit.Enabled = rs.Fields.Item("RO").Value.ToString <> "Y"
                    If bAff Then iTop(iPane) += 16
                End If
                rs.MoveNext()
            End While
        Catch ex As Exception
            LogError("frmDossier.LoadZUDossier", ex, "")
        End Try
    End Sub

    ''' <summary>The document types of the checked families (sales, purchases, stock), with an empty entry for all.</summary>
    Private Sub LoadTypeDoc()
        Try
            Dim vv As SAPbouiCOM.ValidValues = CType(SboFormItems.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).ValidValues
            While vv.Count > 0
                vv.Remove(0, BoSearchKey.psk_Index)
            End While
            vv.Add("", "Tous")
            For Each oFamille In {New With {.Uds = "DocVentes", .Liste = ListOfSalesDocType}, New With {.Uds = "DocAchat", .Liste = ListOfPurchasesDocType},
                                  New With {.Uds = "DocStock", .Liste = ListOfStockDocType}}
                If SboUserDataSources.Item(oFamille.Uds).ValueEx = "Y" Then
                    For Each kv As KeyValuePair(Of String, String) In oFamille.Liste
                        vv.Add(kv.Key, kv.Value)
                    Next
                End If
            Next
        Catch ex As Exception
            LogError("frmDossier.LoadTypeDoc", ex, "")
        End Try
    End Sub

End Class
