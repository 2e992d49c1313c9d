' A write-only stream that keeps only the most recent bytes written, up to a fixed capacity. When
' a write would overflow, it drops the oldest bytes from the front in whole multiples of the chunk
' size and shifts the rest down. ToArray returns the retained bytes in write order, and Position
' reports how many are held.
Imports System.IO

''' <summary>
''' Create fixed memory stream. Old data removed when add new.
''' </summary>
Friend Class FixedMemoryStream
    Inherits Stream

    Public Sub New(ByVal length As Integer, ByVal chunkSize As Integer)
        MyBase.New()
        _buffer = New Byte(length - 1) {}
        _position = 0
        _chunkSize = chunkSize
        _length = length
    End Sub

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Sub Flush()
    End Sub
    Public Overrides ReadOnly Property Length() As Long
        Get
            Throw New NotSupportedException("Length")
        End Get
    End Property
    Public Overrides Property Position() As Long
        Get
            Return _position
        End Get
        Set(ByVal value As Long)
            Throw New NotSupportedException("Position")
        End Set
    End Property
    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Throw New NotSupportedException("Read")
    End Function
    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New NotSupportedException("Seek")
    End Function
    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException("SetLength")
    End Sub

    Public Function ToArray() As Byte()
        ' Nothing written yet yields an empty array rather than failing on a negative bound.
        If _position <= 0 Then Return New Byte(-1) {}
        Dim b(_position - 1) As Byte
        Array.Copy(_buffer, b, b.Length)
        Return b
    End Function

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        ' A single write longer than the capacity keeps only its last _length bytes.
        If count > _length Then
            offset = offset + count - _length
            count = _length
        End If
        Dim nextPosition As Integer = _position + count
        If nextPosition > _length Then
            ' Removes the overflow rounded up to the next whole chunk, so at least one full chunk
            ' is freed. Example: length 10, chunk 4, position 8, count 5 gives overflow 3, so 4
            ' bytes are removed, leaving position 4; after the write, position is 9.
            Dim remove As Integer = ((nextPosition - _length) \ _chunkSize + 1) * _chunkSize
            ' Never shifts more than is held; the buffer is then emptied.
            If remove > _position Then remove = _position
            Array.Copy(_buffer, remove, _buffer, 0, _position - remove)
            _position -= remove
        End If
        Array.Copy(buffer, offset, _buffer, _position, count)
        _position += count
    End Sub

    Private _position As Integer
    Private _chunkSize As Integer
    Private _length As Integer
    Private _buffer() As Byte
End Class
