''' <summary>
''' Serializable data contract answering a start request with a ProcessId and a ProcessState. The
''' ProcessId is exposed through IProcessId, the same member the get, process, send and end requests
''' carry.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class StartMessageProcessResponse
    Implements IProcessId
    Private _processId As String
    ''' <summary>
    ''' Not initialized, so State holds the default value of ProcessState until set.
    ''' </summary>
    Private _state As ProcessState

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
    Public Property State() As ProcessState
        Get
            Return _state
        End Get
        Set(ByVal value As ProcessState)
            _state = value
        End Set
    End Property

End Class
