''' <summary>
''' Abstracts a mail message: its RTF, HTML and plain text bodies with presence checks, and headers
''' read and written by name. It also covers message class, signature, receipt flags, attachments
''' and a property container. IsDirty comes from IDirty, Clone returns another IMessage, and WriteTo
''' writes the message to a stream.
''' </summary>
Public Interface IMessage
	Inherits IDirty
	Sub WriteTo(ByVal stream As IO.Stream)
	Property RtfBody As String
	Property HtmlBody As String
	Property TxtBody As String
	ReadOnly Property ContainsRtfBody As Boolean
	ReadOnly Property ContainsHtmlBody As Boolean
	ReadOnly Property ContainsTxtBody As Boolean
	ReadOnly Property RtfBodyText As String
	ReadOnly Property HtmlBodyText As String
	ReadOnly Property MessageClass As String
	ReadOnly Property DigitalSignature As Boolean
	Function GetHeaderValue(ByVal header As String) As String
	Sub SetHeaderValue(ByVal header As String, ByVal value As String)
	Function GetHeaders() As List(Of String)
	Property MessageId As String
	Property ReadReceiptRequested As Boolean
	Property DeliveryReportRequested As Boolean
	Function Clone() As IMessage
	ReadOnly Property Attachments As ICollection(Of IAttachment)
	ReadOnly Property Properties As PropertyContainer
End Interface
