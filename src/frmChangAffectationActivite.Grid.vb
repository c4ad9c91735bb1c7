Partial Public Class frmChangAffectationActivite

    ''' <summary>
    ''' Makes every column of the grid read-only and puts link arrows on "Commande" (sales order,
    ''' object 17) and "Facture de prépaiement" (invoice, object 13), which beforeItemEvent opens.
    ''' </summary>
    Private Shared Sub initGridColonne(ByVal sFormUID As String, ByVal gridUID As String)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(gridUID).Specific

        For Each oColumn As SAPbouiCOM.GridColumn In oGrid.Columns
            oColumn.Editable = False
        Next

        CType(oGrid.Columns.Item("Commande"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "17"
        CType(oGrid.Columns.Item("Facture de prépaiement"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"

        oGrid.AutoResizeColumns()
    End Sub

End Class
