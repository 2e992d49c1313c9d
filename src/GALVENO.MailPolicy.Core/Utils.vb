Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Utils

	''' <summary>
	''' Blocks creating instances; every member is Shared.
	''' </summary>
	Private Sub New()
	End Sub

	Public Shared Function FormatHexString(ByVal data As Byte()) As String
		Return FormatHexString(data, 0, data.Length)
	End Function


	''' <summary>
	''' Uppercase, two digits per byte: bytes 10 and 255 give "0AFF". A length of 0 gives an
	''' empty string, and a range past the array end throws.
	''' </summary>
	Public Shared Function FormatHexString(ByVal data As Byte(), ByVal startIndex As Integer, ByVal length As Integer) As String

		Dim s As String = ""

		For n As Integer = startIndex To startIndex + length - 1
			s &= String.Format("{0:X2}", data(n))
		Next n

		Return s
	End Function

	Public Shared Function BytesToMemoryStream(ByVal source As Byte()) As MemoryStream
		Dim ms As New IO.MemoryStream
		' Parameterless MemoryStream, so the returned stream stays writable and can grow.
		ms.Write(source, 0, source.Length)
		' Rewound so the caller reads from the start.
		ms.Position = 0
		Return ms

	End Function

	Public Shared Function StreamToBytes(source As Stream, Optional buffSize As Integer = 32768) As Byte()
		Using ms = New MemoryStream
			' Copies from the source's current position and leaves the source at its end.
			StreamCopy(source, ms, buffSize)
			Return ms.ToArray()
		End Using
	End Function

	Public Shared Sub StreamCopy(source As Stream, destination As Stream, Optional buffSize As Integer = 32768)
		' A buffSize of 0 makes an empty buffer; Read then returns 0 and nothing is copied.
		Dim readBuff(buffSize - 1) As Byte
		While (True)
			Dim r = source.Read(readBuff, 0, readBuff.Length)
			' Read returning 0 marks the end of the stream. Partial reads are written with
			' their actual count.
			If r <= 0 Then
				Exit While
			End If
			destination.Write(readBuff, 0, r)
		End While
	End Sub

	Public Shared Function CopyToMemoryStream(ByVal source As Stream, Optional ByVal buffSize As Integer = 32768) As MemoryStream
		Dim scopy(buffSize - 1) As Byte
		Dim destination As New MemoryStream

		' A seekable source is rewound, copied whole and left at its start. A non-seekable
		' source is copied from its current position and is consumed.
		If source.CanSeek Then
			source.Position = 0
		End If
		While True
			Dim r = source.Read(scopy, 0, scopy.Length)
			If r <= 0 Then Exit While
			destination.Write(scopy, 0, r)
		End While

		If source.CanSeek Then
			source.Position = 0
		End If
		destination.Position = 0
		Return destination
	End Function

	''' <summary>
	''' Create FileName with Tokens, and ensure that tokens directory is created
	''' </summary>
	''' <param name="format"></param>
	''' <param name="args"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function EnsureDirectoryExist(format As String, ByVal ParamArray args As [Object]()) As String
		' For example, "C:\Logs\{0}\{1}.eml" with "a" and "b" gives "C:\Logs\a\b.eml" and
		' creates "C:\Logs\a".
		Dim newName = String.Format(format, args)
		' The formatted name must include a directory part. CreateDirectory also creates any
		' missing parent folders.
		If Not Directory.Exists(Path.GetDirectoryName(newName)) Then
			Directory.CreateDirectory(Path.GetDirectoryName(newName))
		End If
		Return newName
	End Function
	''' <summary>
	''' Get MD5 Hash
	''' </summary>
	''' <param name="input">source content</param>
	''' <returns>md5 string</returns>
	''' <remarks></remarks>
	Public Shared Function GetMd5Hash(input As String) As String
		' Convert the input string to a byte array and compute the hash.
		Dim data As Byte() = MD5.Create().ComputeHash(Encoding.Default.GetBytes(input))

		' Create a new Stringbuilder to collect the bytes
		' and create a string.
		Dim sBuilder As New StringBuilder()

		' Loop through each byte of the hashed data 
		' and format each one as a hexadecimal string.
		For i = 0 To data.Length - 1
			' Produces lowercase hex, 32 characters for the 16-byte MD5 hash, unlike the
			' uppercase FormatHexString. Input bytes come from Encoding.Default, the machine's
			' ANSI code page, so the same text can hash differently on another system.
			sBuilder.Append(data(i).ToString("x2"))
		Next
		Return sBuilder.ToString()
	End Function

End Class
