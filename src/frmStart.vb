''' <summary>
''' Hidden form that holds the add-on's message loop (Main runs it last). Its watchdog ends the
''' add-on when the client no longer answers.
''' </summary>
Public Class frmStart
    Inherits System.Windows.Forms.Form

    Friend WithEvents TimerWatchDog As New System.Windows.Forms.Timer With {.Interval = 5000}

    ' Never shown: it only carries the message loop and the watchdog.
    Protected Overrides Sub SetVisibleCore(value As Boolean)
        ' Under Mono the loop's timers tick only once its main form is loaded, which OnCreateControl
        ' does when a form is first shown: Application.Run's call loads it here without showing it.
        If value Then OnCreateControl()
        MyBase.SetVisibleCore(False)
    End Sub

    Private Sub TimerWatchDog_Tick(sender As Object, e As EventArgs) Handles TimerWatchDog.Tick
        Try
            ' Any call to the client fails once it is gone.
            Dim nb As Integer = SBOapp.Forms.Count
        Catch ex As Exception
            TimerWatchDog.Enabled = False
            DoUrgentQuit(ex.Message)
        End Try
    End Sub
End Class
