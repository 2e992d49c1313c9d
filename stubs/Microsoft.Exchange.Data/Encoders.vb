' Stand-in for Microsoft.Exchange.Data.Mime.Encoders: transfer decoders and a stream that applies one, handed on to MimeKit's decoders.
Imports System.IO
Imports Microsoft.Exchange.Data.Mime

Namespace Microsoft.Exchange.Data.Mime.Encoders

    Public MustInherit Class ByteEncoder

        Friend MustOverride Function Transform(data As Byte()) As Byte()

        ' Takes a Content-Transfer-Encoding name such as "base64" or "quoted-printable".
        Public Shared Function GetDecoder(transferEncoding As String) As ByteEncoder
            Select Case Transfer.FromName(transferEncoding)
                Case ContentTransferEncoding.QuotedPrintable : Return New QPDecoder()
                Case ContentTransferEncoding.Base64 : Return New Base64Decoder()
            End Select
            Throw New NotSupportedException("No decoder for " & transferEncoding)
        End Function

        Public Sub Convert(sourceStream As Stream, destinationStream As Stream)
            Using data As New MemoryStream()
                sourceStream.CopyTo(data)
                Dim result = Transform(data.ToArray())
                destinationStream.Write(result, 0, result.Length)
            End Using
        End Sub
    End Class

    Public Class QPDecoder
        Inherits ByteEncoder

        Friend Overrides Function Transform(data As Byte()) As Byte()
            Return Transfer.Decode(data, ContentTransferEncoding.QuotedPrintable)
        End Function
    End Class

    Public Class Base64Decoder
        Inherits ByteEncoder

        Friend Overrides Function Transform(data As Byte()) As Byte()
            Return Transfer.Decode(data, ContentTransferEncoding.Base64)
        End Function
    End Class

    Public Enum EncoderStreamAccess
        Read
        Write
    End Enum

    ' Read access only: the whole inner stream is transformed on the first read.
    Public Class EncoderStream
        Inherits Stream

        Private ReadOnly _stream As Stream
        Private ReadOnly _encoder As ByteEncoder
        Private ReadOnly _access As EncoderStreamAccess
        Private _buffer As MemoryStream

        Public Sub New(stream As Stream, encoder As ByteEncoder, access As EncoderStreamAccess)
            _stream = stream
            _encoder = encoder
            _access = access
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If _access <> EncoderStreamAccess.Read Then Throw New NotSupportedException()
            If _buffer Is Nothing Then
                _buffer = New MemoryStream()
                _encoder.Convert(_stream, _buffer)
                _buffer.Position = 0
            End If
            Return _buffer.Read(buffer, offset, count)
        End Function

        ''' <summary>
        ''' Writing is refused even when the stream was made with Write access, and CanWrite is
        ''' always False, unlike the Exchange EncoderStream, which encodes what is written to it and
        ''' passes it to the inner stream.
        ''' </summary>
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _stream.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return _access = EncoderStreamAccess.Read
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
