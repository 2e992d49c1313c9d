' Stand-in for Microsoft.Exchange.Data.Mime and .Globalization: the sequential reader and header writer, their option values and Charset.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace Microsoft.Exchange.Data.Mime

    Public Enum HeaderId
        Unknown
        MessageId
        ContentType
        ContentDisposition
        ContentTransferEncoding
        ContentId
        ContentDescription
        MimeVersion
    End Enum

    Public Enum ContentTransferEncoding
        Unknown
        SevenBit
        EightBit
        Binary
        QuotedPrintable
        Base64
        UUEncode
    End Enum

    Public Enum CachingMode
        Source
        Copy
        SourceTakeOwnership
    End Enum

    <Flags>
    Public Enum AddressParserFlags
        None = 0
        IgnoreComments = 1
        AllowSquareBrackets = 2
        MailboxOnly = 4
    End Enum

    <Flags>
    Public Enum DecodingFlags
        None = 0
        All = &H1FFFF
    End Enum

    <Flags>
    Public Enum EncodingFlags
        None = 0
    End Enum

    Public Class DecodingOptions
        Public Shared ReadOnly [Default] As New DecodingOptions(DecodingFlags.All)

        Public Sub New(decodingFlags As DecodingFlags)
            Me.DecodingFlags = decodingFlags
        End Sub

        Public ReadOnly Property DecodingFlags As DecodingFlags
    End Class

    Public Class EncodingOptions
        ''' <summary>
        ''' Only the charset name is kept in this stub, and the culture name and encoding flags are
        ''' dropped; the real EncodingOptions exposes both as properties.
        ''' </summary>
        Public Sub New(charsetName As String, cultureName As String, encodingFlags As EncodingFlags)
            Me.CharsetName = charsetName
        End Sub

        Public ReadOnly Property CharsetName As String
    End Class

    ' MimeKit reads whole messages into memory, so there are no limits to set.
    Public Class MimeLimits
        Public Shared ReadOnly Property Unlimited As New MimeLimits()
    End Class

    ' Reads the parts of a message in document order (embedded messages included) and the headers of each.
    Public Class MimeReader
        Implements IDisposable

        Private ReadOnly _stream As Stream
        Private _parts As List(Of MimeKit.MimeEntity)
        Private _index As Integer = -1

        Public Sub New(mime As Stream)
            _stream = mime
        End Sub

        Public Function ReadNextPart() As Boolean
            If _parts Is Nothing Then
                _parts = New List(Of MimeKit.MimeEntity)
                Try
                    Collect(New MimeKit.MimeParser(_stream).ParseEntity())
                Catch ex As FormatException
                End Try
            End If
            If _index < _parts.Count Then _index += 1
            _headerReader = New MimeHeaderReader(If(_index < _parts.Count, _parts(_index).Headers, Nothing))
            Return _index < _parts.Count
        End Function

        Private _headerReader As New MimeHeaderReader(Nothing)

        Public ReadOnly Property HeaderReader As MimeHeaderReader
            Get
                Return _headerReader
            End Get
        End Property

        Private Sub Collect(entity As MimeKit.MimeEntity)
            _parts.Add(entity)
            If TypeOf entity Is MimeKit.Multipart Then
                For Each child In DirectCast(entity, MimeKit.Multipart)
                    Collect(child)
                Next
            ElseIf TypeOf entity Is MimeKit.MessagePart AndAlso DirectCast(entity, MimeKit.MessagePart).Message?.Body IsNot Nothing Then
                Collect(DirectCast(entity, MimeKit.MessagePart).Message.Body)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MimeHeaderReader
        Private ReadOnly _headers As MimeKit.HeaderList
        Private _index As Integer = -1

        Friend Sub New(headers As MimeKit.HeaderList)
            _headers = headers
        End Sub

        Public Function ReadNextHeader() As Boolean
            If _headers Is Nothing OrElse _index >= _headers.Count Then Return False
            _index += 1
            Return _index < _headers.Count
        End Function

        Public ReadOnly Property Name As String
            Get
                Return _headers(_index).Field
            End Get
        End Property

        Public ReadOnly Property HeaderId As HeaderId
            Get
                Return Header.IdOf(Name)
            End Get
        End Property

        ' Unfolded, with RFC 2047 words decoded.
        Public ReadOnly Property Value As String
            Get
                Return _headers(_index).Value.Trim()
            End Get
        End Property
    End Class

    ' Writes headers to a stream, encoding their values with the charset of the options.
    Public Class MimeWriter
        Implements IDisposable

        Private ReadOnly _stream As Stream
        Private ReadOnly _charset As Encoding = Encoding.UTF8
        Private _inPart As Boolean

        Public Sub New(data As Stream, forceMime As Boolean, encodingOptions As EncodingOptions)
            _stream = data
            If Not String.IsNullOrEmpty(encodingOptions?.CharsetName) Then _charset = Encoding.GetEncoding(encodingOptions.CharsetName)
        End Sub

        Public Sub StartPart()
            _inPart = True
        End Sub

        Public Sub WriteHeader(header As Header)
            If Not _inPart Then Throw New InvalidOperationException("StartPart must be called before a header is written.")
            Dim bytes = header.GetBytes(_charset)
            _stream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Flush()
            _stream.Flush()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Flush()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Exchange.Data.Globalization

    Public Class Charset
        Public Shared ReadOnly Property UTF8 As New Charset("utf-8")

        Private Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class
End Namespace
