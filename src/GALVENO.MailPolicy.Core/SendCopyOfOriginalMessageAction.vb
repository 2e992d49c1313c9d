''' <summary>
''' Rule action that forwards a copy of the original message to configured recipients. The send is
''' deferred through a post action. PerformAction expands the recipient strings and registers
''' PostActionProc together with a packed argument array. PostActionProc later re-stamps the copy's
''' headers, records the mail flow and submits it.
''' </summary>
<Serializable()>
<Runtime.Serialization.DataContract>
Public Class SendCopyOfOriginalMessageAction
    Inherits Action

    Public Overrides ReadOnly Property IsContentRelated() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UseInReadonly() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        Me.Recipients = New List(Of String)
    End Sub

    <Runtime.Serialization.DataMember>
    Public Property Recipients As List(Of String)

    Public Overrides Function PerformAction(context As IRuleContext) As ActionResult
        Dim to_recipients = New List(Of IAddressItem)
        For Each recipient In Me.Recipients
            ' Each stored string is expanded by the macro builder when the rule runs, so a
            ' recipient can depend on the current message.
            to_recipients.Add(New AddressItem(context.MacroStringBuilder.GetResultString(recipient)))
        Next

        Dim recipient_emails = New List(Of String)
        For Each recipient In to_recipients
            recipient_emails.Add(recipient.Email)
        Next

        ' The array order (message clone, recipient list, sender) must match the indices
        ' PostActionProc reads back.
        context.AddPostAction(
            Me.Id,
            AddressOf SendCopyOfOriginalMessageAction.PostActionProc,
            New Object() {context.OriginalMessage.Clone(), to_recipients, context.Sender},
            False, False,
            String.Format(My.Resources.Action_SendCopyOfOriginalMessage_Description, String.Join("; ", recipient_emails.ToArray))
        )

        Return ActionResult.PostAction
    End Function

    Private Shared Sub PostActionProc(context As IPostActionContext, args() As Object)
        Dim original As IMessage = args(0)
        Dim to_recipients As List(Of IAddressItem) = args(1)
        Dim post_action_sender As IAddressItem = args(2)

        ' The copy gets a header pointing to the source message ID and an empty Thread-Index. Its
        ' Message-ID is derived from the source ID and the send count plus one, so after 2 sends
        ' it uses 3.
        original.SetHeaderValue("X-MP-Original-Message-ID", context.OriginalMessage.MessageId)
        original.SetHeaderValue("Thread-Index", String.Empty)
        original.MessageId = MessageHelper.GenerateMessageID(context.OriginalMessage.MessageId, context.MessagesSentCount + 1)

        For Each recipient In to_recipients
            ' One flow entry is added per recipient, with lowercased addresses, to the shared
            ' MailFlowItems list.
            context.ProcessProperties.GetPropertyAs(Of List(Of MailFlowItem))("MailFlowItems", False).Add(New MailFlowItem With {.DateTime = DateTime.Now, .Sender = post_action_sender.Email.ToLower, .Recipient = recipient.Email.ToLower})
        Next

        context.SubmitMessage(original, post_action_sender, to_recipients)
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return Me.Recipients.Count = 0
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        ' Lists the raw, unexpanded recipient strings, unlike PerformAction, which shows the
        ' expanded emails.
        Return String.Format(My.Resources.Action_SendCopyOfOriginalMessage_Description, String.Join("; ", Me.Recipients.ToArray))
    End Function
End Class
