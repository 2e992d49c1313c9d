' Declares ServiceStack GET requests for server info, mail flow items and transport agent details,
' each naming its reply type through IReturn.
Imports System.Runtime.Serialization
Imports ServiceStack.ServiceHost

<Route("/Info/MailFlowItems", "GET")>
<DataContract()>
Public Class MailFlowItemsRequest
	Implements IReturn(Of List(Of MailFlowItem))
End Class
<Route("/Info/", "GET")>
<DataContract()>
Public Class ServerInfoRequest
	Implements IReturn(Of ServerInfo)
	''' <summary>
	''' Defaults to False, so a request that leaves it unset sends False.
	''' </summary>
	<DataMember>
	Public Property AskIsMailProcessingEnabled As Boolean = False
End Class
<Route("/Info/TransportAgent", "GET")>
<DataContract()>
Public Class TransportAgentRequest
	Implements IReturn(Of TransportAgentInfo)

End Class
