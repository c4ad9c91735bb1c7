' Stand-in for the SAP Business One UI API (SAPbouiCOM): DataTable (filled through StandIn.Db, the SQL
' Server text rewritten by the dialect layer), Grid (columns, grouping by CollapseLevel, selection) and
' Matrix (columns bound to data sources, cells).
Namespace SAPbouiCOM
    ''' <summary>
    ''' Imitates the SAP Business One UI API's data tables, grids and matrices in memory. A
    ''' DataTable keeps its values in a System.Data.DataTable beside a list of field types and a
    ''' Version counter, which each reload and each column addition raise. GridColumns rebuilds its
    ''' column objects, and SelectedRows empties the selection, whenever that counter or the bound
    ''' table changes. Grid rows are worked out on every call by Layout, which groups the DataTable
    ''' rows on the first CollapseLevel columns into header and leaf rows. Matrix rows come from the
    ''' DB data source of the first bound column when there is one, otherwise from a plain counter,
    ''' with cell values kept per column by row number.
    ''' </summary>
    Public Class DataTables
        Inherits ClientList(Of DataTable)
        Public Function Add(UniqueID As String) As DataTable
            If L.Any(Function(x) x.UniqueID = UniqueID) Then Throw New Exception("DataTable - Already exists [" & UniqueID & "]")
            Dim d As New DataTable With {.UniqueID = UniqueID}
            L.Add(d)
            Return d
        End Function
        Public Function Item(Index As Object) As DataTable
            Return ByUid(Index, Function(x) x.UniqueID, "DataTable - Not found")
        End Function
    End Class

    Public Interface IDataTable
        ReadOnly Property Rows As DataRows
    End Interface

    ''' <summary>A table of typed values (strings, integers, doubles, dates; no nulls, as in the client).</summary>
    Public Class DataTable
        Implements IDataTable
        Friend T As New System.Data.DataTable
        Friend Version As Integer
        Friend ReadOnly FieldTypes As New List(Of BoFieldsType)
        ''' <summary>Filled by a query with no rows: the one row it holds is blank.</summary>
        Friend NoResult As Boolean
        Public Property UniqueID As String = ""
        Public ReadOnly Property Columns As New DataColumns(Me)
        Public ReadOnly Property Rows As New DataRows(Me) Implements IDataTable.Rows
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return T.Rows.Count = 0 OrElse NoResult
            End Get
        End Property
        Friend Shared Function FromTable(src As System.Data.DataTable) As DataTable
            Dim d As New DataTable
            d.Load(src)
            Return d
        End Function
        Friend Sub Load(src As System.Data.DataTable)
            Clear()
            For Each c As System.Data.DataColumn In src.Columns
                Columns.Add(c.ColumnName, Ui.FieldType(c.DataType), If(c.MaxLength > 0, c.MaxLength, 254))
            Next
            For Each r As System.Data.DataRow In src.Rows
                Dim n = T.NewRow()
                For i = 0 To src.Columns.Count - 1
                    n(i) = Ui.Typed(r(i), FieldTypes(i))
                Next
                T.Rows.Add(n)
            Next
        End Sub
        ''' <summary>As the client: a query with no rows still leaves one row of empty/zero values, and IsEmpty is True.</summary>
        Public Sub ExecuteQuery(Query As String)
            Load(StandIn.Db.Query(Query))
            If T.Rows.Count = 0 Then Rows.Add() : NoResult = True
        End Sub
        Public Sub Clear()
            T = New System.Data.DataTable : FieldTypes.Clear() : Version += 1 : NoResult = False
        End Sub
        Friend Function ColIndex(Column As Object) As Integer
            If TypeOf Column Is String Then
                Dim i = T.Columns.IndexOf(CStr(Column))
                If i < 0 Then Throw New Exception("DataTable - Column not found [" & CStr(Column) & "]")
                Return i
            End If
            Return CInt(Column)
        End Function
        Public Function GetValue(Column As Object, rowIndex As Integer) As Object
            Return T.Rows(rowIndex)(ColIndex(Column))
        End Function
        Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
            Dim i = ColIndex(Column)
            T.Rows(rowIndex)(i) = Ui.Typed(Value, FieldTypes(i))
        End Sub
        Public Function GetColumnName(Index As Integer) As String
            Return T.Columns(Index).ColumnName
        End Function
        ''' <summary>
        ''' The Mode argument is ignored here and the text is the System.Data WriteXml output of the
        ''' table, named after UniqueID, unlike the client, which writes its own DataTable XML of
        ''' columns and rows.
        ''' </summary>
        Public Function SerializeAsXML(Optional Mode As Integer = 0) As String
            Dim sw As New IO.StringWriter
            T.TableName = If(UniqueID = "", "DataTable", UniqueID)
            T.WriteXml(sw)
            Return sw.ToString
        End Function
    End Class

    Public Class DataColumns
        Implements IEnumerable
        Private ReadOnly d As DataTable
        Friend Sub New(t As DataTable)
            d = t
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return d.T.Columns.Count
            End Get
        End Property
        ''' <summary>
        ''' This stub drops the MaxLength argument, so the DataColumn that Item returns always has
        ''' MaxLength 0, while the client keeps the length given.
        ''' </summary>
        Public Function Add(UID As String, ColFieldType As BoFieldsType, Optional MaxLength As Integer = 0) As DataColumn
            d.T.Columns.Add(UID, Ui.ClrType(ColFieldType))
            d.FieldTypes.Add(ColFieldType)
            For Each r As System.Data.DataRow In d.T.Rows
                r(UID) = Ui.Typed(Nothing, ColFieldType)
            Next
            d.Version += 1
            Return Item(UID)
        End Function
        Public Function Item(Index As Object) As DataColumn
            Dim i = d.ColIndex(Index)
            Return New DataColumn With {.Name = d.T.Columns(i).ColumnName, .Type = d.FieldTypes(i)}
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function
    End Class

    Public Class DataColumn
        Public Property Name As String
        Public Property Type As BoFieldsType
        Public Property MaxLength As Integer
    End Class

    Public Class DataRows
        Private ReadOnly d As DataTable
        Friend Sub New(t As DataTable)
            d = t
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return d.T.Rows.Count
            End Get
        End Property
        Public Sub Add(Optional Count As Integer = 1)
            For k = 1 To Count
                Dim r = d.T.NewRow()
                For i = 0 To d.FieldTypes.Count - 1
                    r(i) = Ui.Typed(Nothing, d.FieldTypes(i))
                Next
                d.T.Rows.Add(r)
            Next
            d.NoResult = False
        End Sub
        Public Sub Remove(RowIndex As Integer)
            d.T.Rows.RemoveAt(RowIndex)
        End Sub
        Public Sub Clear()
            d.T.Rows.Clear()
            d.NoResult = False
        End Sub
    End Class

    ''' <summary>A grid over a DataTable. With CollapseLevel n, rows are grouped on the first n columns: the
    ''' grid's rows are then the group headers (no DataTable row) and the leaves, in order.</summary>
    Public Class Grid
        Inherits SpecificBase
        Private _dt As DataTable
        Friend ReadOnly Collapsed As New HashSet(Of Integer)
        Friend Sub New()
            Columns = New GridColumns(Me) : Rows = New GridRows(Me)
        End Sub
        Public ReadOnly Property Columns As GridColumns
        Public ReadOnly Property Rows As GridRows
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto
        Public Property CollapseLevel As Integer
        Public ReadOnly Property RowHeaders As New RowHeaders
        Public Property DataTable As DataTable
            Get
                Return _dt
            End Get
            Set(value As DataTable)
                _dt = value
            End Set
        End Property
        ''' <summary>
        ''' This does nothing in the stub, while the client resizes the grid's columns to fit their
        ''' contents.
        ''' </summary>
        Public Sub AutoResizeColumns()
        End Sub
        ''' <summary>(level, DataTable row or -1 for a header, parent grid row) for each grid row.</summary>
        Friend Function Layout() As List(Of Integer())
            Dim res As New List(Of Integer())
            If _dt Is Nothing Then Return res
            Dim lv = Math.Min(CollapseLevel, _dt.T.Columns.Count)
            Dim prev As Object() = Nothing
            Dim heads(lv) As Integer
            For r = 0 To _dt.T.Rows.Count - 1
                Dim cur = _dt.T.Rows(r).ItemArray
                Dim changed = prev Is Nothing
                For k = 0 To lv - 1
                    If Not changed AndAlso Not Equals(cur(k), prev(k)) Then changed = True
                    If changed Then
                        res.Add({k, -1, If(k = 0, -1, heads(k - 1))})
                        heads(k) = res.Count - 1
                    End If
                Next
                res.Add({lv, r, If(lv = 0, -1, heads(lv - 1))})
                prev = cur
            Next
            Return res
        End Function
        Public Function GetDataTableRowIndex(RowIndex As Integer) As Integer
            If CollapseLevel = 0 Then Return RowIndex
            Dim l = Layout()
            Return If(RowIndex >= 0 AndAlso RowIndex < l.Count, l(RowIndex)(1), -1)
        End Function
    End Class

    Public Class RowHeaders
        Public Property Width As Integer = 20
        Public ReadOnly Property TitleObject As New ColumnTitle
    End Class

    Public Class GridColumns
        Implements IEnumerable
        Private ReadOnly g As Grid
        Private ver As Integer = -1
        Private dtRef As DataTable
        Private ReadOnly L As New List(Of GridColumn)
        Friend Sub New(grid As Grid)
            g = grid
        End Sub
        Friend Function List() As List(Of GridColumn)
            Dim d = g.DataTable
            If d IsNot dtRef OrElse (d IsNot Nothing AndAlso d.Version <> ver) Then
                L.Clear()
                dtRef = d
                If d IsNot Nothing Then
                    ver = d.Version
                    For i = 0 To d.T.Columns.Count - 1
                        L.Add(New EditTextColumn With {.Grid = g, .UniqueID = d.T.Columns(i).ColumnName})
                        L(i).TitleObject.Caption = d.T.Columns(i).ColumnName
                    Next
                End If
            End If
            Return L
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Public Function Item(Index As Object) As GridColumn
            Dim l = List()
            If TypeOf Index Is String Then
                Dim c = l.FirstOrDefault(Function(x) x.UniqueID = CStr(Index))
                If c Is Nothing Then Throw New Exception("Grid - Column not found [" & CStr(Index) & "]")
                Return c
            End If
            Return l(CInt(Index))
        End Function
        Friend Sub Replace(old As GridColumn, n As GridColumn)
            L(L.IndexOf(old)) = n
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A grid column; changing Type swaps in the column object of that type (ComboBoxColumn, ...).</summary>
    Public Class GridColumn
        Friend Grid As Grid
        Friend _type As BoGridColumnType = BoGridColumnType.gct_EditText
        Friend VV As New ValidValues
        Friend _title As New ColumnTitle
        Public Property UniqueID As String
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer = 80
        Public Property RightJustified As Boolean
        Public Property Description As String = ""
        Public Property AffectsFormMode As Boolean = True
        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
        Public Property ExpandType As BoExpandType = BoExpandType.et_ValueDescription
        Public Property LinkedObjectType As String = ""
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
        Public Property BackColor As Integer = -1
        Public Property TextStyle As Integer
        Public ReadOnly Property TitleObject As ColumnTitle
            Get
                Return _title
            End Get
        End Property
        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return VV
            End Get
        End Property
        ''' <summary>The valid value holding the cell's value at that grid row (Nothing when none).</summary>
        Public Function GetSelectedValue(RowIndex As Integer) As ValidValue
            Dim r = Grid.GetDataTableRowIndex(RowIndex)
            If r < 0 Then Return Nothing
            Dim v = Ui.Canon(Grid.DataTable.GetValue(UniqueID, r))
            Return VV.L.FirstOrDefault(Function(x) x.Value = v)
        End Function
        Public Property Type As BoGridColumnType
            Get
                Return _type
            End Get
            Set(value As BoGridColumnType)
                If value = _type Then Return
                Dim n As GridColumn
                Select Case value
                    Case BoGridColumnType.gct_ComboBox : n = New ComboBoxColumn
                    Case BoGridColumnType.gct_CheckBox : n = New CheckBoxColumn
                    Case Else : n = New EditTextColumn
                End Select
                For Each p In GetType(GridColumn).GetProperties()
                    If p.CanWrite AndAlso p.Name <> "Type" Then p.SetValue(n, p.GetValue(Me))
                Next
                n.Grid = Grid : n._type = value : n.VV = VV : n._title = _title
                _type = value
                Grid.Columns.Replace(Me, n)
            End Set
        End Property
    End Class

    Public Class EditTextColumn
        Inherits GridColumn
    End Class

    Public Class ComboBoxColumn
        Inherits GridColumn
    End Class

    Public Class CheckBoxColumn
        Inherits GridColumn
    End Class

    Public Class ColumnTitle
        Public Property Caption As String = ""
        Public Property Sortable As Boolean
        ''' <summary>
        ''' This does nothing in the stub, while the client sorts the grid's rows on this column.
        ''' </summary>
        Public Sub Sort(SortType As Integer)
        End Sub
    End Class

    Public Class GridRows
        Private ReadOnly g As Grid
        Friend Sub New(grid As Grid)
            g = grid
            SelectedRows = New SelectedRows(grid)
        End Sub
        Public ReadOnly Property SelectedRows As SelectedRows
        Public ReadOnly Property Count As Integer
            Get
                Return g.Layout().Count
            End Get
        End Property
        Public Function IsLeaf(RowIndex As Integer) As Boolean
            Return g.GetDataTableRowIndex(RowIndex) >= 0
        End Function
        Public Function GetParent(RowIndex As Integer) As Integer
            Dim l = g.Layout()
            Return If(RowIndex >= 0 AndAlso RowIndex < l.Count, l(RowIndex)(2), -1)
        End Function
        Public Function IsExpanded(RowIndex As Integer) As Boolean
            Return Not g.Collapsed.Contains(RowIndex)
        End Function
        Public Sub Expand(RowIndex As Integer)
            g.Collapsed.Remove(RowIndex)
        End Sub
        Public Sub Collapse(RowIndex As Integer)
            If Not IsLeaf(RowIndex) Then g.Collapsed.Add(RowIndex)
        End Sub
        Public Sub ExpandAll()
            g.Collapsed.Clear()
        End Sub
        Public Sub CollapseAll()
            Dim l = g.Layout()
            For i = 0 To l.Count - 1
                If l(i)(1) < 0 Then g.Collapsed.Add(i)
            Next
        End Sub
    End Class

    Public Class SelectedRows
        Private ReadOnly g As Grid
        Private ReadOnly Sel As New List(Of Integer)
        Private ver As Integer = -1
        Friend Sub New(grid As Grid)
            g = grid
        End Sub
        ' The selection is emptied when the grid's data table is reloaded, as the client does.
        Friend ReadOnly Property L As List(Of Integer)
            Get
                Dim v = If(g.DataTable Is Nothing, 0, g.DataTable.Version)
                If v <> ver Then Sel.Clear() : ver = v
                Return Sel
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Public Sub Add(RowIndex As Integer)
            If g.SelectionMode = BoMatrixSelect.ms_Single Then L.Clear()
            If Not L.Contains(RowIndex) Then L.Add(RowIndex)
        End Sub
        Public Sub Remove(RowIndex As Integer)
            L.Remove(RowIndex)
        End Sub
        Public Sub Clear()
            L.Clear()
        End Sub
        Public Function IsSelected(RowIndex As Integer) As Boolean
            Return L.Contains(RowIndex)
        End Function
        Public Function Item(Index As Integer, OrderType As BoOrderType) As Integer
            Return If(OrderType = BoOrderType.ot_RowOrder, L.OrderBy(Function(x) x).ToList(), L)(Index)
        End Function
    End Class

    ''' <summary>A matrix; columns bound to a DB data source show its records (row n = record n-1).</summary>
    Public Class Matrix
        Inherits SpecificBase
        Friend Count As Integer
        Friend ReadOnly Sel As New List(Of Integer)
        Friend Sub New()
            Columns = New Columns(Me)
        End Sub
        Public ReadOnly Property Columns As Columns
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_Auto
        Friend Function Source() As DBDataSource
            Dim c = Columns.L.FirstOrDefault(Function(x) x.DataBind.DataBound AndAlso x.DataBind.TableName <> "")
            Return If(c Is Nothing, Nothing, Form.DataSources.DBDataSources.Item(c.DataBind.TableName))
        End Function
        Public ReadOnly Property RowCount As Integer
            Get
                Dim s = Source()
                Return If(s Is Nothing, Count, s.Size)
            End Get
        End Property
        Public ReadOnly Property VisualRowCount As Integer
            Get
                Return RowCount
            End Get
        End Property
        Public Sub AddRow(Optional RowCount As Integer = 1, Optional Position As Integer = -1)
            Dim s = Source()
            For k = 1 To RowCount
                If s IsNot Nothing Then s.InsertRecord(If(Position < 0, s.Size, Position + k - 1)) Else Count += 1
            Next
        End Sub
        Public Sub DeleteRow(RowIndex As Integer)
            Dim s = Source()
            If s IsNot Nothing Then s.RemoveRecord(RowIndex - 1) Else Count -= 1
            For Each c In Columns.L
                c.Values.Remove(RowIndex)
            Next
        End Sub
        Public Sub Clear()
            Dim s = Source()
            If s IsNot Nothing Then s.Clear()
            Count = 0
        End Sub
        ''' <summary>
        ''' This is empty in the stub, while the client copies the bound data sources' current
        ''' values into the matrix. Row data here is read straight from the DB data source through
        ''' Source instead.
        ''' </summary>
        Public Sub LoadFromDataSource()
        End Sub
        ''' <summary>
        ''' This is empty in the stub, while the client writes the matrix's edited cells back into
        ''' the bound data sources.
        ''' </summary>
        Public Sub FlushToDataSource()
        End Sub
        Public Sub SelectRow(RowNum As Integer, [Select] As Boolean, MultiSelect As Boolean)
            If Not MultiSelect Then Sel.Clear()
            If [Select] Then Sel.Add(RowNum) Else Sel.Remove(RowNum)
        End Sub
        Public Function IsRowSelected(RowNum As Integer) As Boolean
            Return Sel.Contains(RowNum)
        End Function
        Public Function GetNextSelectedRow(Optional FromRow As Integer = 0, Optional OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            Dim n = Sel.Where(Function(x) x > FromRow).DefaultIfEmpty(-1)
            Return If(OrderType = BoOrderType.ot_RowOrder, n.Min(), n.First())
        End Function
        Public Function GetCellSpecific(ColumnUID As Object, RowNumber As Integer) As Object
            Return Columns.Item(ColumnUID).Cells.Item(RowNumber).Specific
        End Function
    End Class

    Public Class Columns
        Inherits ClientList(Of Column)
        Private ReadOnly m As Matrix
        Friend Sub New(mx As Matrix)
            m = mx
        End Sub
        Public Function Add(UniqueID As String, Type As BoFormItemTypes) As Column
            Dim c As New Column With {.UniqueID = UniqueID, .Type = Type, .Matrix = m}
            L.Add(c)
            Return c
        End Function
        Public Function Item(Index As Object) As Column
            Return ByUid(Index, Function(x) x.UniqueID, "Matrix - Column not found")
        End Function
    End Class

    Public Class Column
        Friend Matrix As Matrix
        Friend ReadOnly Values As New Dictionary(Of Integer, String)
        Public Property UniqueID As String
        Public Property Type As BoFormItemTypes
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer = 80
        Public Property Description As String = ""
        Public Property DisplayDesc As Boolean
        Public Property RightJustified As Boolean
        Public Property AffectsFormMode As Boolean = True
        Public Property ExpandType As BoExpandType = BoExpandType.et_ValueDescription
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
        Public ReadOnly Property DataBind As New DataBind
        Public ReadOnly Property ValidValues As New ValidValues
        Public ReadOnly Property TitleObject As New ColumnTitle
        Public ReadOnly Property Cells As New Cells(Me)
        Friend Property CellValue(row As Integer) As String
            Get
                Dim v As String = Nothing
                Return If(Values.TryGetValue(row, v), v, "")
            End Get
            Set(value As String)
                Values(row) = If(value, "")
            End Set
        End Property
    End Class

    Public Class Cells
        Private ReadOnly c As Column
        Friend Sub New(col As Column)
            c = col
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return c.Matrix.RowCount
            End Get
        End Property
        Public Function Item(Index As Object) As Cell
            Return New Cell With {.Col = c, .Row = CInt(Index)}
        End Function
    End Class

    Public Class Cell
        Friend Col As Column
        Friend Row As Integer
        Public ReadOnly Property Specific As Object
            Get
                Dim s As SpecificBase = Ui.NewSpecific(Nothing, Col.Type)
                s.Col = Col : s.RowNo = Row
                If TypeOf s Is ComboBox Then CType(s, ComboBox).VV = Col.ValidValues
                Return s
            End Get
        End Property
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ModifiersMask As Integer = 0)
            Dim it = Col.Matrix.Item
            Select Case ClickType
                Case BoCellClickType.ct_Double : Ui.DoubleClick(it, Col.UniqueID, Row)
                Case BoCellClickType.ct_Linked : Ui.Link(it, Col.UniqueID, Row)
                Case BoCellClickType.ct_Right : Ui.RightClick(it.Form, it, Col.UniqueID, Row)
                Case Else : Ui.Press(it, Col.UniqueID, Row)
            End Select
        End Sub
    End Class
End Namespace
