Namespace RegEv
''' <summary>
''' One event source (an SMTP virtual server instance) with its bindings.
''' </summary>
Public Class Source
    Inherits SourceBase

    Public Sub New(ByVal name As String, ByVal id As String)
        MyBase.New(name, id)
    End Sub

    Public ReadOnly Property Bindings As New List(Of BindingSource)()
End Class
End Namespace
