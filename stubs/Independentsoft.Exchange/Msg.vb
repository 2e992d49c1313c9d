' Stand-in for Independentsoft.Msg and Independentsoft.Email.Mime: reads an Outlook .msg (compound file) and writes it as MIME with MimeKit.
Imports System.IO
Imports System.Text

Namespace Independentsoft.Msg

    Public Class Message
        Private ReadOnly _streams As Dictionary(Of String, Byte())

        Public Sub New(fileName As String)
            _streams = CompoundFile.ReadStreams(File.ReadAllBytes(fileName))
        End Sub

        ''' <summary>A string property of the message or of a sub-storage ("__recip_version1.0_#00000000/").</summary>
        Private Function Str(prefix As String, id As String) As String
            Dim b As Byte() = Nothing
            ' Type 001F is read as UTF-16 text. 8-bit 001E strings are decoded as UTF-8 here,
            ' whereas the .msg format ties them to the message's code page.
            If _streams.TryGetValue(prefix & "__substg1.0_" & id & "001F", b) Then Return Encoding.Unicode.GetString(b).TrimEnd(ChrW(0))
            If _streams.TryGetValue(prefix & "__substg1.0_" & id & "001E", b) Then Return Encoding.UTF8.GetString(b).TrimEnd(ChrW(0))
            If _streams.TryGetValue(prefix & "__substg1.0_" & id & "0102", b) Then Return Encoding.UTF8.GetString(b).TrimEnd(ChrW(0))
            Return Nothing
        End Function

        Private Function Storages(kind As String) As IEnumerable(Of String)
            Return _streams.Keys.Where(Function(k) k.StartsWith(kind)).Select(Function(k) k.Substring(0, k.IndexOf("/"c) + 1)).Distinct().OrderBy(Function(k) k)
        End Function

        ''' <summary>PR_RECIPIENT_TYPE (0x0C15) from the recipient's fixed-size property stream: 1 To, 2 Cc, 3 Bcc.</summary>
        Private Function RecipientType(prefix As String) As Integer
            Dim p As Byte() = Nothing
            If _streams.TryGetValue(prefix & "__properties_version1.0", p) Then
                For off = 8 To p.Length - 16 Step 16
                    If BitConverter.ToUInt32(p, off) = &HC150003UI Then Return BitConverter.ToInt32(p, off + 8)
                Next
            End If
            ' A recipient with no properties stream, or with no PR_RECIPIENT_TYPE entry in it, is
            ' counted as a To recipient.
            Return 1
        End Function

        ''' <summary>
        ''' Only the subject, message ID, text and HTML bodies, sender, recipients and attachments
        ''' with binary data are carried into the MIME message. The library's conversion takes more
        ''' of the .msg, such as the sent date.
        ''' </summary>
        Public Function ConvertToMimeMessage() As Email.Mime.Message
            Dim m As New Email.Mime.Message With {.Subject = Str("", "0037"), .MessageID = Str("", "1035"), .TextBody = Str("", "1000"), .HtmlBody = Str("", "1013")}
            Dim sender = If(Str("", "5D01"), Str("", "0C1F"))
            If sender IsNot Nothing Then m.From = New Email.Mime.Mailbox(sender, Str("", "0C1A"))
            For Each r In Storages("__recip_version1.0_")
                Dim box As New Email.Mime.Mailbox(If(Str(r, "39FE"), Str(r, "3003")), Str(r, "3001"))
                Select Case RecipientType(r)
                    Case 2 : m.Cc.Add(box)
                    Case 3 : m.Bcc.Add(box)
                    Case Else : m.To.Add(box)
                End Select
            Next
            For Each a In Storages("__attach_version1.0_")
                Dim data As Byte() = Nothing
                ' An attachment whose data is not a binary stream, such as an attached message
                ' kept as a 3701000D sub-storage, is skipped rather than converted.
                If Not _streams.TryGetValue(a & "__substg1.0_37010102", data) Then Continue For
                m.Attachments.Add(New Email.Mime.Message.Part With {.Name = If(Str(a, "3707"), Str(a, "3704")), .ContentType = Str(a, "370E"), .ContentId = Str(a, "3712"), .Data = data})
            Next
            Return m
        End Function
    End Class

    ''' <summary>Reads all streams of a compound file (MS-CFB) into a dictionary keyed by "storage/stream" paths.</summary>
    Friend NotInheritable Class CompoundFile
        Public Shared Function ReadStreams(b As Byte()) As Dictionary(Of String, Byte())
            If b.Length < 512 OrElse BitConverter.ToUInt64(b, 0) <> &HE11AB1A1E011CFD0UL Then Throw New InvalidDataException("Not a compound file (.msg).")
            Dim secSize = 1 << BitConverter.ToUInt16(b, 30), miniSize = 1 << BitConverter.ToUInt16(b, 32)
            Dim cutoff = BitConverter.ToUInt32(b, 56)
            Dim fatSectors As New List(Of Integer)
            For i = 0 To 108
                fatSectors.Add(BitConverter.ToInt32(b, 76 + i * 4))
            Next
            Dim difat = BitConverter.ToInt32(b, 68)
            While difat >= 0 AndAlso fatSectors.Count < b.Length
                For i = 0 To secSize \ 4 - 2
                    fatSectors.Add(BitConverter.ToInt32(b, (difat + 1) * secSize + i * 4))
                Next
                difat = BitConverter.ToInt32(b, (difat + 1) * secSize + secSize - 4)
            End While
            Dim fat As New List(Of Integer)
            For Each s In fatSectors.Where(Function(x) x >= 0)
                For i = 0 To secSize \ 4 - 1
                    fat.Add(BitConverter.ToInt32(b, (s + 1) * secSize + i * 4))
                Next
            Next
            Dim chain = Function(table As List(Of Integer), start As Integer, unit As Integer, source As Byte(), offsetOf As Func(Of Integer, Integer)) As Byte()
                            Dim ms As New MemoryStream()
                            Dim n = start, guard = 0
                            While n >= 0 AndAlso n < table.Count AndAlso guard <= table.Count
                                ms.Write(source, offsetOf(n), Math.Min(unit, source.Length - offsetOf(n)))
                                n = table(n) : guard += 1
                            End While
                            Return ms.ToArray()
                        End Function
            Dim regular = Function(start As Integer) chain(fat, start, secSize, b, Function(n) (n + 1) * secSize)
            Dim dir = regular(BitConverter.ToInt32(b, 48))
            Dim miniFatBytes = regular(BitConverter.ToInt32(b, 60))
            Dim miniFat = Enumerable.Range(0, miniFatBytes.Length \ 4).Select(Function(i) BitConverter.ToInt32(miniFatBytes, i * 4)).ToList()
            Dim miniStream = regular(BitConverter.ToInt32(dir, &H74))
            Dim result As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
            Dim walk As Action(Of Integer, String, Integer) = Nothing
            walk = Sub(idx, prefix, depth)
                       If idx < 0 OrElse (idx + 1) * 128 > dir.Length OrElse depth > 64 Then Return
                       Dim o = idx * 128
                       Dim name = Encoding.Unicode.GetString(dir, o, Math.Max(0, Math.Min(64, BitConverter.ToUInt16(dir, o + 64)) - 2))
                       walk(BitConverter.ToInt32(dir, o + 68), prefix, depth + 1)
                       Dim start = BitConverter.ToInt32(dir, o + &H74), size = CInt(BitConverter.ToUInt32(dir, o + &H78))
                       If dir(o + 66) = 2 Then
                           Dim data = If(size < cutoff, chain(miniFat, start, miniSize, miniStream, Function(n) n * miniSize), regular(start))
                           result(prefix & name) = data.Take(size).ToArray()
                       ElseIf dir(o + 66) = 1 Then
                           walk(BitConverter.ToInt32(dir, o + 76), prefix & name & "/", depth + 1)
                       End If
                       walk(BitConverter.ToInt32(dir, o + 72), prefix, depth + 1)
                   End Sub
            walk(BitConverter.ToInt32(dir, 76), "", 0)
            Return result
        End Function
    End Class
