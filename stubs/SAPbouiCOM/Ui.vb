' Stand-in for the SAP Business One UI API (SAPbouiCOM): what the client does on the user's actions (the
' item events it raises, before and after, honouring BubbleEvent) and the value formats it uses.
Imports System.Globalization
Namespace SAPbouiCOM
    ''' <summary>Base of the client's collections: their list, count and enumeration.</summary>
    Public MustInherit Class ClientList(Of T As Class)
        Implements IEnumerable
        Friend ReadOnly L As New List(Of T)
        ' The element whose unique ID is Index (a string), else the one at that position; the client's error when none.
        Protected Function ByUid(Index As Object, uid As Func(Of T, String), notFound As String) As T
            If Not TypeOf Index Is String Then Return L(CInt(Index))
            Dim x = L.FirstOrDefault(Function(e) uid(e) = CStr(Index))
            ' A missing unique ID ends in a plain System.Exception carrying the ID in brackets
            ' here, while the real SAPbouiCOM collections, being COM interop, report the error as
            ' a COMException.
            If x Is Nothing Then Throw New Exception(notFound & " [" & CStr(Index) & "]")
            Return x
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
        End Function
    End Class

    Friend Module Ui
        Private z As Integer
        Friend Function NextZ() As Integer
            z += 1
            Return z
        End Function

        Friend Function NewSpecific(it As Item, t As BoFormItemTypes) As SpecificBase
            Dim s As SpecificBase
            Select Case t
                Case BoFormItemTypes.it_EDIT : s = New EditText
                Case BoFormItemTypes.it_EXTEDIT : s = New EditText
                Case BoFormItemTypes.it_COMBO_BOX, BoFormItemTypes.it_PANE_COMBO_BOX : s = New ComboBox
                Case BoFormItemTypes.it_BUTTON_COMBO : s = New ButtonCombo
                Case BoFormItemTypes.it_CHECK_BOX : s = New CheckBox
                Case BoFormItemTypes.it_OPTION_BUTTON : s = New OptionBtn
                Case BoFormItemTypes.it_FOLDER : s = New Folder
                Case BoFormItemTypes.it_BUTTON : s = New Button
                Case BoFormItemTypes.it_STATIC : s = New StaticText
                Case BoFormItemTypes.it_LINKED_BUTTON : s = New LinkedButton
                Case BoFormItemTypes.it_PICTURE : s = New PictureBox
                Case BoFormItemTypes.it_GRID : s = New Grid
                Case BoFormItemTypes.it_MATRIX : s = New Matrix
                Case Else : s = New Rectangle
            End Select
            s.It = it
            Return s
        End Function

        Friend Function GroupOf(o As OptionBtn) As List(Of OptionBtn)
            Dim all = o.Form.Items.L.Select(Function(i) TryCast(i.Specific, OptionBtn)).Where(Function(x) x IsNot Nothing AndAlso x.GetType Is o.GetType).ToList()
            Dim g As New List(Of OptionBtn) From {o}
            Dim grown = True
            While grown
                grown = False
                For Each x In all
                    If Not g.Contains(x) AndAlso g.Any(Function(y) y.Group = x.It.UniqueID OrElse x.Group = y.It.UniqueID) Then g.Add(x) : grown = True
                Next
            End While
            Return g
        End Function

        ' ---- value formats: 'T' text, 'N' number, 'D' date; neutral form: numbers with '.', dates yyyyMMdd
        Friend Function KindOf(t As BoDataType) As Char
            Select Case t
                Case BoDataType.dt_DATE : Return "D"c
                Case BoDataType.dt_LONG_TEXT, BoDataType.dt_SHORT_TEXT : Return "T"c
                Case Else : Return "N"c
            End Select
        End Function
        Friend Function KindOf(t As Type) As Char
            If t Is GetType(Date) OrElse t Is GetType(DateTimeOffset) Then Return "D"c
            If t Is GetType(String) OrElse t Is GetType(Char) OrElse t Is GetType(Boolean) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) Then Return "T"c
            Return "N"c
        End Function
        Friend Function Canon(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyyMMdd")
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return v.ToString
        End Function
        ''' <summary>A value the code hands over, as text (dates yyyyMMdd, numbers with '.').</summary>
        Friend Function Str(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is String Then Return CStr(v)
            Return Canon(v)
        End Function
        Friend Function Parse(s As String, k As Char) As String
            s = If(s, "").Trim(If(k = "T"c, New Char() {}, New Char() {" "c}))
            If s = "" OrElse k = "T"c Then Return s
            If k = "N"c Then
                Dim t = s.Replace(" ", "").Replace(ChrW(160), "")
                ' The decimal separator is guessed from the text: when both ',' and '.' appear,
                ' whichever comes last is kept as the decimal mark and the other is dropped, so
                ' "1.234,5" gives "1234.5". The real client instead reads the separators from the
                ' company's display settings.
                If t.Contains(",") AndAlso t.Contains(".") Then t = t.Replace(If(t.LastIndexOf(","c) > t.LastIndexOf("."c), ".", ","), "")
                Return t.Replace(",", ".")
            End If
            Dim d As Date
            If Date.TryParseExact(s, {"yyyyMMdd", "dd/MM/yyyy", "dd/MM/yy", "dd.MM.yyyy", "dd.MM.yy", "ddMMyyyy", "ddMMyy", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "dd/MM/yyyy HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString("yyyyMMdd")
            Return s
        End Function
        ''' <summary>
        ''' Dates are always shown as dd/MM/yyyy in this stub, whereas the real client formats them
        ''' according to the company's display settings.
        ''' </summary>
        Friend Function Display(s As String, k As Char) As String
            Dim d As Date
            If k = "D"c AndAlso Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString("dd/MM/yyyy")
            Return s
        End Function

        Friend Function FieldType(t As Type) As BoFieldsType
            Select Case KindOf(t)
                Case "D"c : Return BoFieldsType.ft_Date
                Case "T"c : Return BoFieldsType.ft_AlphaNumeric
            End Select
            If t Is GetType(Short) Then Return BoFieldsType.ft_ShortNumber
            If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Byte) Then Return BoFieldsType.ft_Integer
            Return BoFieldsType.ft_Float
        End Function
        Friend Function ClrType(t As BoFieldsType) As Type
            Select Case t
                Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text, BoFieldsType.ft_NotDefined : Return GetType(String)
                Case BoFieldsType.ft_Date : Return GetType(Date)
                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber : Return GetType(Integer)
                Case Else : Return GetType(Double)
            End Select
        End Function
        ''' <summary>A value converted to the column's type, as the client's DataTable keeps it (no nulls).</summary>
        Friend Function Typed(v As Object, t As BoFieldsType) As Object
            Dim ct = ClrType(t)
            Dim empty = v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v).Trim = "")
            If ct Is GetType(String) Then Return If(empty, "", If(TypeOf v Is Date, CDate(v).ToString("yyyyMMdd"), Canon(v)))
            If ct Is GetType(Date) Then
                If empty Then Return New Date(1899, 12, 30)
                If TypeOf v Is Date Then Return CDate(v).Date
                Return Date.ParseExact(Parse(CStr(v), "D"c), "yyyyMMdd", CultureInfo.InvariantCulture)
            End If
            Dim n As Double = If(empty, 0, If(TypeOf v Is String, Double.Parse(Parse(CStr(v), "N"c), CultureInfo.InvariantCulture), Convert.ToDouble(v)))
            If ct Is GetType(Integer) Then Return CInt(Math.Round(n))
            Return n
        End Function

        Friend Function AutoMode(m As BoFormMode) As Integer
            Select Case m
                Case BoFormMode.fm_ADD_MODE : Return BoAutoFormMode.afm_Add
                Case BoFormMode.fm_FIND_MODE : Return BoAutoFormMode.afm_Find
                Case BoFormMode.fm_VIEW_MODE : Return BoAutoFormMode.afm_View
                Case Else : Return BoAutoFormMode.afm_Ok
            End Select
        End Function

        ' ---- events
        Friend Function NewEvent(f As Form, t As BoEventTypes, item As String, before As Boolean, Optional col As String = "", Optional row As Integer = -1) As ItemEvent
            Dim e As ItemEvent = If(t = BoEventTypes.et_CHOOSE_FROM_LIST, New ChooseFromListEvent, New ItemEvent)
            e.FormUID = f.UniqueID : e.FormTypeEx = f.TypeEx : e.FormTypeCount = f.TypeCount : e.FormMode = f.Mode
            e.EventType = t : e.ItemUID = item : e.BeforeAction = before : e.ColUID = col : e.Row = row
            Return e
        End Function
        Friend Function Raise(f As Form, t As BoEventTypes, item As String, before As Boolean, Optional col As String = "", Optional row As Integer = -1, Optional changed As Boolean = False) As Boolean
            Dim e = NewEvent(f, t, item, before, col, row)
            e.ItemChanged = changed
            Return f.App.Raise(e)
        End Function
        ''' <summary>Before then (if BubbleEvent stays True) the action and after. Returns False when stopped.</summary>
        Friend Function Pair(it As Item, t As BoEventTypes, col As String, row As Integer, action As Action, Optional changed As Boolean = False) As Boolean
            If Not Raise(it.Form, t, it.UniqueID, True, col, row, changed) Then Return False
            If action IsNot Nothing Then action()
            Raise(it.Form, t, it.UniqueID, False, col, row, changed)
            Return True
        End Function

        ''' <summary>A change puts the form (the main form, for a UDF side form) from OK into update mode.</summary>
        Friend Sub Touch(it As Item)
            Dim f = it.Form
            f = If(f.App.Forms.L.FirstOrDefault(Function(x) x.UDFFormUID = f.UniqueID), f)
            If it.AffectsFormMode AndAlso f.Mode = BoFormMode.fm_OK_MODE Then f.Mode = BoFormMode.fm_UPDATE_MODE
        End Sub

        ''' <summary>A full mouse click on an item or cell: et_CLICK then et_ITEM_PRESSED, with the client's own action.</summary>
        Friend Sub Press(it As Item, col As String, row As Integer)
            If Not it.Enabled AndAlso col = "" Then Throw New Exception("Item - Can't set focus or press a disabled item [" & it.UniqueID & "]")
            If Not Pair(it, BoEventTypes.et_CLICK, col, row, Sub() ClickAction(it, col, row)) Then Return
            Dim s = it.Specific
            Select Case True
                Case TypeOf s Is CheckBox
                    Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Sub()
                                                                          CType(s, CheckBox).Checked = Not CType(s, CheckBox).Checked
                                                                          Touch(it)
                                                                      End Sub, True)
                Case TypeOf s Is OptionBtn
                    Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Sub()
                                                                          CType(s, OptionBtn).Choose()
                                                                          If TypeOf s IsNot Folder Then Touch(it)
                                                                          If TypeOf s Is Folder AndAlso CType(s, Folder).AutoPane Then it.Form.PaneLevel = CType(s, Folder).Pane
                                                                      End Sub, True)
                Case TypeOf s Is Grid AndAlso row >= 0 AndAlso col <> "" AndAlso col <> "RowsHeader"
                    Dim g = CType(s, Grid)
                    Dim c = g.Columns.Item(col)
                    If TypeOf c Is CheckBoxColumn AndAlso c.Editable Then
                        Dim r = g.GetDataTableRowIndex(row)
                        Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Sub()
                                                                              g.DataTable.SetValue(col, r, If(CStr(g.DataTable.GetValue(col, r)) = c.ValOn, c.ValOff, c.ValOn))
                                                                              Touch(it)
                                                                          End Sub, True)
                    Else
                        Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Nothing)
                    End If
                Case TypeOf s Is Matrix AndAlso row >= 0 AndAlso col <> ""
                    Dim c = CType(s, Matrix).Columns.Item(col)
                    Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Sub()
                                                                          If c.Type = BoFormItemTypes.it_CHECK_BOX Then
                                                                              Dim cb As CheckBox = c.Cells.Item(row).Specific
                                                                              cb.Checked = Not cb.Checked : Touch(it)
                                                                          End If
                                                                      End Sub, c.Type = BoFormItemTypes.it_CHECK_BOX)
                Case TypeOf s Is Button OrElse TypeOf s Is ButtonCombo OrElse TypeOf s Is LinkedButton
                    Dim f = it.Form
                    Dim ok = True
                    Dim draft = SystemForms.AddsDraft(f)
                    If it.UniqueID = "1" AndAlso (draft OrElse f.Mode <> BoFormMode.fm_OK_MODE AndAlso f.Mode <> BoFormMode.fm_VIEW_MODE) Then
                        ok = Raise(f, BoEventTypes.et_ITEM_PRESSED, "1", True)
                        If ok Then ok = SystemForms.OkButton(f)
                        Dim e = NewEvent(f, BoEventTypes.et_ITEM_PRESSED, "1", False)
                        e.ActionSuccess = ok
                        f.App.Raise(e)
                        If ok AndAlso draft Then f.CloseForm(False)
                        Return
                    End If
                    Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Nothing)
                    If TypeOf s Is LinkedButton Then SystemForms.FollowLink(it)
                    If (it.UniqueID = "2" OrElse it.UniqueID = "1" AndAlso f.Mode = BoFormMode.fm_OK_MODE) AndAlso TypeOf s Is Button Then f.CloseForm(True)
                Case Else
                    Pair(it, BoEventTypes.et_ITEM_PRESSED, col, row, Nothing)
            End Select
        End Sub
        Private Sub ClickAction(it As Item, col As String, row As Integer)
            If TypeOf it.Specific Is EditText OrElse TypeOf it.Specific Is ComboBox Then it.Form.ActiveItem = it.UniqueID
            Dim g = TryCast(it.Specific, Grid)
            If g IsNot Nothing AndAlso row >= 0 AndAlso col = "RowsHeader" AndAlso g.SelectionMode <> BoMatrixSelect.ms_None Then
                g.Rows.SelectedRows.Clear() : g.Rows.SelectedRows.Add(row)
            End If
        End Sub

        ''' <summary>A key pressed in an item: et_KEY_DOWN before/after with CharPressed.</summary>
        Friend Sub Key(it As Item, col As String, row As Integer, code As Integer)
            For Each b In {True, False}
                Dim e = NewEvent(it.Form, BoEventTypes.et_KEY_DOWN, it.UniqueID, b, col, row)
                e.CharPressed = code
                If Not it.Form.App.Raise(e) Then Return
            Next
        End Sub

        Friend Sub DoubleClick(it As Item, col As String, row As Integer)
            Pair(it, BoEventTypes.et_DOUBLE_CLICK, col, row, Nothing)
        End Sub

        Friend Sub Link(it As Item, col As String, row As Integer)
            If col = "" Then Press(it, col, row) : Return
            Pair(it, BoEventTypes.et_MATRIX_LINK_PRESSED, col, row, Sub() SystemForms.FollowCellLink(it, col, row))
        End Sub

        Friend Sub RightClick(f As Form, it As Item, col As String, row As Integer)
            Dim e As New ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = If(it Is Nothing, "", it.UniqueID), .ColUID = col, .Row = row, .BeforeAction = True}
            If Not f.App.RaiseRightClick(e) Then Return
            For Each m As MenuItem In f.Menu
                StandIn.Client.Show("[context] " & m.UID & " """ & m.String & """" & If(m.Enabled, "", " (disabled)"))
                For Each x As MenuItem In m.Subs
                    StandIn.Client.Show("[context]   " & x.UID & " """ & x.String & """" & If(x.Enabled, "", " (disabled)"))
                Next
            Next
            e = New ContextMenuInfo With {.FormUID = f.UniqueID, .ItemUID = e.ItemUID, .ColUID = col, .Row = row, .BeforeAction = False}
            f.App.RaiseRightClick(e)
        End Sub

        ''' <summary>The user types a value: focus in, et_VALIDATE before/after (ItemChanged), focus out.</summary>
        Friend Sub TypeIn(it As Item, col As String, row As Integer, value As String)
            Dim f = it.Form
            Dim s = it.Specific
            Dim getV As Func(Of String), setV As Action(Of String)
            If TypeOf s Is Grid Then
                Dim g = CType(s, Grid), r = g.GetDataTableRowIndex(row)
                If r < 0 Then Throw New Exception("Grid - Row " & row & " is not a data row")
                If Not g.Columns.Item(col).Editable Then Throw New Exception("Grid - Column is not editable [" & col & "]")
                Dim ft = g.DataTable.FieldTypes(g.DataTable.ColIndex(col))
                getV = Function() Canon(g.DataTable.GetValue(col, r))
                setV = Sub(v) g.DataTable.SetValue(col, r, If(ft = BoFieldsType.ft_Date, CObj(Parse(v, "D"c)), v))
            ElseIf TypeOf s Is Matrix Then
                Dim c = CType(s, Matrix).Columns.Item(col)
                If Not c.Editable Then Throw New Exception("Matrix - Column is not editable [" & col & "]")
                Dim e As EditText = c.Cells.Item(row).Specific
                getV = Function() e.Value
                setV = Sub(v) e.String = v
            Else
                If Not it.Enabled OrElse Not it.Visible Then Throw New Exception("Item - Can't set value on a disabled or hidden item [" & it.UniqueID & "]")
                Dim e As EditText = s
                getV = Function() e.Value
                setV = Sub(v) e.String = v
            End If
            f.ActiveItem = it.UniqueID
            Raise(f, BoEventTypes.et_GOT_FOCUS, it.UniqueID, False, col, row)
            Dim old = getV()
            setV(value)
            Dim changed = getV() <> old
            If changed Then Touch(it)
            If Raise(f, BoEventTypes.et_VALIDATE, it.UniqueID, True, col, row, changed) Then
                Raise(f, BoEventTypes.et_VALIDATE, it.UniqueID, False, col, row, changed)
                Raise(f, BoEventTypes.et_LOST_FOCUS, it.UniqueID, False, col, row, changed)
            End If
        End Sub

        ''' <summary>The user picks a combo value (by value, else by description): et_COMBO_SELECT before/after.</summary>
        Friend Sub Choose(it As Item, col As String, row As Integer, value As String)
            Dim s = it.Specific
            Dim vv As ValidValues, setV As Action(Of String)
            If TypeOf s Is Grid Then
                Dim g = CType(s, Grid), c = g.Columns.Item(col), r = g.GetDataTableRowIndex(row)
                vv = c.ValidValues
                setV = Sub(v) g.DataTable.SetValue(col, r, v)
            ElseIf TypeOf s Is Matrix Then
                Dim cb As ComboBox = CType(s, Matrix).Columns.Item(col).Cells.Item(row).Specific
                vv = cb.ValidValues
                setV = Sub(v) cb.Select(v)
            Else
                If Not it.Enabled Then Throw New Exception("Item - Can't select on a disabled item [" & it.UniqueID & "]")
                Dim cb As ComboBox = s
                vv = cb.ValidValues
                setV = Sub(v) cb.Select(v)
            End If
            Dim hit = If(vv.L.FirstOrDefault(Function(x) x.Value = value), vv.L.FirstOrDefault(Function(x) x.Description = value))
            If hit Is Nothing Then Throw New Exception("ComboBox - Value not found [" & value & "]")
            it.Form.ActiveItem = it.UniqueID
            Pair(it, BoEventTypes.et_COMBO_SELECT, col, row, Sub()
                                                                  setV(hit.Value)
                                                                  Touch(it)
                                                              End Sub, True)
        End Sub

        ''' <summary>The user opens the item's choose-from-list and picks the rows whose key is given.</summary>
        Friend Sub ChooseFromList(it As Item, col As String, row As Integer, keys As IList(Of String))
            Dim f = it.Form
            Dim s = it.Specific
            Dim uid As String
            If TypeOf s Is Grid Then
                uid = CType(s, Grid).Columns.Item(col).ChooseFromListUID
            ElseIf TypeOf s Is Matrix Then
                uid = CType(s, Matrix).Columns.Item(col).ChooseFromListUID
            Else
                uid = CType(s, EditText).ChooseFromListUID
            End If
            If uid = "" Then Throw New Exception("Item has no ChooseFromList [" & it.UniqueID & "]")
            Dim cfl = f.ChooseFromLists.Item(uid)
            Dim e = NewEvent(f, BoEventTypes.et_CHOOSE_FROM_LIST, it.UniqueID, True, col, row)
            e.ChooseFromListUID = uid
            If Not f.App.Raise(e) Then Return
            ' Instead of opening the list window for the user to pick from, the stub matches each
            ' given key against the list's rows without regard to case and throws when a key has
            ' no row. The real client shows the choose-from-list form and lets the user pick.
            Dim rows = cfl.Rows()
            Dim key = SystemForms.ObjectKey(cfl.ObjectType, rows)
            Dim chosen = rows.Clone()
            For Each k In keys
                Dim hit = rows.Rows.Cast(Of System.Data.DataRow).FirstOrDefault(Function(r) String.Equals(Canon(r(key)), k, StringComparison.OrdinalIgnoreCase))
                If hit Is Nothing Then Throw New Exception("ChooseFromList " & uid & " : no row " & key & " = " & k & " (with its conditions)")
                chosen.ImportRow(hit)
            Next
            StandIn.Client.Show("[cfl] " & uid & " : " & chosen.Rows.Count & " row(s) chosen from " & cfl.TableName)
            e = NewEvent(f, BoEventTypes.et_CHOOSE_FROM_LIST, it.UniqueID, False, col, row)
            e.ChooseFromListUID = uid
            e.SelectedObjects = If(chosen.Rows.Count = 0, Nothing, DataTable.FromTable(chosen))
            f.App.Raise(e)
        End Sub
    End Module
End Namespace
