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
End Class
