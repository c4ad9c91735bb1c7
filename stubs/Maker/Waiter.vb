' Stand-in for the maker's wait window library IXVINOR_Waiter: a small WinForms window on its own STA
' thread showing what the add-on is doing. Every message is also printed to the stand-in client's
' output ("[attente] ..."). The caller is never blocked; without a display only the output remains.
Imports System.Threading
Imports System.Windows.Forms

Namespace IXVINOR_Waiter
    Public Class clsWaiter
        Private Frm As Form
        Private Lbl As Label
        Private Message As String = ""
        Private Closed As Boolean

        Public Sub ShowForAddOn(pMessage As String)
            Show(pMessage, "CC")
        End Sub

        Public Sub CloseForAddOn()
            Close()
        End Sub

        ''' <summary>Shows the window; pPosition is vertical (T/C/B) then horizontal (L/C/R), e.g. "CC" centred.</summary>
        Public Sub Show(pMessage As String, Optional pPosition As String = "CC")
            SetMessage(pMessage)
            Closed = False
            If Frm IsNot Nothing OrElse (Environment.OSVersion.Platform = PlatformID.Unix AndAlso String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))) Then Exit Sub
            Dim ready As New ManualResetEvent(False)
            Dim t As New Thread(Sub() Run(If(pPosition, "") & "CC", ready)) With {.IsBackground = True}
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.WaitOne(3000)
        End Sub

        Private Sub Run(pPosition As String, pReady As ManualResetEvent)
            Try
                Dim f As New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False, .TopMost = True, .ControlBox = False,
                                        .StartPosition = FormStartPosition.Manual, .Size = New Drawing.Size(420, 110), .Text = "Veuillez patienter..."}
                Lbl = New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter, .Text = Message}
                f.Controls.Add(Lbl)
                Dim a As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
                f.Left = a.Left + Math.Max(0, "LCR".IndexOf(Char.ToUpper(pPosition(1)))) * (a.Width - f.Width) \ 2
                f.Top = a.Top + Math.Max(0, "TCB".IndexOf(Char.ToUpper(pPosition(0)))) * (a.Height - f.Height) \ 2
                AddHandler f.Shown, Sub()
                                        pReady.Set()
                                        If Closed Then f.Close()
                                    End Sub
                Frm = f
                Application.Run(f)
            Catch ex As Exception
                Trace.WriteLine("clsWaiter : " & ex.Message)
            Finally
                Frm = Nothing
                pReady.Set()
            End Try
        End Sub

        Public Sub SetMessage(pMessage As String)
            Message = If(pMessage, "")
            StandIn.Client.Show("[attente] " & Message)
            OnWindow(Sub() Lbl.Text = Message)
        End Sub

        Public Sub Close()
            Closed = True
            OnWindow(Sub() Frm.Close())
        End Sub

        Private Sub OnWindow(pAction As Action)
            Try
                Dim f As Form = Frm
                If f IsNot Nothing AndAlso f.IsHandleCreated Then f.BeginInvoke(pAction)
            Catch
            End Try
        End Sub
    End Class
End Namespace
