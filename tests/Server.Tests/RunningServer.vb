Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Topshelf

''' <summary>
''' The server as its Topshelf host runs it, over a settings folder of its own, in Exchange mode
''' (the product's ExchangeVersion value) with the shell and mailbox stand-ins' files beside it.
''' </summary>
Public Class RunningServer
    Implements IDisposable, HostControl

    ''' <summary>
    ''' Shared ReadOnly initializers run in the type's static constructor, so the first read of
    ''' DataPath runs Prepare once per test process, before any RunningServer is created.
    ''' </summary>
    Public Shared ReadOnly DataPath As String = Prepare()
    ''' <summary>
    ''' Each RunningServer owns its own MainService, which is started in New and stopped in Dispose.
    ''' </summary>
    Public ReadOnly Service As New MainService()

    Private Shared Function Prepare() As String
        ' A new GUID-named temp folder for each test process keeps runs from sharing settings or
        ' state files.
        Dim data = Path.Combine(Path.GetTempPath(), "mailpolicy-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(data)
        ' This file in the application folder moves the settings folder to data, so it is written
        ' before the Settings calls below read or save anything.
        File.WriteAllText(Path.Combine(Settings.AppPath, "SettingsLocation.xml"), $"<Optionen><Option SettingsLocation=""{data}""/></Optionen>")
        ' Set on this process, so child processes started later inherit these paths unless their
        ' start info overrides them.
        Environment.SetEnvironmentVariable("EXCHANGE_SHELL_STATE", Path.Combine(data, "exchange-state.xml"))
        Environment.SetEnvironmentVariable("MAILBOX_STORE", Path.Combine(data, "mailboxes"))
        ' CreateSubKey opens the key if it already exists, so a run after an earlier one just
        ' overwrites the value.
        Using product = Registry.LocalMachine.CreateSubKey("SOFTWARE\ci solution\MailPolicy")
            product.SetValue("ExchangeVersion", "15.1")
            product.Flush()
        End Using
        ' The directory stand-in that stubs/ActiveDirectory/start-slapd runs.
        Settings.Instance.SchemaUserDomain = "corp.example"
        Settings.Instance.SchemaUser = "CN=svc-mailpolicy,CN=Users,DC=corp,DC=example"
        Settings.Instance.SchemaUserPassword = "Passw0rd!MailPolicy"
        Settings.Instance.SchemaMachine = "localhost"
        Settings.Save()
        Return data
    End Function

    Public Sub New()
        Service.Start(Me)
        ' Polls every 200 ms for up to 60 s, and stops early once Program.ServiceState reports
        ' Stopped, so a start that fails does not wait the full minute.
        Dim until = Date.Now.AddSeconds(60)
        While Not Service.IsStarted AndAlso Date.Now < until AndAlso Program.ServiceState <> ServiceProcess.ServiceControllerStatus.Stopped
            Thread.Sleep(200)
        End While
        Assert.True(Service.IsStarted, "The server did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing Me as the HostControl lets the service call back into Stop below.
        Service.Stop(Me)
    End Sub

    Public Sub RequestAdditionalTime(timeRemaining As TimeSpan) Implements HostControl.RequestAdditionalTime
    End Sub

    Public Sub [Stop]() Implements HostControl.Stop
        Service.Stop(Me)
    End Sub

    Public Sub Restart() Implements HostControl.Restart
    End Sub
End Class
