' MainService runs the mail policy server under the Topshelf host, resolving its components from
' the shared Autofac lifetime scope. Start only launches a background thread and returns. The
' thread's DelayedStart configures logging, cleans the log and queue folders, writes any missing
' default disclaimer files, and starts the API host and processor manager. It then hands message
' updating either to a separate Windows service or to the in-process updater. Stop waits briefly
' for that thread and then stops each component on its own, and MessageProcessorServiceWrapper
' forwards every IMessageProcessorService call to an instance resolved from the same scope.
Imports GALVENO.MailPolicy.Core
Imports System.ServiceProcess
Imports GALVENO.MailPolicy.Core.Logging
Imports Topshelf
Imports System.Threading
Imports System.IO
Imports Autofac

Public Class MainService
    Private _appHost As ApiHost
    Private _agentManager As ITransportAgentManager
    Private _messageProcessorProvider As IMessageProcessorProvider
    Private _messageProcessorManager As IMessageProcessorManager
    Private _messageUpdaterService As MessageUpdaterServiceZip
    ''' <summary>
    ''' Saved by Start. A failed startup calls Stop(Nothing), which uses this to ask the host to
    ''' stop, so Start must have run first.
    ''' </summary>
    Private _hc As HostControl
    ''' <summary>
    ''' Shared, so the shared helpers below log through it too. DelayedStart fetches it again after
    ''' ConfigureLog so later messages go through the configured logging.
    ''' </summary>
    Friend Shared Log As ILogger = LogManager.GetLogger("Server")

    ''' <summary>
    ''' Becomes True only at the end of a startup in which no step threw, and stays False after a
    ''' failed one.
    ''' </summary>
    Public Property IsStarted As Boolean = False

    ''' <summary>
    ''' Kept so Stop can wait for, or abort, a startup that is still running.
    ''' </summary>
    Private _startupThread As Thread


    Public Sub Start(hc As HostControl)
        _hc = hc
        _startupThread = New Thread(
            Sub(f)
                ' Marked as a background thread so an unfinished startup does not keep the process
                ' alive when it exits.
                Thread.CurrentThread.IsBackground = True
                DelayedStart()
            End Sub)
        _startupThread.Start()

        ServiceState = ServiceControllerStatus.StartPending
    End Sub


    Private Sub DelayedStart()
        ' The Stopwatcher reports the elapsed time when the Using block ends, so failed startups
        ' are timed too.
        Using New Stopwatcher(Sub(f) Log.Debug("Startup time: {0:0.00}", f.TotalSeconds))
            Try
            ConfigureLog()
            Log = LogManager.GetLogger("Server")
            Settings.UpdateCurrentUser()
            Log.Debug("Service User:{0}\{1}", Environment.UserDomainName, Environment.UserName)

            ' The Active Directory cache service is started before any component that takes
            ' requests is resolved or started.
            AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of ActiveDirectoryCacheService).Start()
            _appHost = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of ApiHost)
            _agentManager = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of ITransportAgentManager)
            _messageProcessorProvider = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of IMessageProcessorProvider)
            _messageProcessorManager = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of IMessageProcessorManager)
            _messageUpdaterService = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of MessageUpdaterServiceZip)

            ' Both cleanups run before the processor manager starts, so files left in the queue
            ' folder by an earlier run are gone before processing begins.
            CleanLogs()
            CleanIncoming()
            EnsureDefaultDisclaimerExist()
            ' Registers the MIME address parser with AddressItem before any message can be
            ' processed.
            AddressItem.AddEmailParser(AddressOf MimeAddressItem.ParseAddressItem)

                Dim apihostUrl As String = "http://localhost:32345/"
                ' Init must come before Start. The API host listens only on the local loopback
                ' address.
                _appHost.Init()
                _appHost.Start(apihostUrl)
                _messageProcessorManager.Start()

                ' Setting Installed to True attempts the install, and reading it back checks the
                ' result. If it is still False, startup continues without a further message.
                If Not _agentManager.Installed Then
                    Log.Warn("Transport agent is not installed. Trying install")
                    _agentManager.Installed = True
                    If _agentManager.Installed Then
                        Log.Info("Transport agent installed succesfully")
                    End If
                End If

                ' When the separate updater service is not installed, updating runs inside this
                ' process. Otherwise that service is started and the in-process updater stays
                ' idle.
                If Not IsMessageUpdaterServiceExist() Then
                    Log.Error("Message Updater service is not found in system. Message updating will be performed from MailPolicy server service")
                    _messageUpdaterService.Start()
                Else
                    TryStartMessageUpdaterService()
                End If

                ServiceState = ServiceControllerStatus.Running
                IsStarted = True
                EventViewerLog.Info("GALVENO-Mail-Policy server started succesfully")
            Catch ex As Exception
                Log.[Error](ex, "Failed to start service. Mailpolicy will be shutted down")
                ' Passing Nothing makes Stop only ask the host to stop the service, instead of
                ' tearing components down here.
                [Stop](Nothing)
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' With Nothing, from a failed startup, this just sets StopPending and asks the host to stop.
    ''' With the host's control it performs the real shutdown.
    ''' </summary>
    Public Sub [Stop](hc As HostControl)
        ServiceState = ServiceControllerStatus.StopPending

        If hc Is Nothing Then
            _hc.[Stop]()
            Return
        End If

        Try
            If _startupThread IsNot Nothing AndAlso _startupThread.IsAlive Then
                Log.Debug("Wait starup thread")
                ' Gives the startup thread up to 5000 ms to finish before aborting it. Any
                ' exception from the wait or the abort is logged at debug level and shutdown goes
                ' on.
                If Not _startupThread.Join(5000) Then
                    Log.Debug("Abort starup thread")
                    _startupThread.Abort()
                End If
            End If
        Catch ex As System.Exception
            Log.Debug(ex, "Wait starup thread failed")
        End Try

        ' Each call is guarded on its own, so one failure does not skip the rest. The API host
        ' stops first, so no new requests arrive while processing shuts down.
        StopComponent("api host", Sub() _appHost.[Stop]())
        StopComponent("message processor manager", Sub() _messageProcessorManager.Stop())
        StopComponent("message processor provider", Sub() _messageProcessorProvider.[Stop]())
        StopComponent("message updater", Sub() _messageUpdaterService.Stop())
        ' The separate updater service is stopped together with this one, matching its start in
        ' DelayedStart.
        TryStopMessageUpdaterService()

        ' Set even when some components failed to stop, since StopComponent only logs those
        ' failures.
        ServiceState = ServiceControllerStatus.Stopped
    End Sub

    ''' <summary>
    ''' Runs one stop action and logs any exception instead of rethrowing it. A component that
    ''' startup never resolved is still Nothing, so its call throws and is only logged here.
    ''' </summary>
    Private Sub StopComponent(name As String, action As System.Action)
        Try
            action()
        Catch ex As Exception
            Log.[Error](ex, "Failed to stop " & name)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes every file directly inside the queue folder, without recursing. A file that cannot
    ''' be deleted is skipped, and a missing folder ends the method silently.
    ''' </summary>
    Friend Sub CleanIncoming()
        Try
            Dim incomingFiles = Directory.GetFiles(Settings.QueuePath, "*.*").ToList()
            incomingFiles.ForEach(
                Sub(f)
                    Try
                        File.Delete(f)
                    Catch
                    End Try
                End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Two passes over all *.log files under the logs folder, subfolders included. The first
    ''' removes files older than LogMaxDays, and the second trims the rest to LogMaxSize. Any error
    ''' outside the per-file handlers is swallowed.
    ''' </summary>
    Public Shared Sub CleanLogs()
        Try
            Dim logFiles = Directory.GetFiles(Settings.LogsPath, "*.log", SearchOption.AllDirectories) _
                                .Select(Function(f) New FileInfo(f))
            ' Age is measured from the last write. With LogMaxDays = 30, a file last written 31
            ' days ago is deleted and one written 29 days ago is kept.
            Dim deletingFiles = logFiles.Where(Function(f) DateTime.Now.Subtract(f.LastWriteTime).TotalDays > Settings.Instance.LogMaxDays) _
                .OrderBy(Function(f) f.LastWriteTime).ToList()
            deletingFiles.ForEach(
                Sub(f)
                    Log.Debug("Deleting log file {0}", f.FullName)
                    Try
                        f.Delete()
                    Catch ex As Exception
                        Log.Warn(ex, "Failed deleteing log file {0}", f.Name)
                    End Try
                End Sub)

            If Settings.Instance.LogMaxSize > 0 Then
                ' The folder is listed again so files removed by the age pass are not counted in
                ' the size total.
                logFiles = Directory.GetFiles(Settings.LogsPath, "*.log", SearchOption.AllDirectories) _
                                .Select(Function(f) New FileInfo(f))
                ' Sorted oldest first, so the size pass always removes the oldest remaining file.
                Dim logFilesList = logFiles.OrderBy(Function(f) f.LastWriteTime).ToList()
                While logFilesList.Any AndAlso Settings.Instance.LogMaxSize > 0
                    Dim totalBytes = logFilesList.Sum(Function(f) f.Length)
                    ' LogMaxSize counts units of 1,000,000 bytes. For files of 4, 3 and 2 MB
                    ' (oldest first) and a limit of 5, the total of 9 exceeds 5, so the 4 MB file
                    ' goes. The new total of 5 is not above 5, so the loop stops.
                    If (totalBytes / 1000000) > Settings.Instance.LogMaxSize Then
                        Dim f = logFilesList.First
                        Try
                            Log.Debug("Deleting log file {0}", f.FullName)
                            File.Delete(f.FullName)
                            logFilesList.Remove(f)
                        Catch ex As Exception
                            Log.Warn(ex, "Failed deleteing log file {0}", f.FullName)
                            ' Stops the pass on a failed delete, because the same oldest file
                            ' would otherwise be tried again on every turn.
                            Exit While
                        End Try
                    Else
                        Exit While
                    End If
                End While
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes each default disclaimer file from the embedded resources only when it is missing, so
    ''' existing files are never overwritten. Settings are saved once if anything was written. An
    ''' exception stops the method silently, leaving later files unwritten and settings unsaved.
    ''' </summary>
    Public Shared Sub EnsureDefaultDisclaimerExist()
        Try
            Dim saveFlag As Boolean = False
            ' EnsureDirectoryExist returns the path that the file names below are built on.
            Dim disclaimerPath As String = Functions.EnsureDirectoryExist(Settings.Instance.DisclaimerOptions.Path)
            Dim fileName As String = $"{disclaimerPath}\Disclaimer.txt"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.Disclaimer)
                saveFlag = True
            End If
            fileName = $"{disclaimerPath}\Disclaimer.htm"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.Disclaimer2)
                saveFlag = True
            End If
            fileName = $"{disclaimerPath}\Disclaimer.rtf"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.Disclaimer1)
                saveFlag = True
            End If


            fileName = $"{disclaimerPath}\__intern.htm"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.__intern)
                saveFlag = True
            End If
            fileName = $"{disclaimerPath}\__intern.txt"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.__intern1)
                saveFlag = True
            End If
            fileName = $"{disclaimerPath}\__intern.rtf"
            If Not File.Exists(fileName) Then
                File.WriteAllText(fileName, My.Resources.__intern2)
                saveFlag = True
            End If

            ' The image resource is written out in JPEG format.
            fileName = IO.Path.Combine(disclaimerPath, "bralaria.jpg")
            If Not File.Exists(fileName) Then
                My.Resources.bralaria.Save(fileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                saveFlag = True
            End If


            If saveFlag Then
                Settings.Save()
            End If
        Catch
        End Try
    End Sub


    Public Sub ResetStatistic()
        ' Statistics are held and reset by ServerDb. This method only delegates to it.
        ServerDb.Reset()
    End Sub


    ''' <summary>
    ''' Looks for the updater service by an exact, case-sensitive name match. Exceptions from
    ''' listing services other than NotImplementedException reach the caller.
    ''' </summary>
    Public Shared Function IsMessageUpdaterServiceExist() As Boolean
        Dim services As ServiceController()
        Try
            services = ServiceController.GetServices()
        Catch ex As NotImplementedException
            ' Mono lists no services, so there is no updater service to hand the work to.
            Return False
        End Try
        Dim svc = services.FirstOrDefault(Function(f) f.ServiceName = "CIMailPolicyMU")
        Return svc IsNot Nothing
    End Function

    ''' <summary>
    ''' Sends a start request only when the service is not already Running. Start does not wait for
    ''' the service to come up, and errors are logged, not thrown.
    ''' </summary>
    Public Shared Sub TryStartMessageUpdaterService()
        Try
            Dim services = ServiceController.GetServices()
            Dim svc = services.FirstOrDefault(Function(f) f.ServiceName = "CIMailPolicyMU")
            If svc IsNot Nothing Then
                If svc.Status <> ServiceControllerStatus.Running Then
                    svc.Start()
                End If
            End If
        Catch ex As Exception
            Log.[Error](ex, "Error on start Message Updater Service")
        End Try
    End Sub

    ''' <summary>
    ''' Sends a stop request unless the service is already Stopped. Errors, including the service
    ''' being absent from the list, are logged and never thrown.
    ''' </summary>
    Public Shared Sub TryStopMessageUpdaterService()
        Try
            Dim services = ServiceController.GetServices()
            Dim svc = services.FirstOrDefault(Function(f) f.ServiceName = "CIMailPolicyMU")
            If svc IsNot Nothing Then
                If svc.Status <> ServiceControllerStatus.Stopped Then
                    svc.Stop()
                End If
            End If
        Catch ex As Exception
            Log.[Error](ex, "Error on stop Message Updater Service")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the counters in order. If a read throws, the fields already set are kept and the rest
    ''' keep their default values.
    ''' </summary>
    Public Function GetStatistic() As StatisticsInfo
        Dim info As New StatisticsInfo
        Try
            info.ProcessedMessages = ServerDb.Processed
            info.ProcessedMessagesHour = ServerDb.ProcessedHour
            info.ProcessedMessages24Hour = ServerDb.Processed24Hour

            info.Errors = ServerDb.Failed
            info.ErrorsHour = ServerDb.FailedHour
            info.Errors24Hour = ServerDb.Failed24Hour

            info.SkippedMessages = ServerDb.Skipped
            info.SkippedMessagesHour = ServerDb.SkippedHour
            info.SkippedMessages24Hour = ServerDb.Skipped24Hour

            Return info
        Catch
            Return info
        End Try
    End Function

    ''' <summary>
    ''' Does anything only while a debugger is attached. For a run over 5 seconds it writes a report
    ''' listing step times slowest first, a line of asterisks, then the same steps in recorded
    ''' order.
    ''' </summary>
    Public Shared Sub OnMessageProcessed(processId As String, timer As Stopwatcher)
        If Debugger.IsAttached Then
            Try
                If (timer.Elapsed.TotalSeconds > 5) Then
                    ' Whole seconds, a timestamp and a hash of the process id keep file names
                    ' apart. For example, 7.4 s gives a name starting with 7SEC_.
                    Dim fileName As String = $"c:\masstest\{CInt(timer.Elapsed.TotalSeconds)}SEC_{Date.Now:yyyyMMddHHmmss}_{Functions.GetMd5Hash(processId)}.stat"
                    File.AppendAllLines(fileName, timer.ProcessList.OrderByDescending(Function(f) f.Time.TotalSeconds).Select(Function(f) $"{f.Time.TotalSeconds:0.00} {f.Name}"))
                    File.AppendAllText(fileName, "***********************************************************************")
                    File.AppendAllLines(fileName, timer.ProcessList.Select(Function(f) $"{f.Time.TotalSeconds:0.00} {f.Name}"))
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class

