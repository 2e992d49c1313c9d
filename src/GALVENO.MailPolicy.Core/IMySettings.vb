''' <summary>
''' Splits settings access in two. IReadonlyMySettings has a getter for each configuration section
''' plus an XML export. IMySettings adds matching setters, an XML import and a password change.
''' Getters return List values while setters accept any IEnumerable, and each section type matches
''' the Data type of a configuration request in ConfigurationRequests.
''' </summary>
Public Interface IReadonlyMySettings
	Function GetRules() As List(Of Rule)
	Function GetWordFilters() As List(Of Filters.WordFilter)
	Function GetUserFilters() As List(Of Filters.UserFilter)
	Function GetReportingPotions() As ReportingOptions
	Function GetLicensingOptions() As LicensingOptions
	Function GetActiveDirectoryOptions() As ActiveDirectoryOptions
	Function GetExchangeOptions() As ExchangeOptions
	Function GetDisclaimerOptions() As DisclaimerOptions
	Function GetSystemOptions() As SystemOptions
	Function ExportSettingsToXML() As String
End Interface

''' <summary>
''' Inheriting the read-only interface means any IMySettings also serves every getter and
''' ExportSettingsToXML.
''' </summary>
Public Interface IMySettings
	Inherits IReadonlyMySettings
	Function ChangeLogin(ByVal oldPassword As String, ByVal newPassword As String) As Boolean
	Sub SetRules(ByVal list As IEnumerable(Of Rule))
	Sub SetWordFilters(ByVal list As IEnumerable(Of Filters.WordFilter))
	Sub SetUserFilters(ByVal list As IEnumerable(Of Filters.UserFilter))
	Sub SetSystemOptions(ByVal item As SystemOptions)
	Sub SetDisclaimerOptions(ByVal item As DisclaimerOptions)
	Sub SetReportingPotions(ByVal item As ReportingOptions)
	Sub SetLicensingOptions(ByVal item As LicensingOptions)
	Sub SetActiveDirectoryOptions(ByVal item As ActiveDirectoryOptions)
	''' <summary>
	''' The replace flag has the same shape as the Replace member of SettingsRequest.
	''' </summary>
	Sub ImportSettingsToXML(ByVal xml As String, ByVal replace As Boolean)
	Sub SetExchangeOptions(ByVal item As ExchangeOptions)
End Interface
