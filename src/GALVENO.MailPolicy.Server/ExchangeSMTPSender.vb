Imports System.Net.Sockets
Imports System.Text
Public Class ExchangeSMTPSender
	Implements IMessageSender

	''' <summary>
	''' Owns one TCP connection to the SMTP server and keeps a text log of every line sent and
	''' received. The connection opens on first use, and Dispose closes it.
	''' </summary>
	Private Class TcpSession
		Implements IDisposable

		''' <summary>
		''' Created in the constructor but not connected until the NetworkStream property is first
		''' read.
		''' </summary>
		Private _tc As TcpClient
		''' <summary>
		''' Stays Nothing until the first send or receive, and Dispose uses that to decide whether
		''' there is a stream to close.
		''' </summary>
		Private _ns As NetworkStream
		''' <summary>
		''' Grows for the life of the session, one AppendLine per Log call, and GetLog returns its
		''' text.
		''' </summary>
		Private _sb As New StringBuilder
		Private _host As String
		Private _port As Integer

		Public Sub New(host As String, port As Integer)
			_host = host
			_port = port
			_tc = New TcpClient
		End Sub

		''' <summary>
		''' Lazily connects, so the first ReceiveString in Submit or TestConnection is the call that
		''' actually opens the socket and waits for the greeting. Later calls reuse the same stream.
		''' </summary>
		Private ReadOnly Property NetworkStream As NetworkStream
			Get
				If _ns Is Nothing Then
					_tc.Connect(_host, _port)
					_ns = _tc.GetStream
				End If
				Return _ns
			End Get
		End Property

		''' <summary>
		''' Keeps reading chunks into a buffer until Read returns 0 (the peer closed) or
		''' ExchangeSMTPSender2.IsCompleteReply returns True for all bytes gathered so far. It then
		''' decodes the whole buffer as ASCII, so a multi-line reply comes back as one string with
		''' its line breaks.
		''' </summary>
		Public Function ReceiveString() As String
			Using ms As New IO.MemoryStream
				' In VB the bound is the last index, so this array holds 1001 bytes per read.
				Dim bts(1000) As Byte
				Dim readCount As Integer
				Do
					readCount = NetworkStream.Read(bts, 0, bts.Length)
					ms.Write(bts, 0, readCount)
				Loop While readCount > 0 AndAlso Not ExchangeSMTPSender2.IsCompleteReply(ms.ToArray())
				ms.Flush()
				' Decoding as ASCII turns any byte above 127 into '?', which is harmless for the
				' status codes checked by the callers.
				Dim ret As String = System.Text.Encoding.ASCII.GetString(ms.ToArray)
				Log("<<:{0}", ret)
				Return ret
			End Using
		End Function

		''' <summary>
		''' Reads until Read returns 0, which happens only when the server closes the connection, so
		''' it blocks on an open session.
		''' </summary>
		Public Function ReceiveBytes() As Byte()
			Using ms As New System.IO.MemoryStream
				Dim bts(1000) As Byte
				Dim readCount As Integer
				Do
					readCount = NetworkStream.Read(bts, 0, bts.Length)
					ms.Write(bts, 0, readCount)
				Loop While readCount > 0
				ms.Flush()
				Dim ret As Byte() = ms.ToArray
				Log("RECEIVE {0} bytes", ret.Length)
				Return ret
			End Using
		End Function
		''' <summary>
		''' Writes one command line. logString replaces the logged text only, which lets the
		''' password step be logged as asterisks while the real Base64 value is sent.
		''' </summary>
		Public Sub SendLine(data As String, Optional logString As String = Nothing)
			' Rejecting CR or LF keeps a caller-supplied value such as an address or RcptOptions
			' from becoming a second command. A Nothing value passes here and sends just a line
			' break.
			If data IsNot Nothing AndAlso data.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) >= 0 Then
				Throw New ArgumentException("SMTP command line must not contain line breaks.", "data")
			End If
			Dim bts As Byte() = System.Text.Encoding.ASCII.GetBytes(data & Environment.NewLine)
			' IIf evaluates both branches, which is harmless here because both are plain strings.
			Log(">>:{0}", IIf(String.IsNullOrEmpty(logString), data, logString))
			NetworkStream.Write(bts, 0, bts.Length)
		End Sub

		''' <summary>
		''' Sends text exactly as given, with no line break added. Submit uses this for the
		''' end-of-data marker, which already carries its own CRLFs.
		''' </summary>
		Public Sub SendString(data As String)
			Dim bts As Byte() = System.Text.Encoding.ASCII.GetBytes(data)
			Log(">>:{0}", data)
			NetworkStream.Write(bts, 0, bts.Length)
		End Sub

		''' <summary>
		''' Sends raw bytes and logs only their count, so message bodies never enter the session
		''' log.
		''' </summary>
		Public Sub SendBytes(data As Byte())
			Log("SEND {0} bytes", data.Length)
			NetworkStream.Write(data, 0, data.Length)
		End Sub

		Public Function GetLog() As String
			Return _sb.ToString
		End Function
