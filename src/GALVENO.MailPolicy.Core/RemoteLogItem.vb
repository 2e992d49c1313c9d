' Serializable data contract for passing one log entry as data: the message id it concerns, its
' LogLevel and the text. The defaults are an empty id and an empty message at Debug level.
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class RemoteLogItem
    Private _messageId As String = String.Empty
    ''' <summary>
    ''' Debug is the level an item reports when none is set.
    ''' </summary>
    Private _logLevel As LogLevel = LogLevel.Debug
    Private _message As String = String.Empty

    <System.Runtime.Serialization.DataMember()> _
    Public Property MessageId() As String
        Get
            Return _messageId
        End Get
        Set(ByVal value As String)
            _messageId = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property LogLevel() As LogLevel
        Get
            Return _logLevel
        End Get
        Set(ByVal value As LogLevel)
            _logLevel = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property
End Class
