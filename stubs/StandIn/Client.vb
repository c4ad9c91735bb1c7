' Stand-in ERP client: the one running SAP Business One client the add-on connects to, and its user, the
' console. One action per line (README "The console"); each raises what the real client raises and prints
' what it shows (status bar, message boxes, forms, `show`). End of input is the client shutting down.
Imports System.IO
Imports System.Threading
Imports SAPbouiCOM
Namespace StandIn
    Public Class Client
        ''' <summary>When True, the client reads standard input once the add-on's message loop is idle.</summary>
        Public Shared ReadConsole As Boolean = True
        ''' <summary>Where everything the client shows is printed.</summary>
        Public Shared Output As TextWriter = Console.Out
        Friend Shared App As SAPbouiCOM.Application
        ' Marshals the console's actions to the add-on's UI thread (its handle is made on that thread).
        Private Shared ctx As System.Windows.Forms.Control
        Private Shared uiThread As Integer = -1, connectThread As Integer = -1
        Private Shared capture As StringWriter
        Private Shared ReadOnly lk As New Object

        ''' <summary>The running client (any connection string is accepted).</summary>
        Public Shared Function Connect(connectionString As String) As SAPbouiCOM.Application
            SyncLock lk
                If App Is Nothing Then
                    App = New SAPbouiCOM.Application
                    connectThread = Thread.CurrentThread.ManagedThreadId
                    Try
                        AddHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
                    Catch ex As TypeInitializationException
                        Show("[error] no message loop: " & ex.InnerException?.Message)
                    End Try
                End If
                Return App
            End SyncLock
        End Function

        Private Shared Sub OnIdle(sender As Object, e As EventArgs)
            ' The user acts once the add-on has started: in the message loop of the thread that connected
            ' (not in DoEvents, nor in the loop of a wait window's thread).
            If Thread.CurrentThread.ManagedThreadId <> connectThread OrElse Not System.Windows.Forms.Application.MessageLoop Then Return
            RemoveHandler System.Windows.Forms.Application.Idle, AddressOf OnIdle
            ctx = New System.Windows.Forms.Control
            ctx.CreateControl()
            Dim h = ctx.Handle
            uiThread = Thread.CurrentThread.ManagedThreadId
            If Not ReadConsole Then Return
            Dim t As New Thread(Sub()
                                    Dim line = Console.In.ReadLine()
                                    While line IsNot Nothing
                                        Dim l = line
                                        WaitWorkers()
                                        WaitStill()
                                        If Tokens(l).FirstOrDefault = "file" Then
                                            Run(l, True)
                                        Else
                                            ' An action that opens one of the add-on's own dialogs waits for it: the next line may answer it.
                                            Dim r = ctx.BeginInvoke(New Action(Sub() Run(l, True)))
                                            While Not r.IsCompleted AndAlso FileDialogForm() Is Nothing
                                                Thread.Sleep(50)
                                            End While
                                        End If
                                        line = Console.In.ReadLine()
                                    End While
                                    WaitWorkers()
                                    WaitStill()
                                    ctx.Invoke(New Action(Sub() App.RaiseApp(BoAppEventTypes.aet_ShutDown)))
                                End Sub) With {.IsBackground = True, .Name = "StandIn.Client console"}
            t.Start()
        End Sub

        ' The user acts once the screen is still: nothing shown for a moment (work the add-on runs on
        ' its own threads, such as the case card's loading, is then done), 30 s at most.
        Private Shared lastShown As Date = Date.Now
        Private Shared Sub WaitStill()
            Dim limit = Date.Now.AddSeconds(30)
            While (Date.Now - lastShown).TotalMilliseconds < 500 AndAlso Date.Now < limit
                Thread.Sleep(50)
            End While
        End Sub

        ' The add-on's own threads (the case card's loader, a print) seen calling the client or the server once the user
        ' acts: the next action waits until they are done (30 s at most), unless one waits for the user in a file dialog.
        Private Shared ReadOnly Workers As New List(Of Thread)
        Private Shared acting As Boolean
        Friend Shared Sub Working()
            Dim t = Thread.CurrentThread
            If Not acting OrElse t.IsThreadPoolThread OrElse t.ManagedThreadId = uiThread OrElse t.ManagedThreadId = connectThread OrElse t.Name = "StandIn.Client console" Then Return
            SyncLock Workers
                If Not Workers.Contains(t) Then Workers.Add(t)
            End SyncLock
        End Sub
        Private Shared Sub WaitWorkers()
            acting = True
            Dim limit = Date.Now.AddSeconds(30)
            Do
                SyncLock Workers
                    Workers.RemoveAll(Function(w) Not w.IsAlive)
                    If Workers.All(Function(w) w Is Thread.CurrentThread) Then Return
                End SyncLock
                If FileDialogForm() IsNot Nothing OrElse Date.Now > limit Then Return
                Thread.Sleep(50)
            Loop
        End Sub

        Private Shared Function FileDialogForm() As System.Windows.Forms.Form
            Return System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList.FirstOrDefault(
                Function(x) x.Visible AndAlso x.GetType.FullName = "System.Windows.Forms.CommonDialog+DialogForm")
        End Function

        ''' <summary>The user chooses path in the add-on's own open-file dialog (WinForms), once it is open (30 s at most).</summary>
        Public Shared Sub ChooseFile(path As String)
            Dim dlg = FileDialogForm()
            Dim limit = Date.Now.AddSeconds(30)
            While dlg Is Nothing AndAlso Date.Now < limit
                Thread.Sleep(100) : dlg = FileDialogForm()
            End While
            If dlg Is Nothing Then Show("[error] no file dialog") : Return
            ' Mono's dialog makes the thumbnails of its folder's images on a thread that calls the UI thread under a lock, and
            ' Open stops that thread under the same lock: Open is pressed only while that lock is free, and holding it.
            Dim pressed = False, hidden = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Do
                dlg.Invoke(Sub()
                               Dim all As New List(Of System.Windows.Forms.Control), todo As New Queue(Of System.Windows.Forms.Control)({dlg})
                               While todo.Count > 0
                                   Dim c = todo.Dequeue : all.Add(c)
                                   For Each k As System.Windows.Forms.Control In c.Controls : todo.Enqueue(k) : Next
                               End While
                               Dim view = all.First(Function(c) c.GetType.Name = "MWFFileView")
                               Dim maker = view.GetType.GetField("thumbCreator", hidden).GetValue(view)
                               Dim makerLock = If(maker Is Nothing, New Object, maker.GetType.GetField("lockobject", hidden).GetValue(maker))
                               If Not Monitor.TryEnter(makerLock) Then Return
                               Try
                                   all.OfType(Of System.Windows.Forms.ComboBox).First(Function(c) c.GetType Is GetType(System.Windows.Forms.ComboBox) AndAlso c.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown).Text = path
                                   all.OfType(Of System.Windows.Forms.Button).First(Function(c) c.Text = "Open").PerformClick()
                                   pressed = True
                               Finally
                                   Monitor.Exit(makerLock)
                               End Try
                           End Sub)
                If pressed Then Exit Do
                Thread.Sleep(50)
                ' On the UI thread (Execute), the client serves that thread's call itself.
                If Not dlg.InvokeRequired Then System.Windows.Forms.Application.DoEvents()
            Loop
            Show("[file] " & path)
        End Sub

        Friend Shared Sub Show(text As String)
            Dim l = If(text, "").Replace(vbCrLf, " | ").Replace(vbLf, " | ").Replace(vbCr, " | ")
            lastShown = Date.Now
            Working()
            SyncLock lk
                Output.WriteLine(l)
                Output.Flush()
                capture?.WriteLine(l)
            End SyncLock
        End Sub

        ''' <summary>Runs one console action in-process (on the add-on's UI thread once it runs) and returns what the client printed for it.</summary>
        Public Shared Function Execute(line As String) As String
            If App Is Nothing Then Connect("")
            If Not Tokens(line).FirstOrDefault = "file" Then WaitWorkers()
            Dim res As String = Nothing
            Dim work = Sub()
                           Dim prev = capture
                           capture = New StringWriter
                           Try
                               Run(line, False)
                           Finally
                               res = capture.ToString
                               capture = prev
                               prev?.Write(res)
                           End Try
                       End Sub
            If ctx IsNot Nothing AndAlso Thread.CurrentThread.ManagedThreadId <> uiThread Then ctx.Invoke(work) Else work()
            Return res
        End Function

        Private Shared Sub Run(line As String, echo As Boolean)
            If line Is Nothing OrElse line.Trim = "" OrElse line.TrimStart.StartsWith("#") Then Return
            If echo Then Show("> " & line)
            Try
                Act(Tokens(line))
            Catch ex As Exception
                Show("[error] " & ex.Message)
            End Try
        End Sub

        Private Shared Function Tokens(line As String) As List(Of String)
            Dim res As New List(Of String), sb As New Text.StringBuilder, inQ = False, has = False
            Dim i = 0
            While i < line.Length
                Dim c = line(i)
                If inQ Then
                    If c = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        sb.Append(""""c) : i += 1
                    ElseIf c = """"c Then
                        inQ = False
                    Else
                        sb.Append(c)
                    End If
                ElseIf c = """"c Then
                    inQ = True : has = True
                ElseIf Char.IsWhiteSpace(c) Then
                    If has OrElse sb.Length > 0 Then res.Add(sb.ToString) : sb.Clear() : has = False
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            If has OrElse sb.Length > 0 Then res.Add(sb.ToString)
            Return res
        End Function

        ''' <summary>A form given as its UID, its type (the last opened of that type) or "active".</summary>
        Private Shared Function FindForm(s As String) As Form
            Dim fs = App.Forms.L
            If s.ToLower = "active" Then Return If(App.Forms.ActiveForm, Throw1(Of Form)("no active form"))
            Dim f = If(fs.FirstOrDefault(Function(x) x.UniqueID = s), fs.Where(Function(x) x.TypeEx = s).OrderBy(Function(x) x.Z).LastOrDefault())
            Return If(f, Throw1(Of Form)("no form " & s))
        End Function
        Private Shared Function Throw1(Of T)(msg As String) As T
            Throw New Exception(msg)
        End Function

        Private Shared Function IsTable(it As Item) As Boolean
            Return TypeOf it.Specific Is Grid OrElse TypeOf it.Specific Is Matrix
        End Function
        Private Shared Function ColUid(it As Item, c As String) As String
            Dim g = TryCast(it.Specific, Grid)
            Dim n As Integer
            If g IsNot Nothing AndAlso Integer.TryParse(c, n) AndAlso g.DataTable.T.Columns.IndexOf(c) < 0 Then Return g.Columns.Item(n).UniqueID
            If g IsNot Nothing AndAlso g.DataTable.T.Columns.IndexOf(c) >= 0 Then Return g.DataTable.T.Columns(c).ColumnName
            Return c
        End Function

        Private Shared Sub Act(t As List(Of String))
            Dim verb = t(0).ToLower
            Dim a = t.Skip(1).ToList()
            Select Case verb
                Case "answer" : App.Answers.Enqueue(CInt(a(0))) : Return
                Case "file" : ChooseFile(a(0)) : Return
                Case "forms"
                    For Each f In App.Forms.L.OrderBy(Function(x) x.Z)
                        Show("[forms] " & f.UniqueID & " (" & f.TypeEx & ") """ & f.Title & """" & If(f Is App.Forms.ActiveForm, " *", ""))
                    Next
                    Return
                Case "menu"
                    Dim m = If(App.FindMenu(a(0)), Throw1(Of MenuItem)("no menu " & a(0)))
                    Dim f = App.Forms.ActiveForm
                    Dim st As Boolean
                    If Not m.Enabled OrElse (f IsNot Nothing AndAlso f.MenuStates.TryGetValue(a(0), st) AndAlso Not st) Then Throw New Exception("menu " & a(0) & " is disabled")
                    m.Activate()
                    Return
                Case "open" : SystemForms.Open(App, a(0), If(a.Count > 1, a(1), "")) : Return
            End Select
            Dim fm = FindForm(a(0))
            Select Case verb
                Case "show" : ShowForm(fm) : Return
                Case "close" : fm.CloseForm(True) : Return
                Case "rightclick"
                    If a.Count = 1 Then Ui.RightClick(fm, Nothing, "", -1) : Return
            End Select
            Dim it = fm.Items.Item(a(1))
            Dim col = "", row = -1, k = 2
            If IsTable(it) AndAlso a.Count > 3 Then col = ColUid(it, a(2)) : row = CInt(a(3)) : k = 4
            Dim rest = String.Join(" ", a.Skip(k))
            Select Case verb
                Case "set"
                    Dim s = CellSpecific(it, col, row)
                    If TypeOf s Is ComboBox OrElse TypeOf it.Specific Is Grid AndAlso TypeOf CType(it.Specific, Grid).Columns.Item(col) Is ComboBoxColumn Then
                        Ui.Choose(it, col, row, rest)
                    ElseIf TypeOf s Is CheckBox Then
                        If CType(s, CheckBox).Checked <> (rest = CType(s, CheckBox).ValOn OrElse rest.ToLower = "true") Then Ui.Press(it, col, row)
                    Else
                        Ui.TypeIn(it, col, row, rest)
                    End If
                Case "select" : Ui.Choose(it, col, row, rest)
                Case "check", "press", "click" : Ui.Press(it, col, row)
                Case "dblclick" : Ui.DoubleClick(it, col, row)
                Case "key" : Ui.Key(it, col, row, CInt(rest))
                Case "link" : Ui.Link(it, col, row)
                Case "rightclick" : Ui.RightClick(fm, it, col, row)
                Case "cfl" : Ui.ChooseFromList(it, col, row, a.Skip(k).ToList())
                Case Else : Throw New Exception("unknown action " & verb)
            End Select
        End Sub

        Private Shared Function CellSpecific(it As Item, col As String, row As Integer) As Object
            If TypeOf it.Specific Is Matrix Then Return CType(it.Specific, Matrix).Columns.Item(col).Cells.Item(row).Specific
            Return it.Specific
        End Function

        Private Shared Function Text(s As Object) As String
            Select Case True
                Case TypeOf s Is EditText : Return CType(s, EditText).String
                Case TypeOf s Is ComboBox
                    Dim c = CType(s, ComboBox)
                    Return c.Value & If(c.Selected IsNot Nothing AndAlso c.Selected.Description <> "" AndAlso c.Selected.Description <> c.Value, " (" & c.Selected.Description & ")", "")
                Case TypeOf s Is CheckBox : Return If(CType(s, CheckBox).Checked, "[x] ", "[ ] ") & CType(s, CheckBox).Caption
                Case TypeOf s Is OptionBtn : Return If(CType(s, OptionBtn).Selected, "(o) ", "( ) ") & CType(s, OptionBtn).Caption
                Case TypeOf s Is StaticText : Return CType(s, StaticText).Caption
            End Select
            Return ""
        End Function
        Private Shared Function Cell(v As Object) As String
            If TypeOf v Is Date Then Return If(CDate(v) = New Date(1899, 12, 30), "", CDate(v).ToString("dd/MM/yyyy"))
            Return Ui.Canon(v)
        End Function

        ''' <summary>Prints the form: every item shown on its pane with its value; grids and matrices with their rows.</summary>
        Private Shared Sub ShowForm(f As Form)
            Show("[show] " & f.UniqueID & " (" & f.TypeEx & ") """ & f.Title & """ mode=" & f.Mode.ToString & " pane=" & f.PaneLevel)
            For Each it In f.Items.L.Where(Function(x) x.OnPane AndAlso x.Type <> BoFormItemTypes.it_RECTANGLE)
                Dim s = it.Specific
                Dim head = "  " & it.UniqueID & " [" & s.GetType.Name & "]" & If(it.Enabled, "", " (disabled)")
                If TypeOf s Is Grid Then
                    Dim g = CType(s, Grid)
                    Dim cols = g.Columns.List().Where(Function(c) c.Visible).ToList()
                    Show(head & " rows=" & g.Rows.Count & " : " & String.Join(" | ", cols.Select(Function(c) c.TitleObject.Caption)))
                    Dim lay = g.Layout(), hidden = -1
                    For r = 0 To lay.Count - 1
                        Dim l = lay(r)
                        If hidden >= 0 AndAlso l(0) > hidden Then Continue For
                        hidden = If(l(1) < 0 AndAlso g.Collapsed.Contains(r), l(0), -1)
                        Dim sel = If(g.Rows.SelectedRows.IsSelected(r), "*", "")
                        If l(1) < 0 Then
                            Show("    " & r & sel & ": " & New String(">"c, l(0) + 1) & " " & Cell(g.DataTable.GetValue(l(0), lay.Skip(r).First(Function(x) x(1) >= 0)(1))))
                        Else
                            Show("    " & r & sel & ": " & String.Join(" | ", cols.Select(Function(c) Cell(g.DataTable.GetValue(c.UniqueID, l(1))))))
                        End If
                    Next
                ElseIf TypeOf s Is Matrix Then
                    Dim m = CType(s, Matrix)
                    Dim cols = m.Columns.L.Where(Function(c) c.Visible).ToList()
                    Show(head & " rows=" & m.RowCount & " : " & String.Join(" | ", cols.Select(Function(c) c.UniqueID)))
                    For r = 1 To m.RowCount
                        Show("    " & r & ": " & String.Join(" | ", cols.Select(Function(c) Text(c.Cells.Item(r).Specific))))
                    Next
                Else
                    Show(head & " = " & Text(s))
                End If
            Next
        End Sub
    End Class
End Namespace
