Public Class Resources

    Public Shared ReadOnly Property ConditionResult_Match() As String
        Get
            Return My.Resources.ConditionResult_Match
        End Get
    End Property

    Public Shared ReadOnly Property ConditionResult_NotMatch() As String
        Get
            Return My.Resources.ConditionResult_NotMatch
        End Get
    End Property

    Public Shared ReadOnly Property ConditionResult_Error() As String
        Get
            Return My.Resources.ConditionResult_Error
        End Get
    End Property

    Public Shared ReadOnly Property ActionResult_Error() As String
        Get
            Return My.Resources.ActionResult_Error
        End Get
    End Property

    Public Shared ReadOnly Property ActionResult_MessageChanged() As String
        Get
            Return My.Resources.ActionResult_MessageChanged
        End Get
    End Property

    Public Shared ReadOnly Property ActionResult_Nothing() As String
        Get
            Return My.Resources.ActionResult_Nothing
        End Get
    End Property

    Public Shared ReadOnly Property ActionResult_PostAction() As String
        Get
            Return My.Resources.ActionResult_PostAction
        End Get
    End Property

    Public Shared ReadOnly Property PostActionResult_Error() As String
        Get
            Return My.Resources.PostActionResult_Error
        End Get
    End Property

    Public Shared ReadOnly Property PostActionResult_Success() As String
        Get
            Return My.Resources.PostActionResult_Success
        End Get
    End Property
End Class
