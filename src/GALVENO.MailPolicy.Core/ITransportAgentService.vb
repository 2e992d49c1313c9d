' WCF contract with a ProcessMessage operation using its own request and response types, a
' GetState query, and the one-way Log inherited from IRemoteLog.
Imports System.ServiceModel

<Runtime.InteropServices.ComVisible(False)>
<ServiceContract()>
Public Interface ITransportAgentService
	Inherits IRemoteLog

	<OperationContract()>
	Function ProcessMessage(ByVal request As ProcessMessageRequest) As ProcessMessageResponse

	<OperationContract()>
	Function GetState() As TransportAgentServiceState

End Interface
