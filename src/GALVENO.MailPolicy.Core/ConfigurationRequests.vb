' Declares the request types for a ServiceStack REST API covering configuration sections,
' statistics reset and disclaimer testing. Each class binds a URL path and HTTP verbs through its
' Route attribute. Each also names its response type through IReturn, so a typed client knows what
' a call yields. Most carry a single Data member holding one section's value. The DataContract and
' DataMember attributes mark which members the data-contract serializer writes.
Imports System.Runtime.Serialization
Imports ServiceStack.ServiceHost
Imports GALVENO.MailPolicy.Core.Filters

''' <summary>
''' One type serves both verbs, and IReturn declares a list of Rule as the typed reply. Data is the
''' member that can carry a list in the request body.
''' </summary>
<Route("/Configuration/Rules/", "GET,PUT")>
<DataContract()>
Public Class RulesRequest
	Implements IReturn(Of List(Of Rule))
	<DataMember()>
	Public Property Data As List(Of Rule)
End Class
<Route("/Configuration/UserFilters/", "GET,PUT")>
<DataContract()>
Public Class UserFiltersRequest
	Implements IReturn(Of List(Of UserFilter))
	<DataMember()>
	Public Property Data As List(Of GALVENO.MailPolicy.Core.Filters.UserFilter)
End Class
<Route("/Configuration/WordFilters/", "GET,PUT")>
<DataContract()>
Public Class WordFiltersRequest
	Implements IReturn(Of List(Of WordFilter))

	<DataMember()>
	Public Property Data As List(Of Filters.WordFilter)
End Class
<Route("/Configuration/System/", "GET, PUT")>
<DataContract()>
Public Class SystemOptionsRequest
	Implements IReturn(Of SystemOptions)
	<DataMember()>
	Public Property Data As SystemOptions
End Class
<Route("/Configuration/Reporting/", "GET, PUT")>
<DataContract()>
Public Class ReportingOptionsRequest
	Implements IReturn(Of ReportingOptions)
	<DataMember()>
	Public Property Data As ReportingOptions
End Class
<Route("/Configuration/Licensing/", "GET, PUT")>
<DataContract()>
Public Class LicensingOptionsRequest
	Implements IReturn(Of LicensingOptions)
	<DataMember()>
	Public Property Data As LicensingOptions

End Class
<Route("/Configuration/ActiveDirectory/", "GET, PUT")>
<DataContract()>
Public Class ActiveDirectoryOptionsRequest
	Implements IReturn(Of ActiveDirectoryOptions)
	<DataMember()>
	Public Property Data As ActiveDirectoryOptions

End Class
<Route("/Configuration/Disclaimer/", "GET, PUT")>
<DataContract()>
Public Class DisclaimerOptionsRequest
	Implements IReturn(Of DisclaimerOptions)
	<DataMember()>
	Public Property Data As DisclaimerOptions
End Class
<Route("/Configuration/Exchange/", "GET, PUT")>
<DataContract()>
Public Class ExchangeOptionsRequest
	Implements IReturn(Of ExchangeOptions)
	<DataMember()>
	Public Property Data As ExchangeOptions
End Class
''' <summary>
''' Enabled is the only member, so the request is just the flag, and IReturn(Of Boolean) makes the
''' reply a single Boolean.
''' </summary>
<Route("/Configuration/MailProcessing/", "GET, PUT")>
<DataContract()>
Public Class MailProcessingRequest
	Implements IReturn(Of Boolean)
	<DataMember()>
	Public Property Enabled As Boolean
End Class
''' <summary>
''' Only PUT is routed, so both passwords are sent as request members.
''' </summary>
<Route("/Configuration/ChangeLogin/", "PUT")>
<DataContract()>
Public Class ChangeLoginRequest
	Implements IReturn(Of Boolean)
	<DataMember()>
	Public Property OldPassword As String
	<DataMember()>
	Public Property NewPassword As String
End Class
''' <summary>
''' Here Data is a String and travels with a Replace flag. The same pair appears as the arguments of
''' ImportSettingsToXML(xml, replace) on IMySettings and ISettingsProvider.
''' </summary>
<Route("/Configuration/Settings/", "GET, PUT")>
<DataContract()>
Public Class SettingsRequest
	Implements IReturn(Of String)
	<DataMember()>
	Public Property Data As String
	<DataMember()>
	Public Property Replace As Boolean
End Class
''' <summary>
''' IReturnVoid declares that the call yields no reply, and the type has no members, so the route
''' alone identifies the call.
''' </summary>
<Route("/Statistics/Reset/", "PUT")>
<DataContract()>
Public Class ResetStatisticsRequest
	Implements IReturnVoid
End Class
''' <summary>
''' TestDisclaimerOptions is also the argument type of IMyServer.TestDisclaimer and
''' IServer.TestDisclaimer, and the Boolean reply matches their return type.
''' </summary>
<Route("/Disclaimer/Test/", "PUT")>
<DataContract()>
Public Class TestDisclaimerRequest
	Implements IReturn(Of Boolean)
	<DataMember()>
	Public Property Data As TestDisclaimerOptions
End Class
