' Queues outgoing messages as file pairs in a pickup folder and delivers them over SMTP with AUTH
' LOGIN from a background worker. Submit writes a .hdr file of FROM/TO/CC/BCC/RCPTOPTIONS lines
' and a .eml file with the message under one timestamp name, then starts the worker if it is idle.
' The worker takes the lowest-named header under the same lock and sends it over an authenticated
' session it reuses between files. On success it deletes the pair; otherwise it moves the pair to
' the failed folder. Recipients are de-duplicated and split into batches, each its own SMTP
' transaction, and a counter lets a retry skip batches already accepted.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports GALVENO.MailPolicy.Core
Imports System.Text

Public Class ExchangeQueueSMTPSender
    Implements IMessageSender

#Region "Local Variable"

    Private _host As String
    Private _port As Integer
    Private _user As String
    Private _password As String
    ''' <summary>
    ''' Single worker that runs the drain loop in DoWork; Submit and DoWorkCompleted restart it only
    ''' when IsBusy is False, so at most one drain runs at a time.
    ''' </summary>
    Private _worker As BackgroundWorker

    ''' <summary>
    ''' Cap on RCPT TO commands per transaction in TrySendProc; 250 recipients become batches of
    ''' 100, 100 and 50, each with its own MAIL FROM and DATA.
    ''' </summary>
    Public Const MaxRecipientsPerSend = 100
    Private Shared Log As ILogger = Core.Logging.LogManager.GetLogger("ExchangeQueueSMTPSender")

    ''' <summary>
    ''' Held by Submit while it picks a name and writes both files, and by DoWork while it scans, so
    ''' the worker never picks up a header whose pair is still being written.
    ''' </summary>
    Private _submitLock As New Object
    ''' <summary>
    ''' Authenticated connection kept open across files while the worker runs; TrySend drops it
    ''' after any failure and DoWorkCompleted drops it when the worker stops.
    ''' </summary>
    Private _session As TcpSession = Nothing
    ''' <summary>
    ''' Number of batches of the current file the server has accepted with 250 after DATA; TrySend
    ''' resets it for each file so only a retry of the same file skips batches.
    ''' </summary>
    Private _sentBatches As Integer = 0

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Starts the worker at once, so pairs already in the pickup folder are drained without waiting
    ''' for a Submit.
    ''' </summary>
    Public Sub New(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
        _host = host
        _port = port
        _user = user
        _password = password

        _worker = New BackgroundWorker
        _worker.WorkerReportsProgress = True
        _worker.WorkerSupportsCancellation = True
        AddHandler _worker.DoWork, AddressOf DoWork
        AddHandler _worker.RunWorkerCompleted, AddressOf DoWorkCompleted
        _worker.RunWorkerAsync()

    End Sub

#End Region

#Region "Implement IMessageSender"

    Public Sub Submit(ByVal sendItem As SendMessageItem) Implements IMessageSender.Submit

        ' Any message that is neither MIME nor TNEF is converted with MimeMessage.Create before it
        ' is written to the .eml file.
        If TypeOf sendItem.Message Is MimeMessage = False AndAlso TypeOf sendItem.Message Is TnefMessage = False Then
            sendItem.Message = MimeMessage.Create(sendItem.Message)
        End If

        SyncLock _submitLock

            ' Names come from local time to a ten-thousandth of a second, so they sort in submit
            ' order; the loop sleeps 1 ms and takes a new name while either file of that name
            ' exists, so two submits in the same tick get different names.
            Dim fileName = String.Format("{0:yyyyMMddHHmmssffff}", Date.Now)
            While File.Exists(String.Format("{0}\{1}.hdr", Settings.SmtpSenderPickup, fileName)) OrElse File.Exists(String.Format("{0}\{1}.eml", Settings.SmtpSenderPickup, fileName))
                System.Threading.Thread.Sleep(1)
                fileName = String.Format("{0:yyyyMMddHHmmssffff}", Date.Now)
            End While

            ' The header is created first and the .eml inside its Using block, both while the lock
            ' is held, so a scan sees either a complete pair or none.
            Using st As StreamWriter = File.CreateText(String.Format("{0}\{1}.hdr", Settings.SmtpSenderPickup, fileName))
                'header
                If sendItem.Sender IsNot Nothing Then
                    st.WriteLine("FROM:{0}", sendItem.Sender.Email)
                End If
                If sendItem.TO IsNot Nothing AndAlso sendItem.TO.Count > 0 Then
                    ' Addresses are joined with "; ", and TrySendProc splits on both ';' and space
                    ' to get them back.
                    st.WriteLine("TO:{0}", String.Join("; ", sendItem.TO.Select(Function(f) f.Email).ToArray))
                End If
                If sendItem.CC IsNot Nothing AndAlso sendItem.CC.Count > 0 Then
                    st.WriteLine("CC:{0}", String.Join("; ", sendItem.CC.Select(Function(f) f.Email).ToArray))
                End If
                If sendItem.BCC IsNot Nothing AndAlso sendItem.BCC.Count > 0 Then
                    st.WriteLine("BCC:{0}", String.Join("; ", sendItem.BCC.Select(Function(f) f.Email).ToArray))
                End If

                'mail body
                Dim sendString = String.Empty

                ' If any header name equals Return-Receipt-To, ignoring case, one RCPTOPTIONS line
                ' asks for success, failure and delay notices; TrySendProc appends it to every
                ' RCPT TO.
                For Each s In sendItem.Message.GetHeaders()
                    If String.Compare(s, "Return-Receipt-To", True) = 0 Then
                        st.WriteLine("RCPTOPTIONS:{0}", "NOTIFY=SUCCESS,FAILURE,DELAY")
                        Exit For
                    End If
                Next

                Using fs = File.Create(String.Format("{0}\{1}.eml", Settings.SmtpSenderPickup, fileName))
                    sendItem.Message.WriteTo(fs)
                End Using
            End Using

            ' Restarts the drain only when the worker has finished. If it is still running, its
            ' next scan or the restart on completion picks up the new files.
            If _worker.IsBusy = False Then
                _worker.RunWorkerAsync()
            End If
        End SyncLock

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Opens the connection, which TcpSession makes on the first read, and expects a 220 greeting.
    ''' It then sends EHLO and requires a reply line naming both AUTH and LOGIN. Next it runs AUTH
    ''' LOGIN, where the server's 334 prompts are base64 and must decode to "Username:" and
    ''' "Password:", ignoring case. User name and password are sent base64, with the password logged
    ''' as asterisks, and 235 is required. On any failure the session is disposed and the exception
    ''' rethrown, so TrySend counts a failed attempt.
    ''' </summary>
    Private Function GetSession() As TcpSession
        Dim sb As New System.Text.StringBuilder
        Dim session As New TcpSession(_host, _port)
        Try
        Dim r As String = session.ReceiveString
        Dim res() As String = SmtpParams(r)

        If res(0) <> "220" Then
            Throw New System.Exception("Exchange SMTP is not operational. Server response:" & r)
        End If

        Dim allowBasicLogin As Boolean = False

        'Полчение возможностей сервера
        session.SendLine("EHLO " & System.Net.Dns.GetHostName())
        r = session.ReceiveString()

        ' The EHLO reply can span several lines; a substring match on any one of them is enough,
        ' e.g. "250-AUTH LOGIN PLAIN".
        For Each line In r.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            If line.Contains("250") AndAlso line.Contains("AUTH") AndAlso line.Contains("LOGIN") Then
                allowBasicLogin = True
            End If
        Next

        If Not allowBasicLogin Then
            Throw New System.NotSupportedException("Smtp server not support basic login. Server response:" & r)
        End If

        'Begin login
        session.SendLine("AUTH LOGIN")
        r = session.ReceiveString()
        res = SmtpParams(r)

        If res(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(res(1))).ToLower <> "username:" Then
            Throw New System.Exception("Failed to start login. Server response:" & r)
        End If

        'User login
        session.SendLine(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(_user)))
        r = session.ReceiveString()
        res = SmtpParams(r)

        If res(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(res(1))).ToLower <> "password:" Then
            Throw New System.Exception("Failed to start login. Server response:" & r)
        End If

        'User password
        session.SendLine(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(_password)), "********")
        r = session.ReceiveString()
        res = SmtpParams(r)

        If res(0) <> "235" Then
            Throw New System.Exception("Failed to login. Server response:" & r)
        End If

        Return session
        Catch
            session.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The inner loop sends pairs until a scan finds no header; any send clears completed, so the
    ''' outer loop makes one more scan and the worker ends only after a scan that finds nothing.
    ''' </summary>
    Private Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim completed As Boolean = False
        While completed = False
            completed = True

            Do
                Dim hdrFile As String = ""
                Dim emlFile As String = ""
                SyncLock _submitLock
                    ' Full paths in one folder sort by file name, so the earliest timestamp is
                    ' sent first.
                    Dim files = Directory.GetFiles(Settings.SmtpSenderPickup, "*.hdr", SearchOption.TopDirectoryOnly).OrderBy(Function(f) f).ToArray

                    If files.Length > 0 Then
                        hdrFile = files(0)
                    Else
                        Exit Do
                    End If

                    emlFile = String.Format("{0}\{1}.eml", Path.GetDirectoryName(hdrFile), Path.GetFileNameWithoutExtension(hdrFile))

                    ' A header without its .eml is deleted and the scan starts again, so an
                    ' orphaned header cannot stop the queue.
                    If File.Exists(emlFile) = False Then
                        File.Delete(hdrFile)
                        Continue Do
                    End If
                End SyncLock

                completed = False
                ' Sending happens outside the lock, so Submit can keep writing files during
                ' network I/O.
                If TrySend(hdrFile, emlFile) Then
                    File.Delete(hdrFile)
                    File.Delete(emlFile)
                Else
                    ' The failed pair keeps its names in the failed folder, so it leaves the scan;
                    ' File.Move throws if a file of that name is already there, which ends DoWork
                    ' and DoWorkCompleted logs the error.
                    File.Move(hdrFile, String.Format("{0}\{1}", Settings.SmtpSenderPickupFailed, Path.GetFileName(hdrFile)))
                    File.Move(emlFile, String.Format("{0}\{1}", Settings.SmtpSenderPickupFailed, Path.GetFileName(emlFile)))
                End If
            Loop
        End While
    End Sub

    ''' <summary>
    ''' Makes two attempts. The first reuses the open session or builds one. Any exception disposes
    ''' the session, so the second attempt logs in again. Because _sentBatches survives between
    ''' attempts, batches already accepted are not resent: with 250 recipients, if batch 2 fails on
    ''' attempt 1, attempt 2 sends only batches 2 and 3. After two failures it returns False and the
    ''' exception is dropped.
    ''' </summary>
    Private Function TrySend(ByVal hdr As String, ByVal eml As String) As Boolean
        _sentBatches = 0
        For i = 1 To 2
            Try
                If _session Is Nothing Then
                    _session = GetSession()
                End If

                TrySendProc(hdr, eml)

                Return True
            Catch ex As Exception
                If _session IsNot Nothing Then
                    _session.Dispose()
                    _session = Nothing
                End If
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each header line is split at its first colon into key and value; a line without a colon or a
    ''' repeated key throws here, and that counts as a failed attempt.
    ''' </summary>
    Private Sub TrySendProc(ByVal hdr As String, ByVal eml As String)
        'Подготавливаем данные
        Dim prms = File.ReadAllLines(hdr).ToDictionary(Function(f) f.Substring(0, f.IndexOf(":")), Function(k) k.Substring(k.IndexOf(":") + 1))
        'Опции для адрессатов
        Dim rcptOptions = If(prms.ContainsKey("RCPTOPTIONS"), prms.Item("RCPTOPTIONS"), Nothing)
        'Моментальный словарь получателей
        Dim address As New Dictionary(Of String, String)
        'Очередь с пачками получателей
        Dim queue As New List(Of List(Of String))

        'Помещаем всех получателей во временный словарь для удаления дубликатов
        For Each key In New String() {"TO", "CC", "BCC"}
            If Not prms.ContainsKey(key) Then Continue For
        ' Recipients are keyed by trimmed lower-case address and the first spelling is kept; TO is
        ' read before CC and BCC, so an address given in both TO and BCC gets one RCPT TO.
        For Each rcpt In prms.Item(key).Split(New String() {";", " "}, StringSplitOptions.RemoveEmptyEntries)
            If Not address.ContainsKey(rcpt.Trim.ToLower) Then
                address.Add(rcpt.Trim.ToLower, rcpt)
            End If
        Next
        Next

        'Составляем список из пачек адрессатов
        queue.Add(New List(Of String))
        For Each rcpt In address
            'Помещаем адрессата в последнюю пачку
            Dim mail = queue.Item(queue.Count - 1)

            ' A new batch opens when the last one holds 100 addresses, so the 101st recipient
            ' starts batch two.
            If Not mail.Count < MaxRecipientsPerSend Then
                'Последующая пачка является уже переполненной, создаем последующую
                queue.Add(New List(Of String))
                mail = queue.Item(queue.Count - 1)
            End If
            mail.Add(rcpt.Value)
        Next

        'Приступаем к отправке пачки сообщений
        Dim batchIndex As Integer = 0
        For Each mail In queue
            batchIndex += 1
            ' The first batch is created before the loop, so it is empty when there are no
            ' recipients. Skipping it avoids a transaction with no RCPT TO.
            ' Batches already delivered by an earlier attempt are skipped as well.
            If mail.Count = 0 OrElse batchIndex <= _sentBatches Then Continue For

            ' FROM from the header becomes the envelope sender; without it a fixed fallback sender
            ' is used.
            Dim sender As String = If(prms.ContainsKey("FROM"), prms.Item("FROM"), Nothing)
            If sender Is Nothing Then
                'При отсутствии обратного адреса ставим свой адрес
                _session.SendLine(String.Format("MAIL FROM:<{0}>", "mailpolicy@company.example"))
            Else
                _session.SendLine(String.Format("MAIL FROM:<{0}>", sender))
            End If

            Dim answer As String = _session.ReceiveString()
            Dim resp As String() = SmtpParams(answer)

            If resp(0) <> "250" Then
                Throw New System.Exception("Failed to start message sending. Server response:" & answer)
            End If

            'Send Recipients
            For Each rcpt In mail
                If Not String.IsNullOrEmpty(rcptOptions) Then
                    _session.SendLine(String.Format("RCPT TO:<{0}> {1}", rcpt, rcptOptions))
                Else
                    _session.SendLine(String.Format("RCPT TO:<{0}>", rcpt))
                End If

                answer = _session.ReceiveString()
                resp = SmtpParams(answer)

                ' A permanent 5xx refusal skips that recipient only.
                If resp(0) <> "250" AndAlso Not resp(0).StartsWith("5") Then
                    ' Any other reply that is neither 250 nor 5xx, such as a 4xx, aborts the whole
                    ' attempt.
                    Throw New System.Exception("Failed to add recipient " & rcpt)
                End If
            Next

            'Send data
            _session.SendLine("DATA")
            answer = _session.ReceiveString()
            resp = SmtpParams(answer)

            If resp(0) <> "354" Then
                Throw New System.Exception("Failed to start message sending.")
            End If

            ' The end-of-data marker CRLF "." CRLF is appended to the prepared message stream, and
            ' the whole buffer goes out in one write.
            Using ms As MemoryStream = Exchange2003PickupMessageSender.GetSmtpCompartibleMessageStream(File.OpenRead(eml))
                Dim buff As Byte() = System.Text.Encoding.ASCII.GetBytes(vbNewLine & "." & vbNewLine)
                ms.Position = ms.Length
                ms.Write(buff, 0, buff.Length)
                ms.Position = 0
                _session.SendBytes(ms.ToArray)
            End Using

            answer = _session.ReceiveString()
            resp = SmtpParams(answer)

            If resp(0) <> "250" Then
                Throw New System.Exception("Failed to transfer message data.")
            End If
            ' Set only after the server accepts the data, so a retry resumes at the first batch
            ' not yet accepted.
            _sentBatches = batchIndex
        Next
    End Sub

    ''' <summary>
    ''' Runs once the worker has stopped. It disposes the idle session and logs any error. Under the
    ''' lock it restarts the drain if there was no error and headers remain, which covers files
    ''' submitted as the last scan finished; after an error the files wait for the next Submit.
    ''' </summary>
    Private Sub DoWorkCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If _session IsNot Nothing Then
            _session.Dispose()
            _session = Nothing
        End If
        If e.Error IsNot Nothing Then Log.Error(e.Error, "Pickup queue stopped, files stay in {0} until the next submit", Settings.SmtpSenderPickup)
        SyncLock _submitLock
            If e.Error Is Nothing AndAlso _worker.IsBusy = False AndAlso Directory.GetFiles(Settings.SmtpSenderPickup, "*.hdr", SearchOption.TopDirectoryOnly).Length > 0 Then
                _worker.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

