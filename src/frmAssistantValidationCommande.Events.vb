Imports SAPbouiCOM
Imports IXVINOR_SBOClass

Partial Public Class frmAssistantValidationCommande

    ''' <summary>
    ''' Item events of the wizard (both phases) and, while CheckPartenaire works on it, of the
    ''' business partner form, which stays hidden unless the change fails.
    ''' </summary>
    Public Shared Sub ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.FormTypeEx = "134" Then
                If OpeningBP AndAlso pEvent.EventType = BoEventTypes.et_FORM_LOAD AndAlso Not pEvent.BeforeAction Then SBOforms.Item(pFormUID).Visible = False
                Exit Sub
            End If
            If pEvent.BeforeAction Then
                ' Saved under the same key that Load reads back with FormLoadSettings.
                If pEvent.EventType = BoEventTypes.et_FORM_CLOSE Then SBOTools.FormSaveSettings("SD-One", pFormUID, True, False, "")
                Exit Sub
            End If
            If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED Then
                Select Case pEvent.ItemUID
                    Case "bPrec"
                        LoadSelect(pFormUID, "<")
                    Case "bSuiv"
                        LoadSelect(pFormUID, ">")
                    Case "bValid"
                        Validation(pFormUID)
                End Select
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantValidationCommande.ItemEvent : " & ex.Message, BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the open quotation that follows (">") or precedes ("&lt;"), by DocEntry, the one on the
    ''' form, then the case defaults that the settings query gives for it. Past the last or the
    ''' first one, the form keeps its quotation.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pFormUID As String, ByVal pDirection As String)
        Dim oUDS As SAPbouiCOM.UserDataSources = SBOforms.Item(pFormUID).DataSources.UserDataSources
        Dim rs As ADODB.Recordset = Qry("SELECT ""DocEntry"", ""DocNum"", ""CardCode"", ""CardName"", ""DocDueDate"" FROM OQUT WHERE ""DocEntry"" = " & _
                                        "(SELECT " & If(pDirection = "<", "MAX", "MIN") & "(""DocEntry"") FROM OQUT WHERE ""DocStatus"" = 'O' AND ""DocEntry"" " & pDirection & " ?)",
                                        CInt(Val(oUDS.Item("DocEntry").ValueEx)))
        If rs.EOF Then Exit Sub
        oUDS.Item("DocEntry").ValueEx = rs.Fields("DocEntry").Value.ToString
        oUDS.Item("DocNum").ValueEx = rs.Fields("DocNum").Value.ToString
        oUDS.Item("CardCode").ValueEx = rs.Fields("CardCode").Value.ToString
        oUDS.Item("CardName").ValueEx = rs.Fields("CardName").Value.ToString
        oUDS.Item("DueDate").ValueEx = SBOTools.Date2Str(rs.Fields("DocDueDate").Value)
        LoadDataFromParams(pFormUID, oUDS.Item("DocEntry").ValueEx)
    End Sub

    ''' <summary>
    ''' Turns the quotation shown into an order with a new case: the partner is checked first (a
    ''' prospect is refused or turned into a customer), then the credit restrictions. The case takes
    ''' the tasks of its type and the default expenses, and the order carries its code on the header
    ''' and the lines. The next quotation is then shown.
    ''' </summary>
    Private Shared Sub Validation(ByVal pFormUID As String)
        Dim oUDS As SAPbouiCOM.UserDataSources = SBOforms.Item(pFormUID).DataSources.UserDataSources
        Dim docEntry As String = oUDS.Item("DocEntry").ValueEx
        If Not CheckPartenaire(oUDS.Item("CardCode").ValueEx) Then Exit Sub
        If Not CheckRestrictionsQuotation(CInt(docEntry)) Then Exit Sub

        ' Read after CheckPartenaire, which may have given the partner a new code. The sales
        ' employee and the ship-to address are those of the quotation.
        Dim rs As ADODB.Recordset = Qry("SELECT T0.""CardCode"", T0.""SlpCode"", COALESCE(T0.""ShipToCode"", '') AS ""ShipToCode"", " & _
                                        "COALESCE(T1.""Street"", '') + ' ' + COALESCE(T1.""ZipCode"", '') + ' ' + COALESCE(T1.""City"", '') AS ""Adresse"" FROM OQUT T0 " & _
                                        "LEFT JOIN CRD1 T1 ON T1.""CardCode"" = T0.""CardCode"" AND T1.""Address"" = T0.""ShipToCode"" AND T1.""AdresType"" = 'S' WHERE T0.""DocEntry"" = ?",
                                        CInt(docEntry))
        Dim code As String = CreerDossier(rs.Fields("CardCode").Value.ToString, oUDS.Item("Projet").ValueEx, oUDS.Item("Service").ValueEx, oUDS.Item("Libelle").ValueEx, _
                                          rs.Fields("SlpCode").Value.ToString, rs.Fields("ShipToCode").Value.ToString, rs.Fields("Adresse").Value.ToString.Trim, _
                                          oUDS.Item("Respons").ValueEx, oUDS.Item("TypeDoss").ValueEx, True)

        If TransformeDevisCommande(docEntry, SBOTools.DStr2Date(oUDS.Item("DueDate").ValueEx), If(oUDS.Item("Souche").ValueEx = "", Nothing, oUDS.Item("Souche").ValueEx)) <> 0 Then
            SBOTools.SetStatusBarMessage("SD-One : la commande n'a pas pu être créée : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
            Exit Sub
        End If
        Dim oOrder As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        If oOrder.GetByKey(CInt(SBOcomp.GetNewObjectKey())) Then
            oOrder.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = code
            For i As Integer = 0 To oOrder.Lines.Count - 1
                oOrder.Lines.SetCurrentLine(i)
                oOrder.Lines.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = code
            Next
            If oOrder.Update() <> 0 Then SBOTools.SetStatusBarMessage("SD-One : le dossier " & code & " n'a pas pu être porté sur la commande : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
        End If
        SBOTools.SetStatusBarMessage("SD-One : commande " & oOrder.DocNum.ToString & " créée avec le dossier " & code, BoMessageTime.bmt_Medium, False)
        LoadSelect(pFormUID, ">")
    End Sub

End Class