End Namespace

Namespace Independentsoft.Email.Mime

    Public Class Mailbox
        Public Property EmailAddress As String
        Public Property Name As String
        Public Sub New(emailAddress As String)
            Me.EmailAddress = emailAddress
        End Sub
        Public Sub New(emailAddress As String, name As String)
            Me.EmailAddress = emailAddress
            Me.Name = name
        End Sub
    End Class

    Public Class Message
        Friend Class Part
            Public Name, ContentType, ContentId As String
            Public Data As Byte()
        End Class

        Public Property MessageID As String
        Public Property Subject As String
        Public Property From As Mailbox
        Public ReadOnly Property [To] As New List(Of Mailbox)
        Public ReadOnly Property Cc As New List(Of Mailbox)
        Public ReadOnly Property Bcc As New List(Of Mailbox)
        Public Property TextBody As String
        Public Property HtmlBody As String
        Friend ReadOnly Attachments As New List(Of Part)

        ''' <summary>Writes the message as MIME: text and/or HTML body, attachments with a content id as related (inline) parts.</summary>
        Public Sub Save(stream As Stream)
            Dim m As New MimeKit.MimeMessage()
            Dim addr = Function(b As Mailbox) New MimeKit.MailboxAddress(If(b.Name, ""), b.EmailAddress)
            If From IsNot Nothing Then m.From.Add(addr(From))
            m.To.AddRange([To].Select(addr))
            m.Cc.AddRange(Cc.Select(addr))
            m.Bcc.AddRange(Bcc.Select(addr))
            m.Subject = If(Subject, "")
            If Not String.IsNullOrEmpty(MessageID) Then m.MessageId = MessageID.Trim().Trim("<"c, ">"c)
            Dim bb As New MimeKit.BodyBuilder With {.TextBody = TextBody, .HtmlBody = HtmlBody}
            For Each a In Attachments
                Dim ct = MimeKit.ContentType.Parse(If(a.ContentType, "application/octet-stream"))
                Dim entity = If(String.IsNullOrEmpty(a.ContentId), bb.Attachments.Add(If(a.Name, "attachment"), a.Data, ct), bb.LinkedResources.Add(If(a.Name, "attachment"), a.Data, ct))
                If Not String.IsNullOrEmpty(a.ContentId) Then entity.ContentId = a.ContentId.Trim("<"c, ">"c)
            Next
            m.Body = bb.ToMessageBody()
            m.WriteTo(stream)
        End Sub
    End Class
End Namespace
