' WCF contract with one Log operation marked IsOneWay, so the caller does not wait for a reply.
Imports System.ServiceModel

<Runtime.InteropServices.ComVisible(False)>
<ServiceContract()>
Public Interface IRemoteLog
	<OperationContract(IsOneWay:=True)>
	Sub Log(ByVal logItem As RemoteLogItem)
End Interface
