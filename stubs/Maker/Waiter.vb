' Stand-in for the maker's wait window library IXVINOR_Waiter: the wait message is shown the way the
' stand-in client shows everything, on its output ("[attente] ..."). No window is drawn: under Mono a
' second WinForms thread drawing beside the add-on's own windows crashes the X11 driver now and then.
' The caller is never blocked.
Namespace IXVINOR_Waiter
    Public Class clsWaiter
        Public Sub ShowForAddOn(pMessage As String)
            Show(pMessage, "CC")
        End Sub

        Public Sub CloseForAddOn()
            Close()
        End Sub

        ''' <summary>Shows the message; pPosition (vertical then horizontal, e.g. "CC") only placed the maker's window.</summary>
        Public Sub Show(pMessage As String, Optional pPosition As String = "CC")
            SetMessage(pMessage)
        End Sub

        Public Sub SetMessage(pMessage As String)
            StandIn.Client.Show("[attente] " & If(pMessage, ""))
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