#End Region

#Region "Test connection"
    ''' <summary>
    ''' Uses its own session and the same handshake and login as GetSession, then checks MAIL FROM
    ''' and RCPT TO with a fixed address and sends no DATA. Any failure is rethrown with the full
    ''' session log, where the password is masked. QUIT is always tried and its errors are ignored.
    ''' </summary>
    Public Sub TestConnection() Implements IMessageSender.TestConnection
        Using session As TcpSession = New TcpSession(_host, _port)

            Try
                If Not session.ReceiveString.StartsWith("220") Then
                    Throw New Exception("Exchange SMTP is not operational.")
                End If

                Dim allowBasicLogin As Boolean = False
                Dim prms As String()

                'Get Server capabilities
                session.SendLine("EHLO " & System.Net.Dns.GetHostName())

                For Each line In session.ReceiveString.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                    If line.Contains("250") AndAlso line.Contains("AUTH") AndAlso line.Contains("LOGIN") Then
                        allowBasicLogin = True
                    End If
                Next

                If Not allowBasicLogin Then
                    Throw New NotSupportedException("Smtp server not support basic login")
                End If

                'Begin login
                session.SendLine("AUTH LOGIN")
                prms = SmtpParams(session.ReceiveString)

                If prms(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(prms(1))).ToLower <> "username:" Then
                    Throw New System.Exception("Failed to start login.")
                End If

                'User login
                session.SendLine(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(_user)))
                prms = SmtpParams(session.ReceiveString)

                If prms(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(prms(1))).ToLower <> "password:" Then
                    Throw New System.Exception("Failed to start login.")
                End If

                'User password
                session.SendLine(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(_password)), "********")
                prms = SmtpParams(session.ReceiveString)

                If prms(0) <> "235" Then
                    Throw New System.Exception("Failed to login.")
                End If

                'Set sender
                session.SendLine(String.Format("MAIL FROM:<{0}>", "info@company.example"))
                prms = SmtpParams(session.ReceiveString)

                If prms(0) <> "250" Then
                    Throw New System.Exception("Failed to use external sender")
                End If

                'Set receipient
                session.SendLine(String.Format("RCPT TO:<{0}>", "info@company.example"))
                prms = SmtpParams(session.ReceiveString)

                If prms(0) <> "250" Then
                    Throw New System.Exception("Failed to use external recipient")
                End If
            Catch ex As Exception
                Dim log As String = session.GetLog
                Throw New System.Exception("Test Exchange SMTP Failed. Session log: " & log)
            Finally
                Try
                    session.SendLine("QUIT")
                Catch quitEx As Exception

                End Try
            End Try


        End Using


    End Sub
#End Region

#Region "Internal"

    ''' <summary>
    ''' One Read of up to 16385 bytes (VB arrays include the upper bound), decoded as ASCII;
    ''' whatever arrived in that read is the whole result.
    ''' </summary>
    Private Shared Function GetResponse(ByVal ns As NetworkStream) As String
        Dim sb As New StringBuilder()
        Dim buffer(16384) As Byte

        Dim readed As Integer = ns.Read(buffer, 0, buffer.Length)
        Return System.Text.Encoding.ASCII.GetString(buffer, 0, readed)
    End Function

    ''' <summary>
    ''' Splits a reply on spaces, so "334 VXNlcm5hbWU6" gives the code and the base64 prompt; a
    ''' continuation line such as "250-SIZE" gives "250-SIZE" as its first token, and an empty reply
    ''' gives an empty array.
    ''' </summary>
    Public Shared Function SmtpParams(ByVal source As String) As String()
        Return source.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
    End Function

