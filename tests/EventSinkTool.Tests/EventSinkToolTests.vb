' Runs the built EventSinkTool.exe under mono, as EventSinkHelper does, against a temporary binding store.
Imports System.IO
Imports Xunit

''' <summary>
''' xUnit creates a new instance for each test, so each test gets its own store file, which Dispose
''' deletes.
''' </summary>
Public Class EventSinkToolTests
    Implements IDisposable

    Private ReadOnly _store As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")

    ''' <summary>
    ''' Arguments are joined by spaces, so none may contain one. Run returns trimmed standard output
    ''' and requires exit code 0, even in the error cases. Output is read to the end before
    ''' WaitForExit so that a full pipe cannot block the child process.
    ''' </summary>
    Private Function Run(ParamArray args As String()) As String
        ' Not Assembly.Location: the test host shadow-copies assemblies, away from SmtpEventBinding.dll.
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EventSinkTool.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' EVENTSINK_STORE points the tool at this test's store.
        info.EnvironmentVariables("EVENTSINK_STORE") = _store
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output.Trim()
        End Using
    End Function

    Private Sub Install()
        Assert.Equal("OK", Run("/install", "1", "OnArrival", "CIMailPolicy", "GALVENO.Sink", "24000"))
    End Sub

    <Fact>
    Public Sub InstallAndList()
        Assert.Equal("", Run("/list"))
        Install()
        ' The switch is matched ignoring case. A list line gives service, instance, name, class,
        ' event and enabled state.
        Assert.Equal("SMTP Service; smtpsvc 1; CIMailPolicy; GALVENO.Sink; OnArrival; True", Run("/LIST"))
        Assert.Contains("24000", File.ReadAllText(_store))
    End Sub

    ''' <summary>
    ''' The binding name is compared exactly, and the class name ignoring case.
    ''' </summary>
    <Fact>
    Public Sub StateMatchesNameExactlyAndClassIgnoringCase()
        Assert.Equal("Unknown", Run("/state", "CIMailPolicy", "GALVENO.Sink"))
        Install()
        Assert.Equal("Enabled", Run("/state", "CIMailPolicy", "galveno.sink"))
        Assert.Equal("Unknown", Run("/state", "cimailpolicy", "GALVENO.Sink"))
    End Sub

    <Fact>
    Public Sub DisableThenEnable()
        Install()
        Assert.Equal("OK", Run("/disable", "1", "OnArrival", "CIMailPolicy"))
        Assert.Equal("Disabled", Run("/state", "CIMailPolicy", "GALVENO.Sink"))
        ' The event name is matched ignoring case.
        Assert.Equal("OK", Run("/enable", "1", "onarrival", "CIMailPolicy"))
        Assert.Equal("Enabled", Run("/state", "CIMailPolicy", "GALVENO.Sink"))
    End Sub

    <Fact>
    Public Sub Uninstall()
        Install()
        Assert.Equal("OK", Run("/uninstall", "1", "OnArrival", "CIMailPolicy"))
        Assert.Equal("Unknown", Run("/state", "CIMailPolicy", "GALVENO.Sink"))
        Assert.Equal("", Run("/list"))
    End Sub

    ''' <summary>
    ''' Errors still exit with 0 and print only the exception message; a missing argument surfaces
    ''' as an index error.
    ''' </summary>
    <Fact>
    Public Sub ErrorsPrintOnlyTheMessage()
        Assert.StartsWith("Index was out of range", Run("/enable", "1"))
        Assert.Equal("No SMTP instance 2", Run("/install", "2", "OnArrival", "X", "Y", "1"))
        Assert.Equal("No binding named X for OnArrival on instance 1", Run("/disable", "1", "OnArrival", "X"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_store)
    End Sub
End Class
