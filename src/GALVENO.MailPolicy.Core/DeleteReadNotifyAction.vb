' Rule action that removes a read-receipt request from the message being processed. When the
' message asks for a receipt, it logs an info entry, clears the flag and returns MessageChanged.
' Otherwise, or when the context is read-only, it returns Nothing.
Imports GALVENO.MailPolicy.Core.Logging

<Serializable>
<Runtime.Serialization.DataContract>
Public Class DeleteReadNotifyAction
    Inherits Action

    Public Overrides ReadOnly Property IsContentRelated() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function PerformAction(context As IRuleContext) As ActionResult
        ' The read-only check comes first, so a read-only pass neither logs anything nor touches
        ' the flag.
        If context.ReadOnly Then Return ActionResult.Nothing

        If context.Message.ReadReceiptRequested Then
            context.MessageReport.Info(My.Resources.FoundReadNotify)
            context.Message.ReadReceiptRequested = False
            Return ActionResult.MessageChanged
        Else
            Return ActionResult.Nothing
        End If
    End Function

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return My.Resources.Action_DeleteReadNotify_Description
    End Function
End Class
