' Computes the standard reflected CRC-32 (polynomial EDB88320) of a stream or byte array, using a
' 256-entry table that the shared constructor builds once; both overloads use the same per-byte
' step and the same final inversion.
Imports System.IO
Imports System.Security.Cryptography

Public Class CRC32

    Private Shared ReadOnly _crc32Table() As Integer
    Private Const BUFFER_SIZE As Integer = 1024I

    Public Shared Function GetCrc32(ByRef stream As Stream) As Integer
        Dim crc32Result As Integer = &HFFFFFFFF

        ' This declares 1025 bytes, but each read fills at most 1024. Reading starts at the
        ' stream's current position and stops when Read returns 0.
        Dim buffer(BUFFER_SIZE) As Byte
        Dim readSize As Integer = BUFFER_SIZE

        Dim count As Integer = stream.Read(buffer, 0I, readSize)
        Dim i As Integer
        Dim iLookup As Integer
        Do While (count > 0I)
            i = 0I
            Do While (i < count)
                iLookup = (crc32Result And &HFF) Xor buffer(i)
                ' Clearing the low byte makes the signed division exact, and the mask clears the
                ' sign-extended top byte, giving a logical shift right by 8: -1 becomes -256, then
                ' -1, then &HFFFFFF.
                crc32Result = ((crc32Result And &HFFFFFF00) \ &H100) And &HFFFFFF   ' nasty shr 8 with vb :/
                crc32Result = crc32Result Xor _crc32Table(iLookup)
                i += 1I
            Loop
            count = stream.Read(buffer, 0I, readSize)
        Loop
        Return Not (crc32Result)
    End Function

    Public Shared Function GetCrc32(ByRef buffer() As Byte) As Integer
        Dim crc32Result As Integer = &HFFFFFFFF
        Dim count As Integer = buffer.Length
        Dim iLookup As Integer
        For x As Integer = 0 To count - 1I
            iLookup = (crc32Result And &HFF) Xor buffer(x)
            crc32Result = ((crc32Result And &HFFFFFF00) \ &H100) And &HFFFFFF   ' nasty shr 8 with vb :/
            crc32Result = crc32Result Xor _crc32Table(iLookup)
        Next
        Return Not (crc32Result)
    End Function

    Shared Sub New()
        Dim dwPolynomial As Integer = &HEDB88320
        Dim i, j As Integer
        ' This gives 257 entries, but lookups only reach 0 to 255 because iLookup is one byte Xor
        ' another byte.
        ReDim _crc32Table(256I)

        For i = 0I To 255I
            Dim dwCrc As Integer = i
            For j = 8I To 1I Step -1I
                If dwCrc And 1I Then
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ &H2) And &H7FFFFFFF
                    dwCrc = dwCrc Xor dwPolynomial
                Else
                    dwCrc = ((dwCrc And &HFFFFFFFE) \ &H2) And &H7FFFFFFF
                End If
            Next
            _crc32Table(i) = dwCrc
        Next
    End Sub

End Class
