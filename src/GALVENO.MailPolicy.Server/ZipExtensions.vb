Imports ICSharpCode.SharpZipLib.Zip
Imports GALVENO.MailPolicy.Core

''' <summary>
'''   Provides a useful extensions for ZipFile class.
''' </summary>
''' <remarks>
''' </remarks>
Module ZipExtensions
	''' <summary>
	'''   Standart method to read entry text lines.
	''' </summary>
	''' <param name="zip">zip file</param>
	''' <param name="entry">zip entry</param>
	''' <returns></returns>
	''' <remarks></remarks>
	<System.Runtime.CompilerServices.Extension()> Public Function ReadAllLines(zip As ZipFile, entry As ZipEntry) As String()
		Dim result As New List(Of String)()
		' StreamReader defaults to UTF-8 with byte-order-mark detection; the lines returned carry
		' no line terminators.
		Using sr As New IO.StreamReader(zip.GetInputStream(entry))
			While True
				Dim line As String = sr.ReadLine()
				If line Is Nothing Then Exit While
				result.Add(line)
			End While
		End Using
		Return result.ToArray()
	End Function
	''' <summary>
	'''   Standart method to read entry text.
	''' </summary>
	''' <param name="zip">zip file</param>
	''' <param name="entry">zip entry</param>
	''' <param name="encoding"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	<System.Runtime.CompilerServices.Extension()> Public Function ReadAllText(zip As ZipFile, entry As ZipEntry, encoding As Text.Encoding) As String
		' Disposing the reader also disposes the entry input stream.
		Using sr As New IO.StreamReader(zip.GetInputStream(entry), encoding)
			Return sr.ReadToEnd()
		End Using
	End Function
	''' <summary>
	'''   Standart method to read entry bytes.
	''' </summary>
	''' <param name="zip">zip file</param>
	''' <param name="entry">zip entry</param>
	''' <returns></returns>
	''' <remarks></remarks>
	<System.Runtime.CompilerServices.Extension()> Public Function ReadAllBytes(zip As ZipFile, entry As ZipEntry) As Byte()
		' Passes 1024 * 32 = 32768 as the second argument.
		Return Utils.StreamToBytes(zip.GetInputStream(entry), 1024 * 32)
	End Function

	<System.Runtime.CompilerServices.Extension()> Public Function FindFilesInDirectory(zip As ZipFile, directory As String) As List(Of ZipEntry)
		Dim result As New List(Of ZipEntry)()
		For Each entry As ZipEntry In zip
			' GetDirectoryName turns "a/b/c.txt" into "a\b" and a top-level "c.txt" into "", so
			' directory must use backslashes and have no trailing separator; only direct children
			' match.
			If IO.Path.GetDirectoryName(entry.Name) = directory Then
				' Directory entries are left out.
				If entry.IsFile Then
					result.Add(entry)
				End If
			End If
		Next
		Return result
	End Function
End Module
