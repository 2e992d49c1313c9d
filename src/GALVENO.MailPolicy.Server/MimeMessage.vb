' Wraps a MIME document from the Exchange MIME library as an IMessage, loaded from a stream, from
' an existing document, or built from another IMessage by Create and CreateReportMessage.
' ParseMimeDocument walks the part tree once and sorts every leaf into a body part (plain, HTML,
' enriched, calendar or a report part) or an attachment. Body and header edits are held in two
' property containers, and attachment changes in a dirty-tracking collection, while the tree stays
' unchanged. WriteTo applies those pending edits to the tree and serializes it. The shared helpers
' decode and re-encode part bodies by charset and derive a message class from the body parts.
Imports GALVENO.MailPolicy.Core
Imports Microsoft.Exchange.Data.Mime
Imports System.IO
Imports System.Text

Public Class MimeMessage
    Implements IMessage
    Implements IDisposable

    ''' <summary>
    ''' Holds the decoded bodies cached on first read, the edited body values and the derived plain
    ''' text. It also holds the extra keys "HtmlConvert" and "ForceEncoding", read through
    ''' Properties. Its dirty state is one of the three inputs to IsDirty.
    ''' </summary>
    Dim _propContainer As New PropertyContainer
    ''' <summary>
    ''' Created on the first SetHeaderValue call. Its values take precedence over document headers
    ''' in GetHeaderValue, and WriteTo sets it back to Nothing after copying its values into the
    ''' root headers.
    ''' </summary>
    Dim _headerPropContainer As PropertyContainer

    Private _mimeDoc As MimeDocument
    ''' <summary>
    ''' Filled by ParseMimePart in document order. RecognizeMessageClass, GetRelatedAttachmentsPart
    ''' and GetSimpleAttachmentsPart all depend on that order, and each reads _bodyParts(0) as the
    ''' first body.
    ''' </summary>
    Private _bodyParts As List(Of MimePart)

    ''' <summary>
    ''' ParseMimePart overwrites these fields on each match, so when there are two text/plain
    ''' bodies, the later one in document order is the one read and rewritten.
    ''' </summary>
    Dim _textPart As MimePart = Nothing
    Dim _htmlPart As MimePart = Nothing
    Dim _rtfPart As MimePart = Nothing
    ''' <summary>
    ''' Set to the last multipart/related container seen while parsing. GetRelatedAttachmentsPart
    ''' reuses it instead of creating a new container.
    ''' </summary>
    Dim _multipartRelated As MimePart = Nothing

    Dim _tnefStream As MemoryStream

    Friend Shared AddressHeaders As String() = {"reply-to"}

    ''' <summary>
    ''' Used only by Create and CreateReportMessage, which assign _mimeDoc themselves and then call
    ''' ParseMimeDocument.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The given document is stored as is, not copied, and Dispose disposes it, so the caller hands
    ''' ownership to this instance.
    ''' </summary>
    Public Sub New(mimeDoc As MimeDocument)
        _mimeDoc = mimeDoc
        ParseMimeDocument()
    End Sub

    Public Sub New(ByVal stream As Stream)
        Dim defaultOptions = DecodingOptions.Default
        ' DecodingFlags.All and MimeLimits.Unlimited put no size or count limits on parsing. The
        ' document reads its source from whatever stream the Utils helper returns.
        _mimeDoc = New MimeDocument(New Microsoft.Exchange.Data.Mime.DecodingOptions(DecodingFlags.All), MimeLimits.Unlimited)
        _mimeDoc.Load(GALVENO.MailPolicy.Core.Utils.CopyToMemoryStream(stream, 32768), CachingMode.Source)
        ParseMimeDocument()
    End Sub

    ''' <summary>
    ''' The attachments added while parsing are marked clean at the end, so a freshly loaded message
    ''' reports IsDirty = False and WriteTo writes it back unchanged.
    ''' </summary>
    Private Sub ParseMimeDocument()
        _bodyParts = New List(Of MimePart)
        ParseMimePart(_mimeDoc.RootPart)
        _attachments.MakeClean()
    End Sub

    ''' <summary>
    ''' Collects the root and every descendant, multipart containers included, in depth-first
    ''' pre-order. WriteTo uses the list to tell which attachments already belong to this document.
    ''' </summary>
    Private Function GetAllParts() As List(Of MimePart)
        Dim parts As New List(Of MimePart)
        GetAllPartsProc(_mimeDoc.RootPart, parts)
        Return parts
    End Function

    Private Sub GetAllPartsProc(part As MimePart, list As List(Of MimePart))
        list.Add(part)
        For Each child In part
            GetAllPartsProc(child, list)
        Next
    End Sub

    Friend ReadOnly Property BodyParts As List(Of MimePart)
        Get
            Return _bodyParts
        End Get
    End Property

    ''' <summary>
    ''' Multipart containers are only descended into. A leaf counts as a body only when it is the
    ''' root, or its parent is multipart related, alternative, report or mixed. It must also have
    ''' one of six content types and either no Content-Disposition or the exact value "inline". Any
    ''' other leaf becomes an attachment. For example, a text/plain leaf marked "attachment" under
    ''' multipart/mixed becomes an attachment, and so does a text/html leaf whose parent is
    ''' multipart/signed.
    ''' </summary>
    Private Sub ParseMimePart(part As MimePart)
        If part.IsMultipart Then
            If part.ContentType = "multipart/related" Then _multipartRelated = part
            For Each child As MimePart In part
                ParseMimePart(child)
            Next
        Else
            Dim disposition = DirectCast(part.Headers.FindFirst(HeaderId.ContentDisposition), ContentDispositionHeader)

            ' A leaf with no parent is a single-part message, and its one part is accepted as a
            ' body candidate.
            Dim ok = (part.Parent Is Nothing)

            If part.Parent IsNot Nothing AndAlso TypeOf part.Parent Is MimePart Then

                ok = ok Or DirectCast(part.Parent, MimePart).ContentType = "multipart/related"
                ok = ok Or DirectCast(part.Parent, MimePart).ContentType = "multipart/alternative"
                ok = ok Or DirectCast(part.Parent, MimePart).ContentType = "multipart/report"
                ok = ok Or DirectCast(part.Parent, MimePart).ContentType = "multipart/mixed"

            End If

            ' The media type and disposition are compared as exact strings, so an "Inline"
            ' disposition in other casing does not match "inline".
            If ok AndAlso part.ContentType = "text/plain" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _textPart = part

                _bodyParts.Add(part)

            ElseIf ok AndAlso part.ContentType = "text/html" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _htmlPart = part

                _bodyParts.Add(part)

            ElseIf ok AndAlso part.ContentType = "text/enriched" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _rtfPart = part

                _bodyParts.Add(part)
            ElseIf ok AndAlso part.ContentType = "text/calendar" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _bodyParts.Add(part)

            ElseIf ok AndAlso part.ContentType = "message/disposition-notification" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _bodyParts.Add(part)

            ElseIf ok AndAlso part.ContentType = "message/delivery-status" AndAlso (disposition Is Nothing OrElse disposition.Value = "inline") Then

                _bodyParts.Add(part)

            Else

                ' Goes through the tracked collection. ParseMimeDocument marks these additions
                ' clean afterwards.
                Attachments.Add(MimeAttachment.Create(part))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Flattens every mailbox and every member of a group into its SMTP address, joined with "; ".
    ''' For example, a@x plus a group holding b@y and c@z gives "a@x; b@y; c@z". Items of other
    ''' types are skipped.
    ''' </summary>
    Public Shared Function ParseAddressHeader(header As AddressHeader) As String
        Dim addresses As New List(Of String)
        For Each item As Microsoft.Exchange.Data.Mime.AddressItem In header

            If TypeOf item Is MimeRecipient Then

                addresses.Add((New MimeAddressItem(DirectCast(item, MimeRecipient))).SmtpAddress)

            ElseIf TypeOf item Is MimeGroup Then

                For Each group As MimeRecipient In DirectCast(item, MimeGroup)
                    addresses.Add((New MimeAddressItem(group)).SmtpAddress)
                Next

            End If

        Next

        Return String.Join("; ", addresses.ToArray())
    End Function

    ''' <summary>
    ''' A pending edit wins, even an empty one. Otherwise the first root header whose name matches,
    ''' ignoring case, supplies the value. A missing header gives String.Empty.
    ''' </summary>
    Public Function GetHeaderValue(ByVal header As String) As String Implements IMessage.GetHeaderValue
        If _headerPropContainer IsNot Nothing AndAlso _headerPropContainer.ContainsProperty(header) Then
            Return _headerPropContainer.GetStringProperty(header)
        Else
            For Each mimeHeader In _mimeDoc.RootPart.Headers
                If (String.Compare(mimeHeader.Name, header, True) = 0) Then
                    ' Address headers can have no plain Value. In that case the recipients are
                    ' flattened instead, and any other valueless header returns an empty string.
                    If (mimeHeader.Value IsNot Nothing) Then
                        Return mimeHeader.Value
                    End If
                    If (TypeOf mimeHeader Is AddressHeader) Then
                        Return ParseAddressHeader(DirectCast(mimeHeader, AddressHeader))
                    End If
                    Return String.Empty
                End If
            Next
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Only records the value, and the tree changes later in WriteTo. There an empty value removes
    ''' an existing header, and a name not yet in the document is appended as a new header.
    ''' </summary>
    Public Sub SetHeaderValue(ByVal header As String, ByVal value As String) Implements IMessage.SetHeaderValue
        If _headerPropContainer Is Nothing Then _headerPropContainer = New PropertyContainer(False, True)
        _headerPropContainer.UpdateStringProperty(header, value)
    End Sub

    Public Property HtmlBody As String Implements IMessage.HtmlBody
        Get
            ' Decodes the HTML part once and caches the result. Later reads return the cache or
            ' the edited value until WriteTo clears them.
            If Me._htmlPart Is Nothing Then Return String.Empty
            If Not _propContainer.ContainsProperty(PropertyNames.HtmlBody) Then
                _propContainer.SetStringProperty(PropertyNames.HtmlBody, GetPartBody(_htmlPart))
            End If
            Return _propContainer.GetStringProperty(PropertyNames.HtmlBody)
        End Get
        Set(value As String)
            ' With "HtmlConvert" present, no HTML part, a text part and a non-empty value, the
            ' text part itself becomes the HTML part: it is relabelled text/html and _textPart is
            ' cleared, so TxtBody then reads empty. Without "HtmlConvert", the value is stored but
            ' this getter keeps returning empty, and WriteTo writes it into the text part.
            If _htmlPart Is Nothing AndAlso _textPart IsNot Nothing AndAlso (Not String.IsNullOrEmpty(value)) AndAlso (Properties.ContainsProperty("HtmlConvert")) Then
                _htmlPart = _textPart
                _htmlPart.Headers.FindFirst(HeaderId.ContentType).Value = "text/html"
                _textPart = Nothing
            End If
            ' Makes HtmlBodyText convert again on its next read. The part content itself is
            ' written only in WriteTo.
            _updateHtmlText = True
            _propContainer.UpdateStringProperty(PropertyNames.HtmlBody, value)
        End Set
    End Property

    ''' <summary>
    ''' Goes through the header methods, so a new ID reaches the document only when WriteTo runs.
    ''' </summary>
    Public Property MessageId As String Implements IMessage.MessageId
        Get
            Return GetHeaderValue("Message-ID")
        End Get
        Set(value As String)
            SetHeaderValue("Message-ID", value)
        End Set
    End Property

    ''' <summary>
    ''' Computed on the first read and then kept. Later body or header edits do not recompute it.
    ''' </summary>
    Private _messageClass As String = ""

    Public ReadOnly Property MessageClass As String Implements IMessage.MessageClass
        Get
            If String.IsNullOrEmpty(_messageClass) Then
                _messageClass = RecognizeMessageClass()
                If String.IsNullOrEmpty(_messageClass) Then _messageClass = "IPM.Note"
            End If
            Return _messageClass
        End Get
    End Property

    ''' <summary>
    ''' Decodes the part, drops blank lines and parses the remaining text as a new MIME document,
    ''' returning a clone of its root. Report parts carry their fields as body text in
    ''' blank-line-separated groups. Joining the groups turns all fields into headers of one root,
    ''' for example "Reporting-MTA: dns; a", "", "Action: failed" becomes two headers, and
    ''' FindFirst("Action") can then find the field. The clone is needed because the temporary
    ''' document is disposed at End Using. Lines are split on Environment.NewLine, and ASCII
    ''' encoding turns non-ASCII characters into '?'.
    ''' </summary>
    Public Shared Function PartFromPartBody(part As MimePart) As MimePart
        Dim result = String.Join(System.Environment.NewLine, GetPartBody(part).Split({System.Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))

        Using mimeDoc As New MimeDocument()
            mimeDoc.Load(GALVENO.MailPolicy.Core.Utils.BytesToMemoryStream(Encoding.ASCII.GetBytes(result)), CachingMode.Copy)
            Return DirectCast(mimeDoc.RootPart.Clone, MimePart)
        End Using

    End Function

    ''' <summary>
    ''' Text bodies only set IPM.Note and the loop continues. The first delivery-status,
    ''' disposition-notification or calendar part decides the class and returns it. For example,
    ''' text/plain followed by message/delivery-status with "Action: failed" gives
    ''' REPORT.IPM.Note.NDR.
    ''' </summary>
    Public Function RecognizeMessageClass() As String

        'Поиск тела письма

        Dim mClass As String = ""

        For Each part In BodyParts

            Dim currentType As String = part.ContentType

            If currentType = "text/plain" OrElse currentType = "text/html" OrElse currentType = "text/enriched" Then

                'сработает для почтовых сервисов, если не удастся прочитать тело
                mClass = "IPM.Note"
                Continue For

            ElseIf currentType = "message/delivery-status" Then
                ' The part's own headers are tried first, then the fields parsed out of its body.
                ' The UNKNOWN class is used only when both give nothing.
                mClass = GetMessageClassFromDeliveyStatusPart(part)
                If String.IsNullOrEmpty(mClass) Then mClass = GetMessageClassFromDeliveyStatusPart(PartFromPartBody(part))
                If String.IsNullOrEmpty(mClass) Then mClass = "REPORT.IPM.Note.UNKNOWN"
                Return mClass

            ElseIf currentType = "message/disposition-notification" Then
                mClass = GetMessageClassFromDispositionNotificationPart(part)
                If String.IsNullOrEmpty(mClass) Then mClass = GetMessageClassFromDispositionNotificationPart(PartFromPartBody(part))
                If String.IsNullOrEmpty(mClass) Then mClass = "REPORT.IPM.Note.UNKNOWN"
                Return mClass

            ElseIf currentType = "text/calendar" Then
                mClass = GetMessageClassFromTextCalendarPart(part)
                If String.IsNullOrEmpty(mClass) Then mClass = "IPM.Schedule.Meeting.UNKNOWN"
                Return mClass
            End If

        Next


        If String.IsNullOrEmpty(mClass) Then mClass = "IPM.Note"

        Return mClass
    End Function


    Public Shared Function GetMessageClassFromTextCalendarPart(part As MimePart) As String
        'https://www.rfc-editor.org/rfc/rfc5546.html

        Dim typeHeader = DirectCast(part.Headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)

        ' The iCalendar method is read from the Content-Type "method" parameter, ignoring case. A
        ' missing parameter or a method other than REQUEST, REPLY or CANCEL returns "", which the
        ' caller turns into IPM.Schedule.Meeting.UNKNOWN.
        Dim methodParameter = typeHeader.Cast(Of MimeParameter).FirstOrDefault(Function(f) f.Name.Equals("method", StringComparison.InvariantCultureIgnoreCase))

        If methodParameter IsNot Nothing AndAlso methodParameter.Value.Equals("REQUEST", StringComparison.InvariantCultureIgnoreCase) Then
            'The organizer is requesting that the attendee(s) respond (positively or negatively) about participation in the scheduled event.  This is the initial state of a meeting request.
            Return "IPM.Schedule.Meeting.Request"

        ElseIf methodParameter IsNot Nothing AndAlso methodParameter.Value.Equals("REPLY", StringComparison.InvariantCultureIgnoreCase) Then
            'The sender of this message is denoted as an attendee and is communicating an updated participation status.
            'Optionally, this can be used by an Attendee to propose a time change for an event
            Dim lines = GetPartBody(part).Split({System.Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            ' Only physical lines that start with "ATTENDEE;" are examined. A line such as
            ' "ATTENDEE;PARTSTAT=DECLINED;CN=x:mailto:y" splits into segments, and
            ' "PARTSTAT=DECLINED" gives Resp.Neg. Statuses such as TENTATIVE move on to the next
            ' attendee line, and if no line decides, the plain Resp class is returned.
            For Each line In lines.Where(Function(f) f.StartsWith("ATTENDEE;", StringComparison.InvariantCultureIgnoreCase))
                Dim prop = line.Split({";"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) f.Trim())
                Dim partstat = prop.FirstOrDefault(Function(f) f.StartsWith("PARTSTAT", StringComparison.InvariantCultureIgnoreCase))
                If Not String.IsNullOrEmpty(partstat) Then
                    If partstat.ToUpper().Contains("ACCEPTED") Then
                        Return "IPM.Schedule.Meeting.Resp.Pos"
                    ElseIf partstat.ToUpper().Contains("DECLINED") Then
                        Return "IPM.Schedule.Meeting.Resp.Neg"
                    End If
                End If
            Next
            Return "IPM.Schedule.Meeting.Resp"

        ElseIf methodParameter IsNot Nothing AndAlso methodParameter.Value.Equals("CANCEL", StringComparison.InvariantCultureIgnoreCase) Then
            'The organizer is canceling the event.
            Return "IPM.Schedule.Meeting.Canceled"

        End If

        Return ""

    End Function

    Public Shared Function GetMessageClassFromDeliveyStatusPart(part As MimePart) As String
        ' The Action field decides when it is delivered, failed or delayed, ignoring case. Any
        ' other action falls through to Status, where a first character of "2" gives DR and
        ' anything else gives NDR. For example, Action "relayed" with Status "2.0.0" gives DR, and
        ' "4.4.7" gives NDR. With neither field the result is "".
        If part.Headers.FindFirst("Action") IsNot Nothing Then
            Select Case part.Headers.FindFirst("Action").Value.ToLower()
                Case "delivered"
                    Return "REPORT.IPM.Note.DR"
                Case "failed"
                    Return "REPORT.IPM.Note.NDR"
                Case "delayed"
                    Return "REPORT.IPM.Note.DELAYED"
            End Select
        End If
        If part.Headers.FindFirst("Status") IsNot Nothing Then
            Select Case part.Headers.FindFirst("Status").Value.Substring(0, 1)
                Case "2"
                    Return "REPORT.IPM.Note.DR"
                Case Else
                    Return "REPORT.IPM.Note.NDR"
            End Select
        End If
        Return ""
    End Function

    Public Shared Function GetMessageClassFromDispositionNotificationPart(part As MimePart) As String

        ' Whatever its value, a present Disposition field yields REPORT.IPM.NOTE.IPNRN. Without
        ' the field the result is "".
        Dim disposition = part.Headers.FindFirst("Disposition")

        If disposition IsNot Nothing Then
            If (disposition.Value.ToLower().Contains("displayed")) Then
                Return "REPORT.IPM.NOTE.IPNRN"
            Else
                Return "REPORT.IPM.NOTE.IPNRN"
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The first charset parameter that HtmlAgilityPack can resolve wins, with the name matched
    ''' ignoring case. A lookup that throws is skipped. No Content-Type, no charset or no usable
    ''' charset gives iso-8859-1.
    ''' </summary>
    Public Shared Function GetPartEncoding(part As MimePart) As Encoding
        Dim contentType = DirectCast(part.Headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)
        If contentType IsNot Nothing Then
            For Each parameter In contentType
                If String.Compare(parameter.Name, "charset", True) = 0 Then
                    Try
                        Return HtmlAgilityPack.EncodingHelper.GetEncoding(parameter.Value)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If
        Return HtmlAgilityPack.EncodingHelper.GetEncoding("iso-8859-1")
    End Function

    ''' <summary>
    ''' Rewrites the first charset parameter, or appends one if there is none, using the encoding's
    ''' WebName (UTF-8 gives "utf-8"). A part without a Content-Type header is left unchanged.
    ''' </summary>
    Private Shared Sub SetPartEncoding(part As MimePart, newEncoding As Encoding)
        Dim contentType = DirectCast(part.Headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)
        If contentType IsNot Nothing Then
            For Each parameter In contentType
                If String.Compare(parameter.Name, "charset", True) = 0 Then
                    parameter.Value = newEncoding.WebName
                    Return
                End If
            Next
            contentType.AppendChild(New MimeParameter("charset", newEncoding.WebName))
        End If
    End Sub

    Public Shared Function GetPartBody(part As MimePart) As String

        Dim contentStream As Stream

        ' Quoted-printable content is decoded by wrapping the raw stream in the library's QP
        ' decoder. Every other transfer encoding goes through GetContentReadStream. The resulting
        ' bytes are then read as text using the part's charset.
        Select Case part.ContentTransferEncoding
            Case ContentTransferEncoding.QuotedPrintable
                contentStream = New Microsoft.Exchange.Data.Mime.Encoders.EncoderStream(part.GetRawContentReadStream(), New Microsoft.Exchange.Data.Mime.Encoders.QPDecoder(), Microsoft.Exchange.Data.Mime.Encoders.EncoderStreamAccess.Read)
            Case Else
                contentStream = part.GetContentReadStream()
        End Select

        Dim partEncoding = GetPartEncoding(part)

        Using reader As New StreamReader(contentStream, partEncoding)
            Return reader.ReadToEnd()
        End Using

    End Function

    ''' <summary>
    ''' Encodes the text with the part's current charset, so callers that switch charsets must call
    ''' SetPartEncoding first, as WriteTo does. The content is always stored as base64, and Nothing
    ''' is written as an empty body.
    ''' </summary>
    Public Shared Sub WritePartBody(part As MimePart, body As String)
        Dim partEncoding = GetPartEncoding(part)

        ' GetBytes, unlike a StreamWriter, puts no byte order mark in front of the text.
        Using xmlStream As New MemoryStream(partEncoding.GetBytes(If(body, "")))
            part.SetContentStream(ContentTransferEncoding.Base64, xmlStream, CachingMode.Copy)
        End Using
    End Sub

    ''' <summary>
    ''' These three flags report whether a part of each kind was found or created, not whether it
    ''' has any text.
    ''' </summary>
    Public ReadOnly Property ContainsHtmlBody As Boolean Implements IMessage.ContainsHtmlBody
        Get
            Return Not (_htmlPart Is Nothing)
        End Get
    End Property

    Public ReadOnly Property ContainsRtfBody As Boolean Implements IMessage.ContainsRtfBody
        Get
            Return Not (_rtfPart Is Nothing)
        End Get
    End Property

    Public ReadOnly Property ContainsTxtBody As Boolean Implements IMessage.ContainsTxtBody
        Get
            Return Not (_textPart Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' True at first and after every HtmlBody assignment. It lets HtmlBodyText reuse its last
    ''' conversion.
    ''' </summary>
    Dim _updateHtmlText As Boolean = True

    Public ReadOnly Property HtmlBodyText As String Implements IMessage.HtmlBodyText
        Get
            ' Converts the HTML with the Exchange HtmlToText converter in text-extraction mode and
            ' stores the result under HtmlText. An empty HTML body leaves the stored HtmlText
            ' untouched, but the flag is still cleared.
            If Not ContainsHtmlBody Then Return String.Empty
            If _updateHtmlText Then
                Dim html = HtmlBody
                If Not String.IsNullOrEmpty(html) Then
                    Dim converter = New Microsoft.Exchange.Data.TextConverters.HtmlToText(Microsoft.Exchange.Data.TextConverters.TextExtractionMode.ExtractText)
                    Using outStr As New StringWriter
                        converter.Convert(New StringReader(html), outStr)
                        _propContainer.SetStringProperty(PropertyNames.HtmlText, outStr.GetStringBuilder().ToString())
                    End Using
                End If
                _updateHtmlText = False
            End If
            Return _propContainer.GetStringProperty(PropertyNames.HtmlText)
        End Get
    End Property


    Dim _updateRtfText As Boolean = True

    Public ReadOnly Property RtfBodyText As String Implements IMessage.RtfBodyText
        Get
            If Not ContainsRtfBody Then Return String.Empty
            If _updateRtfText Then
                Dim rtf = RtfBody
                If Not String.IsNullOrEmpty(rtf) Then
                    ' The RTF string is turned back into bytes as ASCII, so any non-ASCII
                    ' character reaches the converter as '?'. The converter's output is read back
                    ' with the StreamReader's default encoding.
                    Dim rtfBytes = Encoding.ASCII.GetBytes(rtf)
                    Dim converter = New Microsoft.Exchange.Data.TextConverters.RtfToText(Microsoft.Exchange.Data.TextConverters.TextExtractionMode.ExtractText)
                    Using inStream As New MemoryStream()
                        inStream.Write(rtfBytes, 0, rtfBytes.Length)
                        inStream.Position = 0
                        Using outStr As New MemoryStream()
                            converter.Convert(inStream, outStr)
                            outStr.Position = 0
                            Using outReader As New StreamReader(outStr)
                                _propContainer.SetStringProperty(PropertyNames.RtfText, outReader.ReadToEnd())
                            End Using
                        End Using
                    End Using
                End If
                _updateRtfText = False
            End If
            Return _propContainer.GetStringProperty(PropertyNames.RtfText)
        End Get
    End Property

    Public Property RtfBody As String Implements IMessage.RtfBody
        Get
            If _rtfPart Is Nothing Then Return String.Empty
            If Not _propContainer.ContainsProperty(PropertyNames.RtfBody) Then
                _propContainer.SetStringProperty(PropertyNames.RtfBody, GetPartBody(_rtfPart))
            End If
            Return _propContainer.GetStringProperty(PropertyNames.RtfBody)
        End Get
        Set(value As String)
            ' Assigning Nothing is allowed without an RTF part. Any other value needs an existing
            ' RTF part, because no RTF part is ever created here.
            If _rtfPart Is Nothing And Not (value Is Nothing) Then
                Throw New InvalidOperationException("Cant set RTF body, because there is no RTF body in original message")
            End If

            _updateRtfText = True
            _propContainer.UpdateStringProperty(PropertyNames.RtfBody, value)
        End Set
    End Property

    Public Property TxtBody As String Implements IMessage.TxtBody
        Get
            If _textPart Is Nothing Then Return String.Empty
            If Not _propContainer.ContainsProperty(PropertyNames.TxtBody) Then
                _propContainer.SetStringProperty(PropertyNames.TxtBody, GetPartBody(_textPart))
            End If
            Return _propContainer.GetStringProperty(PropertyNames.TxtBody)
        End Get
        Set(value As String)

            If _textPart Is Nothing AndAlso Not String.IsNullOrEmpty(value) Then
                _textPart = New MimePart("text/plain", ContentTransferEncoding.Base64, New MemoryStream(), CachingMode.Copy)
                Dim contentType As ContentTypeHeader = DirectCast(_mimeDoc.RootPart.Headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)
                If (Not contentType Is Nothing) Then
                    If contentType.MediaType = "application" Then
                        Dim newPart As MimePart = New MimePart(contentType.Value, ContentTransferEncoding.Base64, _mimeDoc.RootPart.GetContentReadStream(), CachingMode.Copy)
                        ' Every root header whose name starts with "content" (type, disposition,
                        ' transfer encoding and others) is copied onto the new part. Existing
                        ' values are overwritten and parameters appended, and a header that fails
                        ' to copy is skipped.
                        For Each rootHeader As Header In _mimeDoc.RootPart.Headers.Cast(Of Header).Where(Function(f) f.Name.StartsWith("content", StringComparison.InvariantCultureIgnoreCase))
                            Try
                                Dim hdr = newPart.Headers.FindFirst(rootHeader.Name)
                                If (Not hdr Is Nothing) Then
                                    hdr.Value = rootHeader.Value
                                    For Each node In rootHeader
                                        hdr.AppendChild(node.Clone())
                                    Next
                                Else
                                    newPart.Headers.AppendChild(rootHeader.Clone())
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        _mimeDoc.RootPart.PrependChild(newPart)
                    ElseIf contentType.MediaType <> "multipart" Then
                        ' Any other single-part root, such as an HTML body or an image, is wrapped
                        ' in a new multipart/mixed root as WriteTo does, so it stays the same part.
                        Dim oldRoot = _mimeDoc.RootPart
                        _mimeDoc.RootPart = New MimePart("multipart/mixed")
                        MoveHeaders(oldRoot, _mimeDoc.RootPart, {HeaderId.ContentType, HeaderId.ContentTransferEncoding}, True)
                        _mimeDoc.RootPart.AppendChild(oldRoot)
                        contentType = DirectCast(_mimeDoc.RootPart.Headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)
                    End If
                    contentType.Value = "multipart/mixed"
                End If
                ' When the root has no Content-Type header, none of the adjustments above run, and
                ' the text part is simply prepended to the root.
                _mimeDoc.RootPart.PrependChild(_textPart)
            End If
            _propContainer.UpdateStringProperty(PropertyNames.TxtBody, value)
        End Set
    End Property

#Region "IMessage Implementation"

    ''' <summary>
    ''' Gives direct access to the tree. Changes made through it are not seen by IsDirty, so an
    ''' otherwise clean message is written out as it is.
    ''' </summary>
    Friend ReadOnly Property MimeDocument As MimeDocument
        Get
            Return _mimeDoc
        End Get
    End Property

#Region "func1"
    Public Sub WriteTo(ByVal stream As System.IO.Stream) Implements IMessage.WriteTo

        ' With no pending body, header or attachment edits, the tree is serialized exactly as
        ' loaded.
        If Not IsDirty Then
            _mimeDoc.WriteTo(stream)
            Exit Sub
        End If

        ' Header pass. mimeHeaders starts with every edited name in lower case, and each name
        ' matched in the document is struck off. For example, with edits {Subject:"Hi", X-Tag:"1",
        ' Reply-To:""} and a document holding Subject and Reply-To, Subject is set in place,
        ' Reply-To is removed and X-Tag is appended. Removals and additions are only collected
        ' during the loop, because the header list cannot change while it is being enumerated.
        If Not _headerPropContainer Is Nothing AndAlso _headerPropContainer.IsDirty Then
            Dim newHeaders As New List(Of Header)
            Dim removeHeaders As New List(Of Header)

            Dim mimeHeaders As New List(Of String)
            For Each propName In _headerPropContainer.PropertyNames
                mimeHeaders.Add(propName.ToLower())
            Next


            For Each nmimeHeader As Header In _mimeDoc.RootPart.Headers
                If _headerPropContainer.ContainsProperty(nmimeHeader.Name) Then
                    mimeHeaders.Remove(nmimeHeader.Name.ToLower())

                    If String.IsNullOrEmpty(_headerPropContainer.GetStringProperty(nmimeHeader.Name)) Then

                        removeHeaders.Add(nmimeHeader)

                    ElseIf TypeOf nmimeHeader Is AddressHeader Then

                        ' Address headers are replaced rather than edited, by parsing the new text
                        ' as a list of mailboxes. The replacement is appended at the end of the
                        ' headers, not at the old header's position.
                        Dim nnewHeader As AddressHeader = CType(AddressHeader.Parse(
                                            nmimeHeader.Name,
                                            _headerPropContainer.GetStringProperty(nmimeHeader.Name),
                                            AddressParserFlags.MailboxOnly), AddressHeader)

                        newHeaders.Add(nnewHeader)

                        removeHeaders.Add(nmimeHeader)

                    Else
                        nmimeHeader.Value = _headerPropContainer.GetStringProperty(nmimeHeader.Name)

                    End If
                End If
            Next

            For Each nmimeHeader In removeHeaders
                _mimeDoc.RootPart.Headers.RemoveChild(nmimeHeader)
            Next

            For Each nmimeHeader In newHeaders
                _mimeDoc.RootPart.Headers.AppendChild(nmimeHeader)
            Next

            ' The inner loop recovers the edited name in its original casing, since mimeHeaders
            ' holds lower-case copies. An edit to a header absent from the document is appended
            ' even when its value is empty.
            For Each nmimeHeader In mimeHeaders
                For Each propName In _headerPropContainer.PropertyNames
                    If String.Compare(nmimeHeader, propName, True) = 0 Then
                        Dim nPropValue = _headerPropContainer.GetStringProperty(propName)
                        _mimeDoc.RootPart.Headers.AppendChild(CreateHeader(propName, nPropValue))
                    End If
                Next
            Next

            ' Dropping the container discards the applied edits, so GetHeaderValue reads the
            ' document again and this container no longer makes the message dirty.
            _headerPropContainer = Nothing

        End If

        ' A root with no children is wrapped in a new multipart/mixed root. Its headers other than
        ' Content-Type and Content-Transfer-Encoding move up, so a single text/plain message
        ' becomes multipart/mixed holding that text part.
        If (Not _mimeDoc.RootPart.HasChildren) Then
            Dim newPart = _mimeDoc.RootPart
            _mimeDoc.RootPart = New MimePart("multipart/mixed")
            MoveHeaders(newPart, _mimeDoc.RootPart, {Microsoft.Exchange.Data.Mime.HeaderId.ContentType, Microsoft.Exchange.Data.Mime.HeaderId.ContentTransferEncoding}, True)
            _mimeDoc.RootPart.AppendChild(newPart)
        End If

        ' Text is rewritten only when it was changed to a non-empty value, so clearing TxtBody
        ' leaves the original content in place. The charset is switched to ForceEncoding before
        ' writing, because WritePartBody encodes with the part's current charset.
        If Not _textPart Is Nothing AndAlso _propContainer.IsPropertyChanged(PropertyNames.TxtBody) AndAlso (Not String.IsNullOrEmpty(_propContainer.GetStringProperty(PropertyNames.TxtBody))) Then

            If GetPartEncoding(_textPart).WebName <> ForceEncoding.WebName Then
                SetPartEncoding(_textPart, ForceEncoding)
            End If
            WritePartBody(_textPart, _propContainer.GetStringProperty(PropertyNames.TxtBody))

        End If

        If Not _htmlPart Is Nothing AndAlso _propContainer.IsPropertyChanged(PropertyNames.HtmlBody) AndAlso (Not String.IsNullOrEmpty(_propContainer.GetStringProperty(PropertyNames.HtmlBody))) Then

            If GetPartEncoding(_htmlPart).WebName <> ForceEncoding.WebName Then
                SetPartEncoding(_htmlPart, ForceEncoding)
            End If
            WritePartBody(_htmlPart, _propContainer.GetStringProperty(PropertyNames.HtmlBody))

        End If

        ' An HTML edit with no HTML part is written into the text part, which is relabelled
        ' text/html. This block runs after the text block, so when both bodies were edited the
        ' HTML replaces the text just written.
        If _htmlPart Is Nothing AndAlso Not _textPart Is Nothing AndAlso _propContainer.IsPropertyChanged(PropertyNames.HtmlBody) AndAlso (Not String.IsNullOrEmpty(_propContainer.GetStringProperty(PropertyNames.HtmlBody))) Then

            If GetPartEncoding(_textPart).WebName <> ForceEncoding.WebName Then
                SetPartEncoding(_textPart, ForceEncoding)
            End If
            For Each textHeader As Header In _textPart.Headers
                If (TypeOf textHeader Is ContentTypeHeader) Then
                    Dim contentType = CType(textHeader, ContentTypeHeader)
                    contentType.MediaType = "text"
                    contentType.SubType = "html"
                End If
            Next

            WritePartBody(_textPart, _propContainer.GetStringProperty(PropertyNames.HtmlBody))

        End If

        ' RTF is rewritten whenever changed, empty included, and keeps the part's existing charset
        ' instead of ForceEncoding.
        If Not _rtfPart Is Nothing AndAlso _propContainer.IsPropertyChanged(PropertyNames.RtfBody) Then
            WritePartBody(_rtfPart, _propContainer.GetStringProperty(PropertyNames.RtfBody))
        End If

        ' The body values are set to Nothing and the container is marked clean, so the edits just
        ' written are not applied a second time.
        For Each name In {PropertyNames.TxtBody, PropertyNames.HtmlBody, PropertyNames.RtfBody}
            _propContainer.SetProperty(name, Nothing)
        Next
        _propContainer.MakeClean()

        If _attachments.IsDirty Then
            'convert non-mime attachments to mime attachments
            Dim moveAttachments As New List(Of MimeAttachment)
            Dim addAttachments As New List(Of MimeAttachment)

            ' Only attachments that are not yet MIME parts of this document are converted and
            ' placed; a part of another document is copied. Those with a
            ' Content-ID go under multipart/related so the body can reference them; the rest go to
            ' the mixed container.
            Dim ownParts = GetAllParts()
            ' Loops by index because converted attachments replace their entries in place. An
            ' image from another message with Content-ID "img1" goes to the related list, and a
            ' file without a Content-ID goes to the plain list.
            For i = 0 To _attachments.Count - 1
                If Not TypeOf _attachments(i) Is MimeAttachment OrElse Not ownParts.Contains(DirectCast(_attachments(i), MimeAttachment).OriginalMimePart) Then
                    _attachments(i) = MimeAttachment.Create(_attachments(i))
                    If Not String.IsNullOrEmpty(_attachments(i).ContentId) Then
                        moveAttachments.Add(DirectCast(_attachments(i), MimeAttachment))
                    Else
                        addAttachments.Add(DirectCast(_attachments(i), MimeAttachment))
                    End If
                End If
            Next

            ' Leaves that are neither a body part nor the part of a listed attachment are removed
            ' here. This is how an attachment removed from the list leaves
            ' the document.
            DeleteNonReferencedParts(_mimeDoc.RootPart)

            Dim relatedPart As MimePart = Nothing

            ' Each container is looked up only once and only when an attachment needs it, so a
            ' message that gains only plain attachments never gets a multipart/related part.
            For Each attachment In moveAttachments
                If relatedPart Is Nothing Then
                    relatedPart = GetRelatedAttachmentsPart()
                End If
                relatedPart.AppendChild(attachment.OriginalMimePart)
            Next

            Dim altPart As MimePart = Nothing

            For Each attachment In addAttachments
                If altPart Is Nothing Then
                    altPart = GetSimpleAttachmentsPart()
                End If
                altPart.AppendChild(attachment.OriginalMimePart)
            Next

            _attachments.MakeClean()
        End If

        _mimeDoc.WriteTo(stream)
    End Sub


    ''' <summary>
    ''' A plain text header is tried first, then an address header built from the same text as a
    ''' list of mailboxes. When both fail, the second exception is thrown.
    ''' </summary>
    Public Shared Function CreateHeader(ByVal headerName As String, ByVal headerValue As String) As Header
        Dim exception As Exception = Nothing
        Try
            ' try to create general header
            Return New TextHeader(headerName, headerValue)
        Catch ex As Exception
            exception = ex
        End Try
        Try
            ' try to create special address header
            Return AddressHeader.Parse(headerName, headerValue, AddressParserFlags.MailboxOnly)
        Catch ex As Exception
            exception = ex
        End Try
        Throw exception
    End Function

    Private ReadOnly Property ForceEncoding As Encoding
        Get
            ' Defaults to UTF-8. A "ForceEncoding" property that names a charset HtmlAgilityPack
            ' can resolve replaces it, and any failure while reading or resolving it keeps UTF-8.
            Dim result As Encoding = System.Text.Encoding.UTF8
            Try
                Dim charset As String = Properties.GetStringProperty("ForceEncoding")
                If Not String.IsNullOrEmpty(charset) Then
                    result = HtmlAgilityPack.EncodingHelper.GetEncoding(charset)
                End If
            Catch ex As Exception
            End Try
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Finds or builds the multipart/related container for attachments that have a Content-ID, and
    ''' throws when the message has no body. An existing container or the parent of an already
    ''' placed attachment with a Content-ID is reused. For example, with a mixed root holding
    ''' alternative(text, html) and a pdf, the first body's parent is not the root, so a new related
    ''' part is appended to the mixed root and the alternative is moved inside it.
    ''' </summary>
    Private Function GetRelatedAttachmentsPart() As MimePart

        If _bodyParts.Count = 0 Then Throw New InvalidOperationException("Attempted to add a related attachment but no message bodies")

        If Not _multipartRelated Is Nothing Then Return _multipartRelated

        For Each attachment As MimeAttachment In _attachments
            If Not attachment.OriginalMimePart.Parent Is Nothing AndAlso Not String.IsNullOrEmpty(attachment.ContentId) Then
                Return DirectCast(attachment.OriginalMimePart.Parent, MimePart)
            End If
        Next

        _multipartRelated = New MimePart("multipart/related")

        If _bodyParts.Count = 1 Then
            ' With one body, the new container gets a "type" parameter equal to that body's media
            ' type, for example type=text/html.
            _multipartRelated.Headers.FindFirst(HeaderId.ContentType).AppendChild(New MimeParameter("type", _bodyParts(0).ContentType))

            ' A body that is the root itself cannot be reparented in place. The new container
            ' becomes the root, takes every header except Content-Type and
            ' Content-Transfer-Encoding, and holds the old root as its child.
            If _mimeDoc.RootPart Is _bodyParts(0) Then
                _mimeDoc.RootPart = _multipartRelated
                MoveHeaders(_bodyParts(0), _multipartRelated, {Microsoft.Exchange.Data.Mime.HeaderId.ContentType, Microsoft.Exchange.Data.Mime.HeaderId.ContentTransferEncoding}, True)
                _multipartRelated.AppendChild(_bodyParts(0))
                Return _multipartRelated
            Else
                _bodyParts(0).Parent.InsertBefore(_multipartRelated, _bodyParts(0).Parent.First())
                _multipartRelated.AppendChild(_bodyParts(0).Parent.RemoveChild(_bodyParts(0)))
                Return _multipartRelated
            End If
        Else
            ' With several bodies, the container wraps the first body's parent. That parent is
            ' either the root, which then becomes the container's child, or a child of a
            ' grandparent, which gets the container appended in its place.
            If _bodyParts(0).Parent Is _mimeDoc.RootPart Then
                MoveHeaders(_mimeDoc.RootPart, _multipartRelated, {Microsoft.Exchange.Data.Mime.HeaderId.ContentType, Microsoft.Exchange.Data.Mime.HeaderId.ContentTransferEncoding}, True)
                _multipartRelated.AppendChild(_mimeDoc.RootPart)
                _mimeDoc.RootPart = _multipartRelated
                Return _multipartRelated
            Else
                _bodyParts(0).Parent.Parent.AppendChild(_multipartRelated)
                _multipartRelated.AppendChild(_bodyParts(0).Parent.Parent.RemoveChild(_bodyParts(0).Parent))
                Return _multipartRelated
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the container for attachments without a Content-ID. With no bodies, a multipart root
    ''' is used directly and a single-part root raises NotImplementedException. With one body, the
    ''' root is used, after wrapping it in multipart/mixed if the body is the root itself.
    ''' </summary>
    Private Function GetSimpleAttachmentsPart() As MimePart

        If _bodyParts.Count = 0 Then
            If _mimeDoc.RootPart.IsMultipart Then
                Return _mimeDoc.RootPart
            Else
                Throw New NotImplementedException("todo is not multipart")
            End If
        End If

        If _bodyParts.Count = 1 Then

            If _mimeDoc.RootPart Is _bodyParts(0) Then
                _mimeDoc.RootPart = New MimePart("multipart/mixed")
                MoveHeaders(_bodyParts(0), _mimeDoc.RootPart, {Microsoft.Exchange.Data.Mime.HeaderId.ContentType, Microsoft.Exchange.Data.Mime.HeaderId.ContentTransferEncoding}, True)
                _mimeDoc.RootPart.AppendChild(_bodyParts(0))
            End If

            Return _mimeDoc.RootPart

        Else
            ' With several bodies, the parent of an already placed attachment without a Content-ID
            ' is reused. Otherwise the root is wrapped in a new multipart/mixed part that takes
            ' all its headers except Content-Type.
            For Each attachment As MimeAttachment In _attachments
                If Not attachment.OriginalMimePart.Parent Is Nothing AndAlso String.IsNullOrEmpty(attachment.ContentId) Then
                    Return DirectCast(attachment.OriginalMimePart.Parent, MimePart)
                End If
            Next
            Dim newPart As New MimePart("multipart/mixed")
            MoveHeaders(_mimeDoc.RootPart, newPart, {Microsoft.Exchange.Data.Mime.HeaderId.ContentType}, True)
            newPart.AppendChild(_mimeDoc.RootPart)
            _mimeDoc.RootPart = newPart
            Return _mimeDoc.RootPart
        End If
    End Function

    ''' <summary>
    ''' With moveOther True, every header except the listed IDs moves; with False, only the listed
    ''' IDs move. Headers are collected first, because removing them during the enumeration would
    ''' break it. A header that already belongs to the destination is skipped.
    ''' </summary>
    Private Shared Sub MoveHeaders(ByVal source As MimePart, ByVal destination As MimePart, ByVal headerIds As IEnumerable(Of HeaderId), ByVal moveOther As Boolean)

        Dim headers As New List(Of Header)
        For Each sourceHeader In source.Headers
            Dim move = moveOther
            For Each id In headerIds
                If sourceHeader.HeaderId = id Then
                    move = Not moveOther
                    Exit For
                End If
            Next
            If move Then
                headers.Add(sourceHeader)
            End If
        Next
        Dim point As Header = destination.Headers.FirstChild
        For Each movedHeader In headers
            If movedHeader.Parent Is source.Headers Then
                source.Headers.RemoveChild(movedHeader)
            ElseIf movedHeader.Parent Is destination.Headers Then
                Continue For
            End If
            ' The insertion point stays the destination's original first header. If that header's
            ' name sorts at or before the moved header's name, the moved header goes before it;
            ' otherwise it is appended. With "Content-Type" first, "Subject" is inserted before
            ' it, while "Cc" compares greater and is appended.
            If point.Name.CompareTo(movedHeader.Name) < 1 Then
                destination.Headers.InsertBefore(movedHeader, point)
            Else
                destination.Headers.AppendChild(movedHeader)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks a ToList snapshot of each container's children, because leaves are removed during the
    ''' walk. A leaf stays when it is a body part, one of the three tracked body fields, or the part
    ''' of a listed attachment. Containers are never removed, even when they end up empty.
    ''' </summary>
    Private Sub DeleteNonReferencedParts(ByVal part As MimePart)

        If part.IsMultipart Then
            For Each child As MimePart In part.ToList()
                DeleteNonReferencedParts(child)
            Next
        Else
            If _bodyParts.Contains(part) Then
                Return
            End If
            If Not _textPart Is Nothing AndAlso _textPart Is part Then
                Return
            End If
            If Not _htmlPart Is Nothing AndAlso _htmlPart Is part Then
                Return
            End If
            If Not _rtfPart Is Nothing AndAlso _rtfPart Is part Then
                Return
            End If
            For Each attachment As MimeAttachment In _attachments
                If attachment.OriginalMimePart Is part Then
                    Return
                End If
            Next
            If Not part.Parent Is Nothing Then part.Parent.RemoveChild(part)
        End If
    End Sub

    ''' <summary>
    ''' Counts leaves only. For example, mixed(alternative(text, html), pdf) gives 3.
    ''' </summary>
    Private Function NonMultipartsCount(ByVal part As MimePart) As Integer

        Dim count = 0

        If part.IsMultipart Then
            For Each child In part
                count += NonMultipartsCount(child)
            Next
        Else
            count += 1
        End If

        Return count

    End Function

#End Region

    ''' <summary>
    ''' Only the root is checked, so a multipart/signed part nested under a mixed root gives False.
    ''' </summary>
    Public ReadOnly Property DigitalSignature As Boolean Implements IMessage.DigitalSignature
        Get
            'https://social.technet.microsoft.com/Forums/office/en-US/a0c069fc-bacd-4d6d-9254-71b18bd4c50c/reading-signedencrypted-messages-with-iews?forum=exchangesvrdevelopment

            'as MimePart is Multipart: digital signature header.value must be 'multipart/signed' also
            Return (String.Compare(_mimeDoc.RootPart.ContentType, "multipart/signed", True) = 0)
        End Get
    End Property

    ''' <summary>
    ''' Edited header names come first, then document names not already listed. The check
    ''' ignores case, so "subject" and "Subject" are listed once.
    ''' </summary>
    Public Function GetHeaders() As List(Of String) Implements IMessage.GetHeaders

        Dim mimeHeaders As New List(Of String)

        ' Edited names keep their edited casing and order. For example, an edited "subject" hides
        ' the document's "Subject" from the second loop.
        If Not _headerPropContainer Is Nothing Then
            For Each propName In _headerPropContainer.PropertyNames
                mimeHeaders.Add(propName)
            Next
        End If

        If Not _mimeDoc.RootPart.Headers Is Nothing Then
            For Each nmimeHeader In _mimeDoc.RootPart.Headers
                If Not mimeHeaders.Contains(nmimeHeader.Name, StringComparer.OrdinalIgnoreCase) Then
                    mimeHeaders.Add(nmimeHeader.Name)
                End If
            Next
        End If

        Return mimeHeaders
    End Function

    ''' <summary>
    ''' Builds a multipart/report message whose multipart/related child holds each non-empty body of
    ''' the source in the order text, HTML, enriched. Text and HTML are stored as base64 UTF-8, and
    ''' enriched with an ASCII charset. Every source header is copied, parsing To, Cc, Bcc and From
    ''' as lists of mailboxes. A "report-type" parameter is then added to the root Content-Type.
    ''' </summary>
    Public Shared Function CreateReportMessage(source As IMessage, reportType As String) As MimeMessage

        Dim destination = New MimeMessage()

        destination._mimeDoc = New Microsoft.Exchange.Data.Mime.MimeDocument

        destination._mimeDoc.RootPart = New MimePart("multipart/report")

        Dim relatedPart = DirectCast(destination._mimeDoc.RootPart.AppendChild(New MimePart("multipart/related")), MimePart)

        Dim part As MimePart

        If Not String.IsNullOrEmpty(source.TxtBody) Then

            'part with text must be first
            part = DirectCast(relatedPart.AppendChild(New MimePart("text/plain", ContentTransferEncoding.Base64, New MemoryStream(), CachingMode.Copy)), MimePart)
            SetPartEncoding(part, Encoding.UTF8)
            WritePartBody(part, source.TxtBody)

        End If


        If Not String.IsNullOrEmpty(source.HtmlBody) Then

            part = DirectCast(relatedPart.AppendChild(New MimePart("text/html", ContentTransferEncoding.Base64, New MemoryStream(), CachingMode.Copy)), MimePart)
            SetPartEncoding(part, Encoding.UTF8)
            WritePartBody(part, source.HtmlBody)

        End If

        If Not String.IsNullOrEmpty(source.RtfBody) Then

            ' Created without an explicit transfer encoding. WritePartBody stores the content as
            ' base64 anyway.
            part = DirectCast(relatedPart.AppendChild(New MimePart("text/enriched")), MimePart)
            SetPartEncoding(part, Encoding.ASCII)
            WritePartBody(part, source.RtfBody)

        End If

        'copy readable headers
        For Each headerName In source.GetHeaders()
            Select Case headerName.ToUpper()
                Case "TO", "CC", "BCC", "FROM"
                    destination._mimeDoc.RootPart.Headers.AppendChild(AddressHeader.Parse(headerName, source.GetHeaderValue(headerName), AddressParserFlags.MailboxOnly))
                Case Else
                    destination._mimeDoc.RootPart.Headers.AppendChild(New TextHeader(headerName, source.GetHeaderValue(headerName)))
            End Select
        Next

        'add content type report type param
        Dim contentType As ContentTypeHeader = DirectCast(destination._mimeDoc.RootPart.Headers.FindFirst("Content-Type"), ContentTypeHeader)
        contentType.AppendChild(New MimeParameter("report-type", reportType))

        relatedPart.Headers.AppendChild(New TextHeader("Content-Description", "Notification"))

        ' Parsing runs before the attachments are added, so those additions stay dirty, and the
        ' first WriteTo converts them and places them in the tree.
        destination.ParseMimeDocument()

        For Each attachment In source.Attachments
            destination.Attachments.Add(attachment)
        Next

        Return destination

    End Function

    ''' <summary>
    ''' Builds the same structure as CreateReportMessage, but under a multipart/mixed root, without
    ''' a report-type parameter, and leaving out every Received header.
    ''' </summary>
    Public Shared Function Create(source As IMessage) As MimeMessage

        Dim destination = New MimeMessage()

        destination._mimeDoc = New Microsoft.Exchange.Data.Mime.MimeDocument
        destination._mimeDoc.RootPart = New MimePart("multipart/mixed")

        Dim relatedPart = DirectCast(destination._mimeDoc.RootPart.AppendChild(New MimePart("multipart/related")), MimePart)

        Dim part As MimePart

        If Not String.IsNullOrEmpty(source.TxtBody) Then

            'part with text must be first
            part = DirectCast(relatedPart.AppendChild(New MimePart("text/plain", ContentTransferEncoding.Base64, New MemoryStream(), CachingMode.Copy)), MimePart)
            SetPartEncoding(part, Encoding.UTF8)
            WritePartBody(part, source.TxtBody)

        End If


        If Not String.IsNullOrEmpty(source.HtmlBody) Then

            part = DirectCast(relatedPart.AppendChild(New MimePart("text/html", ContentTransferEncoding.Base64, New MemoryStream(), CachingMode.Copy)), MimePart)
            SetPartEncoding(part, Encoding.UTF8)
            WritePartBody(part, source.HtmlBody)

        End If

        If Not String.IsNullOrEmpty(source.RtfBody) Then

            part = DirectCast(relatedPart.AppendChild(New MimePart("text/enriched")), MimePart)
            SetPartEncoding(part, Encoding.ASCII)
            WritePartBody(part, source.RtfBody)

        End If

        'copy readable headers
        For Each headerName In source.GetHeaders()
            Select Case headerName.ToUpper()
                Case "RECEIVED"
                    'ignore service headers
                    Continue For
                Case "TO", "CC", "BCC", "FROM"
                    destination._mimeDoc.RootPart.Headers.AppendChild(AddressHeader.Parse(headerName, source.GetHeaderValue(headerName), AddressParserFlags.MailboxOnly))
                    Continue For
            End Select
            destination._mimeDoc.RootPart.Headers.AppendChild(New TextHeader(headerName, source.GetHeaderValue(headerName)))
        Next

        destination.ParseMimeDocument()

        ' As in CreateReportMessage, these attachments are added after parsing and remain pending
        ' until WriteTo places them.
        For Each attachment In source.Attachments
            destination.Attachments.Add(attachment)
        Next

        Return destination

    End Function


    ''' <summary>
    ''' Writes one element per part, with empty marker attributes for the multipart, children and
    ''' embedded-message flags, and one element per header. Only multipart children are recursed
    ''' into, and part content is never written.
    ''' </summary>
    Private Shared Sub WritePart(xw As System.Xml.XmlWriter, part As MimePart)

        xw.WriteStartElement("MimePart")

        If part.IsMultipart Then xw.WriteAttributeString("IsMultipart", "")
        If part.HasChildren Then xw.WriteAttributeString("HasChildren", "")
        If part.IsEmbeddedMessage Then xw.WriteAttributeString("IsEmbeddedMessage", "")
        For Each partHeader In part.Headers
            xw.WriteStartElement("MimeHeader")
            xw.WriteAttributeString("Name", partHeader.Name)
            xw.WriteAttributeString("Value", partHeader.Value)
            xw.WriteEndElement()
        Next
        If part.IsMultipart Then
            For Each child As MimePart In part
                WritePart(xw, child)
            Next
        End If

        xw.WriteEndElement()
    End Sub

    Public Function GetMimeXml() As String

        Using tempStream As New MemoryStream

            Using xmlWriter As New System.Xml.XmlTextWriter(tempStream, Encoding.ASCII)
                xmlWriter.Formatting = System.Xml.Formatting.Indented
                xmlWriter.Indentation = 2

                xmlWriter.WriteStartElement("Xml")

                WritePart(xmlWriter, _mimeDoc.RootPart)

                xmlWriter.WriteEndElement()

                xmlWriter.Flush()

                ' Read back while the writer is still open, because disposing the writer would
                ' close the memory stream. Flush has already pushed all output into it.
                Return System.Text.Encoding.ASCII.GetString(tempStream.ToArray())

            End Using
        End Using
    End Function

    Public Property ReadReceiptRequested As Boolean Implements IMessage.ReadReceiptRequested
        Get
            ' Edits count too, because both header reads go through GetHeaderValue.
            Return (Not String.IsNullOrEmpty(GetHeaderValue("Read-Receipt-To")) OrElse Not String.IsNullOrEmpty(GetHeaderValue("Disposition-Notification-To")))
        End Get
        Set(value As Boolean)
            ' Assigning True changes nothing. False blanks both headers, which removes those
            ' present at WriteTo and appends empty ones for any that are absent.
            If Not value Then
                SetHeaderValue("Read-Receipt-To", String.Empty)
                SetHeaderValue("Disposition-Notification-To", String.Empty)
            End If
        End Set
    End Property

#Region "writes"

    Public ReadOnly Property Properties As PropertyContainer Implements IMessage.Properties
        Get
            Return _propContainer
        End Get
    End Property

    ''' <summary>
    ''' Shares the two read-receipt headers, so setting either property affects both.
    ''' </summary>
    Public Property DeliveryReportRequested As Boolean Implements IMessage.DeliveryReportRequested
        Get
            Return Me.ReadReceiptRequested
        End Get
        Set(value As Boolean)
            Me.ReadReceiptRequested = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Marked clean after parsing and after WriteTo places its changes, so only caller additions or
    ''' removals in between make the message dirty.
    ''' </summary>
    Private _attachments As New IDirtyCollection(Of IAttachment)

    Public ReadOnly Property IsDirty As Boolean Implements IMessage.IsDirty
        Get
            Return _propContainer.IsDirty OrElse _attachments.IsDirty OrElse (_headerPropContainer IsNot Nothing AndAlso _headerPropContainer.IsDirty)
        End Get
    End Property

    Public ReadOnly Property Attachments As System.Collections.Generic.ICollection(Of IAttachment) Implements IMessage.Attachments
        Get
            Return _attachments
        End Get
    End Property

    ''' <summary>
    ''' Serializes through WriteTo, which applies all pending edits to this instance's tree and
    ''' clears them, and then parses that output into an independent message.
    ''' </summary>
    Public Function Clone() As IMessage Implements IMessage.Clone
        Using outStream As New System.IO.MemoryStream
            WriteTo(outStream)
            outStream.Position = 0
            Return New MimeMessage(outStream)
        End Using
    End Function

#End Region

#Region "prop names"

    ''' <summary>
    ''' Key names used in _propContainer for cached and edited bodies and for their derived plain
    ''' text.
    ''' </summary>
    Private Class PropertyNames
        Public Const MessageText = "MessageText"
        Public Const TxtBody = "TxtBody"
        Public Const RtfBody = "RtfBody"
        Public Const HtmlBody = "HtmlBody"
        Public Const RtfText = "RtfText"
        Public Const HtmlText = "HtmlText"
        Public Const MessageId = "Message-Id"

        Public Const MessageCodepage As String = "MessageCodepage"
        Public Const MessageClass As String = "MessageClass"
        Public Const HtmlEncoding As String = "HtmlEncoding"
        Public Const RtfToHtmlBody As String = "RtfToHtmlBody"
        Public Const RtfToTxtBody As String = "RtfToTxtBody"
    End Class

#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing releases the document and sets it to Nothing, including a document passed to
        ' the constructor. After that, any member that reads _mimeDoc fails.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._mimeDoc IsNot Nothing Then
                    Me._mimeDoc.Dispose()
                    Me._mimeDoc = Nothing
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
