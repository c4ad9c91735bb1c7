Partial Public Class ClsImpressions
    ''' <summary>
    ''' Adds the print button "IXVINOR_bImpr" (pressed: ItemPressed) beside the form's button "2".
    ''' </summary>
    Public Shared Sub addButtonForPrint(ByVal pformUid As String)
        ' Copies the top, width and height of item "2" onto the new button, so the two line up as
        ' a matched pair.
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pformUid)
        Dim oRef As SAPbouiCOM.Item = oForm.Items.Item("2")
        Dim oItem As SAPbouiCOM.Item = oForm.Items.Add("IXVINOR_bImpr", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        ' Leaves a 5 px gap. For example, item "2" at left 80 with width 65 puts the new button at
        ' 150.
        oItem.Left = oRef.Left + oRef.Width + 5
        oItem.Top = oRef.Top
        oItem.Width = oRef.Width
        oItem.Height = oRef.Height
        ' Pressing the button leaves the form's mode unchanged.
        oItem.AffectsFormMode = False
        CType(oItem.Specific, SAPbouiCOM.Button).Caption = "Imprimer"
    End Sub
End Class
