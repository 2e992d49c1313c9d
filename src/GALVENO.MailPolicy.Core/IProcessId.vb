' Marks a type as carrying a ProcessId string marked for data-contract serialization.
Imports System.Runtime.Serialization

Public Interface IProcessId
	<DataMember()>
	Property ProcessId As String
End Interface
