Imports GALVENO.MailPolicy.Core
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Collects entries in memory. Init names the output stream, in any order with AddEntry, and
''' Dispose writes the zip there (the stream stays open). Entry names use "/" below a path, so
''' AddEntry("attachments", "a", s) gives "attachments/a".
''' </summary>
Public Class ZipWrapper
    Implements IZip

    Private ReadOnly _entries As New List(Of KeyValuePair(Of String, Byte()))
    Private _output As IO.Stream

    Public Sub Init(ByVal outputStream As IO.Stream) Implements IZip.Init
        _output = outputStream
    End Sub

    Public Sub AddEntry(ByVal path As String, ByVal filename As String, ByVal stream As IO.Stream) Implements IZip.AddEntry
        Dim name = If(String.IsNullOrEmpty(path), filename, path.Replace("\"c, "/"c).TrimEnd("/"c) & "/" & filename)
        Using data As New IO.MemoryStream()
            stream.CopyTo(data)
            _entries.Add(New KeyValuePair(Of String, Byte())(name, data.ToArray()))
        End Using
    End Sub

    Public ReadOnly Property Files As IEnumerable(Of String) Implements IZip.Files
        Get
            Return _entries.Select(Function(f) f.Key).ToList()
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If _output Is Nothing Then Return
        Using zip As New ZipOutputStream(_output)
            zip.IsStreamOwner = False
            For Each entry In _entries
                zip.PutNextEntry(New ZipEntry(entry.Key) With {.DateTime = DateTime.Now, .Size = entry.Value.Length})
                zip.Write(entry.Value, 0, entry.Value.Length)
                zip.CloseEntry()
            Next
            zip.Finish()
        End Using
        _output = Nothing
    End Sub

End Class
