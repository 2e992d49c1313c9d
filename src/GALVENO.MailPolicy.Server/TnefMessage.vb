Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports Microsoft.Exchange.Data.ContentTypes.Tnef
Imports Microsoft.Exchange.Data.Mime
Imports System.IO
Imports System.Text

''' <summary>
''' A message whose content is TNEF: either a MIME message carrying an application/ms-tnef part
''' (as the transport hands it over) or a bare TNEF stream (winmail.dat). Bodies and attachments
''' live in the TNEF attributes; headers are the MIME root headers, or for a bare stream the
''' transport headers property. WriteTo writes the same form back.
''' </summary>
Public Class TnefMessage
    Implements IMessage

    Private Shared Log As ILogger = LogManager.GetLogger("TnefMessage")

    ''' <summary>
    ''' The TNEF stream signature; only the constructor compares the input against it.
    ''' </summary>
    Private Const TnefSignature As Integer = &H223E9F78
    ''' <summary>
    ''' Ids used for lookups that FindProperty matches against unnamed properties only.
    ''' </summary>
    Private Const TransportMessageHeaders As TnefPropertyId = CType(&H7D, TnefPropertyId)
    Private Const ReadReceiptProperty As TnefPropertyId = CType(&H29, TnefPropertyId)
    Private Const DeliveryReportProperty As TnefPropertyId = CType(&H23, TnefPropertyId)

    ' Classes of the attMessageClass attribute written by old clients, and their MAPI names.
    Private Shared ReadOnly LegacyClasses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"IPM.Microsoft Mail.Note", "IPM.Note"}, {"IPM.Microsoft Mail.Read Receipt", "Report.IPM.Note.IPNRN"},
        {"IPM.Microsoft Mail.Non-Delivery", "Report.IPM.Note.NDR"}, {"IPM.Microsoft Schedule.MtgReq", "IPM.Schedule.Meeting.Request"},
        {"IPM.Microsoft Schedule.MtgRespP", "IPM.Schedule.Meeting.Resp.Pos"}, {"IPM.Microsoft Schedule.MtgRespN", "IPM.Schedule.Meeting.Resp.Neg"},
        {"IPM.Microsoft Schedule.MtgRespA", "IPM.Schedule.Meeting.Resp.Tent"}, {"IPM.Microsoft Schedule.MtgCncld", "IPM.Schedule.Meeting.Canceled"}}

    ''' <summary>
    ''' Per-message properties for callers; nothing in this class reads them or writes them out.
    ''' </summary>
    Private ReadOnly _propContainer As New PropertyContainer
    ''' <summary>
    ''' Pending header edits, created by the first SetHeaderValue and dropped by ApplyHeaders once
    ''' they are written into the root headers.
    ''' </summary>
    Private _headers As PropertyContainer
    Private _mimeDoc As MimeDocument
    ''' <summary>
    ''' The MIME part the TNEF came from. It is Nothing for a bare stream, for MIME without a TNEF
    ''' part, or after a parse failure; for a MIME message WriteTo then writes the document as
    ''' loaded.
    ''' </summary>
    Private _tnefPart As MimePart
    Private _bare As Boolean
    ''' <summary>
    ''' Every attribute that is not part of an attachment, in stream order, including
    ''' attachment-level attributes seen before the first AttachRenderData; WriteTnef writes them
    ''' all before the attachments.
    ''' </summary>
    Private ReadOnly _attributes As New List(Of TnefAttribute)
    Private ReadOnly _attachments As New IDirtyCollection(Of IAttachment)
    ''' <summary>
    ''' Read from the source stream and passed to TnefWriter, so a rewritten stream keeps the same
    ''' key.
    ''' </summary>
    Private _attachmentKey As Short
    ''' <summary>
    ''' Default writer code page, replaced in ParseTnef by any positive code page the reader
    ''' reports.
    ''' </summary>
    Private _codepage As Integer = 1252
    ''' <summary>
    ''' Set by SetMessageProperty for attribute edits; attachment changes are tracked by the
    ''' collection itself.
    ''' </summary>
    Private _isDirty As Boolean

    Public Sub New(ByVal stream As Stream)
        ' The whole input is buffered because both branches parse it from a byte array.
        Dim data = Utils.CopyToMemoryStream(stream, 32768).ToArray()
        ' Input shorter than four bytes is treated as MIME. BitConverter reads in machine order,
        ' so on little-endian hosts the leading bytes of a TNEF stream equal TnefSignature.
        _bare = data.Length >= 4 AndAlso BitConverter.ToInt32(data, 0) = TnefSignature
        If _bare Then
            ParseTnef(data)
            _mimeDoc = New MimeDocument()
            ' A bare stream has no MIME headers of its own, so the transport headers text is
            ' loaded as a headers-only MIME document for GetHeaderValue to search.
            Dim headerText = GetText(TransportMessageHeaders)
            If String.IsNullOrEmpty(headerText) Then
                _mimeDoc.RootPart = New MimePart()
            Else
                ' Trailing whitespace is trimmed and a blank line appended so the parser sees the
                ' end of the header block, e.g. "Subject: x" becomes "Subject: x\r\n\r\n".
                _mimeDoc.Load(Utils.BytesToMemoryStream(Encoding.UTF8.GetBytes(headerText.TrimEnd() & vbCrLf & vbCrLf)), CachingMode.Copy)
            End If
        Else
            _mimeDoc = New MimeDocument(New DecodingOptions(DecodingFlags.All), MimeLimits.Unlimited)
            _mimeDoc.Load(Utils.BytesToMemoryStream(data), CachingMode.Copy)
            ' Only the first TNEF part found depth-first is handled; any others stay as ordinary
            ' MIME parts.
            _tnefPart = FindTnefPart(_mimeDoc.RootPart)
            If _tnefPart IsNot Nothing Then
                Try
                    ParseTnef(Utils.StreamToBytes(_tnefPart.GetContentReadStream()))
                Catch ex As Exception
                    ' An unreadable TNEF part is passed on untouched, so nothing in it is lost.
                    Log.Warn(ex, "TNEF part can't be read")
                    ' With no part reference WriteTo writes the MIME as loaded, and clearing the
                    ' lists drops whatever was read before the failure.
                    _tnefPart = Nothing
                    _attributes.Clear()
                    _attachments.Clear()
                End Try
            End If
        End If
        ' The Adds made while parsing must not count as edits, or every message would look
        ' changed.
        _attachments.MakeClean()
    End Sub

    Private Shared Function FindTnefPart(ByVal part As MimePart) As MimePart
        ' Depth-first in document order, so the first matching leaf wins.
        If part.IsMultipart Then
            For Each child As MimePart In part
                Dim found = FindTnefPart(child)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End If
        ' Matched on the suffix, so both application/ms-tnef and application/vnd.ms-tnef are
        ' found.
        Return If(part.ContentType.EndsWith("ms-tnef", StringComparison.OrdinalIgnoreCase), part, Nothing)
    End Function

    ''' <summary>
    ''' Message attributes are kept in stream order; each attachment starts at its
    ''' AttachRenderData attribute and runs up to the next one.
    ''' </summary>
    Private Sub ParseTnef(ByVal data As Byte())
        Using reader As New TnefReader(New MemoryStream(data, False))
            ' The loop expects the reader to be positioned on an attribute, so the first one is
            ' read before it starts.
            Dim more = reader.ReadNextAttribute()
            _attachmentKey = reader.AttachmentKey
            While more
                ' An attachment-level AttachRenderData begins an attachment; TnefAttachment.Create
                ' consumes everything up to the next one.
                If reader.AttributeLevel = TnefAttributeLevel.Attachment AndAlso reader.AttributeTag = TnefAttributeTag.AttachRenderData Then
                    ' The offset before Create lets the loop stop when the reader has not moved on
                    ' to a new attachment, such as at the end of the stream, instead of reading
                    ' the same one again.
                    Dim start = reader.StreamOffset
                    _attachments.Add(TnefAttachment.Create(reader))
                    ' Create leaves the reader on the next attachment's start, or at the end.
                    more = reader.AttributeTag = TnefAttributeTag.AttachRenderData AndAlso reader.StreamOffset <> start
                Else
                    ' Kept whole so each attribute can be written back unchanged.
                    _attributes.Add(TnefAttribute.Create(reader))
                    more = reader.ReadNextAttribute()
                End If
            End While
            ' Read after the loop so the code page from the whole stream is known; zero or less
            ' keeps the default.
            If reader.MessageCodepage > 0 Then _codepage = reader.MessageCodepage
        End Using
    End Sub

    Private Sub WriteTnef(ByVal stream As Stream)
        ' Attachments added by rules may be another IAttachment type; they are converted in place,
        ' which the typed For Each below relies on.
        For i = 0 To _attachments.Count - 1
            If Not TypeOf _attachments(i) Is TnefAttachment Then _attachments(i) = TnefAttachment.Create(_attachments(i))
        Next
        ' Message attributes are written first, then the attachments, with the original key and
        ' code page.
        Dim writer As New TnefWriter(stream, _attachmentKey, _codepage)
        For Each attribute In _attributes
            attribute.WriteTo(writer)
        Next
        For Each attachment As TnefAttachment In _attachments
            attachment.WriteTo(writer)
        Next
        writer.Close()
    End Sub

#Region "TNEF properties"

    ''' <summary>
    ''' The MAPI properties attribute is searched first, then the older attributes in order.
    ''' </summary>
    Private Function FindProperty(ByVal id As TnefPropertyId) As TnefProperty
        ' OrderBy is stable, so MapiProperties attributes come first and the rest keep stream
        ' order; the first unnamed property with the id wins. If attSubject and the MAPI attribute
        ' both hold a subject, the MAPI value is returned.
        Return _attributes.OrderBy(Function(a) If(a.AttributeTag = TnefAttributeTag.MapiProperties, 0, 1)).
            SelectMany(Function(a) a.Properties).
            FirstOrDefault(Function(p) Not p.PropertyTag.IsNamed AndAlso p.PropertyTag.Id = id)
    End Function

    Private Function GetText(ByVal id As TnefPropertyId) As String
        Dim prop = FindProperty(id)
        ' A missing property or value yields an empty string, never Nothing.
        If prop Is Nothing OrElse prop.PropertyValue Is Nothing Then Return String.Empty
        ' Byte values such as PR_BODY_HTML are decoded with the code page HtmlEncoding picks.
        If TypeOf prop.PropertyValue Is Byte() Then Return HtmlEncoding.GetString(DirectCast(prop.PropertyValue, Byte()))
        ' String8 values can carry a terminating NUL: "Hello" followed by ChrW(0) gives "Hello".
        Return prop.PropertyValue.ToString().TrimEnd(ChrW(0))
    End Function

    Private Function GetFlag(ByVal id As TnefPropertyId) As Boolean
        Dim prop = FindProperty(id)
        ' Only a Boolean value counts; a missing property or a value of another type gives False.
        Return prop IsNot Nothing AndAlso TypeOf prop.PropertyValue Is Boolean AndAlso CBool(prop.PropertyValue)
    End Function

    Private Sub SetMessageProperty(ByVal tag As TnefPropertyTag, ByVal value As Object)
        ' Edits go into the first MAPI properties attribute, which FindProperty searches first, so
        ' later reads see the new value.
        Dim attribute = _attributes.FirstOrDefault(Function(a) a.AttributeTag = TnefAttributeTag.MapiProperties)
        If attribute Is Nothing Then
            ' With no such attribute, a message-level one is appended after all existing
            ' attributes.
            attribute = New TnefAttribute(TnefAttributeTag.MapiProperties, TnefAttributeLevel.Message)
            _attributes.Add(attribute)
        End If
        ' Matched on id alone, so a new tag replaces an old value of another type, e.g. BodyW
        ' replaces a String8 Body.
        Dim prop = attribute.Properties.FirstOrDefault(Function(p) Not p.PropertyTag.IsNamed AndAlso p.PropertyTag.Id = tag.Id)
        If prop Is Nothing Then
            attribute.Properties.Add(New TnefProperty(tag, value))
        Else
            prop.PropertyTag = tag
            prop.PropertyValue = value
        End If
        _isDirty = True
    End Sub

    ''' <summary>
    ''' PR_BODY_HTML is bytes in the code page PR_INTERNET_CPID names; UTF-8 without it.
    ''' </summary>
    Private ReadOnly Property HtmlEncoding As Encoding
        Get
            ' Looked up on each access, so a changed PR_INTERNET_CPID takes effect at once.
            Dim cpid = FindProperty(TnefPropertyId.InternetCPID)
            Try
                ' A non-integer value or an unknown code page throws and falls through to UTF-8.
                If cpid IsNot Nothing Then Return Encoding.GetEncoding(CInt(cpid.PropertyValue))
            Catch ex As Exception
            End Try
            Return Encoding.UTF8
        End Get
    End Property

#End Region

#Region "Bodies"

    Public ReadOnly Property ContainsTxtBody As Boolean Implements IMessage.ContainsTxtBody
        Get
            ' True whenever the property exists, even with an empty value; the same holds for the
            ' HTML and RTF checks below.
            Return FindProperty(TnefPropertyId.Body) IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ContainsHtmlBody As Boolean Implements IMessage.ContainsHtmlBody
        Get
            Return FindProperty(TnefPropertyId.BodyHtml) IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ContainsRtfBody As Boolean Implements IMessage.ContainsRtfBody
        Get
            Return FindProperty(TnefPropertyId.RtfCompressed) IsNot Nothing
        End Get
    End Property

    Public Property TxtBody As String Implements IMessage.TxtBody
        Get
            Return GetText(TnefPropertyId.Body)
        End Get
        Set(value As String)
            ' The Unicode tag replaces a Body property of either type.
            SetMessageProperty(TnefPropertyTag.BodyW, value)
        End Set
    End Property

    ''' <summary>
    ''' A new HTML body is stored as ASCII with character references for anything else, so it
    ''' reads the same whatever code page a reader takes: PR_INTERNET_CPID, the message code page
    ''' or the charset in the HTML.
    ''' </summary>
    Public Property HtmlBody As String Implements IMessage.HtmlBody
        Get
            Return GetText(TnefPropertyId.BodyHtml)
        End Get
        Set(value As String)
            Dim html As New StringBuilder
            ' Nothing is stored as an empty body.
            Dim text = If(value, "")
            Dim i = 0
            While i < text.Length
                If AscW(text(i)) < 128 Then
                    html.Append(text(i))
                Else
                    ' Non-ASCII becomes a decimal reference to the full code point: "é" gives
                    ' "&#233;" and the surrogate pair for U+1F600 gives "&#128512;".
                    html.AppendFormat("&#{0};", Char.ConvertToUtf32(text, i))
                    ' A surrogate pair is one code point, so its low half is skipped.
                    If Char.IsHighSurrogate(text(i)) Then i += 1
                End If
                i += 1
            End While
            ' Every character is ASCII by now, so ASCII encoding loses nothing.
            SetMessageProperty(TnefPropertyTag.BodyHtml, Encoding.ASCII.GetBytes(html.ToString()))
        End Set
    End Property

    ''' <summary>
    ''' PR_RTF_COMPRESSED is unpacked with MimeKit. A new value is stored in the uncompressed
    ''' ("MELA") form of compressed RTF, which every reader of the format accepts. The RTF text is
    ''' 8-bit, so Latin-1 maps its bytes to characters one to one.
    ''' </summary>
    Public Property RtfBody As String Implements IMessage.RtfBody
        Get
            Dim prop = FindProperty(TnefPropertyId.RtfCompressed)
            Dim data = If(prop Is Nothing, Nothing, TryCast(prop.PropertyValue, Byte()))
            ' Sixteen bytes is the compressed RTF header; anything shorter, or a non-byte value,
            ' gives an empty string.
            If data Is Nothing OrElse data.Length < 16 Then Return String.Empty
            Dim outputIndex, outputLength As Integer
            ' Flush returns a buffer plus the range that holds the RTF, so index and length are
            ' needed to read it.
            Dim output = New Global.MimeKit.Tnef.RtfCompressedToRtf().Flush(data, 0, data.Length, outputIndex, outputLength)
            Return Encoding.GetEncoding(28591).GetString(output, outputIndex, outputLength)
        End Get
        Set(value As String)
            Dim rtf = Encoding.GetEncoding(28591).GetBytes(If(value, ""))
            Using ms As New MemoryStream()
                Dim writer As New BinaryWriter(ms)
                ' BinaryWriter writes little-endian Int32s. The size field counts the remaining 12
                ' header bytes plus the data: 100 bytes of RTF give 112, 100, the MELA magic and a
                ' CRC of 0, 116 bytes in all.
                writer.Write(rtf.Length + 12)
                writer.Write(rtf.Length)
                writer.Write(&H414C454D)
                writer.Write(0)
                writer.Write(rtf)
                writer.Flush()
                SetMessageProperty(TnefPropertyTag.RtfCompressed, ms.ToArray())
            End Using
        End Set
    End Property

    Public ReadOnly Property HtmlBodyText As String Implements IMessage.HtmlBodyText
        Get
            ' Goes through the HtmlBody getter, so the stored code page is applied before
            ' conversion.
            Dim html = HtmlBody
            If String.IsNullOrEmpty(html) Then Return String.Empty
            Dim converter = New Microsoft.Exchange.Data.TextConverters.HtmlToText(Microsoft.Exchange.Data.TextConverters.TextExtractionMode.ExtractText)
            Using outStr As New StringWriter
                converter.Convert(New StringReader(html), outStr)
                Return outStr.ToString()
            End Using
        End Get
    End Property

    Public ReadOnly Property RtfBodyText As String Implements IMessage.RtfBodyText
        Get
            Dim rtf = RtfBody
            If String.IsNullOrEmpty(rtf) Then Return String.Empty
            Dim converter = New Microsoft.Exchange.Data.TextConverters.RtfToText(Microsoft.Exchange.Data.TextConverters.TextExtractionMode.ExtractText)
            ' Latin-1 again, the inverse of the RtfBody getter, so the converter receives the
            ' original bytes.
            Using inStream As New MemoryStream(Encoding.GetEncoding(28591).GetBytes(rtf)), outStr As New MemoryStream()
                converter.Convert(inStream, outStr)
                outStr.Position = 0
                ' Read with StreamReader's default UTF-8 decoding.
                Using outReader As New StreamReader(outStr)
                    Return outReader.ReadToEnd()
                End Using
            End Using
        End Get
    End Property

#End Region

#Region "Headers"

    ''' <summary>
    ''' Edited values come first, then the root headers. A bare TNEF stream without such a header
    ''' gives its MAPI subject or Internet message id.
    ''' </summary>
    Public Function GetHeaderValue(ByVal header As String) As String Implements IMessage.GetHeaderValue
        ' A pending edit, even an empty one that WriteTo will turn into a removal, wins over the
        ' loaded headers.
        If _headers IsNot Nothing AndAlso _headers.ContainsProperty(header) Then Return _headers.GetStringProperty(header)
        Dim found = _mimeDoc.RootPart.Headers.FindFirst(header)
        If found IsNot Nothing Then
            ' When Value is Nothing, an address header is turned into text by
            ' MimeMessage.ParseAddressHeader; any other kind gives an empty string.
            If found.Value IsNot Nothing Then Return found.Value
            If TypeOf found Is AddressHeader Then Return MimeMessage.ParseAddressHeader(DirectCast(found, AddressHeader))
            Return String.Empty
        End If
        ' Only when the root has no such header do Subject and Message-ID fall back to the TNEF
        ' properties, for MIME-wrapped and bare messages alike.
        If String.Compare(header, "Subject", True) = 0 Then Return GetText(TnefPropertyId.Subject)
        If String.Compare(header, "Message-ID", True) = 0 Then Return GetText(TnefPropertyId.InternetMessageId)
        Return String.Empty
    End Function

    ''' <summary>
    ''' An empty value removes the header on WriteTo. A new subject also goes into the TNEF
    ''' subject, which is what the mail client shows.
    ''' </summary>
    Public Sub SetHeaderValue(ByVal header As String, ByVal value As String) Implements IMessage.SetHeaderValue
        ' Edits wait here until WriteTo applies them, so repeated sets of one header keep only the
        ' last value.
        If _headers Is Nothing Then _headers = New PropertyContainer(False, True)
        _headers.UpdateStringProperty(header, value)
        ' The TNEF subject is only touched when attributes exist, which is not the case for MIME
        ' without a readable TNEF part.
        If String.Compare(header, "Subject", True) = 0 AndAlso _attributes.Count > 0 Then
            SetMessageProperty(TnefPropertyTag.SubjectW, If(value, ""))
            ' Older attSubject attributes get the same text as String8, so no copy keeps the old
            ' subject.
            For Each attribute In _attributes.Where(Function(a) a.AttributeTag = TnefAttributeTag.Subject)
                attribute.Properties.Clear()
                attribute.Properties.Add(New TnefProperty(New TnefPropertyTag(TnefPropertyId.Subject, TnefPropertyType.String8), If(value, "")))
            Next
        End If
    End Sub

    Public Function GetHeaders() As List(Of String) Implements IMessage.GetHeaders
        Dim names As New List(Of String)
        ' Edited names come first, then root names not yet listed; a header emptied by an edit is
        ' still listed.
        If _headers IsNot Nothing Then names.AddRange(_headers.PropertyNames)
        For Each header As Header In _mimeDoc.RootPart.Headers
            If Not names.Contains(header.Name) Then names.Add(header.Name)
        Next
        Return names
    End Function

    ''' <summary>
    ''' Each edited header replaces every root header of its name. For a bare TNEF stream the
    ''' headers then go back into the transport headers property.
    ''' </summary>
    Private Sub ApplyHeaders()
        ' Without changed pending edits there is nothing to apply.
        If _headers Is Nothing OrElse Not _headers.IsDirty Then Return
        Dim root = _mimeDoc.RootPart.Headers
        For Each name In _headers.PropertyNames
            Dim value = _headers.GetStringProperty(name)
            ' Collected before removal so the kind of the old header is still known below.
            Dim existing = root.FindAll(name)
            For Each header In existing
                root.RemoveChild(header)
            Next
            ' An empty value only removes.
            If String.IsNullOrEmpty(value) Then Continue For
            ' A header that was an address header stays one, parsed as mailboxes; otherwise a
            ' generic header is built from the text.
            If existing.Length > 0 AndAlso TypeOf existing(0) Is AddressHeader Then
                root.AppendChild(AddressHeader.Parse(name, value, AddressParserFlags.MailboxOnly))
            Else
                root.AppendChild(MimeMessage.CreateHeader(name, value))
            End If
        Next
        ' Dropped once applied, so reads go to the root headers and a later WriteTo does not apply
        ' the edits twice.
        _headers = Nothing
        ' A bare stream keeps its headers only inside the TNEF, so the whole root block is
        ' serialized into the transport headers property, which also marks the TNEF dirty.
        If _bare Then
            Using ms As New MemoryStream()
                For Each header As Header In root
                    header.WriteTo(ms)
                Next
                ' The final CRLF ends the header block, as the constructor expects when it reloads
                ' it.
                SetMessageProperty(New TnefPropertyTag(TransportMessageHeaders, TnefPropertyType.Unicode), Encoding.UTF8.GetString(ms.ToArray()) & vbCrLf)
            End Using
        End If
    End Sub

    Public Property MessageId As String Implements IMessage.MessageId
        Get
            Return GetHeaderValue("Message-ID")
        End Get
        Set(value As String)
            SetHeaderValue("Message-ID", value)
        End Set
    End Property

    Public Property ReadReceiptRequested As Boolean Implements IMessage.ReadReceiptRequested
        Get
            ' True if the TNEF flag is set or either receipt header has a value.
            Return GetFlag(ReadReceiptProperty) OrElse Not String.IsNullOrEmpty(GetHeaderValue("Read-Receipt-To")) OrElse Not String.IsNullOrEmpty(GetHeaderValue("Disposition-Notification-To"))
        End Get
        Set(value As Boolean)
            ' As for MIME, only False does something: it removes the request.
            If value Then Return
            ' Empty values make ApplyHeaders remove these headers.
            SetHeaderValue("Read-Receipt-To", String.Empty)
            SetHeaderValue("Disposition-Notification-To", String.Empty)
            ' The flag is only cleared when present, so no property is added to a message that
            ' never had one.
            If FindProperty(ReadReceiptProperty) IsNot Nothing Then SetMessageProperty(New TnefPropertyTag(ReadReceiptProperty, TnefPropertyType.Boolean), False)
        End Set
    End Property

    Public Property DeliveryReportRequested As Boolean Implements IMessage.DeliveryReportRequested
        Get
            Return GetFlag(DeliveryReportProperty) OrElse Not String.IsNullOrEmpty(GetHeaderValue("Return-Receipt-To"))
        End Get
        Set(value As Boolean)
            If value Then Return
            SetHeaderValue("Return-Receipt-To", String.Empty)
            If FindProperty(DeliveryReportProperty) IsNot Nothing Then SetMessageProperty(New TnefPropertyTag(DeliveryReportProperty, TnefPropertyType.Boolean), False)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' PR_MESSAGE_CLASS, else the attMessageClass attribute under its MAPI name, else IPM.Note.
    ''' </summary>
    Public ReadOnly Property MessageClass As String Implements IMessage.MessageClass
        Get
            Dim result = GetText(TnefPropertyId.MessageClass)
            ' GetText looks in the MAPI attribute first, then the older attributes; old names are
            ' mapped, e.g. "IPM.Microsoft Mail.Note" becomes "IPM.Note".
            If LegacyClasses.ContainsKey(result) Then result = LegacyClasses(result)
            ' A message with no class at all reports IPM.Note.
            Return If(String.IsNullOrEmpty(result), "IPM.Note", result)
        End Get
    End Property

    Public ReadOnly Property DigitalSignature As Boolean Implements IMessage.DigitalSignature
        Get
            ' Signed either by class, such as "IPM.Note.SMIME.MultipartSigned", or by a
            ' multipart/signed MIME root.
            Return MessageClass.IndexOf("SMIME", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                String.Compare(_mimeDoc.RootPart.ContentType, "multipart/signed", True) = 0
        End Get
    End Property

    Public ReadOnly Property Attachments As ICollection(Of IAttachment) Implements IMessage.Attachments
        Get
            ' The live collection: rules add, remove or replace attachments here, and WriteTnef
            ' writes them back.
            Return _attachments
        End Get
    End Property

    Public ReadOnly Property Properties As PropertyContainer Implements IMessage.Properties
        Get
            Return _propContainer
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean Implements IMessage.IsDirty
        Get
            ' Pending header edits count as changes although they live outside the TNEF.
            Return IsTnefDirty OrElse (_headers IsNot Nothing AndAlso _headers.IsDirty)
        End Get
    End Property

    Private ReadOnly Property IsTnefDirty As Boolean
        Get
            ' Counts attribute edits, additions or removals in the collection, and changes inside
            ' any attachment.
            Return _isDirty OrElse _attachments.IsDirty OrElse _attachments.Any(Function(a) a.IsDirty)
        End Get
    End Property

    ''' <summary>
    ''' A changed TNEF content is written again, in base64, into the MIME part it came from.
    ''' </summary>
    Public Sub WriteTo(ByVal stream As Stream) Implements IMessage.WriteTo
        ' Headers first, because for a bare stream they are written into the TNEF before it is
        ' serialized.
        ApplyHeaders()
        If _bare Then
            ' A bare stream is always rewritten in full.
            WriteTnef(stream)
        Else
            ' Unchanged TNEF keeps its original bytes and encoding; changed TNEF replaces the part
            ' content as base64.
            If _tnefPart IsNot Nothing AndAlso IsTnefDirty Then
                Using tnef As New MemoryStream()
                    WriteTnef(tnef)
                    tnef.Position = 0
                    _tnefPart.SetContentStream(ContentTransferEncoding.Base64, tnef, CachingMode.Copy)
                End Using
            End If
            _mimeDoc.WriteTo(stream)
        End If
        ' Everything written counts as clean, so IsDirty stays False until the next edit.
        _isDirty = False
        For Each attachment In _attachments.OfType(Of IMutableDirty)()
            attachment.MakeClean()
        Next
        _attachments.MakeClean()
    End Sub

    Public Function Clone() As IMessage Implements IMessage.Clone
        Using outStream As New MemoryStream
            ' The round trip through WriteTo applies pending edits to this instance as well and
            ' clears its dirty state.
            WriteTo(outStream)
            outStream.Position = 0
            Return New TnefMessage(outStream)
        End Using
    End Function

End Class
