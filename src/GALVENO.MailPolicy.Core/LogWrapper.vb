' Wraps an ILogger and copies each message sent through its level-named methods to an optional
' IRemoteLog, tagged with MessageId. All those overloads funnel into FilteredLog, which writes to
' the local logger first and then builds a RemoteLogItem. Any failure on the remote path,
' including having no remote log set, is swallowed, so remote logging never interrupts the caller.
' LogMessage, the ILogger member, goes only to the local logger and is not copied remotely.
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class LogWrapper
    Implements Logging.ILogger

    ''' <summary>
    ''' Every logging call dereferences this outside any Try, so constructing with Nothing makes
    ''' each call throw.
    ''' </summary>
    Private _logger As Logging.ILogger
    Private _mc As IRemoteLog
    ''' <summary>
    ''' Copied into each RemoteLogItem at send time; the local logger never receives it.
    ''' </summary>
    Public MessageId As String

    Public Sub New(log As Logging.ILogger, Optional mc As IRemoteLog = Nothing)
        _logger = log
        _mc = mc
    End Sub

    ''' <summary>
    ''' FilteredLog reads this on every call, so replacing it redirects later messages at once.
    ''' </summary>
    Public Property RemoteLog As IRemoteLog
        Get
            Return _mc
        End Get
        Set(value As IRemoteLog)
            _mc = value
        End Set
    End Property

    ''' <summary>
    ''' Each level overload differs only in the LogLevel it passes and whether it supplies an
    ''' exception and an argument array; all delegate to FilteredLog.
    ''' </summary>
    Public Sub Trace(message As String)
        FilteredLog(Logging.LogLevel.Trace, Nothing, message, Nothing)
    End Sub

    Public Sub Debug(message As String)
        FilteredLog(Logging.LogLevel.Debug, Nothing, message, Nothing)
    End Sub

    Public Sub Info(message As String)
        FilteredLog(Logging.LogLevel.Information, Nothing, message, Nothing)
    End Sub

    Public Sub Warn(message As String)
        FilteredLog(Logging.LogLevel.Warning, Nothing, message, Nothing)
    End Sub

    Public Sub [Error](message As String)
        FilteredLog(Logging.LogLevel.Error, Nothing, message, Nothing)
    End Sub

    Public Sub Fatal(message As String)
        FilteredLog(Logging.LogLevel.Fatal, Nothing, message, Nothing)
    End Sub

    Public Sub Trace(exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Trace, exception, message, Nothing)
    End Sub

    Public Sub Debug(exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Debug, exception, message, Nothing)
    End Sub

    Public Sub Info(exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Information, exception, message, Nothing)
    End Sub

    Public Sub Warn(exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Warning, exception, message, Nothing)
    End Sub

    Public Sub [Error](exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Error, exception, message, Nothing)
    End Sub

    Public Sub Fatal(exception As Exception, message As String)
        FilteredLog(Logging.LogLevel.Fatal, exception, message, Nothing)
    End Sub

    ''' <summary>
    ''' There is no Trace overload taking format arguments, so trace messages carry plain text only.
    ''' </summary>
    Public Sub Debug(format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Debug, Nothing, format, args)
    End Sub

    Public Sub Info(format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Information, Nothing, format, args)
    End Sub

    Public Sub Warn(format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Warning, Nothing, format, args)
    End Sub

    Public Sub [Error](format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Error, Nothing, format, args)
    End Sub

    Public Sub Fatal(format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Fatal, Nothing, format, args)
    End Sub

    Public Sub Debug(exception As Exception, format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Debug, exception, format, args)
    End Sub

    Public Sub Info(exception As Exception, format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Information, exception, format, args)
    End Sub

    Public Sub Warn(exception As Exception, format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Warning, exception, format, args)
    End Sub

    Public Sub [Error](exception As Exception, format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Error, exception, format, args)
    End Sub

    ''' <summary>
    ''' Passes an empty format and an empty argument array, so the exception is the only content
    ''' supplied.
    ''' </summary>
    Public Sub [Error](exception As Exception)
        FilteredLog(Logging.LogLevel.Error, exception, "", New Object() {})
    End Sub

    Public Sub Fatal(exception As Exception, format As String, ByVal ParamArray args() As Object)
        FilteredLog(Logging.LogLevel.Fatal, exception, format, args)
    End Sub

    ''' <summary>
    ''' The local write sits outside the Try, so a failure in the local logger propagates and the
    ''' remote copy is skipped; only the remote part is guarded.
    ''' </summary>
    Private Sub FilteredLog(level As Logging.LogLevel, exception As Exception, format As String, objects() As Object)
        _logger.LogMessage(level, exception, format, objects)

        Try
            Dim rmMessage As New RemoteLogItem
            ' The remote text is formatted here with SafeFormat, while the local logger receives
            ' the raw format and arguments.
            rmMessage.Message = Logging.LogManager.SafeFormat(format, objects)
            If exception IsNot Nothing Then
                ' Exception details go into the same Message string, since only Message, MessageId
                ' and LogLevel are set on the remote item.
                rmMessage.Message += Logging.LogManager.FormatExceptionString(exception, True, True, True)
            End If
            rmMessage.MessageId = Me.MessageId
            rmMessage.LogLevel = level

            ' Throws when no remote log is set; the catch below turns that, like any other remote
            ' failure, into a silent no-op.
            _mc.Log(rmMessage)
        Catch ex As Exception
            'handle exception silent
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the wrapped logger, so the wrapper reports the same text as the logger it
    ''' wraps.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _logger.ToString()
    End Function

    ''' <summary>
    ''' Bypasses FilteredLog, so calls made through the ILogger interface reach only the local
    ''' logger and are never sent remotely.
    ''' </summary>
    Public Sub LogMessage(level As Logging.LogLevel, exception As Exception, format As String, ByVal ParamArray args() As Object) Implements Logging.ILogger.LogMessage
        _logger.LogMessage(level, exception, format, args)
    End Sub
End Class
