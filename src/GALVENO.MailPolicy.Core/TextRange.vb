' Serializable pair of start and end marker strings; IsEmpty treats a range as empty when either
' marker is null or empty, and it needs a non-null range to read.
Imports System.Runtime.Serialization

<Serializable(), Runtime.Serialization.DataContract()>
Public Class TextRange
    <DataMember()> Public Start As String
    <DataMember()> Public [End] As String
    Public Sub New()

    End Sub
    Public Sub New(ByVal start As String, ByVal [end] As String)
        Me.Start = start
        Me.End = [end]
    End Sub
    Public Shared Function IsEmpty(ByVal value As TextRange)
        Return String.IsNullOrEmpty(value.Start) Or String.IsNullOrEmpty(value.End)
    End Function
End Class
