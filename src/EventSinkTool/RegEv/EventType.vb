' Names an event type by name and id, with nothing added to SourceBase.
Namespace RegEv
Public Class EventType
    Inherits SourceBase

    Public Sub New(ByVal name As String, ByVal id As String)
        MyBase.New(name, id)
    End Sub
End Class
End Namespace
