Namespace RegEv
''' <summary>
''' A kind of event source (e.g. the SMTP service) with its event types and sources.
''' </summary>
Public Class SourceType
    Inherits SourceBase

    Public Sub New(ByVal name As String, ByVal id As String)
        MyBase.New(name, id)
    End Sub

    Public ReadOnly Property EventTypes As New List(Of EventType)()
    Public ReadOnly Property Sources As New List(Of Source)()
End Class
End Namespace
