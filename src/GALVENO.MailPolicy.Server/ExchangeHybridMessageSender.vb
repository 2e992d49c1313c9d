' Routes each message to one of two senders: items whose sender was changed go to the pickup
' sender, and all others go to the SMTP sender.
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging

Friend Class ExchangeHybridMessageSender
    Implements IMessageSender

    Private _smtpSender As IMessageSender
    Private _pickupSender As IMessageSender

    Public Shared Log As ILogger = LogManager.GetLogger("ExchangeHybridMessageSender")

    Public Sub New(ByVal smtpSender As IMessageSender, ByVal pickupSender As IMessageSender)
        _smtpSender = smtpSender
        _pickupSender = pickupSender
    End Sub


    Public Sub TestConnection() Implements IMessageSender.TestConnection
        ' The SMTP sender is tested first, so an exception there stops the pickup test from
        ' running.
        _smtpSender.TestConnection()
        _pickupSender.TestConnection()
    End Sub

    Public Sub Submit(sendItem As SendMessageItem) Implements IMessageSender.Submit
        If sendItem.SenderChanged Then
            _pickupSender.Submit(sendItem)
        Else
            _smtpSender.Submit(sendItem)
        End If
    End Sub
End Class
