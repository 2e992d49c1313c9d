Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' Adapts Topshelf's LogWriter to the application's ILogger. Each level method forwards to the
''' matching ILogger call.
''' </summary>
Public Class MPLogWriter
    Implements Topshelf.Logging.LogWriter

    ''' <summary>
    ''' Assigned only in the constructor. Every forwarding method, including the level-based Log and
    ''' LogFormat overloads, writes through this one logger, so its filtering and output apply to
    ''' all Topshelf messages.
    ''' </summary>
    Private _log As ILogger

    ''' <summary>
    ''' The given logger is stored as is and never replaced, since the field is set nowhere else.
    ''' </summary>
    Public Sub New(log As ILogger)
        _log = log
    End Sub

    ''' <summary>
    ''' The object is forwarded unchanged, leaving the ILogger to turn it into text.
    ''' </summary>
    Public Sub Debug(obj As Object) Implements Topshelf.Logging.LogWriter.Debug
        _log.Debug(obj)
    End Sub

    Public Sub Debug(obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Debug
        ' ILogger takes the exception first and the message second, the reverse of Topshelf's
        ' order.
        _log.Debug(ex, obj)
    End Sub

    Public Sub Debug(messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Debug

    End Sub

    Public Sub DebugFormat(format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.DebugFormat
        ' Format and arguments are passed on unformatted, so formatting is left to the
        ' ILogger.
        _log.Debug(format, args)
    End Sub

    Public Sub DebugFormat(formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.DebugFormat
        ' With a format provider the text is formatted here. A format string that does not
        ' match its arguments therefore throws from String.Format inside this call.
        _log.Debug(String.Format(formatProvider, format, args))
    End Sub

    ''' <summary>
    ''' Same forwarding as Debug(obj), at the error level.
    ''' </summary>
    Public Sub [Error](obj As Object) Implements Topshelf.Logging.LogWriter.Error
        _log.Error(obj)
    End Sub

    ''' <summary>
    ''' Exception and message are swapped into ILogger's order, as in the Debug overload that takes
    ''' an exception.
    ''' </summary>
    Public Sub [Error](obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Error
        _log.Error(ex, obj)
    End Sub

    Public Sub [Error](messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Error

    End Sub

    ''' <summary>
    ''' Passed on unformatted like DebugFormat. In this class, text is formatted only by the
    ''' overloads that take a format provider.
    ''' </summary>
    Public Sub ErrorFormat(format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.ErrorFormat
        _log.Error(format, args)
    End Sub

    ''' <summary>
    ''' Formatted here with the provider, so a format string naming more arguments than given, for
    ''' example "{1}" with one argument, throws FormatException from this call.
    ''' </summary>
    Public Sub ErrorFormat(formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.ErrorFormat
        _log.Error(String.Format(formatProvider, format, args))
    End Sub

    ''' <summary>
    ''' The Fatal overloads follow the same pattern as Error: the object alone, the exception
    ''' swapped to first place, the raw format passed through, or the text formatted here when a
    ''' provider is given.
    ''' </summary>
    Public Sub Fatal(obj As Object) Implements Topshelf.Logging.LogWriter.Fatal
        _log.Fatal(obj)
    End Sub

    Public Sub Fatal(obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Fatal
        _log.Fatal(ex, obj)
    End Sub

    Public Sub Fatal(messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Fatal

    End Sub

    Public Sub FatalFormat(format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.FatalFormat
        _log.Fatal(format, args)
    End Sub

    Public Sub FatalFormat(formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.FatalFormat
        _log.Fatal(String.Format(formatProvider, format, args))
    End Sub

    ''' <summary>
    ''' The Info overloads mirror the Fatal ones at the info level.
    ''' </summary>
    Public Sub Info(obj As Object) Implements Topshelf.Logging.LogWriter.Info
        _log.Info(obj)
    End Sub

    Public Sub Info(obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Info
        _log.Info(ex, obj)
    End Sub

    Public Sub Info(messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Info

    End Sub

    Public Sub InfoFormat(format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.InfoFormat
        _log.Info(format, args)
    End Sub

    ''' <summary>
    ''' String.Format runs before the logger sees the message, so the logger receives finished text
    ''' and no arguments.
    ''' </summary>
    Public Sub InfoFormat(formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.InfoFormat
        _log.Info(String.Format(formatProvider, format, args))
    End Sub

    ''' <summary>
    ''' Every level reports as enabled, so Topshelf never drops a call up front. Any filtering
    ''' by level is left to the logger behind _log.
    ''' </summary>
    Public ReadOnly Property IsDebugEnabled As Boolean Implements Topshelf.Logging.LogWriter.IsDebugEnabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Constant True, like IsDebugEnabled. The fatal, info and warn properties below do the same.
    ''' </summary>
    Public ReadOnly Property IsErrorEnabled As Boolean Implements Topshelf.Logging.LogWriter.IsErrorEnabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsFatalEnabled As Boolean Implements Topshelf.Logging.LogWriter.IsFatalEnabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsInfoEnabled As Boolean Implements Topshelf.Logging.LogWriter.IsInfoEnabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsWarnEnabled As Boolean Implements Topshelf.Logging.LogWriter.IsWarnEnabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Used only by the Log and LogFormat overloads, which get the level as a value rather than
    ''' through a level-named method. For example, LoggingLevel.Warn returns LogLevel.Warn. A
    ''' LoggingLevel object that is not one of the six predefined instances falls through to the
    ''' last branch, even if it describes the same level.
    ''' </summary>
    Private Shared Function GetLogLevel(ByVal level As Topshelf.Logging.LoggingLevel) As GALVENO.MailPolicy.Core.Logging.LogLevel

        ' Levels are matched by reference against Topshelf's predefined level instances. Any
        ' unrecognised instance maps to Debug.
        If level Is Topshelf.Logging.LoggingLevel.None Then
            ' None is passed on as the ILogger's None level rather than suppressing the call here,
            ' so what that level does is up to the logger.
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.None
        ElseIf level Is Topshelf.Logging.LoggingLevel.Debug Then
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Debug
        ElseIf level Is Topshelf.Logging.LoggingLevel.Info Then
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Info
        ElseIf level Is Topshelf.Logging.LoggingLevel.Warn Then
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Warn
        ElseIf level Is Topshelf.Logging.LoggingLevel.Error Then
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Error
        ElseIf level Is Topshelf.Logging.LoggingLevel.Fatal Then
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Fatal
        Else
            ' A Nothing level also lands here, because Is fails against every predefined instance,
            ' so the message is logged at Debug.
            Return GALVENO.MailPolicy.Core.Logging.LogLevel.Debug
        End If

    End Function

    Public Sub Log(level As Topshelf.Logging.LoggingLevel, obj As Object) Implements Topshelf.Logging.LogWriter.Log
        ' The object is passed as the argument of a fixed "{0}" format, not as the format
        ' itself.
        _log.LogMessage(GetLogLevel(level), Nothing, LogManager.SafeFormat("{0}", New Object() {obj}))
    End Sub

    ''' <summary>
    ''' Same as the overload above, except that the exception is handed to LogMessage instead of
    ''' Nothing.
    ''' </summary>
    Public Sub Log(level As Topshelf.Logging.LoggingLevel, obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Log
        _log.LogMessage(GetLogLevel(level), ex, LogManager.SafeFormat("{0}", New Object() {obj}))
    End Sub

    Public Sub Log(level As Topshelf.Logging.LoggingLevel, messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Log

    End Sub

    ''' <summary>
    ''' The only level-based path that hands the raw format and arguments to the logger. The
    ''' provider overload below formats first and passes no arguments.
    ''' </summary>
    Public Sub LogFormat(level As Topshelf.Logging.LoggingLevel, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.LogFormat
        _log.LogMessage(GetLogLevel(level), Nothing, format, args)
    End Sub

    Public Sub LogFormat(level As Topshelf.Logging.LoggingLevel, formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.LogFormat
        ' The text is formatted here with the provider, and then passed as the format with no
        ' arguments.
        _log.LogMessage(GetLogLevel(level), Nothing, String.Format(formatProvider, format, args))
    End Sub

    ''' <summary>
    ''' The Warn overloads repeat the pattern of the other levels at the warn level.
    ''' </summary>
    Public Sub Warn(obj As Object) Implements Topshelf.Logging.LogWriter.Warn
        _log.Warn(obj)
    End Sub

    ''' <summary>
    ''' Exception first and message second, as ILogger expects.
    ''' </summary>
    Public Sub Warn(obj As Object, ex As System.Exception) Implements Topshelf.Logging.LogWriter.Warn
        _log.Warn(ex, obj)
    End Sub

    Public Sub Warn(messageProvider As Topshelf.Logging.LogWriterOutputProvider) Implements Topshelf.Logging.LogWriter.Warn

    End Sub

    Public Sub WarnFormat(format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.WarnFormat
        _log.Warn(format, args)
    End Sub

    ''' <summary>
    ''' Formatted with the provider before logging, as in the other provider overloads, so a
    ''' mismatched format string throws here.
    ''' </summary>
    Public Sub WarnFormat(formatProvider As System.IFormatProvider, format As String, ParamArray args() As Object) Implements Topshelf.Logging.LogWriter.WarnFormat
        _log.Warn(String.Format(formatProvider, format, args))
    End Sub
End Class
