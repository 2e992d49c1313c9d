''' <summary>
''' The progress window shown during long EWS jobs: three status lines (0 title, 1 and 2 progress).
''' </summary>
Public Class Splasher
    ''' <summary>
    ''' One label set for the single splash form; it is rebuilt together with the form.
    ''' </summary>
    Private Shared ReadOnly lines(2) As Label
    Public Shared Property MySplashForm As Form

    Public Shared Sub Show()
        If MySplashForm Is Nothing OrElse MySplashForm.IsDisposed Then
            MySplashForm = New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(420, 120), .TopMost = True, .ShowInTaskbar = False, .ControlBox = False}
            ' Added in reverse because Dock Top puts the last-added label at the top, so lines(0),
            ' the bold title, ends up first.
            For i = 2 To 0 Step -1
                lines(i) = New Label With {.Dock = DockStyle.Top, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft}
                MySplashForm.Controls.Add(lines(i))
            Next
            lines(0).Font = New Font(lines(0).Font, FontStyle.Bold)
        End If
        MySplashForm.Show()
    End Sub

    Public Shared Sub Hide()
        MySplashForm?.Hide()
    End Sub

    Public Shared Sub Close()
        MySplashForm?.Close()
        ' Clearing the reference makes the next Show build a new form.
        MySplashForm = Nothing
    End Sub

    Public Shared Property Status(index As Integer) As String
        Get
            ' With no form the getter returns empty and the setter does nothing. An index outside
            ' 0 to 2 throws.
            Return If(MySplashForm Is Nothing, String.Empty, lines(index).Text)
        End Get
        Set(value As String)
            If MySplashForm Is Nothing Then Return
            lines(index).Text = value
            ' Refresh repaints the label at once, so the text shows while the calling thread is
            ' still busy.
            lines(index).Refresh()
        End Set
    End Property
End Class
