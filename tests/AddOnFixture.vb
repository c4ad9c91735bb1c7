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
        ' The test company is the settings' database (SDONE_DB) with "_test" appended.
        StandIn.Db.CreateDatabase(New Npgsql.NpgsqlConnectionStringBuilder(StandIn.Settings.ConnectionString).Database & "_test")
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

    ''' <summary>Answers the add-on's open-file dialog with the console word, then waits for its message bubble to go.</summary>
    Public Function ChooseFile(path As String) As String
        Dim o = Run("file " & path)
        While Application.OpenForms.Cast(Of Form).ToList.Any(Function(x) TypeOf x Is frmMessageBulle)
            Thread.Sleep(200)
        End While
        Return o
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

<CollectionDefinition("AddOn")>
Public Class AddOnCollection
    Implements ICollectionFixture(Of AddOnFixture)
End Class
