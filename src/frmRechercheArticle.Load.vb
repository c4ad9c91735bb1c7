Partial Public Class frmRechercheArticle
    ''' <summary>
    ''' Fills ZeGrid with the items that match the filters of the window (code and name with "*" as
    ''' wildcard, manufacturer, family levels), sorted on the grid column orderColumn. False when the
    ''' query failed.
    ''' </summary>
    Private Function loadSelect(ByVal orderColumn As String) As Boolean
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSQL As String
        Try
            Dim oUDS As SAPbouiCOM.UserDataSources = SBOforms.Item(formUID).DataSources.UserDataSources
            oGrid = SBOforms.Item(formUID).Items.Item("ZeGrid").Specific
            oSQL = "SELECT T0.""ItemCode"" AS ""Code Article"", T0.""ItemName"" AS ""Désignation"", T1.""FirmName"" AS ""Fabricant"", T2.""ItmsGrpNam"" AS ""Famille"" FROM OITM T0 LEFT JOIN OMRC T1 ON T1.""FirmCode"" = T0.""FirmCode"" LEFT JOIN OITB T2 ON T2.""ItmsGrpCod"" = T0.""ItmsGrpCod"" WHERE 1 = 1 "
            If oUDS.Item("ItemCode").ValueEx <> "" Then oSQL &= " AND T0.""ItemCode"" LIKE '" & SqlEscape(oUDS.Item("ItemCode").ValueEx.Replace("*", "%")) & "%' "
            If oUDS.Item("ItemName").ValueEx <> "" Then oSQL &= " AND T0.""ItemName"" LIKE '" & SqlEscape(oUDS.Item("ItemName").ValueEx.Replace("*", "%")) & "%' "
            If oUDS.Item("Fabricant").ValueEx <> "" Then oSQL &= " AND T0.""FirmCode"" = " & CInt(oUDS.Item("Fabricant").ValueEx).ToString & " "
            If oUDS.Item("Fam1").ValueEx <> "" Then oSQL &= " AND T0.""ItmsGrpCod"" = " & CInt(oUDS.Item("Fam1").ValueEx).ToString & " "
            ' The lower levels are the item's own family fields.
            For i As Integer = 2 To 4
                If oUDS.Item("Fam" & i).ValueEx <> "" Then oSQL &= " AND T0.""U_IXVINOR_Famille" & i & """ = '" & SqlEscape(oUDS.Item("Fam" & i).ValueEx) & "' "
            Next
            oGrid.DataTable.ExecuteQuery(oSQL & " ORDER BY """ & orderColumn.Replace("""", """""") & """")
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
            oGrid.AutoResizeColumns()
            Return True
        Catch ex As Exception
            LogError("frmRechercheArticle.loadSelect", ex)
            Return False
        End Try
    End Function
End Class
