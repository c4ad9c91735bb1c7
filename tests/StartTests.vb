''' <summary>J1, the start: connected, event filters set, licence refused, no main menu.</summary>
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
End Class
