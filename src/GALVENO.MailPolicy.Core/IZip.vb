''' <summary>
''' Disposable archive writer: Init takes an output stream, AddEntry adds content from a stream
''' under a path and file name, and Files lists entry names.
''' </summary>
Public Interface IZip
	Inherits IDisposable
	Sub Init(ByVal outputStream As IO.Stream)
	Sub AddEntry(ByVal path As String, ByVal filename As String, ByVal stream As IO.Stream)
	ReadOnly Property Files As IEnumerable(Of String)
End Interface
