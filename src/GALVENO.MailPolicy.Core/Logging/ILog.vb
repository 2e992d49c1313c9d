Imports System.Runtime.InteropServices
Imports GALVENO.MailPolicy.Core.Logging

Namespace Logging

    ''' <summary>
    ''' Represents a log interface that outputs debug or StackTrace messages.
    ''' </summary>
    <ComVisible(False)>
    Public Interface ILog
        ''' <summary>
        ''' Logs a message.
        ''' </summary>
        ''' <param name="level">The logging level.</param>
        ''' <param name="exception">An related exception object.</param>
        ''' <param name="format">The message or format string.</param>
        ''' <param name="args">The format arguments, if the message is a format string.</param>
        Sub LogMessage(ByVal level As LogLevel, ByVal exception As Exception, ByVal format As String, ByVal ParamArray args() As Object)

    End Interface

End Namespace