#Region "	---    IDisposable Support    ---	"
		Private disposedValue As Boolean = False
		' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			' disposedValue guards against a second call closing the stream and client again.
			' Exceptions from closing the client are swallowed, so Dispose does not mask an
			' exception already leaving the Using block.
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
			' Set even when disposing is False, so any later Dispose(True) does nothing.
			Me.disposedValue = True
		End Sub

		Private Sub Log(format As String, ParamArray args() As Object)
			_sb.AppendLine(String.Format(format, args))
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region

	End Class

	''' <summary>
	''' The four settings are stored as given. Every Submit and TestConnection call opens a fresh
	''' connection with them.
	''' </summary>
	Private _host As String
	Private _port As Integer
	Private _user As String
	Private _password As String

	Public Sub New(host As String, port As Integer, user As String, password As String)
		_host = host
		_port = port
		_user = user
		_password = password
	End Sub

	''' <summary>
	''' Caps how many RCPT TO commands go into one SMTP transaction. Each extra hundred recipients
	''' costs another full connection and login.
	''' </summary>
	Public Const MaxRecipientsPerSend As Integer = 100

	''' <summary>
	''' Deduplicates all recipients, splits them into groups of at most MaxRecipientsPerSend, and
	''' runs one complete SMTP session per group: greeting, EHLO, AUTH LOGIN, MAIL FROM, RCPT TO,
	''' DATA. The same message bytes are sent in each session. [TO] must not be Nothing, while CC
	''' and BCC may be.
	''' </summary>
	Public Overloads Sub Submit(message() As Byte, sender As Core.IAddressItem, [TO] As IEnumerable(Of GALVENO.MailPolicy.Core.IAddressItem), CC As IEnumerable(Of GALVENO.MailPolicy.Core.IAddressItem), BCC As IEnumerable(Of GALVENO.MailPolicy.Core.IAddressItem), RcptOptions As String)
		Dim groups As List(Of List(Of Core.IAddressItem))

		'ADD DEDUPLICATED RECIPIENTS TO RECIPIENT GROUPS
		Dim recipients As New Dictionary(Of String, Core.IAddressItem)
		For Each rcpt In [TO].Concat(If(CC, Enumerable.Empty(Of Core.IAddressItem)())).Concat(If(BCC, Enumerable.Empty(Of Core.IAddressItem)()))
			If Not recipients.ContainsKey(rcpt.Email.Trim.ToLower) Then
				recipients.Add(rcpt.Email.Trim.ToLower, rcpt)
			End If
		Next

		' Starts with one empty group and opens a new one whenever the last reaches the cap. For
		' example, 250 recipients become groups of 100, 100 and 50.
		groups = New List(Of List(Of Core.IAddressItem))
		groups.Add(New List(Of Core.IAddressItem))
		For Each rcpt As KeyValuePair(Of String, Core.IAddressItem) In recipients
			Dim l As List(Of Core.IAddressItem) = groups(groups.Count - 1)
			If l.Count >= MaxRecipientsPerSend Then
				groups.Add(New List(Of Core.IAddressItem))
				l = groups(groups.Count - 1)
			End If
			l.Add(rcpt.Value)
		Next


		'SEND MESSAGE FOR EVERY RECIPIENT GROUP
		For Each l As List(Of Core.IAddressItem) In groups
			' With no recipients at all, the single empty group is skipped, so no connection is
			' made and nothing is sent.
			If l.Count = 0 Then
				Continue For 'skip empty groups
			End If

			Dim sbLogs As New StringBuilder
			Using smtpSession As New ExchangeSMTPSender.TcpSession(_host, _port)
				Try
					Dim response As String
					Dim responseParams() As String

					'1. Initial response
					response = smtpSession.ReceiveString
					' The greeting must split so that its first token is exactly "220". An empty
					' reply would leave no element 0 and throw.
					responseParams = SmtpParams(response)
					If responseParams(0) <> "220" Then
						Throw New Exception("Exchange SMTP is not operational. Server response:" & response)
					End If

					'2. EHLO
					Dim AuthLoginSupported As Boolean = False
					' Sends the local machine name as the EHLO argument.
					smtpSession.SendLine("EHLO " & System.Net.Dns.GetHostName())
					response = smtpSession.ReceiveString
					For Each s As String In response.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
						' Any reply line containing "250", "AUTH" and "LOGIN" anywhere counts. For
						' example, "250-AUTH NTLM LOGIN" enables login.
						If s.Contains("250") AndAlso s.Contains("AUTH") AndAlso s.Contains("LOGIN") Then
							AuthLoginSupported = True
						End If
					Next
					If Not AuthLoginSupported Then
						Throw New NotSupportedException("Smtp server not support basic login. Server response:" & response)
					End If

					'3. AUTH LOGIN
					smtpSession.SendLine("AUTH LOGIN")
					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					' AUTH LOGIN expects the reply "334" plus a Base64 prompt. The prompt is
					' decoded and compared case-insensitively, so the username is sent only when
					' the server asks for it. A reply with no second token throws.
					If responseParams(0) <> "334" OrElse Encoding.ASCII.GetString(Convert.FromBase64String(responseParams(1))).ToLower <> "username:" Then
						Throw New Exception("Failed to start login. Server response:" & response)
					End If

					'4. USERNAME IN BASE64 FORMAT
					smtpSession.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_user)))
					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					If responseParams(0) <> "334" OrElse Encoding.ASCII.GetString(Convert.FromBase64String(responseParams(1))).ToLower <> "password:" Then
						Throw New Exception("Failed to start login. Server response:" & response)
					End If

					'5. PASSWORD IN BASE 64 FORMAT
					smtpSession.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_password)), "********")
					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					If responseParams(0) <> "235" Then
						Throw New Exception("Failed to login. Server response:" & response)
					End If

					'6. MAIL FROM:
					If sender Is Nothing Then
						' With no sender, a fixed envelope address is used instead.
						smtpSession.SendLine(String.Format("MAIL FROM:<{0}>", "mailpolicy@company.example"))
					Else
						smtpSession.SendLine(String.Format("MAIL FROM:<{0}>", sender.Email))
					End If

					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					If responseParams(0) <> "250" Then
						Throw New Exception("Failed to start message sending. Server response:" & response)
					End If

					'7. RCPT TO:
					'Note: Client must send AT LEAST ONE recipient! 
					For Each rcpt In l
						' RcptOptions, when present, is appended after the address on every RCPT
						' TO line in this group.
						If Not String.IsNullOrEmpty(RcptOptions) Then
							smtpSession.SendLine(String.Format("RCPT TO:<{0}> {1}", rcpt.Email, RcptOptions))
						Else
							smtpSession.SendLine(String.Format("RCPT TO:<{0}>", rcpt.Email))
						End If
						response = smtpSession.ReceiveString
						responseParams = SmtpParams(response)
						' Only a code that is neither 250 nor starting with "5" aborts the send. A
						' 5xx rejection of one recipient lets the loop continue with the others.
						If responseParams(0) <> "250" AndAlso Not responseParams(0).StartsWith("5") Then
							Throw New Exception("Failed to add recipient " & rcpt.Email)
						End If
					Next

					'8. DATA
					smtpSession.SendLine("DATA")
					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					If responseParams(0) <> "354" Then
						Throw New Exception("Failed to start message sending.")
					End If

					'9. TRANSFER DATA
					Using rawMessageStream As New System.IO.MemoryStream
						' The raw bytes are copied into a stream because
						' GetSmtpCompartibleMessageStream takes a MemoryStream. Its result is what
						' actually goes over the wire.
						rawMessageStream.Write(message, 0, message.Length)

						Using ms As System.IO.MemoryStream = Exchange2003PickupMessageSender.GetSmtpCompartibleMessageStream(rawMessageStream)
							smtpSession.SendBytes(ms.ToArray)
						End Using
					End Using
					' The leading CRLF ends the last message line, so the lone dot that closes
					' DATA sits on its own line.
					smtpSession.SendString(vbCrLf & "." & vbCrLf)

					response = smtpSession.ReceiveString
					responseParams = SmtpParams(response)
					If responseParams(0) <> "250" Then
						Throw New Exception("Failed to transfer message data.")
					End If

					' Runs once per group that the server accepted, so a message split into three
					' groups counts three times.
					ServerDb.IncrementSentMessagesCounter()

				Catch ex As Exception
					' Rethrows unchanged. The Finally below still sends QUIT before the Using
					' disposes the session.
					Throw
				Finally
					Try
						' QUIT is sent without reading the reply, and any failure here is ignored
						' so it cannot hide an earlier exception.
						smtpSession.SendLine("QUIT")
					Catch ex As Exception

					End Try
				End Try

				' Reached only when the group succeeded, since failures rethrow above. The log
				' holds the masked password line.
				Dim sessionLog As String = smtpSession.GetLog
			End Using
		Next
	End Sub


	''' <summary>
	''' Ensures the message is a MimeMessage or TnefMessage, serializes it to bytes, and forwards it
	''' to the byte-array Submit with the item's sender and recipient lists.
	''' </summary>
	Public Overloads Sub Submit(ByVal sendItem As GALVENO.MailPolicy.Server.SendMessageItem) Implements GALVENO.MailPolicy.Server.IMessageSender.Submit
		' Any other message type is rebuilt through MimeMessage.Create and written back to
		' sendItem.Message, so the caller's item is changed.
		If Not TypeOf sendItem.Message Is MimeMessage AndAlso Not TypeOf sendItem.Message Is TnefMessage Then
			sendItem.Message = MimeMessage.Create(sendItem.Message)
		End If

		Dim RcptOptions As String = String.Empty
		' A Return-Receipt-To header, matched case-insensitively, turns on delivery-status options
		' for every recipient. Otherwise RcptOptions stays empty and RCPT TO lines carry no
		' options.
		For Each h As String In sendItem.Message.GetHeaders
			If String.Compare(h, "Return-Receipt-To", True) = 0 Then
				RcptOptions = "NOTIFY=SUCCESS,FAILURE,DELAY"
				Exit For
			End If
		Next

		Using ms As New IO.MemoryStream()
			sendItem.Message.WriteTo(ms)
			Submit(ms.ToArray, sendItem.Sender, sendItem.To, sendItem.Cc, sendItem.Bcc, RcptOptions)
		End Using
	End Sub

