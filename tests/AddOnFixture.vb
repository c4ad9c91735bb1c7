Imports System.Threading

''' <summary>
''' A fresh stand-in company database, the add-on's own Main running on its own thread up to its
''' message loop, and the stand-in client driven in-process with the console words.
''' </summary>
Public Class AddOnFixture
    Implements IDisposable

    Public ReadOnly StartOutput As String
    Public ReadOnly MainMenuAtStart As Boolean

    Public Sub New()
        Dim dbName As String = "sdone_test"
        StandIn.Db.CreateDatabase(dbName)
        StandIn.Settings.ConnectionString = New Npgsql.NpgsqlConnectionStringBuilder(StandIn.Settings.ConnectionString) With {.Database = dbName}.ToString()
        StandIn.Client.ReadConsole = False
        Dim log As New IO.StringWriter
        StandIn.Client.Output = IO.TextWriter.Synchronized(log)
        Dim main As New Thread(AddressOf modSDOne.Main) With {.IsBackground = True}
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        Dim limit As Date = Now.AddMinutes(3)
        While Not log.ToString().Contains("SD-One initialisé") AndAlso Now < limit
            Thread.Sleep(200)
        End While
        StartOutput = log.ToString()
        Assert.Contains("SD-One initialisé", StartOutput)
        MainMenuAtStart = modSDOne.SBOapp.Menus.Exists("IXVINOR_SD-One_Main")
        ' Tests begin behind the licence check: they build the menu themselves.
        modSDOne.InitMenu()
    End Sub

    ''' <summary>Runs console actions, one per line, and returns what the client printed.</summary>
    Public Function Run(ParamArray actions() As String) As String
        Return String.Join("", actions.Select(Function(a) StandIn.Client.Execute(a)))
    End Function

    Public Function Scalar(sql As String, ParamArray args() As Object) As Object
        Return StandIn.Db.Scalar(sql, args)
    End Function

    ''' <summary>Answers the add-on's own file dialog (a WinForms window with that title) with path, as its user does.</summary>
    Public Shared Sub ChooseFile(title As String, path As String)
        Dim dlg As Form = Nothing
        For i = 0 To 150
            dlg = Application.OpenForms.Cast(Of Form).ToList.FirstOrDefault(Function(x) x.Text = title AndAlso x.Visible)
            If dlg IsNot Nothing Then Exit For
            Threading.Thread.Sleep(200)
        Next
        dlg.Invoke(Sub()
                       Dim all As New List(Of Control), todo As New Queue(Of Control)({dlg})
                       While todo.Count > 0
                           Dim c = todo.Dequeue : all.Add(c)
                           For Each k As Control In c.Controls : todo.Enqueue(k) : Next
                       End While
                       all.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                       all.OfType(Of Button).First(Function(c) c.Text = "Open").PerformClick()
                   End Sub)
        While Application.OpenForms.Cast(Of Form).ToList.Any(Function(x) TypeOf x Is frmMessageBulle)
            Threading.Thread.Sleep(200)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

<CollectionDefinition("AddOn")>
Public Class AddOnCollection
    Implements ICollectionFixture(Of AddOnFixture)
End Class
