Imports NLog.Targets.Wrappers
Imports NLog.Targets
Imports NLog.Common

Public Class NoLogTargetWrapper
    Inherits WrapperTargetBase

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes each event to the wrapped target unchanged.
    ''' </summary>
    Protected Overrides Sub Write(logEvent As AsyncLogEventInfo)
        WrappedTarget.WriteAsyncLogEvent(logEvent)
    End Sub
End Class
