''' <summary>
''' Serializable data contract returned after processing a message: the process id, whether it was
''' processed, the recipients left afterwards, a read-only flag and error text. Every field starts
''' with a non-Nothing default, so a fresh response reads as not processed, with no recipients and
''' no error.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class ProcessMessageResponse
    Private _processId As String = String.Empty
    Private _processed As Boolean = False
    ''' <summary>
    ''' Starts as a zero-length array rather than Nothing, so callers can loop over CleanRecipients
    ''' without a null check unless someone sets it to Nothing.
    ''' </summary>
    Private _cleanRecipients As AddressItem() = New AddressItem() {}
    Private _readonly As Boolean = False
    ''' <summary>
    ''' An empty string means no error text was set. The class never ties this to Processed, so
    ''' whoever fills the response must keep the two consistent.
    ''' </summary>
    Private _processError As String = String.Empty

    <System.Runtime.Serialization.DataMember()> _
    Public Property ProcessId() As String
        Get
            Return _processId
        End Get
        Set(ByVal value As String)
            _processId = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property Processed() As Boolean
        Get
            Return _processed
        End Get
        Set(ByVal value As Boolean)
            _processed = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property CleanRecipients() As AddressItem()
        Get
            Return _cleanRecipients
        End Get
        Set(ByVal value As AddressItem())
            _cleanRecipients = value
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

    <System.Runtime.Serialization.DataMember()> _
    Public Property ProcessError() As String
        Get
            Return _processError
        End Get
        Set(ByVal value As String)
            _processError = value
        End Set
    End Property

End Class
