<Collection("Server")>
Public Class ServiceTests

    <Fact>
    Public Sub ServiceStartsServesInfoAndStops()
        Using server As New RunningServer()
            Dim api As New ApiServer()
            Assert.True(api.Login("http://localhost:32345/", "admin", "admin"))
            Dim info = api.GetServerInfo()
            Assert.Equal(Settings.ApplicationVersion, info.ApplicationVersion)
            Assert.Equal(Environment.MachineName, info.ServerName)
        End Using
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, Program.ServiceState)
    End Sub
End Class
