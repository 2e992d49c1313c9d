''' <summary>
''' Serializable data contract that submits raw message bytes for processing under a ProcessId,
''' exposed through IProcessId. Both members start as Nothing and are stored without checks.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class ProcessMessageRequestNew
    Implements IProcessId

    Private _processId As String
    ''' <summary>
    ''' The byte array is held by reference, so changes made to it after setting show through
    ''' Message.
    ''' </summary>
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
    Public Property Message() As Byte()
        Get
            Return _message
        End Get
        Set(ByVal value As Byte())
            _message = value
        End Set
    End Property

End Class
