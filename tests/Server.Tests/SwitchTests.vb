Imports System.IO
Imports System.Threading
Imports Autofac
Imports Microsoft.Win32

''' <summary>
''' Program.Main's one-off switches: in Exchange mode in this process over RunningServer's settings
''' folder and shell state, in SMTP mode through Program.Run.
''' </summary>
<Collection("Server")>
Public Class SwitchTests
    ''' <summary>
    ''' The same exchange-state.xml that RunningServer.Prepare points EXCHANGE_SHELL_STATE to.
    ''' </summary>
    Private ReadOnly _shell As String = Path.Combine(RunningServer.DataPath, "exchange-state.xml")

    ''' <summary>
    ''' Program.Args and Program.Result persist between calls, so they are reset before each Main
    ''' call.
    ''' </summary>
    Private Shared Function RunMain(ByRef output As String, ParamArray args As String()) As Integer
        Program.Args.Clear()
        Program.Result = 0
        Dim console = System.Console.Out
        Dim writer As New StringWriter()
        System.Console.SetOut(writer)
        Try
            ' -setuplog comes first, ahead of the test's switches, on every run.
            Return Program.Main({"-setuplog"}.Concat(args).ToArray())
        Finally
            System.Console.SetOut(console)
            ' Set in Finally, so output holds what was printed even when Main throws.
            output = writer.ToString()
        End Try
    End Function

    <Fact>
    Public Sub VersionAndFqdnArePrinted()
        Dim output As String = Nothing
        ' Mixed "-" and "/" prefixes and mixed case are accepted; the two results come out in
        ' switch order on separate lines.
        Assert.Equal(0, RunMain(output, "-Get-ExchangeVersion", "/get-fqdn"))
        Assert.Contains("15.1" & Environment.NewLine & Net.Dns.GetHostName(), output)
    End Sub

    <Fact>
    Public Sub TransportAgentIsBuiltUninstalledReinstalledAndListed()
        ' A leading "/" marks a switch, so the path is given the Windows way (MONO_IOMAP maps it).
        Dim output As String = Nothing, agent = Path.Combine(RunningServer.DataPath, "agent.dll").Replace("/", "\")
        ' An empty file is enough, since only the path recorded in the shell state is checked.
        File.WriteAllText(agent, "")
        ' The result is checked both in the printed status and in the AssemblyPath kept in the
        ' shell state file.
        Assert.Equal(0, RunMain(output, "-Build-ExchangeTransportAgent", "-AssemblyPath", agent))
        Assert.Contains("Installed=True Enabled=True", output)
        Assert.Contains($"AssemblyPath=""{agent}""", File.ReadAllText(_shell))
        ' Switches in one run apply in order, so the listing after the uninstall must no longer
        ' show the agent.
        Assert.Equal(0, RunMain(output, "-Uninstall-TransportAgent", "-Get-TransportAgent"))
        Assert.Contains("Installed=False Enabled=False", output)
        Assert.DoesNotContain("CIMailPolicyAgent", output)
        Assert.Equal(0, RunMain(output, "-ReInstall-TransportAgent", "-Get-TransportAgent"))
        ' After the reinstall, the status line is followed directly by the agent's own listing
        ' line.
        Assert.Contains("Installed=True Enabled=True" & Environment.NewLine & "CIMailPolicyAgent Enabled=True", output)
    End Sub

    <Fact>
    Public Sub ReceiveConnectorIsCreatedOnItsPortAndRemoved()
        Dim output As String = Nothing
        Assert.Equal(0, RunMain(output, "-New-ReceiveConnector", "-Port", "2626"))
        Assert.Contains("\CIMailPolicyReceiverConnector Bindings=0.0.0.0:2626", output)
        Assert.Equal(0, RunMain(output, "-Remove-ReceiveConnector"))
        Assert.DoesNotContain("CIMailPolicyReceiverConnector", File.ReadAllText(_shell))
        ' The removal lists the connectors first and writes that step to setup.log in the logs
        ' folder.
        Assert.Contains("Getting list of receive connectors", File.ReadAllText(Path.Combine(Settings.LogsPath, "setup.log")))
    End Sub

    <Fact>
    Public Sub RestartMailPolicyServerStopsAndStartsTheService()
        ' before is taken ahead of the run, so a StartTime at or after it shows the service was
        ' really started again.
        Dim output As String = Nothing, before = Date.Now
        Assert.Equal(0, RunMain(output, "-Restart-MailPolicyServer"))
        Assert.Contains("Restarted CIMailPolicy", output)
        Dim service = XDocument.Load(_shell).Descendants("Service").Single(Function(e) e.@Name = "CIMailPolicy")
        Assert.Equal("Running", service.@Status)
        Assert.True(Date.Parse(service.@StartTime) >= before)
    End Sub

    <Fact>
    Public Sub ASwitchGivenTwiceFails()
        Dim output As String = Nothing
        ' The same switch twice, differing only in prefix and case, counts as a duplicate: Main
        ' returns -1 and prints the error.
        Assert.Equal(-1, RunMain(output, "-Get-FQDN", "/GET-fqdn"))
        Assert.Contains("double argument", output)
    End Sub

    ''' <summary>
    ''' In SMTP mode the agent switches reach the event sink; the Exchange-only ones fail without the
    ''' Exchange shell.
    ''' </summary>
    <Fact>
    Public Sub InSmtpModeTheAgentSwitchesReachTheEventSink()
        Dim data = RunningServer.DataPath, store = Path.Combine(data, "bindings-switches.xml"), output As String = Nothing
        Dim product = Registry.LocalMachine.CreateSubKey("SOFTWARE\ci solution\MailPolicy")
        ' Per-test file names keep this test's event sink and shell output apart from the other
        ' files in the data folder.
        Environment.SetEnvironmentVariable("EVENTSINK_STORE", store)
        Environment.SetEnvironmentVariable("EXCHANGE_SHELL_STATE", Path.Combine(data, "shell-switches.xml"))
        ' Removing ExchangeVersion and creating the SMTP service key switches the program to SMTP
        ' mode for the following Program.Run calls.
        product.DeleteValue("ExchangeVersion", False)
        product.Flush()
        Registry.LocalMachine.CreateSubKey(Smtp.Environment.ServiceKey)
        Try
            Assert.Equal(0, Program.Run(output, "-ReInstall-TransportAgent"))
            Assert.Contains("Installed=True Enabled=True", output)
            Assert.Contains("DisplayName=""CIMailPolicy"" SinkClass=""GALVENO.MailPolicy.SmtpSink""", File.ReadAllText(store))
            Assert.Equal(0, Program.Run(output, "-Uninstall-TransportAgent"))
            Assert.Contains("Installed=False Enabled=False", output)
            Assert.DoesNotContain("CIMailPolicy", File.ReadAllText(store))
            ' Listing agents needs the Exchange shell, so in SMTP mode this call fails and reports
            ' that the snap-in can't be loaded.
            Assert.NotEqual(0, Program.Run(output, "-Get-TransportAgent"))
            Assert.Contains("Can't load Exchange snapIn", output)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(Smtp.Environment.ServiceKey, False)
            product.SetValue("ExchangeVersion", "15.1")
            product.Flush()
            ' Points the variable back at the file RunningServer set and clears EVENTSINK_STORE,
            ' so later tests see the same state as before.
            Environment.SetEnvironmentVariable("EXCHANGE_SHELL_STATE", _shell)
            Environment.SetEnvironmentVariable("EVENTSINK_STORE", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rules go off when a submission queue holds more than MaxQueue and back on only at MinQueue.
    ''' </summary>
    <Fact>
    Public Sub QueueMonitorSkipsAboveMaxQueueUntilMinQueue()
        Dim notices As New Notices(), s = Settings.Instance
        Dim builder As New ContainerBuilder()
        ' The monitor's notifications go to this instance, so their subjects can be checked at the
        ' end.
        builder.RegisterInstance(notices).As(Of IMessageSenderFactory)()
        ' Only ExchangeServerQueueMonitor is registered from the program's assembly, so the
        ' container resolves that one type as IServerQueueMonitor.
        builder.RegisterAssemblyTypes(GetType(Program).Assembly).Where(Function(t) t.Name = "ExchangeServerQueueMonitor").As(Of IServerQueueMonitor)()
        Dim monitor = builder.Build().Resolve(Of IServerQueueMonitor)()
        ' Written only once the last check has read the file: Mono truncates a file whose write-open
        ' fails on a reader's share lock.
        Dim queue = Sub(count As Integer)
                        Thread.Sleep(500)
                        Dim doc = XDocument.Load(_shell)
                        ' Sets MessageCount on the single Queue element; Single throws if the
                        ' state file has none or more than one.
                        doc.Descendants("Queue").Single().@MessageCount = count.ToString()
                        doc.Save(_shell)
                    End Sub
        ' Polls every 100 ms until IsQueueFull equals full or the time runs out, then returns the
        ' current value.
        Dim waitFor = Function(full As Boolean, seconds As Integer)
                          Dim until = Date.Now.AddSeconds(seconds)
                          While monitor.IsQueueFull() <> full AndAlso Date.Now < until
                              Thread.Sleep(100)
                          End While
                          Return monitor.IsQueueFull()
                      End Function
        Exchange.Powershell.GetQueue()
        Try
            queue(600)
            ' While CheckMaxMinQueue is off, even 600 queued messages do not count as full.
            Assert.False(monitor.IsQueueFull())
            s.CheckMaxMinQueue = True
            s.SubmissionQueues = New List(Of String) From {"*Submission"}
            ' 600 queued messages after the check is turned on must set the full state within 10
            ' s.
            Assert.True(waitFor(True, 10))
            queue(300)
            ' Dropping to 300 must keep it full for the whole 11 s, because the state clears only
            ' at MinQueue, not just below MaxQueue.
            Assert.True(waitFor(False, 11))
            queue(100)
            ' At 100 the full state must clear within 15 s.
            Assert.False(waitFor(False, 15))
            ' The switches must raise exactly one OFF notice and then one ON notice, and nothing
            ' else.
            Assert.Equal({"GALVENO-Mail-Policy Rules OFF", "GALVENO-Mail-Policy Rules ON"}, notices.Subjects)
        Finally
            s.CheckMaxMinQueue = False
            s.SubmissionQueues.Clear()
            ' Turns the check off, clears the queues and writes the count back to 0, so later
            ' tests start with an empty queue.
            queue(0)
        End Try
    End Sub

    ''' <summary>
    ''' Acts as both factory and sender: each Get method returns this same instance, so all notices
    ''' end up in Subjects.
    ''' </summary>
    Private Class Notices
        Implements IMessageSenderFactory, IMessageSender
        Public ReadOnly Subjects As New List(Of String)

        Public Function GetMessageSender() As IMessageSender Implements IMessageSenderFactory.GetMessageSender
            Return Me
        End Function

        Public Function GetReportMessageSender() As IMessageSender Implements IMessageSenderFactory.GetReportMessageSender
            Return Me
        End Function

        Public Sub Submit(sendItem As SendMessageItem) Implements IMessageSender.Submit
            ' Only the Subject header of each submitted message is kept.
            Subjects.Add(sendItem.Message.GetHeaderValue("Subject"))
        End Sub

        Public Sub TestConnection() Implements IMessageSender.TestConnection
        End Sub
    End Class
End Class
