''' <summary>
''' Reports whether an item is tied to the recipient, to the message content, or to both.
''' </summary>
Public Interface IRelated
	ReadOnly Property IsRecipientRelated() As Boolean
	ReadOnly Property IsContentRelated() As Boolean

End Interface
