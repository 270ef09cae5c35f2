' Stand-in for the handheld's Microsoft.WindowsCE.Forms.Notification, which can't be had on this
' desktop. It keeps the members that Form1 uses, and shows the notification in a small top-level
' window: Caption as its title, Text as its body with each <br> as a line break.
Namespace Microsoft.WindowsCE.Forms

    Public Class Notification
        Inherits System.ComponentModel.Component

        Private window As Form
        Private body As Label
        Private WithEvents durationTimer As New Timer
        Private textValue As String = ""
        Private visibleValue As Boolean

        Public Property Icon As Icon
        Public Property Caption As String = ""
        ''' <summary>Seconds the notification stays up before it hides by itself.</summary>
        Public Property InitialDuration As Integer

        Public Property Text As String
            Get
                Return textValue
            End Get
            Set(ByVal value As String)
                textValue = value
                If visibleValue Then ShowWindow()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return visibleValue
            End Get
            Set(ByVal value As Boolean)
                visibleValue = value
                durationTimer.Enabled = False
                If value Then
                    ShowWindow()
                    If InitialDuration > 0 Then
                        durationTimer.Interval = InitialDuration * 1000
                        durationTimer.Enabled = True
                    End If
                ElseIf window IsNot Nothing Then
                    window.Invoke(Sub() window.Hide())
                End If
            End Set
        End Property

        ' The window runs on a thread of its own, as the handheld's shell shows notifications apart
        ' from the program, so it stays painted while the program's own thread is busy.
        Private Sub ShowWindow()
            If window Is Nothing Then
                window = New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .ControlBox = False, .ShowInTaskbar = False,
                                        .TopMost = True, .ClientSize = New Size(360, 80), .StartPosition = FormStartPosition.Manual}
                ' Bottom right of the screen, clear of the program's own form.
                Dim area = Screen.PrimaryScreen.WorkingArea
                window.Location = New Point(area.Right - window.Width, area.Bottom - window.Height)
                body = New Label With {.Dock = DockStyle.Fill}
                window.Controls.Add(body)
                Dim shown As New Threading.ManualResetEvent(False)
                AddHandler window.Shown, Sub() shown.Set()
                Dim loopThread As New Threading.Thread(Sub() Application.Run(window)) With {.IsBackground = True}
                loopThread.Start()
                shown.WaitOne()
            End If
            window.Invoke(Sub()
                              window.Text = Caption
                              body.Text = textValue.Replace("<br>", Environment.NewLine)
                              window.Show()
                          End Sub)
        End Sub

        Private Sub durationTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles durationTimer.Tick
            Visible = False
        End Sub
    End Class

End Namespace
