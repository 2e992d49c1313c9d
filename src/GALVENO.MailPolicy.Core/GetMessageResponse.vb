''' <summary>
''' Serializable data contract carrying a message as raw bytes. Message stays Nothing until set, so
''' readers must check it before use.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class GetMessageResponse
    Private _message As Byte() = Nothing
    <System.Runtime.Serialization.DataMember()> _
    Public Property Message() As Byte()
        Get
            Return _message
        End Get
        Set(ByVal value As Byte())
            _message = value
        End Set
    End Property
End Class
