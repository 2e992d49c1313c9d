''' <summary>
''' Tells whether the mail server's queues are too full for rules to run.
''' </summary>
Public Interface IServerQueueMonitor
    Function IsQueueFull() As Boolean
End Interface
