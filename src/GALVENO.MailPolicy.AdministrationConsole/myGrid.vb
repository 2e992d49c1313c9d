''' <summary>
''' Editable list grid of the replacement screens: rows can be added, edited and deleted in place.
''' </summary>
Public Class myGrid
    Inherits DataGridView

    Public Sub New()
        AllowUserToAddRows = True
        AllowUserToDeleteRows = True
        RowHeadersVisible = False
        AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        BackgroundColor = Color.White
    End Sub
End Class
