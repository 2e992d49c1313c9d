' Describes a mail address as string fields, with an SMTP form, a display name and a native
' address with its type. It also requires equality against other address items.
Imports System.Runtime.Serialization

<Runtime.InteropServices.ComVisible(False)>
Public Interface IAddressItem
	Inherits IEquatable(Of IAddressItem)

	<DataMember()>
	Property SmtpAddress() As String
	<DataMember()>
	Property DisplayName() As String
	<DataMember()>
	Property Email() As String
	<DataMember()>
	Property NativeAddress() As String
	<DataMember()>
	Property NativeAddressType() As String
End Interface
