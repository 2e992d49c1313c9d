' Declares WCF service contracts for message handling. IMessageProcessorService offers start,
' process, send, get and end operations, each with its own request and response types. It also has
' Ping and inherits the one-way Log from IRemoteLog. IMessageUpdater is a separate contract whose
' one operation takes an IUpdaterContext and returns a Boolean.
Imports System.ServiceModel

<Runtime.InteropServices.ComVisible(False)>
<ServiceContract()>
Public Interface IMessageProcessorService
	Inherits IRemoteLog

	<OperationContract()>
	Function StartMessageProcess(ByVal request As StartMessageProcessRequest) As StartMessageProcessResponse
	<OperationContract()>
	Function ProcessMessage(ByVal request As ProcessMessageRequestNew) As ProcessMessageResponseNew
	<OperationContract()>
	Function SendMessage(ByVal request As SendMessageRequest) As SendMessageResponse
	<OperationContract()>
	Function GetMessage(ByVal request As GetMessageRequest) As GetMessageResponse

	<OperationContract()>
	Function EndMessageProcess(ByVal request As EndMessageProcessRequest) As EndMessageProcessResponse

	<OperationContract()>
	Function Ping() As Boolean
End Interface
<ServiceContract()>
Public Interface IMessageUpdater
	<OperationContract()>
	Function UpdateMessage(context As IUpdaterContext) As Boolean
End Interface
