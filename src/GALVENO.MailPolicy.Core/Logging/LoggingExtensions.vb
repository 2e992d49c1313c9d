Imports System.Runtime.CompilerServices

Namespace Logging

    ''' <summary>
    ''' The level methods every ILogger is called with; each hands its arguments to LogMessage
    ''' (the same overloads as LogWrapper has).
    ''' </summary>
    Public Module LoggingExtensions

        ''' <summary>
        ''' Each overload only forwards to LogMessage with a fixed level. Overloads without an
        ''' exception parameter pass Nothing for it, and format and args go through unchanged.
        ''' </summary>
        <Extension()> Public Sub Trace(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Trace, Nothing, format, args)
        End Sub
        ''' <summary>
        ''' The exception overloads pass the exception next to the format, so the logger receives
        ''' both the error and the message.
        ''' </summary>
        <Extension()> Public Sub Trace(log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Trace, exception, format, args)
        End Sub
        <Extension()> Public Sub Debug(log As ILogger, message As Object)
            ' The object becomes the single argument of the format "{0}", so braces inside its
            ' text are never read as placeholders.
            log.LogMessage(LogLevel.Debug, Nothing, "{0}", message)
        End Sub
        <Extension()> Public Sub Debug(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Debug, Nothing, format, args)
        End Sub
        <Extension()> Public Sub Debug(log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Debug, exception, format, args)
        End Sub
        ''' <summary>
        ''' Info maps to LogLevel.Information.
        ''' </summary>
        <Extension()> Public Sub Info(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Information, Nothing, format, args)
        End Sub
        <Extension()> Public Sub Info(log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Information, exception, format, args)
        End Sub
        ''' <summary>
        ''' Warn maps to LogLevel.Warning.
        ''' </summary>
        <Extension()> Public Sub Warn(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Warning, Nothing, format, args)
        End Sub
        <Extension()> Public Sub Warn(log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Warning, exception, format, args)
        End Sub
        ''' <summary>
        ''' Same "{0}" wrapping as Debug(message), at Error level.
        ''' </summary>
        <Extension()> Public Sub [Error](log As ILogger, message As Object)
            log.LogMessage(LogLevel.Error, Nothing, "{0}", message)
        End Sub
        <Extension()> Public Sub [Error](log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Error, Nothing, format, args)
        End Sub
        <Extension()> Public Sub [Error](log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Error, exception, format, args)
        End Sub
        ''' <summary>
        ''' An empty format with no arguments, so the exception is the whole content of the entry.
        ''' </summary>
        <Extension()> Public Sub [Error](log As ILogger, exception As Exception)
            log.LogMessage(LogLevel.Error, exception, "", New Object() {})
        End Sub
        ''' <summary>
        ''' Fatal maps to LogLevel.Fatal, the only level here with no single-object or
        ''' exception-only overload.
        ''' </summary>
        <Extension()> Public Sub Fatal(log As ILogger, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Fatal, Nothing, format, args)
        End Sub
        <Extension()> Public Sub Fatal(log As ILogger, exception As Exception, format As String, ParamArray args() As Object)
            log.LogMessage(LogLevel.Fatal, exception, format, args)
        End Sub

    End Module

End Namespace
