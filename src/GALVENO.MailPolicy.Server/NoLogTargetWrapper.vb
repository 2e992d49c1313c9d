Imports NLog.Targets.Wrappers
Imports NLog.Targets
Imports NLog.Common

Public Class NoLogTargetWrapper
    Inherits WrapperTargetBase

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes each event to the base wrapper unchanged.
    ''' </summary>
    Protected Overrides Sub Write(logEvent As AsyncLogEventInfo)
        MyBase.Write(logEvent)
    End Sub
End Class
