' IUpdate under Xvfb: download of the update zip from a local HttpListener, unpacked by ZipHelper; the invalid-URL message.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports GALVENO.MailPolicy.AdministrationConsole
Imports Xunit

Public Class UpdateTests

    Private Shared Function Resource(name As String) As String
        ' Reads a resource string from the console's My.Resources class by reflection, whether the
        ' property is public or not.
        Return CStr(GetType(IUpdate).Assembly.GetType("GALVENO.MailPolicy.AdministrationConsole.My.Resources.Resources").GetProperty(name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing))
    End Function

    Private Shared Function RunDownload(url As String, saveAs As String) As List(Of String)
        Dim form As New IUpdate()
        ' StandardUrl and StandardUrlSaveAs are non-public fields, set before the form shows so
        ' the download uses the local URL and a temporary save path.
        GetType(IUpdate).GetField("StandardUrl", Flags).SetValue(form, url)
        GetType(IUpdate).GetField("StandardUrlSaveAs", Flags).SetValue(form, saveAs)
        form.Show()
        Application.DoEvents()
        ' Waiting ends when the form hides itself or a message box appears.
        Dim shown = WithMessageBoxes(Sub() Field(Of DevComponents.DotNetBar.ButtonX)(form, "btnDownload").PerformClick(), Function() Not form.Visible)
        form.Hide()
        Return shown
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DownloadsTheZipAndUnpacksItIntoTheProgramFolder(chunked As Boolean)
        Dim zipBytes As Byte()
        Using ms As New MemoryStream()
            ' Disposing the zip stream finishes the archive and closes the memory stream, whose
            ' ToArray still returns the bytes afterwards.
            Using zip As New ZipOutputStream(ms)
                zip.PutNextEntry(New ZipEntry("update-probe.txt"))
                Dim b = Text.Encoding.UTF8.GetBytes("new version 9.9")
                zip.Write(b, 0, b.Length)
            End Using
            zipBytes = ms.ToArray()
        End Using
        ' A port from 20000 to 39999.
        Dim port = New Random().Next(20000, 40000)
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' Only one request is answered: the zip, sent either chunked with no length or with
            ' its length set, so both response forms are covered.
            listener.BeginGetContext(Sub(ar)
                                         Dim ctx = listener.EndGetContext(ar)
                                         If chunked Then ctx.Response.SendChunked = True Else ctx.Response.ContentLength64 = zipBytes.Length
                                         ctx.Response.OutputStream.Write(zipBytes, 0, zipBytes.Length)
                                         ctx.Response.Close()
                                     End Sub, Nothing)
            Dim saveAs = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".zip")
            Dim shown = RunDownload($"http://127.0.0.1:{port}/mpmanager.zip", saveAs)
            Assert.Empty(shown)
            ' The entry must be unpacked into the application's startup folder and the downloaded
            ' zip removed; the probe is deleted so later runs start without it.
            Dim probe = Path.Combine(Application.StartupPath, "update-probe.txt")
            Assert.Equal("new version 9.9", File.ReadAllText(probe))
            File.Delete(probe)
            Assert.False(File.Exists(saveAs))
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidUrlShowsTheCodesMessage()
        ' An ftp URL must bring up the message held in the InvalidUrl resource.
        Dim shown = RunDownload("ftp://127.0.0.1/mpmanager.zip", Path.GetTempFileName())
        Assert.Contains(Resource("InvalidUrl"), shown)
    End Sub
End Class
