' Stand-in for the receiving end of the server's SMTP senders (Exchange receive connector, IIS SMTP): accepts mail on 127.0.0.1 after AUTH LOGIN and keeps each message as a .eml file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class SmtpReceiver
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _user As String
    Private ReadOnly _password As String
    Private ReadOnly _folder As String
    Private ReadOnly _anonymous As Boolean
    Private ReadOnly _sessions As New List(Of TcpClient)

    ''' <summary>
    ''' Usage: SmtpReceiver port user password folder [anonymous]. Mail needs AUTH LOGIN as user,
    ''' unless "anonymous" lets clients send without it (as the SMTP service does for local ones).
    ''' Runs until the process is ended.
    ''' </summary>
    Public Shared Sub Main(args As String())
        If args.Length < 4 OrElse args.Length > 5 Then
            Console.Error.WriteLine("usage: SmtpReceiver port user password folder [anonymous]")
            Environment.Exit(2)
        End If
        Dim receiver As New SmtpReceiver(CInt(args(0)), args(1), args(2), args(3), args.Length = 5 AndAlso args(4) = "anonymous")
        receiver.Start()
        Console.WriteLine($"SMTP receiver on 127.0.0.1:{args(0)}, AUTH LOGIN as {args(1)}{If(args.Length = 5, " or none", "")}, mail to {Path.GetFullPath(args(3))}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, user As String, password As String, folder As String, Optional anonymous As Boolean = False)
        _anonymous = anonymous
        _listener = New TcpListener(IPAddress.Loopback, port)
        _user = user
        _password = password
        _folder = Directory.CreateDirectory(folder).FullName
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Dim client = _listener.AcceptTcpClient()
                                        SyncLock _sessions
                                            _sessions.Add(client)
                                        End SyncLock
                                        Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                        session.Start()
                                    Loop
                                Catch ex As SocketException
                                Catch ex As ObjectDisposedException
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Stops listening and ends the open sessions, as a stopped server does: a sender that keeps its
    ''' connection open then reconnects to whatever listens next.
    ''' </summary>
    Public Sub [Stop]()
        _listener.Stop()
        SyncLock _sessions
            For Each client In _sessions
                Try
                    client.Client.Shutdown(SocketShutdown.Both)
                Catch ex As SocketException
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reply = Sub(text As String)
                            Dim bytes = Encoding.ASCII.GetBytes(text & vbCrLf)
                            stream.Write(bytes, 0, bytes.Length)
                        End Sub
            Dim authenticated = False
            Dim from As String = Nothing
            Dim recipients As New List(Of String)
            Try
                reply("220 127.0.0.1 SMTP receiver ready")
                Do
                    Dim line = ReadLine(stream)
                    If line Is Nothing Then Return
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO", "HELO"
                            ' HELO gets the same multiline EHLO-style reply, with AUTH listed, as
                            ' EHLO does, whereas RFC 5321 has a server give HELO a plain
                            ' single-line reply.
                            reply("250-127.0.0.1" & vbCrLf & "250-AUTH LOGIN" & vbCrLf & "250 8BITMIME")
                        Case "AUTH"
                            ' AUTH runs again after a successful one, and a failed retry clears
                            ' the earlier success; RFC 4954 has a server refuse any AUTH after a
                            ' successful one with 503.
                            If Not line.ToUpperInvariant().StartsWith("AUTH LOGIN") Then
                                reply("504 5.5.4 Only AUTH LOGIN is offered")
                                Continue Do
                            End If
                            reply("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Username:")))
                            Dim user = Decode(ReadLine(stream))
                            reply("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Password:")))
                            Dim password = Decode(ReadLine(stream))
                            authenticated = user = _user AndAlso password = _password
                            reply(If(authenticated, "235 2.7.0 Authentication successful", "535 5.7.8 Authentication credentials invalid"))
                        Case "MAIL"
                            If Not authenticated AndAlso Not _anonymous Then
                                reply("530 5.7.0 Authentication required")
                                Continue Do
                            End If
                            from = Address(line)
                            recipients.Clear()
                            reply("250 2.1.0 Sender OK")
                        Case "RCPT"
                            If from Is Nothing Then
                                reply("503 5.5.1 Need MAIL first")
                                Continue Do
                            End If
                            recipients.Add(Address(line))
                            reply("250 2.1.5 Recipient OK")
                        Case "DATA"
                            If recipients.Count = 0 Then
                                reply("503 5.5.1 Need RCPT first")
                                Continue Do
                            End If
                            reply("354 Start mail input; end with <CRLF>.<CRLF>")
                            Dim file = Save(from, recipients, ReadData(stream))
                            from = Nothing
                            recipients.Clear()
                            reply("250 2.0.0 Queued as " & Path.GetFileNameWithoutExtension(file))
                        Case "RSET"
                            from = Nothing
                            recipients.Clear()
                            reply("250 2.0.0 OK")
                        Case "NOOP"
                            reply("250 2.0.0 OK")
                        Case "QUIT"
                            reply("221 2.0.0 Bye")
                            Return
                        Case Else
                            reply("500 5.5.2 Command not recognized")
                    End Select
                Loop
            Catch ex As IOException
            Finally
                SyncLock _sessions
                    _sessions.Remove(client)
                End SyncLock
            End Try
        End Using
    End Sub

    Private Shared Function Decode(line As String) As String
        Try
            Return Encoding.ASCII.GetString(Convert.FromBase64String(If(line, "")))
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    Private Shared Function Address(line As String) As String
        Dim start = line.IndexOf("<"c)
        Dim [end] = line.IndexOf(">"c, start + 1)
        If start < 0 OrElse [end] < 0 Then Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return line.Substring(start + 1, [end] - start - 1)
    End Function

    ''' <summary>
    ''' One command line; the senders end lines with CRLF or, on Linux, LF alone.
    ''' </summary>
    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.ASCII.GetString(bytes.ToArray()))
            If b = 10 Then Return Encoding.ASCII.GetString(bytes.ToArray()).TrimEnd(ChrW(13))
            bytes.Add(CByte(b))
        Loop
    End Function

    ''' <summary>
    ''' The message up to CRLF.CRLF, with the dot-stuffing of lines taken back.
    ''' </summary>
    Private Shared Function ReadData(stream As Stream) As Byte()
        Dim data As New MemoryStream()
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Throw New IOException("Connection closed during DATA")
            data.WriteByte(CByte(b))
            If b = 10 AndAlso data.Length >= 5 AndAlso EndsWithTerminator(data) Then Exit Do
        Loop
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim text = latin1.GetString(data.GetBuffer(), 0, CInt(data.Length) - 3)
        ' Only a dot that follows a CRLF is removed, so a message whose first line starts with
        ' ".." keeps both dots, while RFC 5321 takes the first dot off every line that starts with
        ' one.
        Return latin1.GetBytes(text.Replace(vbCrLf & "..", vbCrLf & "."))
    End Function

    Private Shared Function EndsWithTerminator(data As MemoryStream) As Boolean
        Dim buffer = data.GetBuffer()
        Dim n = CInt(data.Length)
        Return buffer(n - 5) = 13 AndAlso buffer(n - 4) = 10 AndAlso buffer(n - 3) = 46 AndAlso buffer(n - 2) = 13 AndAlso buffer(n - 1) = 10
    End Function

    Private Function Save(from As String, recipients As List(Of String), message As Byte()) As String
        Dim file = Path.Combine(_folder, $"{Date.Now:yyyyMMdd-HHmmss-fff}-{Guid.NewGuid().ToString("N").Substring(0, 8)}.eml")
        Using output = IO.File.Create(file)
            Dim envelope As New StringBuilder($"Return-Path: <{from}>" & vbCrLf)
            recipients.ForEach(Sub(r) envelope.Append($"X-Receiver: {r}" & vbCrLf))
            Dim head = Encoding.ASCII.GetBytes(envelope.ToString())
            output.Write(head, 0, head.Length)
            output.Write(message, 0, message.Length)
        End Using
        Return file
    End Function
End Class
