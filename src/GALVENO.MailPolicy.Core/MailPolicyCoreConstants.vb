''' <summary>
''' Values follow declaration order from zero, so reordering members changes the stored numbers.
''' </summary>
Public Enum DisclaimerPosition
	Top
	Bottom
	TextReplace
End Enum
Public Enum AddressLocation
	External
	Domain
	Local
	' The server's names: Internal is a directory object, Organization an address of the own
	' domains, Unknown an address whose place could not be told.
	Unknown
	Internal = Local
	Organization = Domain
End Enum
Public Enum ActionResult
	[Nothing]
	MessageChanged
	PostAction
End Enum
''' <summary>
''' DataContract enums travel by member name, so renaming a member breaks the peers that exchange
''' it.
''' </summary>
<Runtime.Serialization.DataContract(), Serializable()> _
Public Enum AttachmentListPosition
	<Runtime.Serialization.EnumMember()> _
	Top
	<Runtime.Serialization.EnumMember()> _
	Bottom
End Enum
<Runtime.Serialization.DataContract(), Serializable()> _
Public Enum DeleteAttachmentListPosition
<Runtime.Serialization.EnumMember()> _
	Top
	<Runtime.Serialization.EnumMember()> _
	Bottom
End Enum
''' ====================================================================
''' <seealso cref="ItemComparision"></seealso>
''' ====================================================================
<Runtime.Serialization.DataContract(), Serializable()> _
Public Enum ItemComparision
	<Runtime.Serialization.EnumMember()> _
	LessThan
	<Runtime.Serialization.EnumMember()> _
	EqualTo
	<Runtime.Serialization.EnumMember()> _
	MoreThan
End Enum
