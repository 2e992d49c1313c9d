Imports GALVENO.MailPolicy.Core

Namespace Smtp

	''' <summary>
	'''   Smtp sender used to submit messages to an SMTP server.
	''' </summary>
	Public Class SmtpSender
		Implements IMessageSender

		Private Class TcpSession
			Implements IDisposable

			Private _tc As Net.Sockets.TcpClient
			Private _ns As Net.Sockets.NetworkStream
			Private _sb As New Text.StringBuilder

			Private _host As String
			Private _port As Integer

			''' <summary>
			'''   Debug logging function
			''' </summary>
			''' <param name="format">format string</param>
			''' <param name="args">arguments to be inserted into format string</param>
			''' <remarks></remarks>
			Private Sub Log(format As String, ParamArray args As Object())
				Me._sb.AppendLine(String.Format(format, args))
			End Sub

			Public Function GetLog() As String
				Return Me._sb.ToString()
			End Function


			''' <summary>
			'''   Initializes a new TcpSession instance
			''' </summary>
			''' <param name = "host">host name</param>
			''' <param name = "port">port number</param>
			''' <remarks></remarks>
			Public Sub New(host As String, port As Integer)
				Me._host = host
				Me._port = port
				Me._tc = New Net.Sockets.TcpClient()
			End Sub

			''' <summary>
			'''   Retreives or create new NetworkStream
			''' </summary>
			''' <value></value>
			''' <returns></returns>
			''' <remarks></remarks>
			Private ReadOnly Property NetworkStream() As Net.Sockets.NetworkStream
				Get
					' The connection opens on first read or write, so constructing a TcpSession
					' does no network I/O.
					If Me._ns Is Nothing Then
						'Connect if NetworkStream is null
						Me._tc.Connect(Me._host, Me._port)
						Me._ns = Me._tc.GetStream()
					End If
					Return Me._ns
				End Get
			End Property

			''' <summary>
			'''   Reads all data from network stream and converts it into ascii string
			''' </summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function ReceiveString() As String
				Using ms As New IO.MemoryStream()
					' VB sizes the array by upper bound, so the buffer holds 1001 bytes; reading
					' stops once a complete reply has arrived or the connection closes.
					Dim buff(1000) As Byte
					Dim count As Integer
					Do
						count = Me.NetworkStream.Read(buff, 0, buff.Length)
						ms.Write(buff, 0, count)
					Loop While count > 0 AndAlso Not ExchangeSMTPSender2.IsCompleteReply(ms.ToArray())


					ms.Flush()

					Dim res As String = Text.Encoding.ASCII.GetString(ms.ToArray())
					Me.Log("<<:{0}", res)

					Return res
				End Using
			End Function

			''' <summary>
			'''   Reads all input data from network stream
			''' </summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function ReceiveBytes() As Byte()
				Using ms As New IO.MemoryStream()
					Dim buff(1000) As Byte
					Dim count As Integer
					Do
						count = Me.NetworkStream.Read(buff, 0, buff.Length)
						ms.Write(buff, 0, count)
					Loop While count > 0

					ms.Flush()
					Dim result() As Byte = ms.ToArray()
					Me.Log("RECEIVE {0} bytes", result.Length)
					Return result
				End Using
			End Function

			''' <summary>
			'''   Sends text line
			''' </summary>
			''' <param name="data"></param>
			''' <remarks></remarks>
			Public Sub SendLine(data As String, Optional logString As String = Nothing)
				' vbCrLf is the line ending SMTP requires on every platform.
				Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(data & vbCrLf)
				Me.Log(">>:{0}", IIf(String.IsNullOrEmpty(logString), data, logString))
				Me.NetworkStream.Write(bytes, 0, bytes.Length)
			End Sub

			''' <summary>
			'''   Sends text string
			''' </summary>
			''' <param name="data"></param>
			''' <remarks></remarks>
			Public Sub SendString(data As String)
				Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(data)
				Me.Log(">>:{0}", data)
				Me.NetworkStream.Write(bytes, 0, bytes.Length)
			End Sub

			''' <summary>
			'''   Send bytes
			''' </summary>
			''' <param name="data"></param>
			''' <remarks></remarks>
			Public Sub SendBytes(data As Byte())
				Me.Log("SEND {0} bytes", data.Length)
				Me.NetworkStream.Write(data, 0, data.Length)
			End Sub

			''' <summary>
			'''   To detect redundant calls
			''' </summary>
			Private disposedValue As Boolean = False

			''' <summary>
			'''   This code added by Visual Basic to correctly implement the disposable pattern.
			''' </summary>
			''' <remarks></remarks>
			Public Sub Dispose() Implements IDisposable.Dispose
				' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean).
				Dispose(True)
				GC.SuppressFinalize(Me)
			End Sub


			''' <summary>
			'''   IDisposable
			''' </summary>
			''' <param name="disposing"></param>
			''' <remarks></remarks>
			Protected Overridable Sub Dispose(disposing As Boolean)
				If Not Me.disposedValue Then
					If disposing Then

						' The stream is disposed before the client is closed; exceptions from
						' Close are ignored so leaving the Using block does not throw.
						If Me._ns IsNot Nothing Then Me._ns.Dispose()

						Try
							Me._tc.Close()
							' Try close tcp client, otherwise arrow out of using block.
						Catch closeException As Exception

						End Try

					End If
				End If
				' Set even when called with disposing False, so later calls do nothing.
				Me.disposedValue = True
			End Sub
		End Class


		''' <summary>
		'''   Constructs new SmtpSender using specified host to send messages with.
		''' </summary>
		''' <param name = "host">Smtp host to send messages to</param>
		''' <param name = "port">Smtp port to send messages to</param>
		''' <param name = "user">User account used to login on smtp server</param>
		''' <param name = "password">Password of user, scepified to login on smtp server</param>
		''' <remarks></remarks>
		Public Sub New(host As String, port As Integer, user As String, password As String)
			Me._host = host
			Me._port = port
			Me._user = user
			Me._password = password
		End Sub

		''' <summary>
		'''   Submits message contents to the recipients through SMTP.
		''' </summary>
		''' <param name = "message">Message contents.</param>
		''' <param name = "sender">Sender smtp address.</param>
		''' <param name = "TO">List of TO message item.</param>
		''' <param name = "CC">List of CC message items.</param>
		''' <param name = "BCC">List of BCC message items.</param>
		''' <param name = "RcptOptions">Options appended to each RCPT TO command.</param>
		Public Sub Submit(message() As Byte, sender As IAddressItem, [TO] As IEnumerable(Of IAddressItem), CC As IEnumerable(Of IAddressItem), BCC As IEnumerable(Of IAddressItem), RcptOptions As String)
			'Create recipients dictionary from TO, CC and BCC recipients.
			Dim rciprecipients As New Dictionary(Of String, IAddressItem)()
			For Each addr As IAddressItem In [TO].Concat(If(CC, Enumerable.Empty(Of IAddressItem)())).Concat(If(BCC, Enumerable.Empty(Of IAddressItem)()))
				If Not rciprecipients.ContainsKey(addr.Email.Trim().ToLower()) Then rciprecipients.Add(addr.Email.Trim().ToLower(), addr)
			Next


			Dim recipientsLists As New List(Of List(Of IAddressItem))()
			recipientsLists.Add(New List(Of IAddressItem)())
			For Each r As KeyValuePair(Of String, IAddressItem) In rciprecipients
				Dim list As List(Of IAddressItem) = recipientsLists(recipientsLists.Count - 1)
				' Batches hold at most MaxRecipientsPerSend addresses, and each batch gets its own
				' TCP session and transaction; 250 unique recipients give batches of 100, 100 and
				' 50.
				If list.Count >= SmtpSender.MaxRecipientsPerSend Then
					recipientsLists.Add(New List(Of IAddressItem)())
					list = recipientsLists(recipientsLists.Count - 1)
				End If
				list.Add(r.Value)
			Next

			For Each recipientsList As List(Of IAddressItem) In recipientsLists
				' With no recipients only the initial empty list exists, so it is skipped and no
				' connection is opened.
				If recipientsList.Count = 0 Then Continue For

				Dim smtplog As New Text.StringBuilder()
				Using tcp As New TcpSession(Me._host, Me._port)
					Try

						Dim response As String = tcp.ReceiveString()
						Dim params() As String = SmtpParams(response)


						If params(0) <> "220" Then
							Throw New Exception("Exchange SMTP is not operational. Server response:" + response)
						End If
						Dim shouldAuthenticate As Boolean = False

						tcp.SendLine("EHLO " & Net.Dns.GetHostName())
						response = tcp.ReceiveString()
						If Not response.StartsWith("250") Then
							Throw New Exception("Exchange SMTP rejected EHLO. Server response:" + response)
						End If

						Dim capabilities() As String = response.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
						For Each capability As String In capabilities
							' Any reply line containing "250", "AUTH" and "LOGIN", such as
							' "250-AUTH LOGIN PLAIN", enables login; login also needs a non-empty
							' user name.
							If capability.Contains("250") AndAlso capability.Contains("AUTH") AndAlso capability.Contains("LOGIN") Then
								shouldAuthenticate = True
							End If
						Next

						If Not String.IsNullOrEmpty(Me._user) AndAlso shouldAuthenticate Then
							'Send username and password

							tcp.SendLine("AUTH LOGIN")

							response = tcp.ReceiveString()

							params = SmtpParams(response)

							'Should be sent 334 User:base64("Username:")
							If params(0) <> "334" OrElse Text.Encoding.ASCII.GetString(Convert.FromBase64String(params(1))).ToLower() <> "username:" Then
								'Failed to start login. No username request returned. Server should return code 334.
								Throw New Exception("Failed to start login. Server response:" + response)
							End If


							tcp.SendLine(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(Me._user)))

							response = tcp.ReceiveString()

							params = SmtpParams(response)

							'Should be sent 334 User:base64("Password:")
							If params(0) <> "334" OrElse Text.Encoding.ASCII.GetString(Convert.FromBase64String(params(1))).ToLower() <> "password:" Then
								'Failed to start login. No password request returned. Server should return code 334.
								Throw New Exception("Failed to start login. Server response:" + response)
							End If


							' The second argument replaces the text written to the session log, so
							' the base64 form of the password never appears in GetLog output.
							tcp.SendLine(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(Me._password)), "********")


							response = tcp.ReceiveString()

							params = SmtpParams(response)

							'Should be sent 235 2.7.0 Authentication successful
							If params(0) <> "235" Then
								'Failed to login. Login failed. Server should return code 235.
								Throw New Exception("Failed to login. Server response:" + response)
							End If
						End If


						If sender Is Nothing Then
							tcp.SendLine(String.Format("MAIL FROM:<{0}>", "mailpolicy@sender.example"))
						Else
							tcp.SendLine(String.Format("MAIL FROM:<{0}>", sender.Email))
						End If

						response = tcp.ReceiveString()

						params = SmtpParams(response)

						If params(0) <> "250" Then
							'Failed to post from
							Throw New Exception("Failed to start message sending. Server response:" + response)
						End If

						For Each rec As IAddressItem In recipientsList

							If Not String.IsNullOrEmpty(RcptOptions) Then
								tcp.SendLine(String.Format("RCPT TO:<{0}> {1}", rec.Email, RcptOptions))
							Else
								tcp.SendLine(String.Format("RCPT TO:<{0}>", rec.Email))
							End If

							response = tcp.ReceiveString()

							params = SmtpParams(response)

							If params(0) <> "250" Then
								'Failed to add recipient
								Throw New Exception("Failed to add recipient " + rec.Email)
							End If

						Next

						'SEND DATA


						tcp.SendLine("DATA")

						response = tcp.ReceiveString()

						params = SmtpParams(response)

						If params(0) <> "354" Then
							'Failed to post DATA command
							Throw New Exception("Failed to start message sending.")
						End If

						'Send prepared message lines (data).

						Using ms As New IO.MemoryStream()
							ms.Write(message, 0, message.Length)
							Using ms2 As IO.MemoryStream = Exchange2003PickupMessageSender.GetSmtpCompartibleMessageStream(ms)
								tcp.SendBytes(ms2.ToArray())
							End Using
						End Using

						' SMTP ends DATA with a line holding only a dot; the leading CRLF keeps
						' that dot on its own line even when the message bytes do not end with a
						' line break.
						tcp.SendString(vbCrLf + "." + vbCrLf)

						response = tcp.ReceiveString()

						params = SmtpParams(response)

						If params(0) <> "250" Then
							'Failed to transfer data
							Throw New Exception("Failed to transfer message data.")
						End If


						' Runs once per batch and only after the server accepted the message data
						' with 250.
						ServerDb.IncrementSentMessagesCounter()


					Catch ex As Exception
						Throw
					Finally
						' Errors from QUIT are swallowed so they cannot replace the exception
						' already being thrown from the Try block.
						Try
							tcp.SendLine("QUIT")
						Catch ex As Exception

						End Try

					End Try
					Dim data As String = tcp.GetLog()
				End Using
			Next
		End Sub


		''' <summary>
		'''   Sends mail item through SMTP.
		''' </summary>
		''' <param name="sendItem"></param>
		''' <remarks></remarks>
		Public Sub Submit(sendItem As SendMessageItem) Implements IMessageSender.Submit
			' Messages that are neither MIME nor TNEF are converted with MimeMessage.Create before
			' any header is read.
			If Not TypeOf (sendItem.Message) Is MimeMessage AndAlso Not TypeOf (sendItem.Message) Is TnefMessage Then
				sendItem.Message = MimeMessage.Create(sendItem.Message)
			End If

			Dim optsWithDSN As String = String.Empty


			' The blanked header is set on the object returned by Clone, which then replaces
			' sendItem.Message.
			If Not String.IsNullOrEmpty(sendItem.Message.GetHeaderValue("DKIM-Signature")) Then
				sendItem.Message = sendItem.Message.Clone()
				sendItem.Message.SetHeaderValue("DKIM-Signature", "")
			End If

			For Each headerName As String In sendItem.Message.GetHeaders()
				' A Return-Receipt-To header, matched without regard to case, adds the same NOTIFY
				' options to every RCPT TO command.
				If String.Compare(headerName, "Return-Receipt-To", True) = 0 Then
					optsWithDSN = "NOTIFY=SUCCESS,FAILURE,DELAY"
					Exit For
				End If
			Next
			Using ms As New IO.MemoryStream()
				sendItem.Message.WriteTo(ms)
				Me.Submit(ms.ToArray(), sendItem.Sender, sendItem.TO, sendItem.CC, sendItem.BCC, optsWithDSN)
			End Using
		End Sub

		Private _host As String

		Private _port As Integer

		Private _user As String

		Private _password As String

		''' <summary>
		'''   Maximum recipients address which can be send in one SMTP SEND command.
		''' </summary>
		Public Const MaxRecipientsPerSend As Integer = 100

		Public Sub TestConnection() Implements IMessageSender.TestConnection
			Using tcp As New TcpSession(Me._host, Me._port)

				Try
					If Not tcp.ReceiveString().StartsWith("220") Then Throw New Exception("Exchange SMTP is not operational.")


					Dim response() As String
					Dim shouldAuthenticate As Boolean = False
					tcp.SendLine("EHLO " & Net.Dns.GetHostName())

					response = SmtpParams(tcp.ReceiveString())

					If Not response(0).Contains("250") Then
						Throw New System.Exception("Failed to greet server")
					End If

					tcp.SendLine(String.Format("MAIL FROM:<{0}>", "info@sender.example"))

					response = SmtpParams(tcp.ReceiveString())

					If Not response(0).Contains("250") Then
						Throw New System.Exception("Failed to use external sender")
					End If


					tcp.SendLine(String.Format("RCPT TO:<{0}>", "info@sender.example"))

					response = SmtpParams(tcp.ReceiveString())

					If Not response(0).Contains("250") Then
						Throw New System.Exception("Failed to use external recipient")
					End If
				Catch ex As Exception
					' Any failure is rethrown with the whole session log in its message.
					Dim tcplog As String = tcp.GetLog()
					Throw New System.Exception("Test Exchange SMTP Failed. Session log: " & tcplog)
				Finally
					Try
						tcp.SendLine("QUIT")
					Catch ex As Exception

					End Try
				End Try
			End Using
		End Sub

		''' <summary>
		'''   Read all data in memory stream and convert it to the string.
		''' </summary>
		''' <param name="ns">network stream to read data from.</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Shared Function GetResponse(ns As Net.Sockets.NetworkStream) As String
			Dim sb As New Text.StringBuilder()

			' One Read of up to 16385 bytes; only what arrived in that read is returned.
			Dim bytes(16384) As Byte
			Dim len As Integer = ns.Read(bytes, 0, bytes.Length)
			Return Text.Encoding.ASCII.GetString(bytes, 0, len)

		End Function

		''' <summary>
		'''   Split smtp response into params.
		''' </summary>
		''' <param name="source">response string</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function SmtpParams(source As String) As String()
			' Reply codes are read from the first space-separated token; for "250 2.1.0 Sender OK"
			' this gives {"250", "2.1.0", "Sender", "OK"}.
			Dim params() As String = source.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
			Return params
		End Function

	End Class

End Namespace
