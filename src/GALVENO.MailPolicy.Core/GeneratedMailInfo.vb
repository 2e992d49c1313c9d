''' <summary>
''' Serializable data contract describing one generated mail: an Id, its recipients, sender, message
''' id and a flag. Each property reads and writes its field directly, with no checks or copying, so
''' callers own the consistency of the values.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class GeneratedMailInfo
    ''' <summary>
    ''' Each constructed instance gets a fresh random Guid. DataContract deserialization does not
    ''' run field initializers, so a received instance takes its Id from the stream instead.
    ''' </summary>
    Private _guid As Guid = Guid.NewGuid
    <System.Runtime.Serialization.DataMember()> _
    Public Property Id() As Guid
        Get
            Return _guid
        End Get
        Set(ByVal value As Guid)
            _guid = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list so recipients can be added right away. The setter accepts Nothing,
    ''' after which callers must check before adding.
    ''' </summary>
    Private _recipients As New List(Of AddressItem)
    <System.Runtime.Serialization.DataMember()> _
    Public Property Recipients() As List(Of AddressItem)
        Get
            Return _recipients
        End Get
        Set(ByVal value As List(Of AddressItem))
            _recipients = value
        End Set
    End Property

    ''' <summary>
    ''' MessageId starts as an empty string rather than Nothing, while Sender starts as Nothing and
    ''' must be checked before use.
    ''' </summary>
    Private _messageId As String = String.Empty
    <System.Runtime.Serialization.DataMember()> _
    Public Property MessageId() As String
        Get
            Return _messageId
        End Get
        Set(ByVal value As String)
            _messageId = value
        End Set
    End Property

    Private _sender As AddressItem
    <System.Runtime.Serialization.DataMember()> _
    Public Property Sender() As AddressItem
        Get
            Return _sender
        End Get
        Set(ByVal value As AddressItem)
            _sender = value
        End Set
    End Property

    ''' <summary>
    ''' False unless a caller sets it.
    ''' </summary>
    Private _forceSendByMailPolicy As Boolean = False
    <System.Runtime.Serialization.DataMember()> _
    Public Property ForceSendByMailPolicy() As Boolean
        Get
            Return _forceSendByMailPolicy
        End Get
        Set(ByVal value As Boolean)
            _forceSendByMailPolicy = value
        End Set
    End Property

End Class
