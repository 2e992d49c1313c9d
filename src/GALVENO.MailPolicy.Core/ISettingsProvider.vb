''' <summary>
''' Holds server configuration: rules, word and user filters, AD roots, internal addresses, the
''' schema account, language and reporting choices, plus XML export and import. It also covers
''' licensing and version data. Register and the Licensed members set license details, while trial,
''' demo, support and valid-to values are exposed read-only.
''' </summary>
Public Interface ISettingsProvider
	ReadOnly Property IsReadOnly As Boolean
	Property ReportsAttachOriginal As Boolean
	''' <summary>
	''' Takes the old and new password and returns a Boolean, the same shape as ChangeLogin on
	''' IMySettings and IServer.
	''' </summary>
	Function ChangeAdminPassword(ByVal oldPassword As String, ByVal newPassword As String) As Boolean
	Function GetADRoots() As IEnumerable(Of String)
	Sub SetADRoots(ByVal list As IEnumerable(Of String))
	Function GetInternalEmails() As IEnumerable(Of String)
	Sub SetInternalEmails(ByVal list As IEnumerable(Of String))
	Function GetRules() As IEnumerable(Of Rule)
	Sub SetRules(ByVal list As IEnumerable(Of Rule))
	Function GetWordFilters() As IEnumerable(Of Filters.WordFilter)
	Sub SetWordFilters(ByVal list As IEnumerable(Of Filters.WordFilter))
	Function GetUserFilters() As IEnumerable(Of Filters.UserFilter)
	''' <summary>
	''' Unlike the other getters, this one returns a single user filter chosen by a string id.
	''' </summary>
	Function GetUserFilter(ByVal id As String) As Filters.UserFilter
	Sub SetUserFilters(ByVal list As IEnumerable(Of Filters.UserFilter))
	Property SchemaUser As String
	Property SchemaUserPassword As String
	Property SchemaUserDomain As String
	Property Language As String
	Property MaxDistribGroupMembersCount As Integer
	Property AutoDiscoverUrl As String
	Property SendReports As Boolean
	Property ErrorReportEmail As String
	Property ReportFromEmail As String
	Property ReportEmail As String
	Property ReportPerMessage As Integer
	''' <summary>
	''' The sender list and its enable switch are separate properties, so setting one leaves the
	''' other as it was.
	''' </summary>
	Property ReportOnlySenders As List(Of String)
	Property ReportOnlySendersEnabled As Boolean
	Property CopyMessageToLog As Boolean
	ReadOnly Property IsDemoMode As Boolean
	ReadOnly Property IsTrialVersion As Boolean
	ReadOnly Property TrialDaysLeft As Integer
	ReadOnly Property IsSupportExpired As Boolean
	ReadOnly Property MaxVersionToSupport As String
	Function Register(ByVal serial As String, ByVal user As String, ByVal quantity As Integer, ByVal maintenanceDate As DateTime, ByVal MaintenanceDuration As Integer, ByVal productType As ProductType) As Boolean
	Property LicensedProductType As ProductType
	Property LicensedSerial As String
	Property LicensedUser As String
	Property LicensedQuantity As Integer
	Property LicensedMaintenanceDate As DateTime
	Property LicensedMaintenanceDuration As Integer
	ReadOnly Property ApplicationVersion As String
	ReadOnly Property ValidToDate As DateTime
	ReadOnly Property AppPath As String
	''' <summary>
	''' Version history is a two-dimensional String array.
	''' </summary>
	ReadOnly Property ApplicationVersionHistory As String(,)
	Function ExportSettingsToXML() As String
	''' <summary>
	''' Same signature as IMySettings.ImportSettingsToXML, replace flag included.
	''' </summary>
	Sub ImportSettingsToXML(ByVal xml As String, ByVal replace As Boolean)
End Interface
