' Stand-in for the SAP Business One UI API (SAPbouiCOM): forms, items, data sources (user, DB through
' StandIn.Db), conditions and ChooseFromLists.
Namespace SAPbouiCOM
    Public Class Form
        Friend ReadOnly App As Application
        Friend Z As Integer
        Friend Closing As Boolean
        Friend SystemDef As SystemForms.Def
        Friend Keys As List(Of String)
        Friend ReadOnly MenuStates As New Dictionary(Of String, Boolean)
        Private _mode As BoFormMode = BoFormMode.fm_OK_MODE
        Friend Sub New(a As Application, uid As String, type As String)
            App = a : UniqueID = uid : TypeEx = type
            Items = New Items(Me) : DataSources = New DataSources(Me)
        End Sub
        Public ReadOnly Property UniqueID As String
        Public Property TypeEx As String
        Public Property TypeCount As Integer
        Public ReadOnly Property Type As Integer
            Get
                Return SystemForms.TypeNumber(TypeEx)
            End Get
        End Property
        Public Property Title As String = ""
        Public Property Mode As BoFormMode
            Get
                Return _mode
            End Get
            Set(value As BoFormMode)
                Dim old = _mode
                _mode = value
                If old <> value Then SystemForms.ModeChanged(Me, old)
            End Set
        End Property
        Public Property PaneLevel As Integer
        Private _visible As Boolean
        ''' <summary>Showing a form makes it the active one.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value AndAlso Not _visible AndAlso App.Forms.L.Contains(Me) Then
                    Z = Ui.NextZ()
                    StandIn.Client.Show("[form] opened " & UniqueID & " (" & TypeEx & ") """ & Title & """")
                End If
                _visible = value
            End Set
        End Property
        Public Property VisibleEx As Boolean
            Get
                Return Visible
            End Get
            Set(value As Boolean)
                Visible = value
            End Set
        End Property
        Public ReadOnly Property Modal As Boolean
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 400
        Public Property Height As Integer = 300
        Public Property ClientWidth As Integer = 390
        Public Property ClientHeight As Integer = 270
        Public Property SupportedModes As Integer = -1
        Public Property AutoManaged As Boolean
        Public Property ActiveItem As String = ""
        Public Property UDFFormUID As String = ""
        Public Property DefButton As String = ""
        Public Property BorderStyle As BoFormBorderStyle = BoFormBorderStyle.fbs_Sizable
        Public ReadOnly Property Frozen As Boolean
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DataSources As DataSources
        Public ReadOnly Property ChooseFromLists As New ChooseFromListCollection
        Public ReadOnly Property Menu As New Menus(Nothing)
        Public ReadOnly Property Settings As New FormSettings
        Public ReadOnly Property DataBrowser As New DataBrowser
        Public ReadOnly Property IsSystem As Boolean
            Get
                Return SystemDef IsNot Nothing
            End Get
        End Property

        Public Sub Freeze(newVal As Boolean)
            _Frozen = newVal
        End Sub
        ''' <summary>
        ''' Refresh and Update do nothing in this stub, while the SDK redraws the form on these
        ''' calls.
        ''' </summary>
        Public Sub Refresh()
        End Sub
        Public Sub Update()
        End Sub
        Public Sub Resize(lWidth As Integer, lHeight As Integer)
            Width += lWidth : Height += lHeight
        End Sub
        Public Sub EnableMenu(MenuUID As String, EnableFlag As Boolean)
            ' The flag is only recorded in MenuStates here, while the SDK enables or disables that
            ' menu entry while the form is active.
            MenuStates(MenuUID) = EnableFlag
        End Sub
        ''' <summary>Makes the form the active one (et_FORM_ACTIVATE after).</summary>
        Public Sub [Select]()
            Dim prev = App.Forms.ActiveForm
            Visible = True
            Z = Ui.NextZ()
            If prev IsNot Me Then Ui.Raise(Me, BoEventTypes.et_FORM_ACTIVATE, "", False)
        End Sub
        ''' <summary>Closes the form: et_FORM_CLOSE before (a user close honours BubbleEvent) and after, then et_FORM_UNLOAD;
        ''' the form underneath the active one closed becomes active (et_FORM_ACTIVATE).</summary>
        Public Sub Close()
            CloseForm(False)
        End Sub
        Friend Function CloseForm(byUser As Boolean) As Boolean
            If Closing OrElse Not App.Forms.L.Contains(Me) Then Return False
            Closing = True
            Dim active = App.Forms.ActiveForm Is Me
            Try
                Dim ok = Ui.Raise(Me, BoEventTypes.et_FORM_CLOSE, "", True)
                If byUser AndAlso Not ok Then Return False
                Ui.Raise(Me, BoEventTypes.et_FORM_CLOSE, "", False)
                Ui.Raise(Me, BoEventTypes.et_FORM_UNLOAD, "", True)
                App.Forms.L.Remove(Me)
                StandIn.Client.Show("[form] closed " & UniqueID)
                Ui.Raise(Me, BoEventTypes.et_FORM_UNLOAD, "", False)
                If UDFFormUID <> "" AndAlso App.Forms.L.Any(Function(f) f.UniqueID = UDFFormUID) Then App.Forms.Item(UDFFormUID).CloseForm(False)
                If active AndAlso App.Forms.L.Contains(App.Forms.ActiveForm) Then Ui.Raise(App.Forms.ActiveForm, BoEventTypes.et_FORM_ACTIVATE, "", False)
                Return True
            Finally
                Closing = False
            End Try
        End Function
        Public Function GetAsXML() As String
            Return Loader.ToXml(Me)
        End Function
    End Class

    Public Class FormSettings
        Public Property MatrixUID As String = ""
        Public Property Enabled As Boolean = True
        Public Property EnableRowFormat As Boolean
    End Class

    Public Class DataBrowser
        Public Property BrowseBy As String = ""
    End Class

    Public Class Items
        Inherits ClientList(Of Item)
        Private ReadOnly f As Form
        Friend Sub New(form As Form)
            f = form
        End Sub
        Public Function Add(UniqueID As String, Type As BoFormItemTypes) As Item
            If L.Any(Function(x) x.UniqueID = UniqueID) Then Throw New Exception("Item - Already exists [" & UniqueID & "]")
            Dim it As New Item(f, UniqueID, Type)
            L.Add(it)
            Return it
        End Function
        Public Function Item(Index As Object) As Item
            If TypeOf Index Is String Then
                Dim it = L.FirstOrDefault(Function(x) x.UniqueID = CStr(Index))
                If it Is Nothing Then Throw New Exception("Item - Invalid item [" & CStr(Index) & "] on form " & f.UniqueID)
                Return it
            End If
            Return L(CInt(Index))
        End Function
        Friend Function Find(uid As String) As Item
            Return L.FirstOrDefault(Function(x) x.UniqueID = uid)
        End Function
    End Class

    Public Class Item
        Friend ReadOnly Form As Form
        Friend ReadOnly Modes As New Dictionary(Of Integer, Boolean)
        Private ReadOnly _specific As Object
        Friend Sub New(f As Form, uid As String, t As BoFormItemTypes)
            Form = f : UniqueID = uid : Type = t
            _specific = Ui.NewSpecific(Me, t)
        End Sub
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 80
        Public Property Height As Integer = 14
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property FromPane As Integer
        Public Property ToPane As Integer
        Public Property DisplayDesc As Boolean
        Public Property AffectsFormMode As Boolean = True
        Public Property TextStyle As Integer
        Public Property ForeColor As Integer = -1
        Public Property BackColor As Integer = -1
        Public Property FontSize As Integer
        Public Property LinkTo As String = ""
        Public Property Description As String = ""
        Public Property RightJustified As Boolean
        Public Property LinkedObject As String = ""
        Public ReadOnly Property Specific As Object
            Get
                Return _specific
            End Get
        End Property
        ''' <summary>Shown on the form's current pane (Visible and FromPane..ToPane).</summary>
        Friend ReadOnly Property OnPane As Boolean
            Get
                Return Visible AndAlso (FromPane = 0 OrElse (Form.PaneLevel >= FromPane AndAlso Form.PaneLevel <= ToPane))
            End Get
        End Property
        ''' <summary>Simulates the user's click: the events a click of that type raises.</summary>
        Public Sub Click(Optional ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            Select Case ClickType
                Case BoCellClickType.ct_Double : Ui.DoubleClick(Me, "", -1)
                Case BoCellClickType.ct_Linked : Ui.Link(Me, "", -1)
                Case BoCellClickType.ct_Right : Ui.RightClick(Form, Me, "", -1)
                Case Else : Ui.Press(Me, "", -1)
            End Select
        End Sub
        Public Sub SetAutoManagedAttribute(AttrType As BoAutoManagedAttr, ModeMask As Integer, Behavior As BoModeVisualBehavior)
            If Behavior <> BoModeVisualBehavior.mvb_Default Then Modes(CInt(AttrType) * 1000 + ModeMask) = (Behavior = BoModeVisualBehavior.mvb_True)
        End Sub
        Public Function GetAutoManagedAttribute(AttrType As BoAutoManagedAttr, Mode As BoAutoFormMode) As BoModeVisualBehavior
            For Each kv In Modes
                If kv.Key \ 1000 = AttrType AndAlso (kv.Key Mod 1000 And Mode) <> 0 Then Return If(kv.Value, BoModeVisualBehavior.mvb_True, BoModeVisualBehavior.mvb_False)
            Next
            Return BoModeVisualBehavior.mvb_Default
        End Function
        ''' <summary>Applies the auto-managed attributes for the form's mode (forms with AutoManaged).</summary>
        Friend Sub ApplyMode()
            Dim m = Ui.AutoMode(Form.Mode)
            For Each kv In Modes
                If ((kv.Key Mod 1000) And m) <> 0 OrElse kv.Key Mod 1000 = 999 Then
                    If kv.Key \ 1000 = BoAutoManagedAttr.ama_Editable Then Enabled = kv.Value Else Visible = kv.Value
                End If
            Next
        End Sub
    End Class

    Public Class DataBind
        Public Property DataBound As Boolean
        Public Property TableName As String = ""
        Public Property [Alias] As String = ""
        Public Sub SetBound(Bound As Boolean, Optional TableName As String = "", Optional [Alias] As String = "")
            DataBound = Bound : Me.TableName = TableName : Me.Alias = [Alias]
        End Sub
    End Class

    Public Class DataSources
        Friend Sub New(f As Form)
            UserDataSources = New UserDataSources
            DBDataSources = New DBDataSources(f)
            DataTables = New DataTables
        End Sub
        Public ReadOnly Property UserDataSources As UserDataSources
        Public ReadOnly Property DBDataSources As DBDataSources
        Public ReadOnly Property DataTables As DataTables
    End Class

    Public Class UserDataSources
        Inherits ClientList(Of UserDataSource)
        Public Function Add(UID As String, DataType As BoDataType, Optional Length As Integer = 10) As UserDataSource
            If Find(UID) IsNot Nothing Then Throw New Exception("Data Source - Already exists [" & UID & "]")
            Dim u As New UserDataSource With {.UID = UID, .DataType = DataType, .Length = Length}
            L.Add(u)
            Return u
        End Function
        Friend Function Find(uid As String) As UserDataSource
            Return L.FirstOrDefault(Function(x) x.UID = uid)
        End Function
        Public Function Item(Index As Object) As UserDataSource
            If TypeOf Index Is String Then
                Dim u = Find(CStr(Index))
                If u Is Nothing Then Throw New Exception("Data Source - Invalid data source [" & CStr(Index) & "]")
                Return u
            End If
            Return L(CInt(Index))
        End Function
    End Class

    Public Class UserDataSource
        Private _v As String = ""
        Public Property UID As String
        Public Property DataType As BoDataType
        Public Property Length As Integer
        ''' <summary>The value, kept in the client's neutral form (numbers with '.', dates yyyyMMdd).</summary>
        Public Property Value As Object
            Get
                Return _v
            End Get
            Set(value As Object)
                _v = Ui.Parse(Ui.Str(value), Ui.KindOf(DataType))
                If Ui.KindOf(DataType) = "T"c AndAlso Length > 0 AndAlso DataType <> BoDataType.dt_LONG_TEXT AndAlso _v.Length > Length Then _v = _v.Substring(0, Length)
            End Set
        End Property
        Public Property ValueEx As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class DBDataSources
        Inherits ClientList(Of DBDataSource)
        Private ReadOnly f As Form
        Friend Sub New(form As Form)
            f = form
        End Sub
        Public Function Add(TableName As String) As DBDataSource
            Dim d = Find(TableName)
            If d IsNot Nothing Then Return d
            d = New DBDataSource(TableName)
            L.Add(d)
            Return d
        End Function
        Friend Function Find(t As String) As DBDataSource
            Return L.FirstOrDefault(Function(x) String.Equals(x.TableName, t, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Item(Index As Object) As DBDataSource
            If TypeOf Index Is String Then
                Dim d = Find(CStr(Index))
                If d Is Nothing Then Throw New Exception("Data Source - Invalid data source [" & CStr(Index) & "]")
                Return d
            End If
            Return L(CInt(Index))
        End Function
    End Class

    ''' <summary>Rows of one ERP table, read with Query through StandIn.Db; values are strings as the client gives them.</summary>
    Public Class DBDataSource
        Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
        Private _cols As System.Data.DataColumnCollection
        Friend Sub New(t As String)
            TableName = t
        End Sub
        Public ReadOnly Property TableName As String
        Public Property Offset As Integer
        Public ReadOnly Property Size As Integer
            Get
                Return Rows.Count
            End Get
        End Property
        Friend ReadOnly Property Columns As System.Data.DataColumnCollection
            Get
                If _cols Is Nothing Then _cols = StandIn.Db.Query("SELECT * FROM """ & TableName & """ WHERE 1=0").Columns
                Return _cols
            End Get
        End Property
        Friend Function ColName(field As Object) As String
            If TypeOf field Is String Then
                Dim c = Columns.Cast(Of System.Data.DataColumn).FirstOrDefault(Function(x) String.Equals(x.ColumnName, CStr(field), StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New Exception("Data Source - Alias not found [" & TableName & "." & CStr(field) & "]")
                Return c.ColumnName
            End If
            Return Columns(CInt(field)).ColumnName
        End Function
        Friend Function Kind(field As String) As Char
            Return Ui.KindOf(Columns(ColName(field)).DataType)
        End Function
        Public Function GetValue(Index As Object, RecordNumber As Integer) As String
            Dim c = ColName(Index)
            If RecordNumber < 0 OrElse RecordNumber >= Rows.Count Then Return ""
            Dim v As String = Nothing
            Return If(Rows(RecordNumber).TryGetValue(c, v), v, "")
        End Function
        Public Sub SetValue(Index As Object, RecordNumber As Integer, Value As Object)
            Dim c = ColName(Index)
            While Rows.Count <= RecordNumber
                Rows.Add(New Dictionary(Of String, String))
            End While
            Rows(RecordNumber)(c) = Ui.Parse(Ui.Str(Value), Kind(c))
        End Sub
        Friend Order As String = ""
        Public Sub Query(Optional Conditions As Conditions = Nothing)
            Dim sql = "SELECT * FROM """ & TableName & """"
            Dim args As New List(Of Object)
            If Conditions IsNot Nothing AndAlso Conditions.Count > 0 Then sql &= " WHERE " & Conditions.ToSql(args)
            If Order <> "" Then sql &= " ORDER BY """ & Order & """"
            Dim t = StandIn.Db.Query(sql, args.ToArray())
            _cols = t.Columns
            Rows.Clear()
            For Each r As System.Data.DataRow In t.Rows
                Rows.Add(t.Columns.Cast(Of System.Data.DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) Ui.Canon(r(c))))
            Next
            Offset = 0
        End Sub
        Public Sub Clear()
            Rows.Clear()
        End Sub
        Public Sub InsertRecord(Row As Integer)
            Rows.Insert(Math.Min(Math.Max(Row, 0), Rows.Count), New Dictionary(Of String, String))
        End Sub
        Public Sub RemoveRecord(Row As Integer)
            If Row >= 0 AndAlso Row < Rows.Count Then Rows.RemoveAt(Row)
        End Sub
    End Class

    Public Class Conditions
        Inherits ClientList(Of Condition)
        Public Function Add() As Condition
            Dim c As New Condition
            L.Add(c)
            Return c
        End Function
        Public Function Item(Index As Integer) As Condition
            Return L(Index)
        End Function
        ''' <summary>The WHERE text of the conditions, values bound as "?" parameters.</summary>
        Friend Function ToSql(args As List(Of Object)) As String
            Dim sb As New Text.StringBuilder
            For i = 0 To L.Count - 1
                Dim c = L(i)
                sb.Append(New String("("c, c.BracketOpenNum))
                Dim col = """" & c.Alias & """"
                Select Case c.Operation
                    Case BoConditionOperation.co_IS_NULL : sb.Append("COALESCE(CAST(" & col & " AS VARCHAR(254)),'') = ''")
                    Case BoConditionOperation.co_NOT_NULL : sb.Append("COALESCE(CAST(" & col & " AS VARCHAR(254)),'') <> ''")
                    Case BoConditionOperation.co_BETWEEN, BoConditionOperation.co_NOT_BETWEEN
                        sb.Append(col & If(c.Operation = BoConditionOperation.co_NOT_BETWEEN, " NOT", "") & " BETWEEN ? AND ?")
                        args.Add(c.CondVal) : args.Add(c.CondEndVal)
                    Case BoConditionOperation.co_CONTAIN, BoConditionOperation.co_NOT_CONTAIN, BoConditionOperation.co_START, BoConditionOperation.co_END
                        sb.Append("CAST(" & col & " AS VARCHAR(254))" & If(c.Operation = BoConditionOperation.co_NOT_CONTAIN, " NOT", "") & " LIKE ?")
                        args.Add(If(c.Operation = BoConditionOperation.co_START, "", "%") & c.CondVal & If(c.Operation = BoConditionOperation.co_END, "", "%"))
                    Case Else
                        Dim op = {"=", "=", ">", "<", ">=", "<=", "<>"}(CInt(c.Operation))
                        sb.Append("CAST(" & col & " AS VARCHAR(254)) " & op & " ?")
                        args.Add(c.CondVal)
                End Select
                sb.Append(New String(")"c, c.BracketCloseNum))
                If i < L.Count - 1 Then sb.Append(If(c.Relationship = BoConditionRelationship.cr_OR, " OR ", " AND "))
            Next
            Return sb.ToString
        End Function
    End Class

    Public Class Condition
        Public Property [Alias] As String = ""
        Public Property Operation As BoConditionOperation = BoConditionOperation.co_EQUAL
        Public Property CondVal As String = ""
        Public Property CondEndVal As String = ""
        Public Property Relationship As BoConditionRelationship
        Public Property BracketOpenNum As Integer
        Public Property BracketCloseNum As Integer
    End Class

    Public Class ChooseFromListCreationParams
        Public Property UniqueID As String = ""
        Public Property ObjectType As String = ""
        Public Property MultiSelection As Boolean
    End Class

    Public Class ChooseFromListCollection
        Inherits ClientList(Of ChooseFromList)
        Public Function Add(CreationParams As ChooseFromListCreationParams) As ChooseFromList
            Dim c As New ChooseFromList With {.UniqueID = CreationParams.UniqueID, .ObjectType = CreationParams.ObjectType, .MultiSelection = CreationParams.MultiSelection}
            L.Add(c)
            Return c
        End Function
        Public Function Item(Index As Object) As ChooseFromList
            Return ByUid(Index, Function(x) x.UniqueID, "ChooseFromList - Not found")
        End Function
    End Class

    ''' <summary>A choose-from-list on one object type: its table and the conditions the code sets.</summary>
    Public Class ChooseFromList
        Private _cond As New Conditions
        Public Property UniqueID As String
        Public Property ObjectType As String
        Public Property MultiSelection As Boolean
        Public Function GetConditions() As Conditions
            Return _cond
        End Function
        Public Sub SetConditions(Conditions As Conditions)
            _cond = If(Conditions, New Conditions)
        End Sub
        Friend ReadOnly Property TableName As String
            Get
                Return SystemForms.ObjectTable(ObjectType)
            End Get
        End Property
        ''' <summary>The rows the list offers (its conditions applied), as a DataTable like SelectedObjects.</summary>
        Friend Function Rows() As System.Data.DataTable
            Dim args As New List(Of Object)
            Dim sql = "SELECT * FROM """ & TableName & """" & If(_cond.Count > 0, " WHERE " & _cond.ToSql(args), "")
            Return StandIn.Db.Query(sql, args.ToArray())
        End Function
    End Class
End Namespace
