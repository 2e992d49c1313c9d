Imports GALVENO.MailPolicy.Core.Logging

Namespace Logging
    ''' <summary>
    ''' Logging.Debug(log, ...) as the Exchange code calls it; the same as log.Debug(...).
    ''' </summary>
    Public Module LoggerFunctions
        Public Sub Debug(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Debug, Nothing, format, args)
        End Sub
    End Module
End Namespace
