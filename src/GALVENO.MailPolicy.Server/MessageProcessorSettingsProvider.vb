' Serves the server's settings through ISettingsProvider as a read-only view, reading values from
' Settings.Instance or from shared members of Settings. The getters for rules and filters build
' new lists of Clone results, so callers receive those clones rather than the stored items. Writes
' come in three kinds: many setters and all five Set methods throw NotSupportedException, several
' setters have empty bodies and silently drop the value, and the LicensedProductType setter alone
' stores its value in Settings.Instance. Register and ChangeAdminPassword return False, and the
' XML export and import throw NotImplementedException.
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Filters

''' <summary>
''' Declared Friend, so only code in this assembly can create or reference it.
''' </summary>
Friend Class MessageProcessorSettingsProvider
    Implements ISettingsProvider

    ''' <summary>
    ''' Copies the root strings into a new list, so adding to or removing from the result leaves
    ''' Settings.Instance.ADRoots unchanged.
    ''' </summary>
    Public Function GetADRoots() As System.Collections.Generic.IEnumerable(Of String) Implements ISettingsProvider.GetADRoots
        Dim result As New List(Of String)
        For Each root As String In Settings.Instance.ADRoots
            result.Add(root)
        Next
        Return result
    End Function

    Public Sub SetADRoots(list As System.Collections.Generic.IEnumerable(Of String)) Implements ISettingsProvider.SetADRoots
        ' Like every Set method here, it throws NotSupportedException rather than ignoring the
        ' input, so a caller finds out that nothing was stored.
        Throw New NotSupportedException("Setting changing is not available in this context.")
    End Sub


    ''' <summary>
    ''' The list holds each Rule's Clone rather than the stored object, and an empty Rules
    ''' collection yields an empty list, not Nothing.
    ''' </summary>
    Public Function GetRules() As System.Collections.Generic.IEnumerable(Of Rule) Implements ISettingsProvider.GetRules
        Dim result As New List(Of Rule)
        For Each ruleItem In Settings.Instance.Rules
            result.Add(ruleItem.Clone)
        Next
        Return result
    End Function

    Public Function GetUserFilter(id As String) As UserFilter Implements ISettingsProvider.GetUserFilter
        ' FirstOrDefault with string equality on Id: duplicate ids yield the first stored filter,
        ' and no match returns Nothing instead of throwing.
        Dim foundFilter As UserFilter = Settings.Instance.UserFilters.FirstOrDefault(Function(c) c.Id = id)
        If foundFilter IsNot Nothing Then Return foundFilter.Clone()
        Return Nothing
    End Function

    ''' <summary>
    ''' Same copy pattern as GetRules: a new list of Clone results, in stored order.
    ''' </summary>
    Public Function GetUserFilters() As System.Collections.Generic.IEnumerable(Of UserFilter) Implements ISettingsProvider.GetUserFilters
        Dim result As New List(Of UserFilter)
        For Each filter As UserFilter In Settings.Instance.UserFilters
            result.Add(filter.Clone)
        Next
        Return result
    End Function

    ''' <summary>
    ''' A new list of WordFilter clones, so changes to the result's membership do not reach
    ''' Settings.Instance.WordFilters.
    ''' </summary>
    Public Function GetWordFilters() As System.Collections.Generic.IEnumerable(Of WordFilter) Implements ISettingsProvider.GetWordFilters
        Dim result As New List(Of WordFilter)
        For Each filter As WordFilter In Settings.Instance.WordFilters
            result.Add(filter.Clone)
        Next
        Return result
    End Function

    Public Sub SetRules(list As System.Collections.Generic.IEnumerable(Of Rule)) Implements ISettingsProvider.SetRules
        Throw New NotSupportedException("Setting changing is not available in this context.")
    End Sub

    Public Sub SetUserFilters(list As System.Collections.Generic.IEnumerable(Of UserFilter)) Implements ISettingsProvider.SetUserFilters
        Throw New NotSupportedException("Setting changing is not available in this context.")
    End Sub

    Public Sub SetWordFilters(list As System.Collections.Generic.IEnumerable(Of WordFilter)) Implements ISettingsProvider.SetWordFilters
        Throw New NotSupportedException("Setting changing is not available in this context.")
    End Sub

    ''' <summary>
    ''' A constant True, so callers can check it before calling setters that throw or do nothing.
    ''' </summary>
    Public ReadOnly Property IsReadOnly As Boolean Implements ISettingsProvider.IsReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The getter reads Settings.Instance, and the setter throws, just like the Set methods.
    ''' </summary>
    Public Property SchemaUser As String Implements ISettingsProvider.SchemaUser
        Get
            Return Settings.Instance.SchemaUser
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    ''' <summary>
    ''' Unlike SchemaUser and SchemaUserDomain, this setter is empty: an assignment is accepted and
    ''' discarded without an error.
    ''' </summary>
    Public Property SchemaUserPassword As String Implements ISettingsProvider.SchemaUserPassword
        Get
            Return Settings.Instance.SchemaUserPassword
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property SchemaUserDomain As String Implements ISettingsProvider.SchemaUserDomain
        Get
            Return Settings.Instance.SchemaUserDomain
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    ''' <summary>
    ''' Exposes the setting stored as VerboseCopyMessageToLog under a different name; assigning to
    ''' it throws.
    ''' </summary>
    Public Property CopyMessageToLog As Boolean Implements ISettingsProvider.CopyMessageToLog
        Get
            Return Settings.Instance.VerboseCopyMessageToLog
        End Get
        Set(value As Boolean)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public ReadOnly Property IsTrialVersion As Boolean Implements ISettingsProvider.IsTrialVersion
        Get
            Return Settings.Instance.IsTrialVersion
        End Get
    End Property

    ''' <summary>
    ''' No registration takes place here: it returns False whatever the arguments and changes no
    ''' Settings value.
    ''' </summary>
    Public Function Register(serial As String, user As String, quantity As Integer, maintenanceDate As Date, ByVal MaintenanceDuration As Integer, ByVal productType As ProductType) As Boolean Implements ISettingsProvider.Register
        Return False
    End Function

    ''' <summary>
    ''' The licensing setters from here through LicensedUser, along with AutoDiscoverUrl, have empty
    ''' bodies, so assigned values are dropped while the getters keep returning the values from
    ''' Settings.Instance.
    ''' </summary>
    Public Property LicensedMaintenanceDate As Date Implements ISettingsProvider.LicensedMaintenanceDate
        Get
            Return Settings.Instance.LicensedMaintenanceDate
        End Get
        Set(value As Date)
        End Set
    End Property

    Public Property LicensedMaintenanceDuration As Integer Implements ISettingsProvider.LicensedMaintenanceDuration
        Get
            Return Settings.Instance.LicensedMaintenanceDuration
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property LicensedQuantity As Integer Implements ISettingsProvider.LicensedQuantity
        Get
            Return Settings.Instance.LicensedQuantity
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property LicensedSerial As String Implements ISettingsProvider.LicensedSerial
        Get
            Return Settings.Instance.LicensedSerial
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property AutoDiscoverUrl As String Implements ISettingsProvider.AutoDiscoverUrl
        Get
            Return Settings.Instance.AutoDiscoverUrl
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property LicensedUser As String Implements ISettingsProvider.LicensedUser
        Get
            Return Settings.Instance.LicensedUser
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' ApplicationVersion, ApplicationVersionHistory and AppPath read shared members of Settings,
    ''' while the other read-only properties read Settings.Instance.
    ''' </summary>
    Public ReadOnly Property ApplicationVersion As String Implements ISettingsProvider.ApplicationVersion
        Get
            Return Settings.ApplicationVersion
        End Get
    End Property

    Public ReadOnly Property ValidToDate As Date Implements ISettingsProvider.ValidToDate
        Get
            Return Settings.Instance.ValidToDate
        End Get
    End Property

    ''' <summary>
    ''' Passes through the two-dimensional array from Settings without making a copy here.
    ''' </summary>
    Public ReadOnly Property ApplicationVersionHistory As String(,) Implements ISettingsProvider.ApplicationVersionHistory
        Get
            Return Settings.ApplicationVersionHistory
        End Get
    End Property

    Public ReadOnly Property IsDemoMode As Boolean Implements ISettingsProvider.IsDemoMode
        Get
            Return Settings.Instance.IsDemoMode
        End Get
    End Property

    Public ReadOnly Property IsSupportExpired As Boolean Implements ISettingsProvider.IsSupportExpired
        Get
            Return Settings.Instance.IsSupportExpired
        End Get
    End Property

    Public ReadOnly Property TrialDaysLeft As Integer Implements ISettingsProvider.TrialDaysLeft
        Get
            Return Settings.Instance.TrialDaysLeft
        End Get
    End Property

    Public ReadOnly Property MaxVersionToSupport As String Implements ISettingsProvider.MaxVersionToSupport
        Get
            Return Settings.Instance.MaxVersionToSupport
        End Get
    End Property

    ''' <summary>
    ''' The report-related properties from here through Language all read Settings.Instance, and
    ''' each of their setters throws NotSupportedException.
    ''' </summary>
    Public Property ErrorReportEmail As String Implements ISettingsProvider.ErrorReportEmail
        Get
            Return Settings.Instance.ErrorReportEmail
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property ReportEmail As String Implements ISettingsProvider.ReportEmail
        Get
            Return Settings.Instance.ReportEmail
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property ReportFromEmail As String Implements ISettingsProvider.ReportFromEmail
        Get
            Return Settings.Instance.ReportFromEmail
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property ReportPerMessage As Integer Implements ISettingsProvider.ReportPerMessage
        Get
            Return Settings.Instance.ReportPerMessage
        End Get
        Set(value As Integer)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property SendReports As Boolean Implements ISettingsProvider.SendReports
        Get
            Return Settings.Instance.SendReports
        End Get
        Set(value As Boolean)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property Language As String Implements ISettingsProvider.Language
        Get
            Return Settings.Instance.Language
        End Get
        Set(value As String)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    ''' <summary>
    ''' It always returns False and does not read or change any password.
    ''' </summary>
    Public Function ChangeAdminPassword(oldPassword As String, newPassword As String) As Boolean Implements ISettingsProvider.ChangeAdminPassword
        Return False
    End Function

    ''' <summary>
    ''' Throws NotImplementedException rather than the NotSupportedException used by the setters, so
    ''' a handler that catches only NotSupportedException will not catch it.
    ''' </summary>
    Public Function ExportSettingsToXML() As String Implements ISettingsProvider.ExportSettingsToXML
        Throw New NotImplementedException
    End Function

    Public Sub ImportSettingsToXML(xml As String, replace As Boolean) Implements ISettingsProvider.ImportSettingsToXML
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Returns the list from Settings.Instance without building a new one here, unlike GetADRoots
    ''' and the filter getters.
    ''' </summary>
    Public Property ReportOnlySenders As List(Of String) Implements ISettingsProvider.ReportOnlySenders
        Get
            Return Settings.Instance.ReportOnlySenders
        End Get
        Set(value As List(Of String))
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public Property ReportOnlySendersEnabled As Boolean Implements ISettingsProvider.ReportOnlySendersEnabled
        Get
            Return Settings.Instance.ReportOnlySendersEnabled
        End Get
        Set(value As Boolean)
            Throw New NotSupportedException("Setting changing is not available in this context.")
        End Set
    End Property

    Public ReadOnly Property AppPath As String Implements ISettingsProvider.AppPath
        Get
            Return Settings.AppPath
        End Get
    End Property

    ''' <summary>
    ''' The only setter in this class that stores its value: it writes to Settings.Instance while
    ''' IsReadOnly still reports True.
    ''' </summary>
    Public Property LicensedProductType As Core.ProductType Implements ISettingsProvider.LicensedProductType
        Get
            Return Settings.Instance.LicensedProductType
        End Get
        Set(value As Core.ProductType)
            Settings.Instance.LicensedProductType = value
        End Set
    End Property

    Public Function GetInternalEmails() As IEnumerable(Of String) Implements ISettingsProvider.GetInternalEmails
        ' Falls back to a new empty list when InternalEmails is Nothing, so callers can enumerate
        ' the result without checking for null.
        Return If(Settings.Instance.InternalEmails, New List(Of String))
    End Function

    Public Sub SetInternalEmails(list As IEnumerable(Of String)) Implements ISettingsProvider.SetInternalEmails
        Throw New NotSupportedException("Setting changing is not available in this context.")
    End Sub

    ''' <summary>
    ''' The setter is empty, so the value from Settings.Instance stays in force.
    ''' </summary>
    Public Property ReportsAttachOriginal As Boolean Implements ISettingsProvider.ReportsAttachOriginal
        Get
            Return Settings.Instance.ReportsAttachOriginal
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Reads the limit from Settings.Instance; the empty setter discards any assignment.
    ''' </summary>
    Public Property MaxDistribGroupMembersCount As Integer Implements ISettingsProvider.MaxDistribGroupMembersCount
        Get
            Return Settings.Instance.MaxDistribGroupMembersCount
        End Get
        Set(value As Integer)

        End Set
    End Property
End Class
