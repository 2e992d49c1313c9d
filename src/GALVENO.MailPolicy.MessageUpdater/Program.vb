' Runs a Topshelf Windows service whose start and stop are passed on to a
' MessageUpdaterServiceZip, which is resolved from a shared Autofac lifetime scope. Main sets up
' NLog before anything else. It then gives Topshelf a configurator that builds MainService, wires
' start and stop callbacks that turn exceptions into False, and sets the service's account, start
' mode and names. Run starts this same executable again with a command line and captures its
' standard output, and Path returns the folder of that executable.
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Server
Imports GALVENO.MailPolicy.Server.Logging
Imports Topshelf
Imports System.ComponentModel
Imports System.IO
Imports Autofac

Public Class MainService
    ''' <summary>
    ''' Set only by Start, and used by Stop when Stop is called without a host control, so Start
    ''' must have run first.
    ''' </summary>
    Private _hc As HostControl
    Private _messageUpdaterService As MessageUpdaterServiceZip

    Public Sub Start(hc As HostControl)
        _hc = hc
        ' The resolve happens on every Start, so AutofacHostBuilderConfigurator.LifetimeScope must
        ' already be built when Topshelf calls the start callback.
        _messageUpdaterService =
            AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of MessageUpdaterServiceZip)
        _messageUpdaterService.Start()
    End Sub

    ''' <summary>
    ''' A Nothing argument asks the stored Topshelf host to stop and returns early, leaving the
    ''' updater service running until Topshelf calls back. A real host control stops the updater
    ''' directly.
    ''' </summary>
    Public Sub [Stop](hc As HostControl)
        If hc Is Nothing Then
            _hc.Stop()
            Exit Sub
        End If
        _messageUpdaterService.Stop()
    End Sub
End Class
Public Class Program
    Private Shared Log As ILogger

    <MTAThread>
    Public Shared Function Main(cmdArgs As String()) As Integer
        ConfigureLog()

        ' The Integer returned by HostFactory.Run becomes the process exit code.
        Return HostFactory.Run(Sub(x As HostConfigurators.HostConfigurator)
                                   Try
                                       x.UseMPLog()
                                       x.Service(Of MainService)(
                                       Sub(s As ServiceConfigurators.ServiceConfigurator(Of MainService))
                                           s.ConstructUsing(Function() New MainService)
                                           Try
                                               ' Returning False tells Topshelf that the start
                                               ' failed. The exception is discarded without being
                                               ' logged.
                                               s.WhenStarted(Function(tc As MainService, hc As HostControl)
                                                                 Try
                                                                     tc.Start(hc)
                                                                     Return True
                                                                 Catch ex As Exception
                                                                     Return False
                                                                 End Try
                                                             End Function)
                                               s.WhenStopped(Function(tc As MainService, hc As HostControl)
                                                                 Try
                                                                     tc.Stop(hc)
                                                                     Return True
                                                                 Catch ex As Exception
                                                                     Return False
                                                                 End Try
                                                             End Function)
                                           Catch ex As Exception
                                           End Try
                                       End Sub)
                                       x.RunAsLocalSystem()
                                       x.StartAutomatically()
                                       x.SetDescription("GALVENO Mail Policy Message Updater")
                                       x.SetDisplayName("GALVENO Mail Policy Message Updater")
                                       x.SetServiceName("CIMailPolicyMU")
                                   Catch ex As Exception
                                   End Try
                               End Sub)
    End Function

    Public Shared Sub ConfigureLog()
        ' The Stopwatcher reports elapsed seconds through Log when it is disposed, so Log has to
        ' be assigned before the end of this Using block.
        Using New Stopwatcher(Sub(t) Log.Debug("ConfigureLog: {0:0.00}", t.TotalSeconds))
            LogManager.LogFactory = New NLogFactory

            Dim config = New NLog.Config.LoggingConfiguration()
            ' Each async wrapper queues up to 10000 events and drops new events when the queue is
            ' full, so logging never blocks the caller.
            Dim coloredConsoleWrapper As NLog.Targets.Target = New NLog.Targets.Wrappers.AsyncTargetWrapper(
            New NLog.Targets.ColoredConsoleTarget() With {.Layout = "${date:format=HH\:mm\:ss} ${logger} ${message} ${exception:format=tostring} ${exception:format=stacktrace}"}, 10000,
            Global.NLog.Targets.Wrappers.AsyncTargetWrapperOverflowAction.Discard)
            Dim consoleWrapper As NLog.Targets.Target = New NLog.Targets.Wrappers.AsyncTargetWrapper(
            New XmlFileLogTarget() With {.Filename = "Console", .Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}"}, 10000,
            Global.NLog.Targets.Wrappers.AsyncTargetWrapperOverflowAction.Discard)
            Dim eventLogWrapper As NLog.Targets.Target = New NLog.Targets.Wrappers.AsyncTargetWrapper(
            New NLog.Targets.EventLogTarget() With {.Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}", .Source = "CIMailPolicy"}, 10000,
            Global.NLog.Targets.Wrappers.AsyncTargetWrapperOverflowAction.Discard)
            ' Tab-separated columns include the messageID value from the mapped diagnostic
            ' context, which stays blank unless a caller has set it.
            Dim cl = New NLog.Layouts.CsvLayout() With {.Delimiter = NLog.Layouts.CsvColumnDelimiterMode.Tab}
            cl.Columns.Add(New NLog.Layouts.CsvColumn With {.Name = "Time", .Layout = "${date:format=HH\:mm\:ss}"})
            cl.Columns.Add(New NLog.Layouts.CsvColumn With {.Name = "MessageId", .Layout = "${mdc:item=messageID}"})
            cl.Columns.Add(New NLog.Layouts.CsvColumn With {.Name = "Source", .Layout = "${logger}"})
            cl.Columns.Add(New NLog.Layouts.CsvColumn With {.Name = "Message", .Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}"})

            ' The doubled braces escape String.Format and leave an NLog date layout behind. For
            ' example, a LogsPath of C:\Logs gives
            ' C:\Logs\MessageUpdater_${date:format=yyyyMMddHH}.log, which produces one file per
            ' hour.
            Dim messageUpdaterLogFile = String.Format("{0}\MessageUpdater_${{date:format=yyyyMMddHH}}.log", Settings.LogsPath)
            ' The file queue is ten times larger than the other queues, and AutoFlush is off, so
            ' writes stay in the 20480-byte buffer until it fills or the file is closed.
            Dim fileWrapper As NLog.Targets.Target = New NLog.Targets.Wrappers.AsyncTargetWrapper(
            New NLog.Targets.FileTarget() With {
            .Layout = cl,
            .FileName = messageUpdaterLogFile,
            .CreateDirs = True,
            .AutoFlush = False,
            .ConcurrentWrites = True,
            .EnableFileDelete = True,
            .BufferSize = 20480
            },
            100000, Global.NLog.Targets.Wrappers.AsyncTargetWrapperOverflowAction.Discard)

            ' Final stops Topshelf events from reaching the later rules, so they never reach the
            ' XML, event log or file targets. This rule must stay first for that to hold.
            Dim rTopshelf As New NLog.Config.LoggingRule("Topshelf*", NLog.LogLevel.Trace, coloredConsoleWrapper) With {.Final = True} ' Topshelf logger spams the console and not interesting
            config.LoggingRules.Add(rTopshelf)
            config.LoggingRules.Add(New NLog.Config.LoggingRule("*", NLog.LogLevel.Trace, coloredConsoleWrapper))
            config.LoggingRules.Add(New NLog.Config.LoggingRule("*", NLog.LogLevel.Info, consoleWrapper))
            config.LoggingRules.Add(New NLog.Config.LoggingRule("*", NLog.LogLevel.Error, eventLogWrapper))
            ' Only loggers whose names contain MessageUpdater are written to the hourly file, at
            ' every level from Trace up.
            config.LoggingRules.Add(New NLog.Config.LoggingRule("*MessageUpdater*", NLog.LogLevel.Trace, fileWrapper))

            NLog.LogManager.Configuration = config
            NLog.LogManager.Configuration.Reload()

            Log = LogManager.GetLogger("Program")
        End Using
    End Sub

    ''' <summary>
    ''' The command and the space-joined args form the argument string. For example, command
    ''' "update" with args {"a","b"} gives "update a b", while no args gives "update " with a
    ''' trailing space, because Trim applies only to the joined args.
    ''' </summary>
    Public Shared Function Run(ByRef output As String, command As String, ParamArray args As String()) As Integer
        Try
            Dim si = New ProcessStartInfo(GetType(Program).Assembly.Location,
                                      String.Format("{0} {1}", command, If(args IsNot Nothing, String.Join(" ", args), "").Trim()))

            ' The child process runs from the executable's folder, whatever the caller's current
            ' directory is.
            si.WorkingDirectory = System.IO.Path.GetDirectoryName(si.FileName)
            si.CreateNoWindow = True
            si.UseShellExecute = False
            si.RedirectStandardOutput = True

            Using proc = Process.Start(si)
                ' Standard output is read to the end before WaitForExit, so a full pipe buffer
                ' cannot leave both processes waiting on each other.
                output = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                Return proc.ExitCode
            End Using
        Catch ex As Exception
            ' The exception is rethrown with its original stack, so callers see any failure to
            ' start or read the process.
            Throw
        End Try
    End Function


    Public Shared ReadOnly Property Path As String
        Get
            ' The directory is derived from the assembly location rather than the working
            ' directory, so it stays correct when the service is started from elsewhere.
            Dim location = GetType(Program).Assembly.Location
            Return New FileInfo(location).Directory.FullName
        End Get
    End Property
End Class
