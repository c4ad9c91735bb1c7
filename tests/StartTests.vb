''' <summary>The start: connected, event filters set, licence refused, no main menu.</summary>
<Collection("AddOn")>
Public Class StartTests
    Private ReadOnly F As AddOnFixture

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub StartConnectsRefusesTheLicenceAndBuildsNoMenu()
        Assert.Contains("licence", F.StartOutput, StringComparison.OrdinalIgnoreCase)
        Assert.NotNull(modSDOne.SBOcomp)
        Assert.True(modSDOne.SBOcomp.Connected)
        Assert.NotNull(modSDOne.SBOapp.GetFilter())
        Assert.False(F.MainMenuAtStart)
    End Sub

    <Fact>
    Public Sub TheWatchdogTicksWhileTheAddOnWaits()
        ' The watchdog is the default frmStart of Main's thread (My.Forms is per thread): its Tick is
        ' counted from there, hooked when Main's loop next waits (Application.Idle).
        Dim ticks As Integer, hook As EventHandler = Nothing
        hook = Sub()
                   RemoveHandler Application.Idle, hook
                   AddHandler My.Forms.frmStart.TimerWatchDog.Tick, Sub() ticks += 1
               End Sub
        AddHandler Application.Idle, hook
        Dim limit As Date = Now.AddSeconds(12)
        While ticks = 0 AndAlso Now < limit
            Threading.Thread.Sleep(200)
        End While
        Assert.True(ticks > 0, "no tick of the watchdog in 12 s")
    End Sub

    <Fact>
    Public Sub AUserWithoutTheParameterFoldersStillGetsTheMainMenu()
        ' A manager that is no superuser, with the add-on's right only: menus 3590 and 8457 exist, their folders are not added.
        StandIn.Db.Execute("UPDATE OUSR SET SUPERUSER = 'N' WHERE USER_CODE = 'manager'")
        StandIn.Db.Execute("INSERT INTO USR3 VALUES (1, 'IXVINOR_SD-One', 'F')")
        Try
            modSDOne.InitMenu()
            Assert.True(modSDOne.SBOapp.Menus.Exists("IXVINOR_SD-One_Main"))
            Assert.False(modSDOne.SBOapp.Menus.Exists("UDT3590"))
        Finally
            StandIn.Db.Execute("DELETE FROM USR3 WHERE UserLink = 1")
            StandIn.Db.Execute("UPDATE OUSR SET SUPERUSER = 'Y' WHERE USER_CODE = 'manager'")
            modSDOne.InitMenu()
        End Try
    End Sub

    <Fact>
    Public Sub SavingTheColumnPreferencesTwiceKeepsOneEntryPerColumn()
        F.Run("menu IXVINOR_ListesTaches")
        Dim uid = modSDOne.SBOapp.Forms.ActiveForm.UniqueID, n = CType(modSDOne.SBOforms.Item(uid).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Columns.Count
        modSDOne.SaveColPreference(uid, "ZeGrid")
        modSDOne.SaveColPreference(uid, "ZeGrid")
        F.Run("close " & uid)
        Assert.Equal(CLng(n), CLng(F.Scalar("SELECT COUNT(*) FROM CPRF WHERE FormID = 'IXVINOR_Taches' AND ItemID = 'ZeGrid'")))
    End Sub

    <Fact>
    Public Sub TheLastBlockOfTheEventsFileAlsoGetsItsDefaultForms()
        Dim path = IO.Path.Combine(Application.StartupPath, "FORMEVENTS.txt"), text = IO.File.ReadAllText(path)
        Try
            IO.File.WriteAllText(path, "Events et_FORM_CLOSE 20" & vbCrLf & "FicheDossier>IXVINOR_Dossier" & vbCrLf)
            modSDOne.LoadFilters()
            ' The forms of Forms.csv are listened to as well.
            Assert.True(modSDOne.SBOapp.GetFilter().Item(0).Count > 1)
        Finally
            IO.File.WriteAllText(path, text)
            modSDOne.LoadFilters()
        End Try
    End Sub
End Class
