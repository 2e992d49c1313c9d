''' <summary>
''' Serializable data contract for sending a message: raw bytes, sender and recipients under a
''' ProcessId exposed through IProcessId, with its own Guid and a flag asking for a generated
''' message id. It combines the Id and GenerateMessageId members of GetMessageRequest with the
''' sender, recipients and message of ProcessMessageRequest.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class SendMessageRequest
    Implements IProcessId

    Private _processId As String
    Private _generateMessageId As Boolean = False
    ''' <summary>
    ''' Each constructed request gets a fresh Guid, so Id only needs setting to match an existing
    ''' one. Deserialized requests take their Id from the stream instead.
    ''' </summary>
    Private _guid As System.Guid = System.Guid.NewGuid()

    ''' <summary>
    ''' Recipients, sender and message all start as Nothing and are stored as given, so senders must
    ''' fill them and readers must check them.
    ''' </summary>
    Private _recipients As AddressItem() = Nothing
    Private _sender As AddressItem = Nothing
    Private _message As Byte() = Nothing

    <System.Runtime.Serialization.DataMember()> _
    Public Property ProcessId() As String Implements IProcessId.ProcessId
        Get
            Return _processId
        End Get
        Set(ByVal value As String)
            _processId = value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property GenerateMessageId() As Boolean
        Get
            Return _generateMessageId
        End Get
        Set(ByVal value As Boolean)
            _generateMessageId = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property Id() As Guid
        Get
            Return _guid
        End Get
        Set(ByVal value As Guid)
            _guid = value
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
    Public Property Message() As Byte()
        Get
            Return _message
        End Get
        Set(ByVal value As Byte())
            _message = value
        End Set
    End Property

End Class
