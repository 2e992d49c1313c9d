''' <summary>
''' Base of the console's dialogs: a fixed frame without minimize and maximize boxes, and a line
''' under the form's text at the top.
''' </summary>
Public Class myDialogForm
    Inherits Form

    Protected ReadOnly lblDialogTitle As New Label With {.Dock = DockStyle.Top, .Height = 28, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 11, FontStyle.Bold), .Padding = New Padding(8, 4, 0, 0)}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Controls.Add(lblDialogTitle)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        lblDialogTitle.Text = Text
    End Sub
End Class
