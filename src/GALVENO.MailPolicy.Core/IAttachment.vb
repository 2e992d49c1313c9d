''' <summary>
''' Describes a message attachment: its raw bytes, several names, MIME tag, inline flag, MD5 string
''' and size, plus IsDirty inherited from IDirty.
''' </summary>
Public Interface IAttachment
	Inherits IDirty
	Property ContentId() As String
	Property AttachData() As Byte()
	Property DisplayName() As String
	Property Filename() As String
	Property LongFilename() As String
	Property MimeTag() As String
	Property IsInline() As Boolean
	Property MD5() As String
	Property AttachSize() As Long
End Interface
