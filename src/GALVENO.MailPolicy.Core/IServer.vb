' WCF contract for running a server remotely: switching mail processing, reading its name and
' statistics, validating AD credentials and registering a license. It also covers password login
' and change, statistics reset, disclaimer testing and clearing the AD cache.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IServer
	<OperationContract()>
	Sub EnableMailProcessing()
	<OperationContract()>
	Sub DisableMailProcessing()
	<OperationContract()>
	Function IsMailProcessingEnabled() As Boolean
	''' <summary>
	''' ServerName and IsMailProcessingEnabled are functions here rather than properties as on
	''' IMailPolicyServer, because WCF operation contracts are declared on methods.
	''' </summary>
	<OperationContract()>
	Function ServerName() As String
	<OperationContract()>
	Function IsADUserValid(ByVal user As String, ByVal password As String, ByVal domain As String) As Boolean
	<OperationContract()>
	Function GetStatistic() As StatisticsInfo
	''' <summary>
	''' Register takes the same six arguments, ending in ProductType, as ISettingsProvider.Register.
	''' </summary>
	<OperationContract()>
	Function Register(ByVal serial As String, ByVal user As String, ByVal quantity As Integer, ByVal maintenanceDate As DateTime, ByVal MaintenanceDuration As Integer, ByVal productType As ProductType) As Boolean
	''' <summary>
	''' Login takes only a password, unlike IMyServer.Login, which also takes a URI and a user.
	''' </summary>
	<OperationContract()>
	Function Login(ByVal password As String) As Boolean
	<OperationContract()>
	Function ChangeLogin(ByVal oldPassword As String, ByVal password As String) As Boolean
	<OperationContract()>
	Sub ResetStatistic()
	<OperationContract()>
	Function TestDisclaimer(ByVal test As TestDisclaimerOptions) As Boolean
	<OperationContract()>
	Sub ClearADCache()
End Interface
