' Marks the message as blocked by setting the context's Block flag. It changes no content and has
' no settings, so it is never empty.
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class BlockMessageAction
    Inherits Action

    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("BlockMessageAction")
    Public Sub New()

    End Sub
    ''' <summary>
    ''' True, so this action is marked as usable in a read-only context, and PerformAction does not
    ''' check context.ReadOnly.
    ''' </summary>
    Public Overrides ReadOnly Property UseInReadonly() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        ' Only the first block is logged; later calls leave the flag set and return Nothing,
        ' because blocking is not a change to the message.
        If Not context.Block Then
            context.Block = True
            Log.Debug("Message blocked.")
        End If
        Return ActionResult.Nothing
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return My.Resources.Resources.Action_BlockMessage_Description
    End Function
End Class
