Imports System.Reflection
Imports System.Security.Principal
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports ServiceStack.CacheAccess
Imports ServiceStack.CacheAccess.Providers
Imports ServiceStack.Configuration
Imports ServiceStack.Logging
Imports ServiceStack.ServiceInterface
Imports ServiceStack.ServiceInterface.Auth
Imports ServiceStack.WebHost.Endpoints
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml

''' <summary>
''' The HTTP API and two named-pipe WCF hosts share one lifetime. Start opens the pipe hosts before
''' the listener and then launches a ping loop that reopens them after repeated failures. Stop
''' cancels that loop before closing everything.
''' </summary>
Public Class ApiHost
    Inherits AppHostHttpListenerLongRunningBase
    ''' <summary>
    ''' Both endpoints are fixed net.pipe addresses on the local machine, and a client must use
    ''' exactly these strings to reach the hosts.
    ''' </summary>
    Private Const _transportAgentServiceEndPoint As String = _
        "net.pipe://localhost/GALVENO-MailPolicy/TransportAgentService"
    ''' <summary>
    ''' This field is Nothing whenever the host is closed. The Close methods reset it, so a second
    ''' close returns at once.
    ''' </summary>
    Private _transportAgentService As ServiceHost = Nothing

    Private Const _messageProcessorServiceEndPoint As String = _
        "net.pipe://localhost/GALVENO-MailPolicy/MessageProcessorService"
    Private _messageProcessorService As ServiceHost = Nothing

    ''' <summary>
    ''' The token source is created once per ApiHost and never replaced. After Stop cancels it, a
    ''' later Start hands PipeChecker an already cancelled token, so the first delay throws and the
    ''' loop never runs.
    ''' </summary>
    Private _pipeCheckerCts As New System.Threading.CancellationTokenSource()

    Private Shared Log As ILogger = Global.GALVENO.MailPolicy.Core.Logging.LogManager.GetLogger("ApiHost")

    Sub New()
        MyBase.New("GALVENO-Mail-Policy", GetType(ApiHost).Assembly)
    End Sub

    Public Overrides Sub Configure(container As Funq.Container)
        'set config options
        Config.DebugMode = True

        ' Sessions created by the credentials login are kept in the ICacheClient registered next.
        ' That is an in-process memory cache, so the sessions are lost when the process restarts.
        Plugins.Add(New AuthFeature(Function() New AuthUserSession(), New IAuthProvider() {New CredentialsAuthProvider()},
                        "~/login"))
        container.Register(Of ICacheClient)(New MemoryCacheClient())

        'Use an in memory list of users at runtime rather than writing them to App.config
        container.Register(Of IUserAuthRepository)(New UsersRepository())

        ' Dependencies not registered in Funq are resolved through this adapter from the Autofac
        ' lifetime scope that the rest of the server uses.
        container.Adapter =
            New AutofacIocAdapter(AutofacHostBuilderConfigurator.LifetimeScope)
    End Sub

    ''' <summary>
    ''' Wraps ServiceStack.WebHost.Endpoints.AppHostHttpListenerBase.ProcessRequest(System.Net.HttpListenerContext context)
    ''' and catches exceptions
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ProcessRequest(context As System.Net.HttpListenerContext)
        Try
            MyBase.ProcessRequest(context)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so it does not propagate out of request
            ' handling. The Finally still runs the resource check for every request.
            Log.[Error](ex, "Error on processing api request")
        Finally
            'Just unloads if stuff has timed out - should not occur
            HealthMonitor.ClearResourcesIfNeeded()
        End Try
    End Sub


    Public Overrides Sub Start(urlBase As String)
        Try
            ' The pipe hosts open before the HTTP listener, so a pipe failure stops the API from
            ' starting at all.
            OpenTransportAgentService()
            Log.Debug("Staring ApiHost at {0}", urlBase)
            MyBase.Start(urlBase)
            Log.Info("ApiHost started succesfully at {0}", urlBase)
            ' The task is kept only in a local and never awaited. It runs until the token is
            ' cancelled, and its exceptions are not observed here.
            Dim t As Task = PipeChecker(_pipeCheckerCts.Token)
        Catch e As Exception
            ' Either stage may have failed, so both pipe hosts are closed before the exception is
            ' rethrown. Each Close returns at once when its host is Nothing.
            CloseTransportAgentService()
            CloseMessageProcessorService()
            Log.Error(e, "ApiHost failed to start")
            Throw
        End Try
    End Sub

    Public Overrides Sub [Stop]()
        ' The token is cancelled before the hosts close so that PipeChecker's next delay throws
        ' and its loop condition fails, instead of the loop going on to reopen the hosts closed
        ' below.
        _pipeCheckerCts.Cancel()
        CloseTransportAgentService()
        CloseMessageProcessorService()
        MyBase.[Stop]()
    End Sub


    Private Sub OpenTransportAgentService()
        Try
            ' Closing first lets this method double as a restart: PipeChecker calls it while the
            ' old hosts still exist, and each is replaced by a new ServiceHost.
            CloseTransportAgentService()
            CloseMessageProcessorService()

            Dim binding As New NetNamedPipeBinding()
            binding.Security.Mode = NetNamedPipeSecurityMode.None
            binding.Security.Transport.ProtectionLevel = System.Net.Security.ProtectionLevel.None
            ' Message size and reader quotas are raised to Int32.MaxValue so large messages are
            ' not refused by WCF's smaller defaults. One binding instance serves both endpoints.
            binding.MaxReceivedMessageSize = Int32.MaxValue
            Dim quotas As New XmlDictionaryReaderQuotas()
            quotas.MaxStringContentLength = Int32.MaxValue
            quotas.MaxArrayLength = Int32.MaxValue
            quotas.MaxNameTableCharCount = Int32.MaxValue
            binding.ReaderQuotas = quotas

            _transportAgentService = _
                New ServiceHost(GetType(TransportAgentServiceWrapper), New Uri(-1) {})
            _transportAgentService.AddServiceEndpoint(GetType(ITransportAgentService), binding,
                                                      _transportAgentServiceEndPoint)

            _messageProcessorService =
                New ServiceHost(GetType(MessageProcessorServiceWrapper), New Uri(-1) {})
            _messageProcessorService.AddServiceEndpoint(GetType(IMessageProcessorService), binding,
                                                        _messageProcessorServiceEndPoint)


            Log.Debug("Opening transport agent service host at {0}", _transportAgentServiceEndPoint)
            _transportAgentService.Open()

            Log.Debug("Opening message processor agent service host at {0}", _messageProcessorServiceEndPoint)
            ' If this Open throws, the transport agent host is already open. The catch only logs
            ' and rethrows, which leaves cleanup to Start's catch or to the next call here, since
            ' that call closes both hosts first.
            _messageProcessorService.Open()

            Log.Info("Transport agent service host succesfully opened at {0}",
                        _transportAgentServiceEndPoint)
            Log.Info("Message processor agent service host succesfully opened at {0}",
                        _messageProcessorServiceEndPoint)
        Catch e As Exception
            Log.Error(e, "OpenTransportAgentService: Failed to open transport agent service host")
            Throw
        End Try
    End Sub

    Private Sub CloseTransportAgentService()
        If _transportAgentService Is Nothing Then Return
        Try
            Log.Debug("Closing tranport agent service host")
            _transportAgentService.Close()
        Catch ex As Exception
            Log.Warn(ex, "Failed to close transport agent service host")
        End Try
        ' The field is cleared even when Close threw, so a later open always builds a new host.
        _transportAgentService = Nothing
    End Sub

    Private Sub CloseMessageProcessorService()
        If _messageProcessorService Is Nothing Then Return
        Try
            Log.Debug("Closing tranport agent service host")
            _messageProcessorService.Close()
        Catch ex As Exception
            Log.Warn(ex, "Failed to close transport agent service host")
        End Try
        _messageProcessorService = Nothing
    End Sub

    Public Class ServiceStackLogFactory
        Implements ServiceStack.Logging.ILogFactory
        Public Function GetLogger(typeName As String) As ServiceStack.Logging.ILog _
            Implements ServiceStack.Logging.ILogFactory.GetLogger
            ' Each ServiceStack logger is named after the requested type with an ApiHost- prefix.
            Return New ServiceStackLogWrapper(Global.GALVENO.MailPolicy.Core.Logging.LogManager.GetLogger("ApiHost-" & typeName))
        End Function


        Public Function GetLogger(type As Type) As ServiceStack.Logging.ILog _
            Implements ServiceStack.Logging.ILogFactory.GetLogger
            Return New ServiceStackLogWrapper(Global.GALVENO.MailPolicy.Core.Logging.LogManager.GetLogger("ApiHost-" & type.Name))
        End Function
    End Class


    Public Class ServiceStackLogWrapper
        Implements ServiceStack.Logging.ILog

        Private ReadOnly _log As ILogger


        Public Sub New(log As ILogger)
            _log = log
        End Sub

        Public Sub Debug(message As Object) Implements ServiceStack.Logging.ILog.Debug
            ' Formatting through {0} turns any message object into its string form, and a Nothing
            ' message into an empty string.
            _log.Debug(String.Format("{0}", message))
        End Sub

        Public Sub Debug(message As Object, exception As Exception) Implements ServiceStack.Logging.ILog.Debug
            _log.Debug(exception, String.Format("{0}", message))
        End Sub

        Public Sub DebugFormat(format As String, ParamArray args() As Object) _
            Implements ServiceStack.Logging.ILog.DebugFormat
            _log.Debug(format, args)
        End Sub

        Public Sub [Error](message As Object) Implements ServiceStack.Logging.ILog.Error
            _log.Error(String.Format("{0}", message))
        End Sub

        Public Sub [Error](message As Object, exception As Exception) _
            Implements ServiceStack.Logging.ILog.Error
            _log.Error(exception, String.Format("{0}", message))
        End Sub

        Public Sub ErrorFormat(format As String, ParamArray args() As Object) _
            Implements ServiceStack.Logging.ILog.ErrorFormat
            _log.Error(format, args)
        End Sub

        Public Sub Fatal(message As Object) Implements ServiceStack.Logging.ILog.Fatal
            _log.Fatal(String.Format("{0}", message))
        End Sub

        Public Sub Fatal(message As Object, exception As Exception) _
            Implements ServiceStack.Logging.ILog.Fatal
            _log.Fatal(exception, String.Format("{0}", message))
        End Sub

        Public Sub FatalFormat(format As String, ParamArray args() As Object) _
            Implements ServiceStack.Logging.ILog.FatalFormat
            _log.Fatal(format, args)
        End Sub

        Public Sub Info(message As Object) Implements ServiceStack.Logging.ILog.Info
            ' ServiceStack Info messages, including InfoFormat calls, are written at Debug level,
            ' so they appear only where Debug logging is enabled.
            _log.Debug(String.Format("{0}", message))
        End Sub

        Public Sub Info(message As Object, exception As Exception) _
            Implements ServiceStack.Logging.ILog.Info
            _log.Debug(exception, String.Format("{0}", message))
        End Sub

        Public Sub InfoFormat(format As String, ParamArray args() As Object) _
            Implements ServiceStack.Logging.ILog.InfoFormat
            _log.[Debug](format, args)
        End Sub

        ReadOnly Property IsDebugEnabled() As Boolean Implements ServiceStack.Logging.ILog.IsDebugEnabled
            Get
                ' This returns True whatever the wrapped logger's level, so ServiceStack builds
                ' its debug messages even when they will be filtered out.
                Return True
            End Get
        End Property

        Public Sub Warn(message As Object) Implements ServiceStack.Logging.ILog.Warn
            _log.Warn(String.Format("{0}", message))
        End Sub

        Public Sub Warn(message As Object, exception As Exception) _
            Implements ServiceStack.Logging.ILog.Warn
            _log.Warn(exception, String.Format("{0}", message))
        End Sub

        Public Sub WarnFormat(format As String, ParamArray args() As Object) _
            Implements ServiceStack.Logging.ILog.WarnFormat
            _log.Warn(format, args)
        End Sub
    End Class

    ''' <summary>
    ''' Check whether the pipe channels open ok from MailPolicy services. Ping the
    ''' transport agent service in MailPolicy webservice. Unless there was an exception
    ''' the pipes are ok.
    ''' </summary>
    Private Async Function PipeChecker(cancellationToken As System.Threading.CancellationToken) _
                        As Task
        ' The ten-second pause before the first ping gives the newly opened hosts time to accept
        ' connections. A cancellation during this pause ends the task at once.
        Await Task.Delay(10000, cancellationToken)
        ' This counts consecutive failed pings, and a successful ping resets it to zero.
        Dim conFailures As Integer = 0
        Do While Not cancellationToken.IsCancellationRequested
            Try
                Using service = New MessageServiceConnector
                    ' Each round uses a new connector and disposes it, so a broken channel from an
                    ' earlier round is never reused.
                    service.GetRemoteService().Ping()

                    ' The restored message is written only if a lost warning went out before,
                    ' which means at least six failures in a row.
                    If (conFailures > 5) Then _
                        Program.EventViewerLog.Info("Connection to named pipe channel restored")
                    conFailures = 0
                End Using

                'Check pipe channels are still working. Restart if there is an exception.
                Await Task.Delay(4000, cancellationToken)
            Catch ex As Exception
                Log.Debug(ex, "Named pipe connection error")
                conFailures += 1
                ' The counter resets only on a successful ping, so from the sixth consecutive
                ' failure on, every further failure logs a warning and reopens both hosts. For
                ' example, five failed pings are logged only at Debug, and then the sixth and
                ' seventh each trigger a restart.
                If (conFailures > 5) Then
                    Try
                        Program.EventViewerLog.Warn( _
                                 "Connection to named pipe channel lost. Restarting named pipe channels")
                        OpenTransportAgentService()
                    Catch ex2 As Exception
                        Program.EventViewerLog.Warn(ex2, "Failed to restart named pipe channels")
                    End Try
                End If
            End Try
            ' A cancellation during the four-second wait above is caught and counted as a failure.
            ' The counter was just reset, so it cannot reach the restart; this delay then throws
            ' and ends the loop.
            Await Task.Delay(1000, cancellationToken)
        Loop

    End Function

End Class
