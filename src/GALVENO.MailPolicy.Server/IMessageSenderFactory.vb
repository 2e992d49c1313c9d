''' <summary>
''' Supplies separate senders for ordinary messages and for report messages.
''' </summary>
Public Interface IMessageSenderFactory
    Function GetMessageSender() As IMessageSender
    Function GetReportMessageSender() As IMessageSender
End Interface
