''' <summary>
''' Client-side server handle: Login to a URI with credentials, read server and transport agent
''' info, switch mail processing, reset statistics, test a disclaimer and clear the AD cache.
''' </summary>
Public Interface IMyServer
	Function Login(ByVal uri As String, ByVal user As String, ByVal password As String) As Boolean
	Function GetServerInfo() As ServerInfo
	Sub SetMailProcessing(ByVal enabled As Boolean)
	Sub ResetStatistic()
	Function TestDisclaimer(ByVal test As TestDisclaimerOptions) As Boolean
	Sub ClearADCache()
	Function GetTransportAgentInfo() As TransportAgentInfo
End Interface
