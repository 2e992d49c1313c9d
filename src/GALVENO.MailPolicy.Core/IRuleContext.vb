''' <summary>
''' Carries what a rule sees while a message is processed: the process ID, sender, recipients and
''' their AD objects, and the working and original messages. It also holds rule-scope and
''' process-scope properties, paths, a timer and signing settings. Stop, Block and ReadOnly are
''' writable flags, DynamicActions is a list, and AddPostAction registers a PostActionDelegate with
''' arguments, an ID, a description and two relatedness flags. Inheriting IServiceProvider lets a
''' caller ask the context for a service by type.
''' </summary>
Public Interface IRuleContext
	Inherits IServiceProvider
	ReadOnly Property ProcessID As String
	''' <summary>
	''' Stop is bracketed because it is a Visual Basic keyword; the same holds for ReadOnly below.
	''' </summary>
	Property [Stop] As Boolean
	Property Block As Boolean
	ReadOnly Property MacroStringBuilder As MacroStringBuilder
	ReadOnly Property Recipients As IEnumerable(Of MessageRecipient)
	ReadOnly Property CurrentRecipient As MessageRecipient
	Property Sender As IAddressItem
	Property CurrentRecipientAdObject As ActiveDirectory.ADObject
	Property SenderAdObject As ActiveDirectory.ADObject
	ReadOnly Property DelegateSender As IAddressItem
	Property Message As IMessage
	ReadOnly Property OriginalMessage As IMessage
	ReadOnly Property MessageReport As MessageReport
	ReadOnly Property RuleProperties As PropertyContainer
	ReadOnly Property ProcessProperties As PropertyContainer
	Property MessageVersion As String
	ReadOnly Property ProcessTempPath As String
	ReadOnly Property AppPath As String
	Property [ReadOnly] As Boolean
	ReadOnly Property DynamicActions As List(Of Action)
	Property UpdateMessageInfo As UpdateMessageInfo
	Property UpdateContainer As IZip
	Property Timer As Stopwatcher
	Property CISignSettings As clsCISignSettings
	''' <summary>
	''' isContentRelated comes before isRecipientRelated here, the reverse of the property order in
	''' IRelated, so positional calls must follow this order.
	''' </summary>
	Sub AddPostAction(ByVal actionID As String, ByVal actionDelegate As PostActionDelegate, ByVal args As Object(), ByVal isContentRelated As Boolean, ByVal isRecipientRelated As Boolean, ByVal description As String)
End Interface
