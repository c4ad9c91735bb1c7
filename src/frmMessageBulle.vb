''' <summary>
''' A small message bubble shown while the user answers a dialog: GoUp fades it in to OpaciteNominale
''' (0-255) while it glides to the place set by BackGround_Move; GoAway fades it out the same way.
''' </summary>
Public Class frmMessageBulle
    Inherits System.Windows.Forms.Form

    Public OpaciteNominale As Integer = 255
    Private ReadOnly lblInfos As New System.Windows.Forms.Label
    Private WithEvents tAnim As New System.Windows.Forms.Timer With {.Interval = 15}
    Private CibleX, CibleY, Pas As Integer
    ''' <summary>The opacity the animation goes to (0-255).</summary>
    Private OpaciteCible As Integer

    Public Sub frmMessageBulle_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Controls.Contains(lblInfos) Then Exit Sub
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Size = New Size(320, 60)
        BackColor = Color.LightYellow
        lblInfos.Dock = System.Windows.Forms.DockStyle.Fill
        lblInfos.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(lblInfos)
    End Sub

    Public Sub SetOpacite(ByVal pOpacite As Integer)
        Opacity = Math.Max(0, Math.Min(255, pOpacite)) / 255
    End Sub

    Public Sub SetInfos(ByVal pTexte As String)
        lblInfos.Text = pTexte
    End Sub

    ''' <summary>Where the bubble glides to, pPas pixels per step.</summary>
    Public Sub BackGround_Move(ByVal pX As Integer, ByVal pY As Integer, ByVal pPas As Integer)
        CibleX = pX : CibleY = pY : Pas = Math.Max(1, pPas)
    End Sub

    Public Sub GoUp()
        OpaciteCible = OpaciteNominale
        tAnim.Start()
    End Sub

    Public Sub GoAway()
        OpaciteCible = 0
        tAnim.Start()
    End Sub

    Private Sub tAnim_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tAnim.Tick
        Left += Math.Sign(CibleX - Left) * Math.Min(Pas, Math.Abs(CibleX - Left))
        Top += Math.Sign(CibleY - Top) * Math.Min(Pas, Math.Abs(CibleY - Top))
        Dim iOpacite As Integer = CInt(Opacity * 255)
        SetOpacite(iOpacite + Math.Sign(OpaciteCible - iOpacite) * Math.Min(8, Math.Abs(OpaciteCible - iOpacite)))
        If Left = CibleX AndAlso Top = CibleY AndAlso CInt(Opacity * 255) = OpaciteCible Then tAnim.Stop()
    End Sub

End Class
