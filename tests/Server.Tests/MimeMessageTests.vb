' MimeMessage as the senders and rules use it: bodies read and set, attachments changed, then written.
Imports System.IO

Public Class MimeMessageTests

    Private Shared Function Load(source As String) As MimeMessage
        ' Each LF becomes CRLF before ASCII encoding, so the multi-line literals below parse with
        ' the CRLF line ends that MIME uses.
        Return New MimeMessage(New MemoryStream(Text.Encoding.ASCII.GetBytes(source.Replace(vbLf, vbCrLf))))
    End Function

    ''' <summary>
    ''' Writes the message through IMessage.WriteTo into memory and reads it back as ASCII, so the
    ''' tests can search the raw written text.
    ''' </summary>
    Private Shared Function Written(message As IMessage) As String
        Using ms As New MemoryStream()
            message.WriteTo(ms)
            Return Text.Encoding.ASCII.GetString(ms.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub AnInviteKeepsItsBodiesAndTextWhenAnAttachmentIsRemoved()
        Dim invite = Load("From: a@corp.example
Subject: Meeting
MIME-Version: 1.0
Content-Type: multipart/mixed; boundary=""x""

--x
Content-Type: text/html

<html><body><p>Agenda</p></body></html>
--x
Content-Type: text/calendar; method=REQUEST

BEGIN:VCALENDAR
END:VCALENDAR
--x
Content-Type: application/octet-stream; name=""a.bin""
Content-Disposition: attachment; filename=""a.bin""

AAAA
--x
Content-Type: application/octet-stream; name=""b.bin""
Content-Disposition: attachment; filename=""b.bin""

BBBB
--x--
")
        ' The HTML part's body text comes back without its tags, so "<p>Agenda</p>" reads as
        ' "Agenda".
        Assert.Equal("Agenda", invite.HtmlBodyText.Trim())
        ' Set before the removal and the write; it is checked again after writing, so writing must
        ' keep it.
        invite.Properties.SetProperty("ForceEncoding", "utf-8")
        ' Only the attachment shown as "a.bin" goes; the calendar part, the HTML part and "b.bin"
        ' must all still be written.
        invite.Attachments.Remove(invite.Attachments.First(Function(a) a.DisplayName = "a.bin"))
        Dim text = Written(invite)
        Assert.Contains("BEGIN:VCALENDAR", text)
        Assert.Contains("b.bin", text)
        Assert.DoesNotContain("a.bin", text)
        Assert.Equal("Agenda", invite.HtmlBodyText.Trim())
        Assert.True(invite.Properties.ContainsProperty("ForceEncoding"))

        Dim report As New SimpleMessage With {.TxtBody = "Report"}
        ' Single holds because only "b.bin" is left; an attachment taken from a parsed mail must
        ' still be written when it is carried into a SimpleMessage.
        report.Attachments.Add(invite.Attachments.Single())
        Assert.Contains("b.bin", Written(MimeMessage.Create(report)))

        ' A mail whose only part is text/calendar; setting an HTML body with HtmlConvert on must
        ' not drop that part.
        Dim calendarOnly = Load("Subject: Slot" & vbLf & "Content-Type: text/calendar" & vbLf & vbLf & "BEGIN:VCALENDAR" & vbLf)
        calendarOnly.Properties.SetProperty("HtmlConvert", True)
        calendarOnly.HtmlBody = "<p>Slot</p>"
        Assert.Contains("BEGIN:VCALENDAR", Written(calendarOnly))
    End Sub

    <Fact>
    Public Sub ATextBodySetOnAnHtmlOnlyMailKeepsTheHtml()
        Dim htmlOnly = Load("Subject: News" & vbLf & "Content-Type: text/html" & vbLf & vbLf & "<p>News</p>" & vbLf)
        htmlOnly.TxtBody = "News"
        htmlOnly.HtmlBody = "<p>News</p><p>Footer</p>"
        ' The written text is parsed again with MimeKit, so the check does not depend on how
        ' MimeMessage reads its own output.
        Dim loaded = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.ASCII.GetBytes(Written(htmlOnly))))
        ' Exactly two text parts must come back, the text body first and then the new HTML, so
        ' setting one body does not replace the other.
        Assert.Equal({"News", "<p>News</p><p>Footer</p>"}, loaded.BodyParts.OfType(Of MimeKit.TextPart).Select(Function(t) t.Text.Trim()))
    End Sub
End Class