''' <summary>
''' Resolves the real service from the Autofac lifetime scope when constructed, so that scope must
''' already be built. Every member forwards the call unchanged.
''' </summary>
Public Class MessageProcessorServiceWrapper
    Implements IMessageProcessorService

    Private Shared _log As ILogger = LogManager.GetLogger("MessageProcessorServiceWrapper")
    Private _service As IMessageProcessorService

    Sub New()
        _service = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of IMessageProcessorService)
    End Sub

    Public Function EndMessageProcess(request As EndMessageProcessRequest) As EndMessageProcessResponse _
                                                                                          Implements IMessageProcessorService.EndMessageProcess
        Return _service.EndMessageProcess(request)
    End Function

    Public Function GetMessage(request As GetMessageRequest) As GetMessageResponse _
                                                                Implements IMessageProcessorService.GetMessage
        Return _service.GetMessage(request)
    End Function

    Public Function Ping() As Boolean _
                       Implements IMessageProcessorService.Ping
        Return _service.Ping()
    End Function

    Public Function ProcessMessage(request As ProcessMessageRequestNew) As ProcessMessageResponseNew _
                                                                           Implements IMessageProcessorService.ProcessMessage
        Return _service.ProcessMessage(request)
    End Function

    Public Function SendMessage(request As SendMessageRequest) As SendMessageResponse _
                                                                        Implements IMessageProcessorService.SendMessage
        Return _service.SendMessage(request)
    End Function

    Public Function StartMessageProcess(request As StartMessageProcessRequest) As StartMessageProcessResponse _
                                                                                        Implements IMessageProcessorService.StartMessageProcess
        Return _service.StartMessageProcess(request)
    End Function

    ''' <summary>
    ''' This member satisfies IRemoteLog, which IMessageProcessorService brings in, and forwards the
    ''' log item as is.
    ''' </summary>
    Public Sub Log(logItem As RemoteLogItem) Implements IRemoteLog.Log
        _service.Log(logItem)
    End Sub
End Class
