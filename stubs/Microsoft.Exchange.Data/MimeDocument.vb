' Stand-in for Microsoft.Exchange.Data.Mime: the MIME document as a tree of nodes, parsed by MimeKit and written back from the tree.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text

Namespace Microsoft.Exchange.Data.Mime

    Public MustInherit Class MimeNode
        Implements IEnumerable(Of MimeNode)

        Friend ReadOnly Children As New List(Of MimeNode)
        Private _parent As MimeNode

        Public ReadOnly Property Parent As MimeNode
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Children.Count > 0
            End Get
        End Property

        Public ReadOnly Property FirstChild As MimeNode
            Get
                Return Children.FirstOrDefault()
            End Get
        End Property

        Public Function AppendChild(newChild As MimeNode) As MimeNode
            Adopt(newChild)
            Return InsertAt(Children.Count, newChild)
        End Function

        Public Function PrependChild(newChild As MimeNode) As MimeNode
            Adopt(newChild)
            Return InsertAt(0, newChild)
        End Function

        Public Function InsertBefore(newChild As MimeNode, refChild As MimeNode) As MimeNode
            If refChild Is Nothing Then Return AppendChild(newChild)
            If Not Children.Contains(refChild) Then Throw New ArgumentException("The reference node is not a child of this node.", NameOf(refChild))
            Adopt(newChild)
            Return InsertAt(Children.IndexOf(refChild), newChild)
        End Function

        Public Function RemoveChild(oldChild As MimeNode) As MimeNode
            If oldChild Is Nothing OrElse oldChild._parent IsNot Me Then Throw New ArgumentException("The node is not a child of this node.", NameOf(oldChild))
            Children.Remove(oldChild)
            oldChild._parent = Nothing
            Invalidate()
            Return oldChild
        End Function

        Friend Sub RemoveAll()
            For Each child In Children.ToList()
                RemoveChild(child)
            Next
        End Sub

        Public MustOverride Function Clone() As MimeNode

        Protected Overridable Function CanHold(node As MimeNode) As Boolean
            Return False
        End Function

        ' Called when this node or one below it changes; a header drops its source text here.
        Friend Overridable Sub Invalidate()
            If _parent IsNot Nothing Then _parent.Invalidate()
        End Sub

        Protected Function CloneChildren(Of T As MimeNode)(target As T) As T
            For Each child In Children
                target.AppendChild(child.Clone())
            Next
            Return target
        End Function

        Protected Function Snapshot(Of T As MimeNode)() As IEnumerator(Of T)
            Return Children.Cast(Of T)().ToList().GetEnumerator()
        End Function

        ' A node that already has a parent is moved: it leaves its old place first.
        Private Sub Adopt(node As MimeNode)
            If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))
            If Not CanHold(node) Then Throw New ArgumentException(String.Format("A {0} cannot hold a {1}.", [GetType]().Name, node.GetType().Name))
            Dim ancestor = Me
            While ancestor IsNot Nothing
                If ancestor Is node Then Throw New ArgumentException("A node cannot hold itself or an ancestor.")
                ancestor = ancestor._parent
            End While
            If node._parent IsNot Nothing Then node._parent.RemoveChild(node)
        End Sub

        Private Function InsertAt(index As Integer, newChild As MimeNode) As MimeNode
            Children.Insert(index, newChild)
            newChild._parent = Me
            Invalidate()
            Return newChild
        End Function

        Public Function GetEnumerator() As IEnumerator(Of MimeNode) Implements IEnumerable(Of MimeNode).GetEnumerator
            Return Snapshot(Of MimeNode)()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class HeaderList
        Inherits MimeNode

        Public Shadows Function GetEnumerator() As IEnumerator(Of Header)
            Return Snapshot(Of Header)()
        End Function

        Public Function FindFirst(name As String) As Header
            Return FindAll(name).FirstOrDefault()
        End Function

        Public Function FindFirst(headerId As HeaderId) As Header
            Return FindAll(headerId).FirstOrDefault()
        End Function

        Public Function FindAll(name As String) As Header()
            Return Children.Cast(Of Header)().Where(Function(h) String.Equals(h.Name, name, StringComparison.OrdinalIgnoreCase)).ToArray()
        End Function

        Public Function FindAll(headerId As HeaderId) As Header()
            Return Children.Cast(Of Header)().Where(Function(h) headerId <> HeaderId.Unknown AndAlso h.HeaderId = headerId).ToArray()
        End Function

        Protected Overrides Function CanHold(node As MimeNode) As Boolean
            Return TypeOf node Is Header
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CloneChildren(New HeaderList())
        End Function
    End Class

    Public Class MimePart
        Inherits MimeNode

        Private _headers As New HeaderList()
        ' The content bytes and the transfer encoding they are in; Binary means decoded.
        Private _content As Byte() = {}
        Private _contentEncoding As ContentTransferEncoding = ContentTransferEncoding.Binary
        Friend Preamble As String
        Friend Epilogue As String

        Public Sub New()
        End Sub

        Public Sub New(contentType As String)
            _headers.AppendChild(New ContentTypeHeader(contentType))
        End Sub

        Public Sub New(contentType As String, contentTransferEncoding As ContentTransferEncoding, contentStream As Stream, cachingMode As CachingMode)
            Me.New(contentType)
            SetContentStream(contentTransferEncoding, contentStream, cachingMode)
        End Sub

        Public ReadOnly Property Headers As HeaderList
            Get
                Return _headers
            End Get
        End Property

        Public ReadOnly Property ContentType As String
            Get
                Dim h = _headers.FindFirst(HeaderId.ContentType)
                Return If(h Is Nothing OrElse String.IsNullOrEmpty(h.Value), "text/plain", h.Value)
            End Get
        End Property

        Public ReadOnly Property IsMultipart As Boolean
            Get
                Return ContentType.StartsWith("multipart/", StringComparison.Ordinal)
            End Get
        End Property

        Public ReadOnly Property IsEmbeddedMessage As Boolean
            Get
                Return ContentType = "message/rfc822"
            End Get
        End Property

        Public ReadOnly Property ContentTransferEncoding As ContentTransferEncoding
            Get
                Dim h = _headers.FindFirst(HeaderId.ContentTransferEncoding)
                Return If(h Is Nothing, Mime.ContentTransferEncoding.SevenBit, Transfer.FromName(h.Value))
            End Get
        End Property

        Public Function GetRawContentReadStream() As Stream
            Return New MemoryStream(EncodedContent(), False)
        End Function

        Public Function GetContentReadStream() As Stream
            Return New MemoryStream(Transfer.Decode(_content, _contentEncoding), False)
        End Function

        ' The stream holds decoded content; it is stored encoded with the given transfer encoding.
        Public Sub SetContentStream(contentTransferEncoding As ContentTransferEncoding, stream As Stream, cachingMode As CachingMode)
            ' The cachingMode argument is ignored here and the stream is always copied into
            ' memory, whereas in Exchange the caching mode decides whether the part copies the
            ' stream or keeps reading from it.
            Using copy As New MemoryStream()
                stream.CopyTo(copy)
                _content = copy.ToArray()
            End Using
            _contentEncoding = Mime.ContentTransferEncoding.Binary
            Dim h = _headers.FindFirst(HeaderId.ContentTransferEncoding)
            If h Is Nothing Then
                _headers.AppendChild(New TextHeader("Content-Transfer-Encoding", Transfer.ToName(contentTransferEncoding)))
            Else
                h.Value = Transfer.ToName(contentTransferEncoding)
            End If
        End Sub

        Public Function GetContentWriteStream(contentTransferEncoding As ContentTransferEncoding) As Stream
            Return New ContentWriteStream(Me, contentTransferEncoding)
        End Function

        Friend Sub SetRawContent(content As Byte())
            _content = content
            _contentEncoding = ContentTransferEncoding
        End Sub

        ' The content in the encoding the Content-Transfer-Encoding header now names.
        Friend Function EncodedContent() As Byte()
            Dim target = ContentTransferEncoding
            If Transfer.IsIdentity(target) = Transfer.IsIdentity(_contentEncoding) AndAlso (Transfer.IsIdentity(target) OrElse target = _contentEncoding) Then Return _content
            Return Transfer.Encode(Transfer.Decode(_content, _contentEncoding), target)
        End Function

        Public Shadows Function GetEnumerator() As IEnumerator(Of MimePart)
            Return Snapshot(Of MimePart)()
        End Function

        Protected Overrides Function CanHold(node As MimeNode) As Boolean
            Return TypeOf node Is MimePart
        End Function

        Public Overrides Function Clone() As MimeNode
            Dim copy = CloneChildren(New MimePart())
            copy._headers = DirectCast(_headers.Clone(), HeaderList)
            copy._content = _content
            copy._contentEncoding = _contentEncoding
            copy.Preamble = Preamble
            copy.Epilogue = Epilogue
            Return copy
        End Function

        Friend Sub WriteTo(stream As Stream)
            Dim boundary As String = Nothing
            If IsMultipart Then
                Dim ct = DirectCast(_headers.FindFirst(HeaderId.ContentType), ContentTypeHeader)
                Dim p = ct.FindParameter("boundary")
                If p Is Nothing OrElse String.IsNullOrEmpty(p.Value) Then
                    p = New MimeParameter("boundary", "=_" & Guid.NewGuid().ToString("N"))
                    ct.AppendChild(p)
                End If
                boundary = p.Value
            End If
            For Each h In _headers
                ' Base64 or quoted-printable is not allowed on a multipart (RFC 2045), as when a single part became multipart/mixed.
                If boundary IsNot Nothing AndAlso h.HeaderId = HeaderId.ContentTransferEncoding AndAlso Not Transfer.IsIdentity(Transfer.FromName(h.Value)) Then Continue For
                h.WriteTo(stream)
            Next
            Transfer.WriteText(stream, vbCrLf)
            If boundary Is Nothing Then
                Dim data = EncodedContent()
                stream.Write(data, 0, data.Length)
                Return
            End If
            ' As MimeKit parses them, the preamble ends with the line end before the first boundary and the epilogue
            ' may start with the line end of the closing boundary.
            If Not String.IsNullOrEmpty(Preamble) Then Transfer.WriteText(stream, If(Preamble.EndsWith(vbLf), Preamble, Preamble & vbCrLf))
            For Each child In Me
                Transfer.WriteText(stream, "--" & boundary & vbCrLf)
                child.WriteTo(stream)
                Transfer.WriteText(stream, vbCrLf)
            Next
            Dim rest = If(Epilogue, "")
            Transfer.WriteText(stream, "--" & boundary & "--" & If(rest.StartsWith(vbCr) OrElse rest.StartsWith(vbLf), rest, vbCrLf & rest))
        End Sub

        Private Class ContentWriteStream
            Inherits MemoryStream

            Private ReadOnly _part As MimePart
            Private ReadOnly _encoding As ContentTransferEncoding

            Public Sub New(part As MimePart, encoding As ContentTransferEncoding)
                _part = part
                _encoding = encoding
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                If disposing AndAlso CanRead Then
                    Position = 0
                    _part.SetContentStream(_encoding, Me, CachingMode.Copy)
                End If
                MyBase.Dispose(disposing)
            End Sub
        End Class
    End Class

    Public Class MimeDocument
        Implements IDisposable

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The decoding options and limits are ignored in this stub, unlike the Exchange
        ''' MimeDocument, which applies them when it parses.
        ''' </summary>
        Public Sub New(decodingOptions As DecodingOptions, mimeLimits As MimeLimits)
        End Sub

        Public Property RootPart As MimePart

        ' The whole input is read here, so the stream may be closed once Load returns.
        Public Sub Load(stream As Stream, cachingMode As CachingMode)
            ' The cachingMode argument is ignored: the input is always copied and the stream is
            ' never disposed, whereas in Exchange the document can keep reading from the source
            ' stream or take ownership of it and dispose it.
            Dim data As Byte()
            Using copy As New MemoryStream()
                stream.CopyTo(copy)
                data = copy.ToArray()
            End Using
            Try
                RootPart = FromEntity(New MimeKit.MimeParser(New MemoryStream(data)).ParseEntity())
            Catch ex As FormatException
                RootPart = New MimePart()
                RootPart.SetRawContent(data)
            End Try
        End Sub

        Private Shared Function FromEntity(entity As MimeKit.MimeEntity) As MimePart
            Dim part As New MimePart()
            For Each h In entity.Headers
                part.Headers.AppendChild(Header.FromSource(h))
            Next
            If TypeOf entity Is MimeKit.Multipart Then
                Dim multipart = DirectCast(entity, MimeKit.Multipart)
                part.Preamble = multipart.Preamble
                part.Epilogue = multipart.Epilogue
                For Each child In multipart
                    part.AppendChild(FromEntity(child))
                Next
            ElseIf TypeOf entity Is MimeKit.MessagePart Then
                Using ms As New MemoryStream()
                    Dim message = DirectCast(entity, MimeKit.MessagePart).Message
                    If message IsNot Nothing Then message.WriteTo(Transfer.DosFormat, ms)
                    part.SetRawContent(ms.ToArray())
                End Using
            ElseIf TypeOf entity Is MimeKit.MimePart Then
                Dim content = DirectCast(entity, MimeKit.MimePart).Content
                Using ms As New MemoryStream()
                    If content IsNot Nothing Then
                        content.Stream.Position = 0
                        content.Stream.CopyTo(ms)
                    End If
                    part.SetRawContent(ms.ToArray())
                End Using
            End If
            Return part
        End Function

        Public Sub WriteTo(stream As Stream)
            If RootPart Is Nothing Then Return
            If RootPart.Headers.FindFirst(HeaderId.MimeVersion) Is Nothing Then Transfer.WriteText(stream, "MIME-Version: 1.0" & vbCrLf)
            RootPart.WriteTo(stream)
        End Sub

        ''' <summary>
        ''' Dispose has an empty body in this stub, unlike the Exchange MimeDocument, which releases
        ''' the resources it holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' Transfer encodings, handed on to MimeKit's encoders and decoders.
    Friend Module Transfer
        Friend ReadOnly DosFormat As MimeKit.FormatOptions = NewDosFormat()

        Private Function NewDosFormat() As MimeKit.FormatOptions
            Dim options = MimeKit.FormatOptions.Default.Clone()
            options.NewLineFormat = MimeKit.NewLineFormat.Dos
            Return options
        End Function

        Private ReadOnly Names As New Dictionary(Of String, ContentTransferEncoding)(StringComparer.OrdinalIgnoreCase) From {
            {"7bit", ContentTransferEncoding.SevenBit}, {"8bit", ContentTransferEncoding.EightBit}, {"binary", ContentTransferEncoding.Binary},
            {"quoted-printable", ContentTransferEncoding.QuotedPrintable}, {"base64", ContentTransferEncoding.Base64},
            {"x-uuencode", ContentTransferEncoding.UUEncode}, {"uuencode", ContentTransferEncoding.UUEncode}, {"x-uue", ContentTransferEncoding.UUEncode}}

        Friend Function FromName(name As String) As ContentTransferEncoding
            Dim result As ContentTransferEncoding
            Return If(Names.TryGetValue(If(name, "").Trim(), result), result, ContentTransferEncoding.Unknown)
        End Function

        Friend Function ToName(encoding As ContentTransferEncoding) As String
            Return Names.First(Function(p) p.Value = If(encoding = ContentTransferEncoding.Unknown, ContentTransferEncoding.Binary, encoding)).Key
        End Function

        Friend Function IsIdentity(encoding As ContentTransferEncoding) As Boolean
            Return encoding <> ContentTransferEncoding.Base64 AndAlso encoding <> ContentTransferEncoding.QuotedPrintable AndAlso encoding <> ContentTransferEncoding.UUEncode
        End Function

        Friend Function Decode(data As Byte(), encoding As ContentTransferEncoding) As Byte()
            Dim decoder As MimeKit.Encodings.IMimeDecoder
            Select Case encoding
                Case ContentTransferEncoding.Base64 : decoder = New MimeKit.Encodings.Base64Decoder()
                Case ContentTransferEncoding.QuotedPrintable : decoder = New MimeKit.Encodings.QuotedPrintableDecoder()
                Case ContentTransferEncoding.UUEncode : decoder = New MimeKit.Encodings.UUDecoder()
                Case Else : Return data
            End Select
            Dim output(decoder.EstimateOutputLength(data.Length) - 1) As Byte
            Dim n = decoder.Decode(data, 0, data.Length, output)
            Array.Resize(output, n)
            Return output
        End Function

        ' MimeKit's encoders end lines with LF; MIME on the wire wants CRLF.
        Friend Function Encode(data As Byte(), encoding As ContentTransferEncoding) As Byte()
            Dim encoder As MimeKit.Encodings.IMimeEncoder
            Select Case encoding
                Case ContentTransferEncoding.Base64 : encoder = New MimeKit.Encodings.Base64Encoder()
                Case ContentTransferEncoding.QuotedPrintable : encoder = New MimeKit.Encodings.QuotedPrintableEncoder()
                Case ContentTransferEncoding.UUEncode : encoder = New MimeKit.Encodings.UUEncoder()
                Case Else : Return data
            End Select
            Dim output(encoder.EstimateOutputLength(data.Length) - 1) As Byte
            Return Crlf(output, encoder.Flush(data, 0, data.Length, output))
        End Function

        Friend Function Crlf(data As Byte(), count As Integer) As Byte()
            Using ms As New MemoryStream(count + count \ 38)
                For i = 0 To count - 1
                    If data(i) = 10 AndAlso (i = 0 OrElse data(i - 1) <> 13) Then ms.WriteByte(13)
                    ms.WriteByte(data(i))
                Next
                Return ms.ToArray()
            End Using
        End Function

        Friend Sub WriteText(stream As Stream, text As String)
            Dim bytes = Encoding.UTF8.GetBytes(text)
            bytes = Crlf(bytes, bytes.Length)
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Module
End Namespace