#Region "	---    TEST    ---	"
	Public Sub TestConnection() Implements IMessageSender.TestConnection
		' Runs the same greeting, EHLO and login steps as Submit, then one MAIL FROM and RCPT TO
		' with a fixed address. DATA is never sent, so no message is delivered.
		Using smtpSession As New ExchangeSMTPSender.TcpSession(_host, _port)
			Try
				'1. Initial response
				If Not smtpSession.ReceiveString.StartsWith("220") Then
					Throw New Exception("Exchange SMTP is not operational.")
				End If
				Dim responseParams() As String
				'2. EHLO
				Dim AuthLoginSupported As Boolean = False
				smtpSession.SendLine("EHLO " & System.Net.Dns.GetHostName())
				For Each s As String In smtpSession.ReceiveString.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
					If s.Contains("250") AndAlso s.Contains("AUTH") AndAlso s.Contains("LOGIN") Then
						AuthLoginSupported = True
					End If
				Next
				If Not AuthLoginSupported Then
					Throw New NotSupportedException("Smtp server not support basic login")
				End If
				'3. AUTH LOGIN
				smtpSession.SendLine("AUTH LOGIN")
				responseParams = SmtpParams(smtpSession.ReceiveString)
				If responseParams(0) <> "334" OrElse Encoding.ASCII.GetString(Convert.FromBase64String(responseParams(1))).ToLower <> "username:" Then
					Throw New Exception("Failed to start login.")
				End If
				'4. USERNAME IN BASE64 FORMAT
				smtpSession.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_user)))
				responseParams = SmtpParams(smtpSession.ReceiveString)
				If responseParams(0) <> "334" OrElse Encoding.ASCII.GetString(Convert.FromBase64String(responseParams(1))).ToLower <> "password:" Then
					Throw New Exception("Failed to start login.")
				End If
				'5. PASSWORD IN BASE 64 FORMAT
				smtpSession.SendLine(Convert.ToBase64String(Encoding.ASCII.GetBytes(_password)), "********")
				responseParams = SmtpParams(smtpSession.ReceiveString)
				If responseParams(0) <> "235" Then
					Throw New Exception("Failed to login.")
				End If
				'6. MAIL FROM:
				smtpSession.SendLine(String.Format("MAIL FROM:<{0}>", "info@company.example"))
				' Unlike Submit, any non-250 reply here, including 5xx, fails the test.
				responseParams = SmtpParams(smtpSession.ReceiveString)
				If responseParams(0) <> "250" Then
					Throw New Exception("Failed to use external sender")
				End If
				smtpSession.SendLine(String.Format("RCPT TO:<{0}>", "info@company.example"))
				responseParams = SmtpParams(smtpSession.ReceiveString)
				If responseParams(0) <> "250" Then
					Throw New Exception("Failed to use external recipient")
				End If

			Catch ex As Exception
				' Every failure is rethrown as a new Exception whose message carries the session
				' log, with the password masked.
				Dim sesionLogs As String = smtpSession.GetLog
				Throw New Exception("Test Exchange SMTP Failed. Session log: " & sesionLogs)
			Finally
				Try
					smtpSession.SendLine("QUIT")
				Catch ex As Exception
				End Try
			End Try
		End Using
	End Sub

	''' <summary>
	''' Splits a reply on spaces and drops empty pieces. For example, "250 2.1.0 Sender OK" gives
	''' "250", "2.1.0", "Sender" and "OK", so element 0 is the status code. An empty string gives an
	''' empty array.
	''' </summary>
	Public Shared Function SmtpParams(source As String) As String()
		Return source.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
	End Function

	''' <summary>
	''' Performs a single Read of up to 16385 bytes and decodes only what that one call returned.
	''' </summary>
	Private Shared Function GetResponse(ByVal ns As NetworkStream) As String
		Dim sb As New StringBuilder
		Dim bts(16384) As Byte
		Dim count As Integer = ns.Read(bts, 0, bts.Length)
		Return System.Text.Encoding.ASCII.GetString(bts, 0, count)
	End Function
#End Region

End Class
