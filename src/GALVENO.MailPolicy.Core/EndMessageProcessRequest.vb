''' <summary>
''' Serializable data contract that names a processing run by its ProcessId, exposed through
''' IProcessId, when that run is ended, and carries one flag about updating the message.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class EndMessageProcessRequest
    Implements IProcessId

    Private _processId As String
    ''' <summary>
    ''' Starts False, which is also the Boolean default, so an unset flag reads as False whether the
    ''' object was constructed or deserialized.
    ''' </summary>
    Private _disableMessageUpdate As Boolean = False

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
    Public Property DisableMessageUpdate() As Boolean
        Get
            Return _disableMessageUpdate
        End Get
        Set(ByVal value As Boolean)
            _disableMessageUpdate = value
        End Set
    End Property
End Class
