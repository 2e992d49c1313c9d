' Same lifecycle, queue count and finalization contract as the manager, but hands out
' MessageProcessor instances.
Imports GALVENO.MailPolicy.Core

Public Interface IMessageProcessorProvider
    Sub Start()
    Sub [Stop]()
    Function GetAvailableMessageProcessor() As MessageProcessor
    Sub SetQueueCount(ByVal count As Integer)
    Sub FinalizeMessage(ByVal processId As String)
End Interface
