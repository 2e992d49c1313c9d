''' <summary>
''' Serializable data contract asking for a message by the ProcessId of its run, exposed through
''' IProcessId, with its own Guid and a flag asking for a generated message id.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class GetMessageRequest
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
    ''' A new Guid per construction, so two built requests never share an Id unless one is set
    ''' explicitly.
    ''' </summary>
    Dim _guid As Guid = Guid.NewGuid()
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
    ''' Off by default, so no message id is requested unless set.
    ''' </summary>
    Dim _generateMessageId As Boolean = False
    <System.Runtime.Serialization.DataMember()> _
    Public Property GenerateMessageId() As Boolean
        Get
            Return _generateMessageId
        End Get
        Set(ByVal value As Boolean)
            _generateMessageId = value
        End Set
    End Property
End Class
