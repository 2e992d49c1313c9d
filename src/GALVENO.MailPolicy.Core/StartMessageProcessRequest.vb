''' <summary>
''' Serializable data contract that opens a processing run for a message: its id, its headers as one
''' string, the sender and recipients as ServerAddressItem values, and a read-only flag. Unlike the
''' other requests it carries no process id; StartMessageProcessResponse is the type that returns
''' one.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class StartMessageProcessRequest
    Private _messageId As String
    ''' <summary>
    ''' Headers are kept as a single unparsed string, not as HeaderItem values.
    ''' </summary>
    Private _headers As String
    ''' <summary>
    ''' Recipients starts as an empty list so items can be added at once. Sender starts as Nothing
    ''' and must be checked.
    ''' </summary>
    Private _recipients As New List(Of ServerAddressItem)
    Private _sender As ServerAddressItem = Nothing
    ''' <summary>
    ''' False unless set. The process responses carry their own separate ReadOnly flag.
    ''' </summary>
    Private _readonly As Boolean = False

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
    Public Property Headers() As String
        Get
            Return _headers
        End Get
        Set(ByVal value As String)
            _headers = value
        End Set
    End Property


    <System.Runtime.Serialization.DataMember()> _
    Public Property Recipients() As List(Of ServerAddressItem)
        Get
            Return _recipients
        End Get
        Set(ByVal value As List(Of ServerAddressItem))
            _recipients = value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property Sender() As ServerAddressItem
        Get
            Return _sender
        End Get
        Set(ByVal value As ServerAddressItem)
            _sender = value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return _readonly
        End Get
        Set(ByVal value As Boolean)
            _readonly = value
        End Set
    End Property
End Class
