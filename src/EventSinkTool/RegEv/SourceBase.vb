Namespace RegEv
''' <summary>
''' The display name and id that every event-binding object carries.
''' </summary>
Public Class SourceBase
    Public Sub New(ByVal name As String, ByVal id As String)
        Me.Name = name
        Me.ID = id
    End Sub

    Public Property Name As String
    Public Property ID As String
End Class
End Namespace
