' Runs a mail policy server either as a Windows service hosted by Topshelf or as a command-line
' tool that manages an Exchange transport agent, receive connectors and the service itself. Main
' parses switches into the shared Args dictionary. It then either hosts the service, after
' ConfigureLog has built the NLog targets, or runs each requested management command in a fixed
' order and prints the results to the console. An Autofac container is built lazily on first use
' of ProgramContainer, and TestLogTarget and TestModule let tests replace the console log target
' and the container modules before that happens. The Run overloads start a process, possibly this
' executable itself, and return its standard output and exit code, which comes from Result.
Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess
Imports Autofac
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Server.Logging
Imports NLog.Config
Imports NLog.Layouts
Imports NLog.Targets
Imports NLog.Targets.Wrappers
Imports Topshelf

Public Class Program
    Private Sub New()
    End Sub
    Public Shared ServiceState As ServiceControllerStatus = ServiceControllerStatus.Stopped
    ''' <summary>
    ''' When set before ConfigureLog and RunServer, replaces the asynchronous colored console target
    ''' and switches the Topshelf host into test mode.
    ''' </summary>
    Public Shared TestLogTarget As NLog.Targets.Target
    ''' <summary>
    ''' When set, BuildContainer registers only this module instead of scanning this assembly for
    ''' modules.
    ''' </summary>
    Public Shared TestModule As Autofac.Module
    ''' <summary>
    ''' Bound when the type is initialized so ParseArgs can log before Main rebinds it; ConfigureLog
    ''' rebinds it again after NLog is reconfigured.
    ''' </summary>
    Private Shared Log As ILogger = LogManager.GetLogger("Program")
    ''' <summary>
    ''' Stays Nothing until ConfigureLog; its logger name matches the Final rule that sends its
    ''' entries only to the Windows event log.
    ''' </summary>
    Public Shared EventViewerLog As ILogger
    ''' <summary>
    ''' Keys compare case-insensitively, so "-Port", "/port" and CommandNames.Port all reach the
    ''' same entry.
    ''' </summary>
    Public Shared Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Exit code returned by Main; it is set to -1 on a duplicate switch or on any exception Main
    ''' catches.
    ''' </summary>
    Public Shared Result As Integer = 0


    ''' <summary>
    ''' Serializes a MailMessage into MIME bytes through framework-internal members reached by
    ''' reflection: the internal MailWriter is constructed over a new MemoryStream, the non-public
    ''' MailMessage.Send writes into it, and Close ends the writer. The types and methods are looked
    ''' up by name, so if a lookup finds nothing the following call throws.
    ''' </summary>
    Private Shared Function ConvertMailMessageToMemoryStream(message As Net.Mail.MailMessage) As IO.MemoryStream
        Const bindings As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim smtpAssembly As Assembly = GetType(Net.Mail.SmtpClient).Assembly
        Dim result As New IO.MemoryStream()
        Dim mailWriterType As Type = smtpAssembly.GetType("System.Net.Mail.MailWriter")
        Dim mailWriterContructor As ConstructorInfo = mailWriterType.GetConstructor(bindings, Nothing, New Type() {GetType(Stream)}, Nothing)
        Dim mailWriter As Object = mailWriterContructor.Invoke(New Object() {result})
        Dim sendMethod As MethodInfo = GetType(Net.Mail.MailMessage).GetMethod("Send", bindings)
        sendMethod.Invoke(message, New Object() {mailWriter, True, True})
        Dim CloseMethod As MethodInfo = mailWriter.GetType().GetMethod("Close", bindings)
        CloseMethod.Invoke(mailWriter, bindings, Nothing, New Object() {}, Nothing)
        Return result
    End Function

    ''' <summary>
    ''' Switch names that Main looks up in Args, so their case on the command line does not matter.
    ''' </summary>
    Public Class CommandNames
        Private Sub New()
        End Sub
        Public Const GetExchangeVersion As String = "Get-ExchangeVersion"
        Public Const BuildExchangeTransportAgentCommand As String = "Build-ExchangeTransportAgent"
        Public Const Install As String = "Install"
        Public Const Uninstall As String = "Uninstall"
        Public Const UninstallTransportAgentCommand As String = "Uninstall-TransportAgent"
        Public Const InstallTransportAgentCommand As String = "Install-TransportAgent"
        Public Const ReInstallTransportAgentCommand As String = "ReInstall-TransportAgent"
        Public Const TransportAgentFactory As String = "TransportAgentFactory"
        Public Const Name As String = "Name"
        Public Const Port As String = "Port"
        Public Const AssemblyPath As String = "AssemblyPath"
        Public Const GetTransportAgentCommand As String = "Get-TransportAgent"
        Public Const NewReceiveConnectorCommand As String = "New-ReceiveConnector"
        Public Const RemoveReceiveConnectorCommand As String = "Remove-ReceiveConnector"
        Public Const RestartMailPolicyServerCommand As String = "Restart-MailPolicyServer"
        Public Const GetFDQNCommand As String = "Get-FQDN"
    End Class


    ''' <summary>
    ''' Every exception from either branch ends in the single Catch below, and Result is returned as
    ''' the process exit code.
    ''' </summary>
    <MTAThread>
    Public Shared Function Main(ByVal cmdArgs As String()) As Integer
        Try

            ParseArgs(cmdArgs)
            Log = LogManager.GetLogger("Program")
            Log.Debug("{0}", Settings.LogsPath)

            ' Topshelf hosting is chosen when there are no switches, when -servicename is present,
            ' or when the first argument is the word Install or Uninstall in any case; anything
            ' else is a management call. For example "-Get-FQDN" takes the command branch, while
            ' "install -servicename X" goes to Topshelf. cmdArgs(0) is only read once Args is
            ' non-empty, so an empty command line never indexes the array.
            If Not (Args.Count <> 0 AndAlso Not Args.ContainsKey("servicename") AndAlso String.Compare(cmdArgs(0), "Install", True) <> 0) OrElse String.Compare(cmdArgs(0), "Uninstall", True) = 0 Then
                ' Logging is configured before the host starts so Topshelf's own loggers already
                ' fall under the Topshelf* rule.
                ConfigureLog()

                RunServer()
            Else
                ' With -setuplog, every entry goes to one setup.log, and the database start entry
                ' and the normal targets are skipped.
                If Args.ContainsKey("setuplog") Then
                    ConfigureSetupLog(New FileInfo(GetType(Program).Assembly.Location).Directory.FullName)
                Else
                    ServerDb.WriteLog("System", DateTime.Now, CShort(NLog.LogLevel.Info.GetHashCode()), "Program start")
                    ConfigureLog()
                End If
                ' Fills AssemblyPath and Port only when they were not passed, so the lookups of
                ' those keys below always find a value.
                SetDefaultArgs()
                ' Commands run in the order of these checks, not in command-line order, and
                ' several can be combined in one call.
                If Args.ContainsKey("Install-TransportAgent") Then
                    ProgramContainer.Resolve(Of ITransportAgentManager).Installed = True
                End If
                If Args.ContainsKey("Uninstall-TransportAgent") Then
                    ProgramContainer.Resolve(Of ITransportAgentManager).Installed = False
                End If
                ' Reinstalling sets Installed to False and then to True through the same lazily
                ' built container.
                If Args.ContainsKey("ReInstall-TransportAgent") Then
                    ProgramContainer.Resolve(Of ITransportAgentManager).Installed = False
                    ProgramContainer.Resolve(Of ITransportAgentManager).Installed = True
                End If
                If Args.ContainsKey("Build-ExchangeTransportAgent") Then
                    ' AssemblyPath comes from the command line or, by default, from
                    ' Settings.AgentPath.
                    Exchange.AgentManager.Build(Args.Item("AssemblyPath"))
                End If
                ' After any transport agent command, prints the manager's resulting Installed and
                ' Enabled values.
                If {"Install-TransportAgent", "Uninstall-TransportAgent", "ReInstall-TransportAgent", "Build-ExchangeTransportAgent"}.Any(AddressOf Args.ContainsKey) Then
                    Dim manager = ProgramContainer.Resolve(Of ITransportAgentManager)
                    Console.WriteLine("Installed={0} Enabled={1}", manager.Installed, manager.IsEnabled)
                End If
                If Args.ContainsKey(CommandNames.GetExchangeVersion) Then Console.WriteLine(Exchange.Environment.GetExchangeVersion())
                If Args.ContainsKey(CommandNames.GetFDQNCommand) Then Console.WriteLine(Exchange.Environment.GetFQDN())
                ' Prints the Identity and Enabled properties of each transport agent returned by
                ' PowerShell.
                If Args.ContainsKey(CommandNames.GetTransportAgentCommand) Then Exchange.Powershell.GetTransportAgents().ToList().ForEach(Sub(a) Console.WriteLine("{0} Enabled={1}", a.Properties("Identity").Value, a.Properties("Enabled").Value))
                ' When both connector switches are given, removal runs before creation.
                If Args.ContainsKey(CommandNames.RemoveReceiveConnectorCommand) Then Exchange.Powershell.RemoveReceiveConnector()
                ' Port is converted with CInt, so a non-numeric value throws and Main returns -1;
                ' without -Port it is Settings.Instance.ReceiveConnectorPort formatted as text.
                If Args.ContainsKey(CommandNames.NewReceiveConnectorCommand) Then Exchange.Powershell.NewReceiveConnector(CInt(Args(CommandNames.Port)))
                If Args.ContainsKey(CommandNames.NewReceiveConnectorCommand) OrElse Args.ContainsKey(CommandNames.RemoveReceiveConnectorCommand) Then
                    ' Lists the connectors afterwards so the console shows the effect of the
                    ' change.
                    Exchange.Powershell.GetReceiveConnectors().ForEach(Sub(c) Console.WriteLine("{0} Bindings={1}", c.Properties("Identity").Value, c.Properties("Bindings").Value))
                End If
                ' Runs Stop-/Start-Service in a plain shell when the service manager can't do it.
                If Args.ContainsKey(CommandNames.RestartMailPolicyServerCommand) Then
                    ' The runspace is created with the default configuration and opened before
                    ' use; Using disposes it after the restart.
                    Using rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(System.Management.Automation.Runspaces.RunspaceConfiguration.Create())
                        rs.Open()
                        Exchange.Powershell.RestartService(rs, "CIMailPolicy")
                        Console.WriteLine("Restarted CIMailPolicy")
                    End Using
                End If
            End If
        Catch ex As Exception
            ' Writes the full exception to the console, which still works when logging has not
            ' been configured yet.
            Console.WriteLine(LogManager.FormatExceptionString(ex, True, True, True))
            ' Keeps a nonzero code that was already set, such as the one from a duplicate switch.
            If Result = 0 Then
                Result = -1
            End If
            Log.Fatal(ex, "Fatal error")
            ' Waits for Enter while a debugger is attached so the console output stays visible.
            If Debugger.IsAttached Then
                Console.ReadLine()
            End If
        End Try
        Return Result
    End Function


    Private Shared Sub MacroTest()

        Dim mb As New MacroStringBuilder
        mb.SetMacro("subject", "onetwo testvalue_end")
        Dim text As String = "<body> the ##subject=>substring(23;89) text ##subject you want @@subject=>textbetween(one;value) to search @@subject=>substring(1;4) in </body>"
        mb.BuildTextString(text)
    End Sub

    ''' <summary>
    ''' Registers the two event log sources in the Application log. Each source is checked and
    ''' created separately, so a failure on one still lets the other be tried, and failures are only
    ''' logged as warnings. The outer Catch also covers SourceExists itself throwing. "CIMailPolicy"
    ''' is the source that the event log target in ConfigureLog writes with.
    ''' </summary>
    Private Shared Sub EnsureEventLogSourcesExists()
        Try
            If Not EventLog.SourceExists("CIMailPolicyTA") Then
                Log.Debug("Creating EventLog source CIMailPolicyTA")
                Try
                    EventLog.CreateEventSource("CIMailPolicyTA", "Application")
                Catch ex As Exception
                    Log.Warn(ex, "Error on creating EventLog source CIMailPolicyTA")
                End Try
            Else
                Log.Debug("EventLog source CIMailPolicyTA exist")
            End If
            If Not EventLog.SourceExists("CIMailPolicy") Then
                Log.Debug("Creating EventLog source CIMailPolicy")
                Try
                    EventLog.CreateEventSource("CIMailPolicy", "Application")
                Catch ex As Exception
                    Log.Warn(ex, "Error on creating EventLog source CIMailPolicy")
                End Try
            Else
                Log.Debug("EventLog source CIMailPolicy exist")
            End If
        Catch ex As Exception
            Log.Warn(ex, "Failed to check EventLog sources")
        End Try
    End Sub

    ''' <summary>
    ''' Answers any resolve request whose name contains "NLog" with the loaded NLog assembly, and
    ''' returns Nothing for every other name so resolution fails as usual.
    ''' </summary>
    Private Shared Function HandleTypeResolve(ByVal sender As Object, ByVal e As ResolveEventArgs) As System.Reflection.Assembly
        Console.WriteLine("TypeResolve event handler. {0}. Sender:{1}", e.Name, sender)
        If (e.Name.Contains("NLog")) Then
            Return GetType(NLog.Config.ConfigSectionHandler).Assembly
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Turns the command line into Args: a token starting with "-" or "/" becomes a lowercase key
    ''' with an empty value, and a following plain token becomes that key's value. For "-Port 2525
    ''' -Get-FQDN", Args holds port=2525 and get-fqdn with an empty value. A later plain token
    ''' overwrites the earlier value, and a plain token before any switch is stored under the empty
    ''' key. Args is never cleared, so a second call with the same switch throws.
    ''' </summary>
    Public Shared Sub ParseArgs(ByVal cmdArgs As String())
        Dim currentCommand = String.Empty
        For i = 0 To cmdArgs.Length - 1
            If cmdArgs(i).StartsWith("-") Or cmdArgs(i).StartsWith("/") Then
                Dim name = cmdArgs(i).Substring(1).ToLower()
                ' A repeated switch, in either prefix form and any case, sets Result to -1 and
                ' throws, and Main returns that code.
                If (Args.ContainsKey(name)) Then
                    Result = -1
                    Log.Error("ERROR: double argument ""{0}""", name)
                    Throw New ArgumentException("double argument", name)
                End If
                Args.Add(name, "")
                currentCommand = name
            Else
                Args(currentCommand) = cmdArgs(i)
            End If
        Next
    End Sub

    Public Shared Sub SetDefaultArgs()
        SetDefaultArg(CommandNames.AssemblyPath, Settings.AgentPath)
        SetDefaultArg(CommandNames.Port, "{0}", Settings.Instance.ReceiveConnectorPort)
    End Sub

    ''' <summary>
    ''' Adds the formatted value only when the key is absent, so explicit command-line values win;
    ''' SetDefaultArg(Port, "{0}", 25) stores "25" unless -Port was given.
    ''' </summary>
    Public Shared Sub SetDefaultArg(ByVal command As String, ByVal valueFormat As String, ParamArray arguments() As Object)
        If Not Args.ContainsKey(command) Then
            Args.Add(command, String.Format(valueFormat, arguments))
        End If
    End Sub

    ''' <summary>
    ''' Hands control to Topshelf, which reads the process command line itself and installs,
    ''' uninstalls or runs the service CIMailPolicy as LocalSystem with automatic start. The call
    ''' blocks until the host ends.
    ''' </summary>
    Public Shared Sub RunServer()
        HostFactory.Run(
            Sub(x)
                Try

                    ' Test mode is tied to TestLogTarget, so tests that replace logging also run
                    ' the host in test mode.
                    If TestLogTarget IsNot Nothing Then
                        x.UseTestMode()
                    End If
                    x.UseMPLog()
                    ' Topshelf creates a new MainService through ConstructUsing and passes its
                    ' host control to Start and Stop.
                    x.Service(Of MainService)(
                        Sub(s)
                            s.ConstructUsing(
                                Function(hostSettings) New MainService())
                            Try
                                ' An exception from Start becomes False, so Topshelf reports a
                                ' failed start instead of the exception escaping the host.
                                s.WhenStarted(Function(tc, hc)
                                                  Try
                                                      tc.Start(hc)
                                                      Return True
                                                  Catch
                                                      Return False
                                                  End Try
                                              End Function)

                                ' Stop failures are turned into False in the same way.
                                s.WhenStopped(Function(tc, hc)
                                                  Try
                                                      tc.Stop(hc)
                                                      Return True
                                                  Catch
                                                      Return False
                                                  End Try
                                              End Function)
                            Catch ex As Exception
                            End Try
                        End Sub)
                    x.RunAsLocalSystem()
                    x.StartAutomatically()

                    x.SetDescription("GALVENO Mail Policy Server")
                    x.SetDisplayName("GALVENO Mail Policy Server")
                    x.SetServiceName("CIMailPolicy")
                Catch ex As Exception
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Loads each *.dll in the application base directory whose full path, compared without case,
    ''' is not among the loaded assemblies. Files that GetAssemblyName or Load reject, such as
    ''' native DLLs, are skipped.
    ''' </summary>
    Public Shared Sub ForceLoadAllDlls()
        Dim allLoaded As List(Of Assembly) = AppDomain.CurrentDomain.GetAssemblies().ToList()

        Dim allLoadedLocations As String() = allLoaded.Select(Function(loadedAsm) loadedAsm.Location).ToArray()

        Dim allInBasePath As String() = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")

        Dim notYetLoaded As List(Of String) = allInBasePath.Where(Function(file) Not allLoadedLocations.Contains(file, StringComparer.InvariantCultureIgnoreCase)).ToList()

        notYetLoaded.ForEach(Sub(path)
                                 Try
                                     Dim loadedAssembly As Assembly = AppDomain.CurrentDomain.Load(AssemblyName.GetAssemblyName(path))
                                     allLoaded.Add(loadedAssembly)
                                 Catch exception As Exception

                                 End Try
                             End Sub)
    End Sub

    ''' <summary>
    ''' Replaces all logging with a single file target, setup.log under Settings.LogsPath, that
    ''' takes every level from every logger. AutoFlush writes each entry immediately, so the file is
    ''' complete even if an install run ends abruptly.
    ''' </summary>
    Public Shared Sub ConfigureSetupLog(ByVal path As String)

        LogManager.LogFactory = New NLogFactory()
        Dim config As New LoggingConfiguration()
        ' create targets
        Dim fulllogTarget As New NLog.Targets.FileTarget
        fulllogTarget.Layout = "${date:format=HH\:mm\:ss} ${logger} ${message} ${exception:format=tostring} ${exception:format=stacktrace}"
        fulllogTarget.FileName = String.Format("{0}\setup.log", Settings.LogsPath)
        fulllogTarget.CreateDirs = True
        fulllogTarget.AutoFlush = True
        fulllogTarget.ConcurrentWrites = True
        fulllogTarget.EnableFileDelete = True
        config.AddTarget("FullLog", fulllogTarget)

        config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Trace, fulllogTarget))

        NLog.LogManager.Configuration = config

        ' Reload and ReconfigExistingLoggers make loggers created before this call, such as
        ' Program's Log, use the new target.
        NLog.LogManager.Configuration.Reload()
        NLog.LogManager.ReconfigExistingLoggers()
    End Sub

    ''' <summary>
    ''' Builds the runtime logging setup for this project's LogManager and for ServiceStack. Rules
    ''' are checked in order, and the two Final rules keep Topshelf loggers and the EventViewer
    ''' logger away from every later target. A Debug entry from a logger named "X.MessageUpdater"
    ''' reaches the full log, the console, MessageLog and the hourly MessageUpdater file. It does
    ''' not reach the XML "Console" target, which takes Info and above, or the event log, which
    ''' takes Error and above.
    ''' </summary>
    Public Shared Sub ConfigureLog()
        ' The Stopwatcher callback runs when the Using block ends, after Log has been rebound to
        ' the new configuration.
        Using New Stopwatcher(Sub(elapsed) Log.Debug("ConfigureLog: {0:0.00}", elapsed.TotalSeconds))
            LogManager.LogFactory = New NLogFactory()
            ServiceStack.Logging.LogManager.LogFactory = New ApiHost.ServiceStackLogFactory()
            Dim config As New LoggingConfiguration()
            ' create targets
            Dim logColoredConsoleTarget As New ColoredConsoleTarget
            logColoredConsoleTarget.Layout = "${date:format=HH\:mm\:ss} ${logger} ${message} ${exception:format=tostring} ${exception:format=stacktrace}"
            ' The asynchronous wrappers queue up to the given count and discard anything beyond
            ' it, so a burst drops entries instead of blocking the caller.
            Dim logTarget As Target = New AsyncTargetWrapper(logColoredConsoleTarget, 10000, AsyncTargetWrapperOverflowAction.Discard)
            If (TestLogTarget IsNot Nothing) Then
                logTarget = TestLogTarget
            End If
            Dim consoleTarget As New AsyncTargetWrapper(New XmlFileLogTarget With {.Filename = "Console", .Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}"}, 10000, AsyncTargetWrapperOverflowAction.Discard)
            Dim messageLogTarget = MessageLog.Instance
            messageLogTarget.Layout = "${date:format=HH\:mm\:ss} ${logger} ${message} ${exception:format=tostring} ${exception:format=stacktrace}"
            Dim eventLogTarget As New AsyncTargetWrapper(New EventLogTarget With {.Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}", .Source = "CIMailPolicy"}, 10000, AsyncTargetWrapperOverflowAction.Discard)
            ' Columns are tab-separated; MessageId reads the mapped diagnostic context item
            ' messageID, so entries logged without it leave that column empty.
            Dim layout As New csvLayout With {.Delimiter = CsvColumnDelimiterMode.Tab}
            layout.Columns.Add(New CsvColumn With {.Name = "Time", .Layout = "${date:format=HH\:mm\:ss}"})
            layout.Columns.Add(New CsvColumn With {.Name = "MessageId", .Layout = "${mdc:item=messageID}"})
            layout.Columns.Add(New CsvColumn With {.Name = "Source", .Layout = "${logger}"})
            layout.Columns.Add(New CsvColumn With {.Name = "Message", .Layout = "${message} ${exception:format=tostring} ${exception:format=stacktrace}"})

            ' The doubled braces survive String.Format as ${date:...}, so NLog expands the date
            ' itself and starts a new file every hour.
            Dim target As New FileTarget With {.Layout = layout, .FileName = String.Format("{0}\MessageUpdater_${{date:format=yyyyMMddHH}}.log", Settings.LogsPath), .CreateDirs = True, .AutoFlush = False, .ConcurrentWrites = True, .EnableFileDelete = True, .BufferSize = 20480}
            Dim targetAsync As New AsyncTargetWrapper(target, 100000, AsyncTargetWrapperOverflowAction.Discard)

            ' The full log uses the same layout and buffering, with one file per hour in the
            ' FullLog subfolder; the target variable is reused only after targetAsync already
            ' wraps the first FileTarget.
            target = New FileTarget With {.Layout = layout, .FileName = String.Format("{0}\FullLog\${{date:format=yyyyMMdd-HH}}.log", Settings.LogsPath), .CreateDirs = True, .AutoFlush = False, .ConcurrentWrites = True, .EnableFileDelete = True, .BufferSize = 20480}
            Dim fulllogTarget As New AsyncTargetWrapper(target, 100000, AsyncTargetWrapperOverflowAction.Discard)

            Dim topshelfLoggingRule As New LoggingRule("Topshelf*", NLog.LogLevel.Trace, logTarget)
            topshelfLoggingRule.Final = True
            config.LoggingRules.Add(topshelfLoggingRule)

            ' Entries from EventViewerLog go only to the Windows event log.
            config.LoggingRules.Add(New LoggingRule("EventViewer", NLog.LogLevel.Trace, eventLogTarget) With {.Final = True})

            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Trace, fulllogTarget))

            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Trace, logTarget))

            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Info, consoleTarget))
            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Trace, messageLogTarget))
            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Error, eventLogTarget))
            config.LoggingRules.Add(New LoggingRule("*MessageUpdater*", NLog.LogLevel.Trace, targetAsync))

            NLog.LogManager.Configuration = config

            NLog.LogManager.Configuration.Reload()
            NLog.LogManager.ReconfigExistingLoggers()
            ' Both loggers are fetched again so they come from the factory installed above.
            Log = LogManager.GetLogger("Program")
            EventViewerLog = LogManager.GetLogger("EventViewer")

        End Using
        ' Runs after the configuration so its debug and warning entries reach the new targets.
        EnsureEventLogSourcesExists()
    End Sub

    ''' <summary>
    ''' Holds the container that ProgramContainer builds on first access and returns on every later
    ''' access.
    ''' </summary>
    Private Shared _programContainer As Autofac.IContainer
    Public Shared ReadOnly Property ProgramContainer As Autofac.IContainer
        Get
            If _programContainer Is Nothing Then
                _programContainer = BuildContainer()
            End If

            Return _programContainer
        End Get
    End Property

    ''' <summary>
    ''' Registers either TestModule alone or every Autofac module found in this assembly, then
    ''' builds the container and logs the build time at Debug.
    ''' </summary>
    Public Shared Function BuildContainer() As Autofac.IContainer
        Dim container As Autofac.IContainer
        Using New Stopwatcher(Sub(elapsed) Log.Debug("BuildContainer: {0:0.00}", elapsed.TotalSeconds))
            Dim builder As New Autofac.ContainerBuilder()
            If TestModule IsNot Nothing Then
                builder.RegisterModule(TestModule)
            Else
                Dim srvinteract As Assembly = GetType(Program).Assembly
                builder.RegisterAssemblyModules(srvinteract)
            End If
            container = builder.Build()
        End Using
        Return container
    End Function


    ''' <summary>
    ''' Starts filename with command and the args as one argument string, waits for it to exit, and
    ''' returns its exit code, with its standard output in output. The args are joined, trimmed and
    ''' added after a space: command "-Port" with args {"2525"} gives "-Port 2525". The working
    ''' directory is the folder of the executable.
    ''' </summary>
    Public Shared Function Run(ByVal filename As String, ByRef output As String, command As String, ParamArray args() As String) As Integer
        Try
            Dim start As Diagnostics.ProcessStartInfo = New ProcessStartInfo(filename, String.Format("{0} {1}", command, If(args IsNot Nothing, String.Join(" ", args), "").Trim()))
            start.WorkingDirectory = System.IO.Path.GetDirectoryName(start.FileName)
            start.CreateNoWindow = True
            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            Using proc = System.Diagnostics.Process.Start(start)

                ' Standard output is read to the end before WaitForExit, so a child that fills the
                ' pipe cannot block both processes.
                output = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                Return proc.ExitCode
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Works like the overload above but starts this program's own executable, so Run(out,
    ''' "-Get-FQDN") reaches Main's command branch, puts the printed FQDN in output and returns
    ''' Result as the exit code.
    ''' </summary>
    Public Shared Function Run(ByRef output As String, command As String, ParamArray args() As String) As Integer
        Try
            Dim start As Diagnostics.ProcessStartInfo = New ProcessStartInfo(GetType(Program).Assembly.Location, String.Format("{0} {1}", command, If(args IsNot Nothing, String.Join(" ", args), "").Trim()))
            start.WorkingDirectory = System.IO.Path.GetDirectoryName(start.FileName)
            start.CreateNoWindow = True
            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            Using proc = System.Diagnostics.Process.Start(start)

                output = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                Return proc.ExitCode
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Folder that contains this program's assembly.
    ''' </summary>
    Public Shared ReadOnly Property Path As String
        Get
            Return New FileInfo(GetType(Program).Assembly.Location).Directory.FullName
        End Get
    End Property
End Class