#End Region

#Region "Inner TcpClient"
    ''' <summary>
    ''' Wraps a TcpClient that connects on first use of NetworkStream, and records every line sent
    ''' and received in _sb so GetLog can return the whole exchange.
    ''' </summary>
    Private Class TcpSession
        Implements IDisposable

        Private _tc As Net.Sockets.TcpClient
        Private _ns As NetworkStream
        Private _sb As New StringBuilder
        Private _host As String
        Private _port As Int32

        Public Sub New(ByVal host As String, ByVal port As Int32)
            _host = host
            _port = port
            _tc = New Net.Sockets.TcpClient
        End Sub

        Private ReadOnly Property NetworkStream As NetworkStream
            Get
                If _ns Is Nothing Then
                    _tc.Connect(_host, _port)
                    _ns = _tc.GetStream()
                End If

                Return _ns
            End Get
        End Property

        ''' <summary>
        ''' Reads 1001-byte chunks until the peer closes (Read returns 0) or
        ''' ExchangeSMTPSender2.IsCompleteReply accepts the bytes so far, then decodes them as ASCII
        ''' and logs the reply.
        ''' </summary>
        Public Function ReceiveString() As String
            Using ms As New MemoryStream
                Dim buff(1000) As Byte
                Dim size As Int32

                Do
                    size = NetworkStream.Read(buff, 0, buff.Length)
                    ms.Write(buff, 0, size)
                Loop While size > 0 AndAlso Not ExchangeSMTPSender2.IsCompleteReply(ms.ToArray)

                ms.Flush()
                Dim answ As String = System.Text.Encoding.ASCII.GetString(ms.ToArray)

                Log("<<:{0}", answ)

                Return answ
            End Using
        End Function

        ''' <summary>
        ''' Unlike ReceiveString, this keeps reading until the peer closes the connection.
        ''' </summary>
        Public Function ReceiveBytes() As Byte()
            Using ms As New MemoryStream
                Dim buff(1000) As Byte
                Dim size As Int32

                Do
                    size = NetworkStream.Read(buff, 0, buff.Length)
                    ms.Write(buff, 0, size)
                Loop While size > 0

                ms.Flush()
                Dim answ As Byte() = ms.ToArray()

                Log("RECEIVE {0} bytes", answ.Length)

                Return answ
            End Using
        End Function

        ''' <summary>
        ''' Appends Environment.NewLine to the data; when logString is given it is logged in place
        ''' of the data, which keeps the password out of the log.
        ''' </summary>
        Public Sub SendLine(ByVal data As String, Optional ByVal logString As String = Nothing)
            Dim buff As Byte() = System.Text.Encoding.ASCII.GetBytes(data & Environment.NewLine)

            Log(">>:{0}", IIf(String.IsNullOrEmpty(logString), data, logString))

            NetworkStream.Write(buff, 0, buff.Length)
        End Sub

        Public Sub SendString(ByVal data As String)
            Dim buff As Byte() = System.Text.Encoding.ASCII.GetBytes(data)

            Log(">>:{0}", data)

            NetworkStream.Write(buff, 0, buff.Length)
        End Sub

        Public Sub SendBytes(ByVal data As Byte())
            Log("SEND {0} bytes", data.Length)

            NetworkStream.Write(data, 0, data.Length)
        End Sub

        Public Function GetLog() As String
            Return _sb.ToString
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Disposes the stream, if one was opened, before closing the client, and ignores
            ' errors from Close; the flag makes later calls do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If _ns IsNot Nothing Then
                        _ns.Dispose()
                    End If
                    Try
                        _tc.Close()
                    Catch ex As Exception

                    End Try

                End If
            End If
            Me.disposedValue = True
        End Sub

#End Region

        ''' <summary>
        ''' Every entry becomes its own line in the session log that GetLog returns.
        ''' </summary>
        Private Sub Log(ByVal format As String, ByVal ParamArray args As Object())
            _sb.AppendLine(String.Format(format, args))
        End Sub

#Region "IDisposable Support"
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region

End Class
