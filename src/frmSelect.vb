Imports SAPbouiCOM

''' <summary>
''' Pick list (frmSelect.srf): the rows of a query in a grid, the first column being the key. "1" (or a
''' double click on a row) raises SelectCompleted, "bNew" raises SelectComplete_Continue, each with the
''' parent form's UID and the keys of the selected rows (a 1-based Collection), then the list closes.
''' </summary>
Public Class frmSelect
    Private ReadOnly FormUid As String
    Private ReadOnly ParentFormUid As String
    ''' <summary>Receives the item events of every form; only this list's own after-action ones are handled.</summary>
    Private WithEvents SBO As SAPbouiCOM.Application

    Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)
    Public Event SelectComplete_Continue(ByVal ParentFormUid As String, ByVal Colselected As Collection)

    Public Sub New(ByVal pFormUid As String, ByVal pParentFormUid As String, ByVal pTitle As String, ByVal pQuery As String)
        Try
            FormUid = pFormUid
            ParentFormUid = pParentFormUid
            Dim oXml As Xml.XmlDocument = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmSelect.srf")
            oXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
            oXml.SelectSingleNode("/Application/forms/action/form/@title").Value = pTitle
            SBOapp.LoadBatchActions(oXml.InnerXml)
            Dim oGrid As Grid = SBOforms.Item(FormUid).Items.Item("ZeGrid").Specific
            oGrid.DataTable.ExecuteQuery(pQuery)
            For Each oCol As GridColumn In oGrid.Columns
                oCol.Editable = False
            Next
            oGrid.AutoResizeColumns()
            SBO = SBOapp
        Catch ex As Exception
            LogError("frmSelect.New", ex, "")
        End Try
    End Sub

    Private Sub SBO_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBO.ItemEvent
        Try
            If pEvent.BeforeAction OrElse pFormUID <> FormUid Then Exit Sub
            Dim bChoix As Boolean = (pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1") OrElse
                (pEvent.EventType = BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "ZeGrid" AndAlso pEvent.Row >= 0)
            Dim bNouvelle As Boolean = pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bNew"
            If Not bChoix AndAlso Not bNouvelle Then Exit Sub
            Dim oGrid As Grid = SBOforms.Item(FormUid).Items.Item("ZeGrid").Specific
            If pEvent.EventType = BoEventTypes.et_DOUBLE_CLICK Then
                oGrid.Rows.SelectedRows.Clear()
                oGrid.Rows.SelectedRows.Add(pEvent.Row)
            End If
            Dim colSelected As New Collection
            For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                colSelected.Add(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))).ToString)
            Next
            ' Closed first, so the parent form is the active one when it loads the choice.
            SBO = Nothing
            If SBOTools.FormExists(FormUid) Then SBOforms.Item(FormUid).Close()
            If bChoix Then
                RaiseEvent SelectCompleted(ParentFormUid, colSelected)
            Else
                RaiseEvent SelectComplete_Continue(ParentFormUid, colSelected)
            End If
        Catch ex As Exception
            LogError("frmSelect.ItemEvent", ex, "")
        End Try
    End Sub

End Class
