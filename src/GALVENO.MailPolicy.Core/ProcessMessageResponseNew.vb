''' <summary>
''' Serializable data contract for a processing result keyed by ProcessId through IProcessId. It
''' carries a ProcessState, the recipients left after processing, a list of GeneratedMailInfo
''' entries describing generated mails, and a read-only flag. Properties store and return their
''' fields directly.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class ProcessMessageResponseNew
    Implements IProcessId

    Private _processId As String
    <System.Runtime.Serialization.DataMember()> _
    Public Property ProcessId() As String Implements IProcessId.ProcessId
        Get
            Return _processId
        End Get
        Set(ByVal value As String)
            _processId = value
        End Set
    End Property
    ''' <summary>
    ''' Not initialized, so State holds the default value of ProcessState until assigned.
    ''' </summary>
    Private _state As ProcessState
    <System.Runtime.Serialization.DataMember()> _
    Public Property State() As ProcessState
        Get
            Return _state
        End Get
        Set(ByVal value As ProcessState)
            _state = value
        End Set
    End Property

    ''' <summary>
    ''' Both lists start empty so results can be appended directly. DataContract deserialization
    ''' skips initializers, so a received response holds whatever lists the stream carried.
    ''' </summary>
    Private _cleanRecipients As New List(Of AddressItem)
    <System.Runtime.Serialization.DataMember()> _
    Public Property CleanRecipients() As List(Of AddressItem)
        Get
            Return _cleanRecipients
        End Get
        Set(ByVal value As List(Of AddressItem))
            _cleanRecipients = value
        End Set
    End Property

    Private _generatedMails As New List(Of GeneratedMailInfo)
    <System.Runtime.Serialization.DataMember()> _
    Public Property GeneratedMails() As List(Of GeneratedMailInfo)
        Get
            Return _generatedMails
        End Get
        Set(ByVal value As List(Of GeneratedMailInfo))
            _generatedMails = value
        End Set
    End Property

    ''' <summary>
    ''' False unless set.
    ''' </summary>
    Private _readonly As Boolean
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
