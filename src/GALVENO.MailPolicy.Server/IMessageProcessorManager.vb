''' <summary>
''' Lifecycle, queue count and finalization contract that hands out available MessageProcessor2
''' instances.
''' </summary>
Public Interface IMessageProcessorManager
    Sub Start()
    Sub [Stop]()
    Function GetAvailableMessageProcessor() As MessageProcessor2
    Sub SetQueueCount(ByVal count As Integer)
    Sub FinalizeMessage(ByVal processId As String)
End Interface
