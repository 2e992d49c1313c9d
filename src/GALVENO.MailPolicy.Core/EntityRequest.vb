' Abstract base giving derived request types a shared string Id member marked for data-contract
' serialization.
Imports System.Runtime.Serialization

Public MustInherit Class EntityRequest
	<DataMember()>
	Public Property Id As String
End Class
