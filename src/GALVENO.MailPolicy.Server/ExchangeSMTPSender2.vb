' Sends raw message bytes to an SMTP server over a TCP conversation driven by hand: it logs in
' with AUTH LOGIN, then runs one MAIL FROM / RCPT TO / DATA transaction per batch of up to 100
' distinct recipients. The logged-in session is kept in _session and reused by later batches and
' calls until it is 10 minutes old or a step fails. After that it is dropped and GetConnection
' opens a new one. The SendMessageItem overload serializes the message and retries the whole
' byte-level send. TcpSession owns the socket and keeps a timestamped transcript for error logs;
' it reads each reply until IsCompleteReply sees a final reply line. TestConnection runs the same
' login plus a trial MAIL FROM and RCPT TO on a separate session, without sending any data.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Public Class ExchangeSMTPSender2
    Implements IMessageSender, IDisposable

    ''' <summary>
    ''' Upper limit on RCPT TO commands in one transaction; for example, 250 distinct addresses make
    ''' batches of 100, 100 and 50.
    ''' </summary>
    Public Const MaxRecipientsPerSend As Integer = 100


    ''' <summary>
    ''' Each batch of recipients gets its own transaction. On any failure the session is
    ''' dropped and the exception propagates, so later batches are not sent. Batches finished
    ''' earlier are not repeated or undone here.
    ''' </summary>
    Public Sub Submit(ByVal message As Byte(), ByVal sender As IAddressItem, ByVal [TO] As IEnumerable(Of IAddressItem), ByVal CC As IEnumerable(Of IAddressItem), ByVal BCC As IEnumerable(Of IAddressItem), RcptOptions As String)
        ' The callback gets the timer when the Using block ends. Runs under 5 seconds log only the
        ' elapsed time; longer runs also log each ProcessList entry.
        Using sw As New Stopwatcher(
            Sub(f)
                If f.Elapsed.TotalSeconds < 5 Then
                    Log.Debug("Send mail to smtp time:{0:0.000}", f.Elapsed.TotalSeconds)
                    Return
                End If

                Log.Debug("Send mail to smtp time:{0:0.000}", f.Elapsed.TotalSeconds)
                If f.ProcessList IsNot Nothing Then
                    f.ProcessList.ForEach(
                        Sub(k)
                            Log.Debug(k)
                        End Sub)
                End If
            End Sub)
            sw.StartProcess("Take session")

            Dim addresses As Dictionary(Of String, IAddressItem) = New Dictionary(Of String, IAddressItem)()
            ' TO must not be Nothing, while a missing CC or BCC counts as empty. Addresses are
            ' keyed by their trimmed, lower-cased email, so the first occurrence wins in TO, CC,
            ' BCC order, and a repeat in a later list is dropped.
            For Each i In [TO].Concat(If(CC, Enumerable.Empty(Of IAddressItem)())).Concat(If(BCC, Enumerable.Empty(Of IAddressItem)()))
                If addresses.ContainsKey(i.Email.Trim().ToLower()) Then
                    Continue For
                End If
                addresses.Add(i.Email.Trim().ToLower(), i)
            Next
            Dim gTO As List(Of List(Of IAddressItem)) = New List(Of List(Of IAddressItem))()
            ' Starting with one empty batch means the loop below always has a last batch. With
            ' no addresses it stays empty and is skipped, so nothing is sent.
            gTO.Add(New List(Of IAddressItem)())

            ' Fills the last batch until it holds MaxRecipientsPerSend items and then opens a new
            ' one; which addresses share a batch follows the dictionary's enumeration order.
            For Each a In addresses
                Dim last As List(Of IAddressItem) = gTO(gTO.Count - 1)
                If last.Count >= MaxRecipientsPerSend Then
                    gTO.Add(New List(Of IAddressItem)())
                    last = gTO(gTO.Count - 1)
                End If
                last.Add(a.Value)
            Next

            For Each SendToList In gTO
                If SendToList.Count = 0 Then
                    Continue For
                End If

                Dim logBuilder As StringBuilder = New StringBuilder()
                Try
                    Dim oldSessionAssigned As Boolean = False
                    ' A cached session is reused only if it is under 10 minutes old and accepts
                    ' MAIL FROM; otherwise it is discarded and the new-session path below opens
                    ' another.
                    If _session IsNot Nothing Then
                        Try
                            If DateTime.Now.Subtract(Me._session.StartupTime).TotalMinutes > 10 Then
                                Log.Debug("Close old session, {0}", Me._session.StartupTime)
                                _session.Dispose()
                                _session = Nothing
                            Else
                                sw.StartProcess("SEND MAIL FROM (EXISTING SESSION)")
                                ' With no sender, a fixed fallback address becomes the envelope
                                ' sender.
                                If sender Is Nothing Then
                                    _session.SendLine($"MAIL FROM:<{"mailpolicy@sender.example"}>", Nothing)
                                Else
                                    _session.SendLine($"MAIL FROM:<{sender.Email}>", Nothing)
                                End If
                                sw.StartProcess("WAIT MAIL FROM RESPONSE (EXISTING SESSION)")
                                Dim s = _session.ReceiveString()
                                Dim p = SmtpParams(s)
                                If p(0) <> "250" Then
                                    Throw New Exception("Failed to start message sending. Server response:" & s)
                                End If
                                oldSessionAssigned = True
                            End If
                        Catch ex As Exception
                            ' Any failure on the old session, including a MAIL FROM reply other
                            ' than 250, is swallowed here; clearing _session routes control into
                            ' the new-session path instead of aborting the batch.
                            Try
                                _session.Dispose()
                                _session = Nothing
                            Catch ex1 As Exception
                            End Try
                        End Try
                    End If
                    ' Reached when no session was cached, when the old one expired, or when it
                    ' failed above.
                    If Not oldSessionAssigned Or _session Is Nothing Then
                        ' GetConnection is retried until it succeeds. Each failure sleeps 1
                        ' second, and the counter runs 4, 3, 2, 1, 0, -1, so the sixth failure
                        ' rethrows: at most six attempts.
                        Dim attemps As Integer = 5
                        Do
                            Try
                                _session = GetConnection()
                                Exit Do
                            Catch ex As Exception
                                attemps -= 1
                                Threading.Thread.Sleep(1000)
                                If attemps < 0 Then
                                    Throw
                                End If
                            End Try
                        Loop
                        ' A fresh session needs its own MAIL FROM, with the same fallback-sender
                        ' rule as the reuse path.
                        sw.StartProcess("SEND MAIL FROM (NEW SESSION)")
                        If sender Is Nothing Then
                            _session.SendLine($"MAIL FROM:<{"mailpolicy@sender.example"}>", Nothing)
                        Else
                            _session.SendLine($"MAIL FROM:<{sender.Email}>", Nothing)
                        End If
                        sw.StartProcess("WAIT MAIL FROM RESPONSE (NEW SESSION)")
                        Dim s = _session.ReceiveString()
                        Dim p = SmtpParams(s)
                        If p(0) <> "250" Then
                            Throw New Exception("Failed to start message sending. Server response:" & s)
                        End If

                    End If

                    sw.StartProcess($"Add {SendToList.Count} recipients")
                    Dim accepted As Integer = 0
                    For Each s In SendToList
                        ' RcptOptions, such as the NOTIFY parameter set by the other Submit
                        ' overload, is appended to every RCPT TO in the batch.
                        If Not String.IsNullOrEmpty(RcptOptions) Then
                            _session.SendLine($"RCPT TO:<{s.Email}> {RcptOptions}", Nothing)
                        Else
                            _session.SendLine($"RCPT TO:<{s.Email}>", Nothing)
                        End If
                        Dim rcptResponse = _session.ReceiveString()
                        Dim rcptParams = SmtpParams(rcptResponse)
                        ' A permanent 5xx rejection skips that address only. Any other reply
                        ' besides 250 or 251 aborts the whole batch.
                        If rcptParams(0) = "250" OrElse rcptParams(0) = "251" Then
                            accepted += 1
                        ElseIf rcptParams(0).StartsWith("5") Then
                            Log.Debug("Recipient {0} rejected. Server response:{1}", s.Email, rcptResponse)
                        Else
                            Throw New Exception($"Failed to add recipient {s.Email}")
                        End If
                    Next
                    ' If every recipient in the batch got a 5xx reply, DATA is never attempted and
                    ' the batch fails like any other error.
                    If accepted = 0 Then
                        Throw New Exception("No recipients accepted.")
                    End If
                    sw.StartProcess($"Send message data {message.Length} bytes")
                    _session.SendLine("DATA", Nothing)
                    Dim dataResponse = _session.ReceiveString()
                    Dim dp = SmtpParams(dataResponse)
                    If dp(0) <> "354" Then
                        Throw New Exception("Failed to start message sending.")
                    End If
                    ' The bytes are copied into a stream and passed through
                    ' Exchange2003PickupMessageSender.GetSmtpCompartibleMessageStream; the
                    ' contents of the returned stream are written to the socket unchanged.
                    Using inStrm As MemoryStream = New MemoryStream()
                        inStrm.Write(message, 0, message.Length)
                        Using outStrm As MemoryStream = GALVENO.MailPolicy.Server.Exchange2003PickupMessageSender.GetSmtpCompartibleMessageStream(inStrm)
                            _session.SendBytes(outStrm.ToArray())
                        End Using
                    End Using

                    ' CRLF "." CRLF ends the DATA section; the reply that follows must be 250 for
                    ' the batch to count as delivered.
                    _session.SendString(vbCrLf & "." & vbCrLf)
                    sw.StartProcess($"Wait response after end")
                    Dim response = _session.ReceiveString()
                    Dim dc = SmtpParams(response)
                    If dc(0) <> "250" Then
                        Throw New Exception("Failed to transfer message data.")
                    End If

                    ' After success the transcript is reset, so the next transaction's log starts
                    ' empty; ServerDb.IncrementSentMessagesCounter is called once per accepted
                    ' batch, not once per message.
                    _session.CleanLog()
                    ServerDb.IncrementSentMessagesCounter()
                    If sw.Elapsed.TotalSeconds > 5 Then
                        Log.Debug("SMTP session log:{0}", _session.GetLog())
                    End If
                Catch ex As Exception
                    ' The transcript is logged with the error, and errors from QUIT or Dispose are
                    ' only logged at debug level. _session is cleared even if disposal failed, so
                    ' the next call opens a new connection.
                    If _session IsNot Nothing Then
                        Try
                            Log.Error(ex, "SMTP session log:{0}", _session.GetLog())
                            _session.SendLine("QUIT", Nothing)
                            _session.Dispose()
                        Catch ex2 As Exception
                            Log.Debug(ex2, "Problem on disposing session")
                        End Try
                    End If
                    _session = Nothing
                    Throw

                Finally

                End Try
            Next

        End Using
    End Sub

    ''' <summary>
    ''' Wraps one TcpClient for a single SMTP conversation and records every line sent and received
    ''' in _sb.
    ''' </summary>
    Private Class TcpSession
        Implements IDisposable
        ''' <summary>
        ''' Set at construction, so the 10-minute reuse limit in Submit counts from creation, not
        ''' from the last use.
        ''' </summary>
        Public StartupTime As DateTime = DateTime.Now
        Private _tc As TcpClient

        Private _ns As System.Net.Sockets.NetworkStream
        Private _sb As StringBuilder = New StringBuilder()
        Private _host As String
        Private _port As Integer
        ''' <summary>
        ''' Connects on first use. The constructor never opens the socket, so the first
        ''' ReceiveString, which reads the server greeting, triggers the connect.
        ''' </summary>
        Private ReadOnly Property NetworkStream As System.Net.Sockets.NetworkStream
            Get
                If _ns Is Nothing Then
                    _tc.Connect(_host, _port)
                    _ns = _tc.GetStream()
                End If
                Return _ns
            End Get
        End Property
        Public Sub New(ByVal host As String, ByVal port As Integer)
            _host = host
            _port = port
            _tc = New TcpClient()
            ' Both timeouts are 120000 ms, two minutes, for each blocking read or write.
            _tc.ReceiveTimeout = 120000
            _tc.SendTimeout = 120000
        End Sub
        ''' <summary>
        ''' Reads in 101-byte chunks and keeps reading while bytes are already waiting or the last
        ''' reply line is not yet complete. The result is decoded as ASCII and logged with "&lt;&lt;".
        ''' </summary>
        Public Function ReceiveString() As String
            Using ms As New MemoryStream()
                Dim b(100) As Byte, s As Integer = 0
                Do
                    s = NetworkStream.Read(b, 0, b.Length)
                    ms.Write(b, 0, s)
                Loop While s > 0 AndAlso (NetworkStream.DataAvailable OrElse Not IsCompleteReply(ms.ToArray()))
                ms.Flush()


                Dim ret = Encoding.ASCII.GetString(ms.ToArray())
                Log("<<:{0}", ret)
                Return ret
            End Using
        End Function
        ''' <summary>
        ''' Reads until the peer closes the stream and Read returns 0, so it returns only when the
        ''' connection ends; a read timeout throws instead.
        ''' </summary>
        Public Function ReceiveBytes() As Byte()
            Using ms As New MemoryStream()
                Dim b(1000) As Byte, s As Integer
                Do
                    s = NetworkStream.Read(b, 0, b.Length)
                    ms.Write(b, 0, s)
                Loop While s > 0
                ms.Flush()


                Dim ret = ms.ToArray()
                Log("RECEIVE {0} bytes", ret.Length)
                Return ret
            End Using
        End Function
        ''' <summary>
        ''' Appends Environment.NewLine as the terminator. When logString is given, it replaces data
        ''' in the transcript, which keeps the base64 password out of the log.
        ''' </summary>
        Public Sub SendLine(ByVal data As String, Optional logString As String = Nothing)
            Dim b = Encoding.ASCII.GetBytes(data & Environment.NewLine)
            Log(">>:{0}", IIf(String.IsNullOrEmpty(logString), data, logString))
            NetworkStream.Write(b, 0, b.Length)
        End Sub
        ''' <summary>
        ''' Sends data with no terminator added; Submit uses it for the end-of-data marker.
        ''' </summary>
        Public Sub SendString(ByVal data As String)
            Dim b = Encoding.ASCII.GetBytes(data)
            Log(">>:{0}", data)
            NetworkStream.Write(b, 0, b.Length)
        End Sub
        ''' <summary>
        ''' Only the length goes into the transcript, not the message content.
        ''' </summary>
        Public Sub SendBytes(ByVal data As Byte())
            Log("SEND {0} bytes", data.Length)
            NetworkStream.Write(data, 0, data.Length)
        End Sub

        ''' <summary>
        ''' Starts a new transcript; GetLog afterwards holds only later traffic.
        ''' </summary>
        Public Sub CleanLog()
            _sb = New StringBuilder()
        End Sub

        Public Function GetLog() As String
            Return _sb.ToString()
        End Function

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The stream is closed only if a connection was made, while the TcpClient is always
            ' closed. Errors at each step are ignored, so one failure doesn't stop the rest.
            If Not Me.disposedValue Then
                If disposing Then
                    If _ns IsNot Nothing Then
                        Try
                            _ns.Dispose()
                        Catch ex As Exception

                        End Try

                        Try
                            _ns = Nothing
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        Me._tc.Close()
                    Catch ex As Exception

                    End Try

                End If
            End If
            Me.disposedValue = True
        End Sub



        ''' <summary>
        ''' Each transcript entry is a local timestamp, a tab and the formatted text.
        ''' </summary>
        Private Sub Log(ByVal format As String, ByVal ParamArray args() As Object)
            _sb.AppendLine(DateTime.Now.ToString() & vbTab & String.Format(format, args))
        End Sub

#Region "IDisposable Support"
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


    End Class


    Private _host As String
    Private _port As Integer
    Private _user As String
    Private _password As String
    Private Shared Log As ILogger = Core.Logging.LogManager.GetLogger("ExchangeSMTPSender2")
    Public Sub New(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
        _host = host
        _port = port
        _user = user
        _password = password
    End Sub
    ''' <summary>
    ''' The one cached, logged-in session shared by all Submit calls on this instance; Nothing means
    ''' the next batch must connect first.
    ''' </summary>
    Private _session As TcpSession = Nothing
    ''' <summary>
    ''' Walks a new session through the greeting (220), EHLO, AUTH LOGIN (334 asking for the user
    ''' name, then 334 asking for the password) and success (235). Any other reply throws after the
    ''' socket is disposed.
    ''' </summary>
    Private Function GetConnection() As TcpSession
        Using sw As New Stopwatcher(Sub(f)
                                        Log.Debug("Open smtp connection time:{0:0.000}", f.TotalSeconds)
                                    End Sub)
            Dim smtpClient As New TcpSession(_host, _port)
            Try
                Dim Response = smtpClient.ReceiveString()
                Dim ResponseParams = SmtpParams(Response)
                If ResponseParams(0) <> "220" Then
                    Throw New Exception("Exchange SMTP is not operational. Server response:" & Response)
                End If
                Dim isOk As Boolean = False
                smtpClient.SendLine("EHLO " & System.Net.Dns.GetHostName())
                Response = smtpClient.ReceiveString()
                ' Converting the newline string to Char keeps only its first character, so the
                ' reply is split on carriage returns. One piece must contain 250, AUTH and LOGIN
                ' for login to go ahead.
                For Each s In Response.Split(CType(Environment.NewLine, Char))
                    If s.Contains("250") AndAlso s.Contains("AUTH") AndAlso s.Contains("LOGIN") Then
                        isOk = True
                        Exit For
                    End If
                Next
                If Not isOk Then
                    Throw New NotSupportedException("Smtp server not support basic login. Server response:" & Response)
                End If
                smtpClient.SendLine("AUTH LOGIN")
                Response = smtpClient.ReceiveString()
                ResponseParams = SmtpParams(Response)
                ' The server's prompt arrives base64-encoded as the second token; it is decoded,
                ' lower-cased and compared.
                If ResponseParams(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(ResponseParams(1))).ToLower() <> "username:" Then
                    Throw New Exception("Failed to start login. Server response:" & Response)
                End If
                smtpClient.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_user)))
                Response = smtpClient.ReceiveString()
                ResponseParams = SmtpParams(Response)
                If ResponseParams(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(ResponseParams(1))).ToLower() <> "password:" Then
                    Throw New Exception("Failed to start login. Server response:" & Response)
                End If
                ' The second argument masks the password in the transcript.
                smtpClient.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_password)), "********")
                Response = smtpClient.ReceiveString()
                ResponseParams = SmtpParams(Response)
                If ResponseParams(0) <> "235" Then
                    Throw New Exception("Failed to login. Server response:" & Response)
                End If
                Return smtpClient
            Catch ex As Exception
                smtpClient.Dispose()
                smtpClient = Nothing
                Throw
            Finally

            End Try
        End Using
    End Function


    ''' <summary>
    ''' Splits on spaces and drops empty entries, so "250 2.0.0 OK" gives {"250", "2.0.0", "OK"} and
    ''' callers read element 0 as the reply code. An empty reply gives an empty array, and indexing
    ''' that array throws.
    ''' </summary>
    Public Shared Function SmtpParams(ByVal source As String) As String()
        Return source.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' True when the data ends with a whole reply: its last line ends with CRLF and has no "-"
    ''' after the code, which would mark more lines to come.
    ''' </summary>
    Public Shared Function IsCompleteReply(ByVal data As Byte()) As Boolean
        Dim text = Encoding.ASCII.GetString(data)
        If Not text.EndsWith(vbCrLf) Then
            Return False
        End If
        Dim lines = text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length = 0 Then
            Return False
        End If
        Dim last = lines(lines.Length - 1)
        ' For example, "250-AUTH LOGIN" has "-" at index 3, so more lines follow, while "250 OK"
        ' has a space there and ends the reply. A last line under four characters counts as
        ' complete.
        Return last.Length < 4 OrElse last(3) <> "-"c
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes the cached session if one exists.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._session IsNot Nothing Then
                    Me._session.Dispose()
                    Me._session = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub Submit(ByVal sendItem As SendMessageItem) Implements IMessageSender.Submit
        ' A message that is neither a MimeMessage nor a TnefMessage is converted with
        ' MimeMessage.Create and written back into sendItem, so the caller's item is changed.
        If TypeOf sendItem.Message IsNot MimeMessage AndAlso TypeOf sendItem.Message IsNot TnefMessage Then
            sendItem.Message = MimeMessage.Create(sendItem.Message)
        End If

        Dim sendOptions As String = String.Empty
        ' A Return-Receipt-To header, matched case-insensitively, requests delivery status notices
        ' for success, failure and delay on every recipient.
        For Each s In sendItem.Message.GetHeaders()
            If String.Compare(s, "Return-Receipt-To", True) = 0 Then
                sendOptions = "NOTIFY=SUCCESS,FAILURE,DELAY"
                Exit For
            End If
        Next
        ' Allows up to five attempts with 5 seconds between them: the counter goes 5 to 4 down to
        ' 1 to 0, and the fifth failure rethrows. Each attempt re-serializes the message and
        ' reruns every batch, including any batches that completed before the failure. The warning
        ' logs the count before it is decremented.
        Dim attemps As Integer = 5
        Do
            Try
                Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
                    sendItem.Message.WriteTo(ms)
                    Submit(ms.ToArray(), sendItem.Sender, sendItem.TO, sendItem.CC, sendItem.BCC, sendOptions)
                End Using
                Exit Do
            Catch ex As Exception
                Log.Warn(ex, "Error on attempt re-send processed mail '{0}'. Attempts left:{1}", sendItem.Message.GetHeaderValue("Subject"), attemps)
                attemps -= 1
                If attemps <= 0 Then
                    Throw
                End If
                Threading.Thread.Sleep(5000)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Uses its own session and never touches _session. It runs the same greeting and login as
    ''' GetConnection, then a trial MAIL FROM and RCPT TO with a fixed address, both requiring 250;
    ''' no DATA is sent.
    ''' </summary>
    Public Sub TestConnection() Implements IMessageSender.TestConnection

        Using dc = New TcpSession(_host, _port)
            Try
                If dc.ReceiveString().StartsWith("220") = False Then
                    Throw New Exception("Exchange SMTP is not operational.")
                End If
                Dim isOk As Boolean = False
                dc.SendLine("EHLO " & System.Net.Dns.GetHostName())
                Dim responce = dc.ReceiveString()
                For Each s In responce.Split(CType(Environment.NewLine, Char))
                    If s.Contains("250") AndAlso s.Contains("AUTH") AndAlso s.Contains("LOGIN") Then
                        isOk = True
                        Exit For
                    End If
                Next
                If Not isOk Then
                    Throw New NotSupportedException("Smtp server not support basic login")
                End If
                dc.SendLine("AUTH LOGIN")
                Dim RespnceParams = SmtpParams(dc.ReceiveString())
                If RespnceParams(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(RespnceParams(1))).ToLower() <> "username:" Then
                    Throw New Exception("Failed to start login.")
                End If

                dc.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(Me._user)))
                RespnceParams = SmtpParams(dc.ReceiveString())
                If RespnceParams(0) <> "334" OrElse System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(RespnceParams(1))).ToLower() <> "password:" Then
                    Throw New Exception("Failed to start login.")
                End If
                dc.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(Me._password)), "********")
                RespnceParams = SmtpParams(dc.ReceiveString())
                If RespnceParams(0) <> "235" Then
                    Throw New Exception("Failed to login.")
                End If
                dc.SendLine($"MAIL FROM:<{"info@sender.example"}>")
                RespnceParams = SmtpParams(dc.ReceiveString())
                If RespnceParams(0) <> "250" Then
                    Throw New Exception("Failed to use external sender")
                End If
                dc.SendLine($"RCPT TO:<{"info@sender.example"}>")
                RespnceParams = SmtpParams(dc.ReceiveString())
                If RespnceParams(0) <> "250" Then
                    Throw New Exception("Failed to use external recipient")
                End If
            Catch ex As Exception
                ' Failures are rethrown wrapped with the full transcript. QUIT is tried in the
                ' Finally block either way, and the Using block closes the socket.
                Dim SessionLog = dc.GetLog()

                Throw New Exception("Test Exchange SMTP Failed. Session log: " & SessionLog, ex)
            Finally
                Try
                    dc.SendLine("QUIT")
                Catch ex As Exception
                End Try

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns what a single Read delivers, up to 16385 bytes, decoded as ASCII.
    ''' </summary>
    Private Shared Function GetResponse(ByVal ns As System.Net.Sockets.NetworkStream) As String
        Dim sb As New System.Text.StringBuilder()
        Dim buffer(16384) As Byte
        Dim res As Integer = ns.Read(buffer, 0, buffer.Length)
        Return System.Text.Encoding.ASCII.GetString(buffer, 0, res)
    End Function

End Class
