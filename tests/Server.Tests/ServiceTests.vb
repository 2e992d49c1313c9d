Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Classes in the "Server" collection run one after another, because they share the settings
''' folder, the registry key and the process environment.
''' </summary>
<Collection("Server")>
Public Class ServiceTests

    <Fact>
    Public Sub ServiceStartsServesInfoAndStops()
        ' Reading DataPath runs RunningServer.Prepare if nothing has read it yet.
        Assert.True(Directory.Exists(RunningServer.DataPath))
        Dim queued = Path.Combine(Settings.QueuePath, "left-over.eml")
        Dim oldLog = Path.Combine(Settings.LogsPath, "old.log")
        File.WriteAllText(queued, "x")
        File.WriteAllText(oldLog, "x")
        ' Dated one day past the limit, so the startup cleanup must drop it; with LogMaxDays of
        ' 30, the last write is 31 days ago.
        File.SetLastWriteTime(oldLog, Date.Now.AddDays(-Settings.Instance.LogMaxDays - 1))
        Using server As New RunningServer()
            Assert.False(File.Exists(queued))
            Assert.False(File.Exists(oldLog))
            Assert.True(File.Exists(Path.Combine(Settings.DisclaimerPath, "Disclaimer.htm")))
            Assert.True(File.Exists(Path.Combine(Settings.DisclaimerPath, "bralaria.jpg")))
            Dim api As New ApiServer()
            ' The server's API is reached over HTTP on local port 32345 while the service runs.
            Assert.True(api.Login("http://localhost:32345/", "admin", "admin"))
            Dim info = api.GetServerInfo()
            Assert.Equal(Settings.ApplicationVersion, info.ApplicationVersion)
            Assert.Equal(Environment.MachineName, info.ServerName)
        End Using
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, Program.ServiceState)
    End Sub

    ''' <summary>
    ''' The program installs its transport agent into Exchange when the machine has an Exchange
    ''' version, and its event sink into the SMTP service when it has that service.
    ''' </summary>
    <Theory>
    <InlineData("EXCHANGE")>
    <InlineData("SMTP")>
    Public Sub ModeFollowsWhatTheMachineHas(mode As String)
        Dim data = RunningServer.DataPath
        Dim product = Registry.LocalMachine.CreateSubKey("SOFTWARE\ci solution\MailPolicy")
        Try
            ' SMTP mode means no ExchangeVersion value plus an SMTP service key; DeleteValue with
            ' False does not throw when the value is already gone.
            If mode = "SMTP" Then
                product.DeleteValue("ExchangeVersion", False)
                product.Flush()
                Registry.LocalMachine.CreateSubKey(Smtp.Environment.ServiceKey)
            End If
            ' Runs the server executable under mono as a separate process with the install switch,
            ' so mode detection happens in a fresh process that reads the registry as this test
            ' has just left it.
            Dim start As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GALVENO.MailPolicy.Server.exe")}"" -Install-TransportAgent") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            ' File names carry the mode so the two theory cases never read each other's output.
            start.EnvironmentVariables("EVENTSINK_STORE") = Path.Combine(data, "bindings-" & mode & ".xml")
            start.EnvironmentVariables("EXCHANGE_SHELL_STATE") = Path.Combine(data, "shell-" & mode & ".xml")
            Using p = Process.Start(start)
                ' Standard output is read to the end before WaitForExit, so the child cannot block
                ' on a full pipe buffer.
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.True(p.ExitCode = 0, output)
            End Using
            Dim bindings = Path.Combine(data, "bindings-" & mode & ".xml")
            Dim shell = Path.Combine(data, "shell-" & mode & ".xml")
            If mode = "SMTP" Then
                Assert.Contains("SinkClass=""GALVENO.MailPolicy.SmtpSink""", File.ReadAllText(bindings))
                ' Each mode must write its own target and leave the other mode's file absent.
                Assert.False(File.Exists(shell))
            Else
                Assert.Contains("Identity=""CIMailPolicyAgent""", File.ReadAllText(shell))
                Assert.False(File.Exists(bindings))
            End If
        Finally
            ' Restores Exchange mode even when an assertion fails, because the other tests in the
            ' collection expect it.
            Registry.LocalMachine.DeleteSubKeyTree(Smtp.Environment.ServiceKey, False)
            product.SetValue("ExchangeVersion", "15.1")
            product.Flush()
        End Try
    End Sub

    <Fact>
    Public Sub NoLogTargetWrapperHandsEachEventToTheWrappedTarget()
        Dim memory As New NLog.Targets.MemoryTarget With {.Layout = "${message}"}
        Dim config As New NLog.Config.LoggingConfiguration()
        ' A rule for all levels sends every event through the wrapper to the memory target, so
        ' memory.Logs shows exactly what the wrapper passed on.
        config.AddRuleForAllLevels(New NoLogTargetWrapper With {.WrappedTarget = memory})
        Using factory As New NLog.LogFactory(config)
            factory.GetLogger("service").Info("started")
        End Using
        Assert.Equal({"started"}, memory.Logs)
    End Sub
End Class
