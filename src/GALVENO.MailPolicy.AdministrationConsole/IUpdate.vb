Imports System.IO
Imports System.Net
''' <summary>
''' Form that downloads either a version text file or an update archive over HTTP on
''' BackgroundWorker1, optionally through a proxy. The click handlers set txtFileName and
''' whereToSave before the worker starts. DoWork hands request creation, progress and completion
''' back to the UI thread with Me.Invoke. DownloadComplete then decides what to do by comparing
''' txtFileName with the two URL fields.
''' </summary>
Public Class IUpdate

    ''' <summary>
    ''' Target path for the worker's FileStream. It must be set before RunWorkerAsync, because
    ''' DoWork both writes to it and deletes it after a failure or cancel.
    ''' </summary>
    Private whereToSave As String

    ''' <summary>
    ''' DownloadComplete compares txtFileName with these exact strings to choose between the version
    ''' check and the unzip step, so they must match what the click handlers assign. Both save paths
    ''' sit next to the running executable.
    ''' </summary>
    Private StandardUrlVersion As String = "http://www.vendor.example/fileadmin/downloads/mailpolicy/mpmanager.txt"
    Private StandardUrlVersionSaveAs As String = Application.StartupPath & "\ci-mpmanager.txt"
    Private StandardUrl As String = "http://www.vendor.example/fileadmin/downloads/mailpolicy/mpmanager.zip"
    Private StandardUrlSaveAs As String = Application.StartupPath & "\ci-mpmanager.zip"

    Private DLComplete As Boolean = False
    Private DLError As Boolean = False
    Dim sevZipSerial As String = "YOUR-SEVZIP-SERIAL"

    ''' <summary>
    ''' These delegates match ChangeTexts, DownloadComplete and CreateRequest so the worker thread
    ''' can pass those methods to Me.Invoke.
    ''' </summary>
    Public Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
    Public Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)
    Private Delegate Function CreateRequestSafe() As HttpWebRequest

    ''' <summary>
    ''' Runs on the UI thread through Invoke because it reads the text boxes and the proxy checkbox.
    ''' A non-empty domain selects the three-argument credential; otherwise user name and password
    ''' alone are used.
    ''' </summary>
    Private Function CreateRequest() As HttpWebRequest
        Dim webReq As HttpWebRequest = DirectCast(WebRequest.Create(txtFileName.Text), HttpWebRequest)
        If chkUseProxy.Checked Then
            ' Non-numeric port text gives port 0, for example "8080" gives 8080 and "abc" gives 0.
            Dim Port As Integer = IIf(IsNumeric(txtProxyPort.Text), txtProxyPort.Text, 0)
            Dim prox As New WebProxy(txtProxyAddress.Text, Port)
            If Not txtDomain.Text = "" Then
                prox.Credentials = New NetworkCredential(txtUserName.Text, txtPassword.Text, txtDomain.Text)
            Else
                prox.Credentials = New NetworkCredential(txtUserName.Text, txtPassword.Text)
            End If
            webReq.Proxy = prox
        End If
        Return webReq
    End Function

    ''' <summary>
    ''' Always runs on the UI thread. It is called with cancelled = True for a user cancel, for a
    ''' failed request and for a read or write error, so all three show the same aborted message and
    ''' re-enable Download.
    ''' </summary>
    Public Sub DownloadComplete(ByVal cancelled As Boolean)
        btnDownload.Enabled = True
        btnCancel.Enabled = False

        If cancelled = True Then
            Label4.Text = My.Resources.Cancelled
            MessageBox.Show(My.Resources.DownloadAborted, My.Resources.Aborted, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            Label4.Text = My.Resources.DownloadSuccesfull
            ' The branch is chosen by the URL that was downloaded, not by the file contents.
            If txtFileName.Text = StandardUrlVersion Then

                'Zeile einlesen
                Dim fs As StreamReader
                Dim data As String
                fs = System.IO.File.OpenText(StandardUrlVersionSaveAs)
                data = fs.ReadToEnd()
                fs.Close()
                Dim AktVersion, DLVersion As Version
                AktVersion = New Version(Application.ProductVersion)
                Try
                    ' Trim strips the trailing line break that the version file may end with.
                    DLVersion = New Version(data.Trim())
                Catch ex As Exception
                    DLVersion = AktVersion
                End Try

                If DLVersion > AktVersion Then
                    btnDownload.Enabled = True
                    btnCancel.Enabled = False

                Else
                    btnDownload.Enabled = True
                    btnCancel.Enabled = False
                    MessageBox.Show(My.Resources.VersionisUpToDate, My.Resources.MsgInformation, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ElseIf txtFileName.Text = StandardUrl Then
                ' The archive is unpacked into the startup folder and the form closes. The reset
                ' lines below still run after Me.Close returns.
                ProgressBar1.Value = 0
                ZipHelper.UnZip(StandardUrlSaveAs, String.Empty, Application.StartupPath, False)

                Me.Close()
            End If
        End If

        ' This reset runs on every path and puts the labels back to their resource texts for the
        ' next download.
        ProgressBar1.Value = 0
        Label5.Text = My.Resources.Downloading
        Label6.Text = My.Resources.Saveto
        Label3.Text = My.Resources.Filesize
        Label2.Text = My.Resources.Downloadspeed
        Label4.Text = ""
    End Sub
    ''' <summary>
    ''' Alternative extraction through the sevZIP functions. It checks the archive first, extracts
    ''' all entries into the startup folder, reports the returned count in Label4, and deletes both
    ''' downloaded files. The handle of txtstatus is passed to the extractor, and
    ''' txtstatus_TextChanged turns numeric text in that box into the progress bar value.
    ''' </summary>
    Public Sub Zip_Unzip()
        Dim Sevresult As Int32
        Dim checkresult As Integer
        Dim extractresult As Integer
        Dim extractname As String
        Dim password As String = String.Empty
        sevZIP_SetLanguage(1)
        Dim filename As String = (StandardUrlSaveAs)
        extractname = Application.StartupPath
        extractresult = 2
        checkresult = 1
        Dim Filters As String = ""
        Sevresult = sevZIP_CheckZipFile(filename, Filters)
        ' Only a zero check result leads to extraction; any other value shows the not-a-zip
        ' message and leaves the files in place.
        If Sevresult = 0 Then
            Filters = "*.*"
            Sevresult = sevZIP_UnzipEx(filename, extractname, Filters, checkresult, password, extractresult, txtstatus.Handle.ToInt32)
            Label4.Text = CStr(Sevresult) & " Datei(en) entpackt."
            File.Delete(StandardUrlSaveAs)
            File.Delete(StandardUrlVersionSaveAs)
            MessageBox.Show(My.Resources.UpdateAfterRestart, My.Resources.MsgInformation, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim Quelldatei As String = Application.StartupPath & "\ci-manager.exe"
            Dim Binaer As Integer
            ' If the executable exists, it is started with a normal focused window and this
            ' application exits. If it is missing, only an error is shown and the form closes.
            If System.IO.File.Exists(Quelldatei) Then
                Binaer = Shell(Quelldatei, 1)
                Application.Exit()
            Else

                MessageBox.Show(My.Resources.FileNotFound & " " & Quelldatei, My.Resources.MsgError, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Me.Close()
        Else
            MessageBox.Show(My.Resources.NotAZipFile & " " & filename, My.Resources.MsgError, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    ''' <summary>
    ''' Recursive copy where each destination name is the last backslash segment of the source path,
    ''' for example "C:\a\b\x.dll" becomes NewPath\x.dll. Files ending in ci-manager.exe are never
    ''' pre-deleted; they are copied under the "_updt" name with overwrite on.
    ''' </summary>
    Public Sub CopyFolder(ByVal Path As String, ByVal NewPath As String, Optional ByVal OverWrite As Boolean = True)
        If Not Directory.Exists(NewPath) Then
            Directory.CreateDirectory(NewPath)
        End If
        Dim Files() As String = Directory.GetFiles(Path)
        Dim Dirs() As String = Directory.GetDirectories(Path)
        For i As Integer = 0 To Files.Length - 1
            ' With OverWrite False nothing is deleted, so File.Copy without overwrite throws when
            ' the target already exists.
            If OverWrite = True Then
                If Not Files(i).ToLower.EndsWith("ci-manager.exe") Then
                    If System.IO.File.Exists(NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1)) Then
                        System.IO.File.Delete(NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1))
                    End If
                End If
            End If
            Dim DstFile As String = NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1)
            If Not Files(i).ToLower.EndsWith("ci-manager.exe") Then
                File.Copy(Files(i).ToString, DstFile)
            Else
                ' ToLower lowercases the whole destination path, not just the file name, before
                ' the replace.
                DstFile = DstFile.ToLower.Replace("ci-manager.exe", "ci-manager_updt.exe")
                File.Copy(Files(i).ToString, DstFile, True)
            End If
        Next
        For i As Integer = 0 To Dirs.Length - 1
            ' Skipping a directory equal to NewPath stops endless recursion when the destination
            ' lies inside the source tree. Subfolders are always copied with OverWrite True.
            If Dirs(i) <> NewPath Then
                CopyFolder(Dirs(i), NewPath & "\" & Dirs(i).ToString.Split("\")(Dirs(i).ToString.Split("\").Length - 1), True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The Static lastPercent keeps its value across calls and across downloads, and skips a
    ''' repaint when the percent has not changed. Because it starts at 0, the worker's first call
    ''' with percent 0 is skipped. Sizes are shown in KB to two decimals, for example 150000 bytes
    ''' gives 146.48 KB.
    ''' </summary>
    Public Sub ChangeTexts(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
        Static lastPercent As Integer
        If lastPercent = percent Then Return
        lastPercent = percent
        Label3.Text = My.Resources.Filesize & " " & Math.Round(length / 1024, 2) & " KB"
        Label5.Text = My.Resources.Downloading & " " & txtFileName.Text
        Label4.Text = My.Resources.Load & " " & Math.Round(position / 1024, 2) & " KB " & My.Resources._of & " " & Math.Round(length / 1024, 2) & " KB (" & percent & "%)"
        ' -1 is the worker's marker for a speed that has not been measured yet.
        If speed = -1 Then
            Label2.Text = My.Resources.Downloadspeed & " " & My.Resources.calculate
        Else
            Label2.Text = My.Resources.Downloadspeed & " " & Math.Round(speed / 1024, 2) & " KB/s"
        End If
        ProgressBar1.Value = percent


    End Sub

    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        txtFileName.Text = StandardUrl

        If txtFileName.Text <> "" AndAlso txtFileName.Text.StartsWith("http://") Then
            whereToSave = StandardUrlSaveAs
            Label6.Text = My.Resources.Saveto & " " & whereToSave
            btnDownload.Enabled = False
            btnCancel.Enabled = True
            BackgroundWorker1.RunWorkerAsync()
        Else
            MessageBox.Show(My.Resources.InvalidUrl, My.Resources.MsgError, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Builds the request on the UI thread, then streams the response to whereToSave in 4096-byte
    ''' chunks. Progress, speed and completion are reported through Invoke, because worker-thread
    ''' code must not touch the controls directly.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Dim webReq As HttpWebRequest
        Dim webResp As HttpWebResponse

        Try
            webReq = DirectCast(Me.Invoke(New CreateRequestSafe(AddressOf CreateRequest)), HttpWebRequest)
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            MessageBox.Show(My.Resources.DownloadErrorOccured & vbCrLf & My.Resources.DownloadFileNotExist & vbCrLf & My.Resources.DownloadServerError, My.Resources.MsgError, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Dim DownloadCompleteSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Me.Invoke(DownloadCompleteSafe, True)
            Return
        End Try

        ' ContentLength is -1 when the server sends no length; percent then stays 0 for the whole
        ' download.
        Dim length As Long = webResp.ContentLength
        Dim ChangeTextsSafe As New ChangeTextsSafe(AddressOf ChangeTexts)
        Dim progress As Long = 0
        Dim percent As Integer = 0
        Me.Invoke(ChangeTextsSafe, length, 0, 0, 0)

        Dim sr_WithoutTimeout As Stream = webResp.GetResponseStream

        Dim fs As New FileStream(whereToSave, FileMode.Create)

        Dim speedWatch As Stopwatch = New Stopwatch
        Dim speed As Double = -1
        Dim speedCounter As Integer = 0
        Dim speedBytes As Long = 0
        Dim failed As Boolean = False

        Try
            While True
                ' Cancel the download process if BackgroundWorker.CancelAsync() was called.
                If BackgroundWorker1.CancellationPending = True Then Exit While

                ' The stopwatch adds up five chunks, including Invoke and write time, before the
                ' speed is computed. For example, 20480 bytes in 250 ms gives 81920 B/s, shown as
                ' 80 KB/s.
                speedWatch.Start()

                Dim rb_WithoutTimeout(4096 - 1) As Byte
                Dim nBytesRead_WithoutTimeout As Integer = sr_WithoutTimeout.Read(rb_WithoutTimeout, 0, 4096)

                progress += nBytesRead_WithoutTimeout
                ' For example, 40960 of 81920 bytes gives 50 percent.
                If length > 0 Then percent = CInt((progress * 100) / length)
                Me.Invoke(ChangeTextsSafe, length, progress, percent, speed)

                ' A zero-byte read marks the end of the stream. The progress update comes first,
                ' so the final position is still shown.
                If nBytesRead_WithoutTimeout = 0 Then Exit While

                fs.Write(rb_WithoutTimeout, 0, nBytesRead_WithoutTimeout)

                speedWatch.Stop()

                speedBytes += nBytesRead_WithoutTimeout
                speedCounter += 1
                If speedCounter >= 5 Then
                    speed = speedBytes / (speedWatch.ElapsedMilliseconds / 1000.0)
                    speedWatch.Reset()
                    speedCounter = 0
                    speedBytes = 0
                End If
            End While
        Catch ex As Exception
            ' Any read or write exception only sets failed. Finally closes both streams so the
            ' partial file can be deleted below.
            failed = True
        Finally
            sr_WithoutTimeout.Close()

            fs.Close()
        End Try

        ' Ladeoperation zur vorzeitigen Beendigung. Löschen Sie die heruntergeladene Datei.
        If failed OrElse BackgroundWorker1.CancellationPending = True Then
            ' CancellationPending is checked again here, so a cancel that arrives after the last
            ' chunk still deletes a complete file and reports it as cancelled.
            File.Delete(whereToSave)
            Dim DownloadCompleteSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Me.Invoke(DownloadCompleteSafe, True)
        Else
            Dim DownloadCompleteSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Me.Invoke(DownloadCompleteSafe, False)
        End If
    End Sub


    ''' <summary>
    ''' Applies the control texts, preselects the archive URL, and leaves only Download enabled.
    ''' </summary>
    Private Sub Iupdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLanguage()
        Label4.Text = ""
        txtFileName.Text = StandardUrl
        btnDownload.Enabled = True
        btnCancel.Enabled = False
        lblUserInfo.Visible = True

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' This only raises CancellationPending. The loop checks it before each chunk, so a
        ' blocking Read finishes first.
        BackgroundWorker1.CancelAsync()

    End Sub
    ''' <summary>
    ''' Sets the version-file URL and path so DownloadComplete takes the version comparison branch.
    ''' </summary>
    Private Sub btnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtFileName.Text = StandardUrlVersion
        whereToSave = StandardUrlVersionSaveAs
        btnDownload.Enabled = False
        btnCancel.Enabled = True
        BackgroundWorker1.RunWorkerAsync()
    End Sub
    Private Sub txtstatus_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtstatus.TextChanged
        Dim percent As Integer
        ' Val reads the leading number, so "45%" gives 45 and non-numeric text gives 0.
        percent = Val(txtstatus.Text)
        ProgressBar1.Value = percent

    End Sub

#Region "Sprache"
    ''' <summary>
    ''' English texts are set first, and a language starting with "de" overrides only some of them.
    ''' Controls left out of the German block, such as Label2, Label3 and btnDownload, keep their
    ''' English text.
    ''' </summary>
    Private Sub SetLanguage()


        '***************** H a u p t - K o n s o l e ************************************************
        Me.Text = "Internet Update"
        'main

        btnCancel.Text = "Cancel"
        btnDownload.Text = "Download"
        chkUseProxy.Text = "use Proxy"
        Label1.Text = "File(Download)"

        Label2.Text = "Download Speed:"
        Label3.Text = "File size:"
        Label4.Text = ""
        Label5.Text = "Download"
        Label6.Text = "Save"
        lblDomain.Text = "Domain"
        lblPassword.Text = "Password"
        lblProxy.Text = "Proxy Adress:"
        lblProxyPort.Text = "Port"
        lblUserInfo.Text = "Registered for:"
        lblUserName.Text = "Username"
        If INI_StartUpLanguage.ToLower.StartsWith("en") Then

            '***************** E N G L I S H *******************************************************

        ElseIf INI_StartUpLanguage.ToLower.StartsWith("de") Then

            '***************** D E U T S C H *******************************************************
            Me.Text = "Internet Update"
            btnCancel.Text = "Abbrechen"
            chkUseProxy.Text = "verwende Proxy"
            Label1.Text = "Datei(Download)"

            Label6.Text = "Speichern"
            lblDomain.Text = "Domäne"
            lblPassword.Text = "Passwort"
            lblProxy.Text = "Proxy Adresse:"

            lblUserName.Text = "Benutzername"
        End If
    End Sub
#End Region

End Class
