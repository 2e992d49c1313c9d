''' <summary>
''' Serializable data contract for submitting a message for processing: raw bytes, its id, sender,
''' recipients and a process id. Unlike ProcessMessageRequestNew, it does not implement IProcessId,
''' and its member is spelled ProcessID.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class ProcessMessageRequest
    ''' <summary>
    ''' The string fields start empty, while the message, recipients and sender start as Nothing, so
    ''' consumers must check those three before use.
    ''' </summary>
    Private _messageId As String = String.Empty
    Private _message As Byte() = Nothing
    ''' <summary>
    ''' Recipients are a fixed array rather than a list, so changing them means replacing the whole
    ''' array.
    ''' </summary>
    Private _recipients As AddressItem() = Nothing
    Private _sender As AddressItem = Nothing
    Private _processId As String = String.Empty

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
    Public Property Message() As Byte()
        Get
            Return _message
        End Get
        Set(ByVal value As Byte())
            _message = value
        End Set
    End Property


    <System.Runtime.Serialization.DataMember()> _
    Public Property Recipients() As AddressItem()
        Get
            Return _recipients
        End Get
        Set(ByVal value As AddressItem())
            _recipients = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property Sender() As AddressItem
        Get
            Return _sender
        End Get
        Set(ByVal value As AddressItem)
            _sender = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property ProcessID() As String
        Get
            Return _processId
        End Get
        Set(ByVal value As String)
            _processId = value
        End Set
    End Property
End Class
