' Picks a concrete IMessage type for a raw message stream and writes diagnostic dumps of a
' message. Create scans the top-level headers once, then builds either a TnefMessage or a
' MimeMessage over the MemoryStream returned by Utils.CopyToMemoryStream rather than over the
' input stream. LogMessage sends a summary to the shared debug logger. FullLog writes the bodies,
' the raw bytes and a structure file into a new timestamped folder. The private constructor means
' the class is used only through its shared members.
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Public Class MessageFactory
    Private Shared Log As ILogger = LogManager.GetLogger("MessageFactory")
    Private Sub New()
    End Sub

    Public Shared Function Create(stream As IO.Stream) As IMessage
        Dim messageId As String = ""
        Dim correlationId As String = ""
        Dim msg As IMessage = Nothing
        ' Both message types are built on this copy, not on the stream that the MimeReader below
        ' scans.
        Dim streamM = Utils.CopyToMemoryStream(stream, 32768)
        Using reader = New Microsoft.Exchange.Data.Mime.MimeReader(stream)
            ' Only the first part's header block is read, so nested parts are never visited.
            reader.ReadNextPart()
            While reader.HeaderReader.ReadNextHeader()
                If reader.HeaderReader.HeaderId = Microsoft.Exchange.Data.Mime.HeaderId.ContentType Then
                    ' A TNEF content type settles the type here, and the fallback below is then
                    ' skipped; a second matching header just builds another TnefMessage.
                    If reader.HeaderReader.Value.Contains("application/ms-tnef") Then
                        msg = New TnefMessage(streamM)
                    End If
                End If
                If reader.HeaderReader.HeaderId = Microsoft.Exchange.Data.Mime.HeaderId.MessageId Then
                    messageId = reader.HeaderReader.Value
                ElseIf String.Compare(reader.HeaderReader.Name, "X-MS-TNEF-Correlator", True) = 0 Then
                    correlationId = reader.HeaderReader.Value
                End If
            End While

            If msg Is Nothing Then
                ' Without a TNEF content type, the message is TNEF only when a correlator exists
                ' and equals the Message-ID ignoring case: Message-ID "<A@x>" with correlator
                ' "<a@X>" gives TnefMessage, while an absent correlator or "<b@x>" gives
                ' MimeMessage.
                If String.IsNullOrEmpty(correlationId) OrElse
                String.Compare(messageId, correlationId, True) <> 0 Then
                    msg = New MimeMessage(streamM)
                Else
                    msg = New TnefMessage(streamM)
                End If
            End If
        End Using
        Return msg
    End Function
    Public Shared Sub LogMessage(ByVal msg As IMessage)
        Log.Debug(String.Format("*************************************************"))
        Log.Debug(String.Format("Message info"))
        Log.Debug(String.Format("Message Class:{0}", msg.MessageClass))
        Log.Debug(String.Format("Message MessageId:{0}", msg.MessageId))
        Log.Debug(String.Format("Message attachments count:{0}", msg.Attachments.Count))
        ' Each header name from GetHeaders is logged together with its value, looked up through
        ' GetHeaderValue.
        For Each header As String In msg.GetHeaders
            Log.Debug(String.Format("Message header:{0}. value:{1}", header, msg.GetHeaderValue(header)))
        Next
        Log.Debug(String.Format("Message has txtbody:{0}", Not String.IsNullOrEmpty(msg.TxtBody)))
        Log.Debug(String.Format("Message has htmbody:{0}", Not String.IsNullOrEmpty(msg.HtmlBody)))
        Log.Debug(String.Format("Message has rtfbody:{0}", Not String.IsNullOrEmpty(msg.RtfBody)))
        Log.Debug(String.Format("*************************************************"))
    End Sub
    Public Shared Sub FullLog(ByVal msg As IMessage, origStream As IO.MemoryStream, ByVal directoryName As String)
        ' The path is ProgramDataPath\directoryName\timestamp down to milliseconds, so two calls
        ' in the same millisecond share a folder and File.Create overwrites the earlier files.
        Dim finalFolder As String = String.Format("{0}\{1}\{2}", Settings.ProgramDataPath, directoryName, Date.Now.ToString("yyyy-MM-dd HH-mm-ss fff"))
        If IO.Directory.Exists(finalFolder) = False Then IO.Directory.CreateDirectory(finalFolder)
        Using txtSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\TextBody.txt", finalFolder)))
            txtSw.Write(msg.TxtBody)
        End Using
        Using htmSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\HtmlBody.html", finalFolder)))
            htmSw.Write(msg.HtmlBody)
        End Using
        Using rtfSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\RtfBody.rtf", finalFolder)))
            rtfSw.Write(msg.RtfBody)
        End Using
        ' The .eml holds the whole buffer from ToArray, whatever the stream's current position;
        ' with no stream this file is skipped.
        If origStream IsNot Nothing Then IO.File.WriteAllBytes(String.Format("{0}\OriginalMessage.eml", finalFolder), origStream.ToArray)

        Using infoSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\message.info", finalFolder)))
            infoSw.WriteLine(String.Format("Message Class:{0}", msg.MessageClass))
            infoSw.WriteLine(String.Format("Message MessageId:{0}", msg.MessageId))
        End Using
        ' For a TNEF message Structure.xml is created but left empty; only a MimeMessage gets
        ' content, from GetMimeXml.
        If TypeOf msg Is TnefMessage Then
            Using xmlSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\Structure.xml", finalFolder)))
            End Using
        End If
        If TypeOf msg Is MimeMessage Then
            Using xmlSw As New IO.StreamWriter(IO.File.Create(String.Format("{0}\Structure.xml", finalFolder)))
                xmlSw.Write(TryCast(msg, MimeMessage).GetMimeXml)
            End Using
        End If
    End Sub
End Class
