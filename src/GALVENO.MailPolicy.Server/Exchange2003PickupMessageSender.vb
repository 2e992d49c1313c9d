' Delivers messages by writing them as .eml files into an SMTP server's pickup directory.
' Submit(SendMessageItem) makes the message MIME or TNEF and serializes it. The byte-array Submit
' then calls WriteMessageToTempPath, which prepends X-Receiver lines and dot-stuffs the file. It
' moves the file into the pickup folder and bumps the sent counter. The shared stream helpers are
' reused by the Exchange 2007 sender.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core
Imports System.IO
Imports GALVENO.MailPolicy.Core.Logging

Friend Class Exchange2003PickupMessageSender
    Implements IMessageSender

    Public Shared Log As ILogger = LogManager.GetLogger("Exchange2003PickupMessageSender")

    Private _controller As ADController
    Private _smtpServer As ADSmtpServer

    Public Event MessageSent As EventHandler

    Public Sub New(ByVal controller As ADController, ByVal smtpServer As ADSmtpServer)
        _controller = controller
        _smtpServer = smtpServer
    End Sub

    ''' <summary>
    ''' Copies source to destination, doubling a dot that follows CR LF (13, 10, 46 are ASCII CR, LF
    ''' and '.'). Example: 'A' CR LF '.' 'B' becomes 'A' CR LF '.' '.' 'B', while 'A' CR 'B' is
    ''' copied unchanged. Source must be seekable, since it is rewound to 0 here and again after a
    ''' partial match.
    ''' </summary>
    Public Shared Sub WriteSmtpCompartibleMessageStream(ByVal source As Stream, ByVal destination As Stream)
        Dim seq As Byte() = {13, 10, 46}
        Dim replSq As Byte() = {13, 10, 46, 46}
        ' Only indexes 1 and 2 are compared, because the CR is already held in buff.
        Dim seqTest As Byte() = CType(Array.CreateInstance(GetType(Byte), seq.Length), Byte())
        Dim buff(0) As Byte
        Dim bytesRead As Integer

        source.Position = 0
        Do
            bytesRead = source.Read(buff, 0, 1)
            If bytesRead = 0 Then
                Exit Do
            End If

            If buff(0) <> seq(0) Then
                destination.WriteByte(buff(0))
            Else
                ' if rest of stream is less in size than the rest of the seq after the CR, then copy rest of bytes
                If (source.Length - source.Position) < seq.Length - 1 Then
                    destination.WriteByte(buff(0))
                    bytesRead = source.Read(seqTest, 0, seq.Length)
                    destination.Write(seqTest, 0, bytesRead)
                    Exit Do
                End If

                ' This is the position just after the CR; on a mismatch the stream returns here,
                ' so in CR CR LF '.' the second CR can still start a match.
                Dim prevPos As Long = source.Position
                Dim compares As Boolean = True
                For i As Integer = 1 To seq.Length - 1
                    source.Read(seqTest, i, 1)
                    If seq(i) <> seqTest(i) Then
                        compares = False
                        source.Position = prevPos
                        destination.WriteByte(buff(0))
                        Exit For
                    End If
                Next
                If compares Then
                    ' All three bytes were consumed, so the four-byte replacement stands in for
                    ' them and scanning resumes after the dot.
                    destination.Write(replSq, 0, replSq.Length)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' The result is rewound to 0 so it can be read at once; the caller owns and disposes it.
    ''' </summary>
    Public Shared Function GetSmtpCompartibleMessageStream(ByVal source As Stream) As MemoryStream
        Dim dest As New MemoryStream
        WriteSmtpCompartibleMessageStream(source, dest)
        dest.Position = 0
        Return dest
    End Function
    ''' <summary>
    ''' File names combine the current UTC file time with a new GUID, so concurrent calls do not
    ''' collide. Each recipient of TO, then CC, then BCC becomes an "X-Receiver: address" line ahead
    ''' of the message bytes. ASCII encoding turns any non-ASCII character into '?'.
    ''' </summary>
    Public Shared Function WriteMessageToTempPath(ByVal message As Byte(), ByVal [TO] As IEnumerable(Of IAddressItem), ByVal CC As IEnumerable(Of IAddressItem), ByVal BCC As IEnumerable(Of IAddressItem), ByVal use2003CompartibleStream As Boolean) As String
        Dim fileName As String = $"MP_msg_{DateTime.Now.ToFileTimeUtc()}_{Guid.NewGuid()}.eml"
        Dim filePath As String = Settings.TempPickupPath & "\" & fileName
        Using msqStream As New MemoryStream

            For Each receiver In [TO]
                Dim receiverStr As String = $"X-Receiver: {receiver.Email}" & vbCrLf
                Dim bytesReceiver As Byte() = System.Text.Encoding.ASCII.GetBytes(receiverStr)
                msqStream.Write(bytesReceiver, 0, bytesReceiver.Length)
            Next

            For Each receiver In CC
                Dim receiverStr As String = $"X-Receiver: {receiver.Email}" & vbCrLf
                Dim bytesReceiver As Byte() = System.Text.Encoding.ASCII.GetBytes(receiverStr)
                msqStream.Write(bytesReceiver, 0, bytesReceiver.Length)
            Next

            For Each receiver In BCC
                Dim receiverStr As String = $"X-Receiver: {receiver.Email}" & vbCrLf
                Dim bytesReceiver As Byte() = System.Text.Encoding.ASCII.GetBytes(receiverStr)
                msqStream.Write(bytesReceiver, 0, bytesReceiver.Length)
            Next

            msqStream.Write(message, 0, message.Length)
            msqStream.Flush()

            msqStream.Position = 0
            Using msqFile As FileStream = File.Create(filePath)
                ' When True, the whole buffer is dot-stuffed, X-Receiver lines included.
                If use2003CompartibleStream Then
                    WriteSmtpCompartibleMessageStream(msqStream, msqFile)
                Else
                    Dim bytesData(16383) As Byte
                    Dim bytesRead As Integer = 0
                    ' The first pass writes zero bytes; each later pass writes the chunk read at
                    ' the end of the pass before, and the loop stops once Read returns 0.
                    Do
                        msqFile.Write(bytesData, 0, bytesRead)
                        bytesRead = msqStream.Read(bytesData, 0, bytesData.Length)
                    Loop While bytesRead > 0
                End If
            End Using
        End Using
        Return filePath
    End Function

    Protected Sub OnMessageSent(ByVal e As EventArgs)
        RaiseEvent MessageSent(Me, e)
    End Sub

    Public Sub Submit(ByVal message() As Byte, ByVal sender As IAddressItem, ByVal [TO] As System.Collections.Generic.IEnumerable(Of IAddressItem), ByVal CC As System.Collections.Generic.IEnumerable(Of IAddressItem), ByVal BCC As System.Collections.Generic.IEnumerable(Of IAddressItem))
        Log.Debug("Sending message")

        ' The temp file is fully written and closed before this returns, so only a finished file
        ' is moved into the pickup directory.
        Dim filePath As String = WriteMessageToTempPath(message, [TO], CC, BCC, True)
        Dim fileName As String = New System.IO.FileInfo(filePath).Name

        Log.Debug($"Move generated message from ""{filePath}"" to pickup directory ""{_smtpServer.PickupDirectory}""")

        File.Move(filePath, _smtpServer.PickupDirectory & "\" & fileName)

        ServerDb.IncrementSentMessagesCounter()
    End Sub

    Public Sub Submit(sendItem As SendMessageItem) Implements IMessageSender.Submit
        ' Messages that are neither MIME nor TNEF are converted to MIME, replacing
        ' sendItem.Message on the caller's object.
        If TypeOf sendItem.Message IsNot MimeMessage AndAlso TypeOf sendItem.Message IsNot TnefMessage Then
            sendItem.Message = MimeMessage.Create(sendItem.Message)
        End If

        Using ms As New MemoryStream
            sendItem.Message.WriteTo(ms)

            Submit(ms.ToArray(),
                   sendItem.Sender,
                   sendItem.TO,
                   sendItem.CC,
                   sendItem.BCC)
        End Using
    End Sub

    Public Sub TestConnection() Implements IMessageSender.TestConnection
        ' Reloads the server by distinguished name and replaces _smtpServer, so later Submit calls
        ' use its current PickupDirectory.
        Using hubEntry = _controller.GetDirectoryEntry(_smtpServer.DistinguishedName)
            _smtpServer = ADSmtpServer.GetSmtpServer(hubEntry, _controller.ADCache, hubEntry.GetObjectGuid())
        End Using
    End Sub
End Class
