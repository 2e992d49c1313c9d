''' <summary>
''' Accepts message update work items queued for later processing.
''' </summary>
Public Interface IMessageUpdaterService
    Sub QueueUpdateItem(ByVal item As MessageUpdateWorkItem)
End Interface
