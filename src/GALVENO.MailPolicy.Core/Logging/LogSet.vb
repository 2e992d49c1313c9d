' Composite logger that forwards each LogMessage call unchanged, in list order, to every logger in
' Logs. Loggers can be added to Logs after construction. An exception thrown by one logger stops
' the loggers after it.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class LogSet
    Implements ILogger

    Public Property Logs() As New List(Of ILogger)

    Public Sub New(ByVal ParamArray loggers As ILogger())
        Logs.AddRange(loggers)
    End Sub

    Public Sub LogMessage(ByVal level As LogLevel, ByVal exception As Exception, ByVal format As String, ByVal ParamArray args() As Object) Implements ILogger.LogMessage
        Dim log As ILogger
        For Each log In Logs
            log.LogMessage(level, exception, format, args)
        Next
    End Sub
End Class
End Namespace
