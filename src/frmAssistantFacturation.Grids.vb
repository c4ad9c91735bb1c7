Imports IXVINOR_SBOClass

Partial Public Class frmAssistantFacturation

    ''' <summary>
    ''' Sets the columns of a grid after its query: every column is read-only except "Qté à
    ''' facturer" of the activities, grouped by dossier, document type and document, and the
    ''' "Clôturer la ligne" check box of the template lines.
    ''' </summary>
    Private Shared Sub initGridColonne(ByVal sFormUID As String, ByVal sGridUID As String)
        Dim oGrille As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGridUID).Specific
        SBOTools.UI.Grid.EditableAllColumns(oGrille, False)
        Select Case sGridUID
            Case sGActivites
                oGrille.CollapseLevel = 3
                oGrille.Columns.Item("Qté à facturer").Editable = True
                ' The arrow opens the row's own document type through beforeItemEvent.
                CType(oGrille.Columns.Item("Document"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "17"
                SBOTools.SetRightJustifiedColumns(oGrille)
            Case sGLineModel
                oGrille.Columns.Item("Clôturer la ligne").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                oGrille.Columns.Item("Clôturer la ligne").Editable = True
        End Select
        oGrille.AutoResizeColumns()
    End Sub

End Class
