' WCF contract that reads and writes one server setting as a string value keyed by name.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IServerSettings
	<OperationContract()>
	Function GetValue(name As String) As String
	<OperationContract()>
	Sub SetValue(name As String, value As String)
End Interface
