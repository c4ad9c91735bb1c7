<Collection("AddOn")>
Public Class ParamsTests
    Private ReadOnly F As AddOnFixture

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub Scratch()
        Dim o = F.Run("menu IXVINOR_ParamGen", "show IXVINOR_ParamGen", "press IXVINOR_ParamGen Fold2", "show IXVINOR_ParamGen")
        IO.File.WriteAllText("/tmp/params_out.txt", o)
    End Sub
End Class
