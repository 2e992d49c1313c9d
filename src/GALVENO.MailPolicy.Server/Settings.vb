Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' The server's configuration: one instance, kept as settings.xml in SettingsPath (a data contract,
''' like the rules it holds), plus the folder layout under it and the licence state. The admin
''' console and the message updater read the same file.
''' </summary>
<DataContract(Namespace:="")>
Public Class Settings

    ''' <summary>
    ''' Bit flags for ImportSettingsFromXml, so Rules Or UserFilters (3) takes both lists in one
    ''' call.
    ''' </summary>
    <Flags()>
    Public Enum SettingsItems
        Rules = 1
        UserFilters = 2
    End Enum

    ''' <summary>
    ''' Days a trial lasts from InstallDate; TrialDaysLeft and ValidToDate both count from it.
    ''' </summary>
    Public Const TrialDays As Integer = 30
    Private Const SettingsFileName As String = "settings.xml"
    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("Settings")
    ''' <summary>
    ''' Guards the lazy load in Instance and every Save, so two threads cannot load the file twice
    ''' or write it at the same time.
    ''' </summary>
    Private Shared ReadOnly _syncRoot As New Object
    ''' <summary>
    ''' Nothing until Instance first loads; only SetInstance replaces it, which is what raises
    ''' InstanceChanged.
    ''' </summary>
    Private Shared _instance As Settings

    ''' <summary>
    ''' Raised with (new, previous) whenever another Settings object becomes the instance.
    ''' </summary>
    Public Shared Event InstanceChanged(current As Settings, previous As Settings)

#Region " Stored values "
    ''' <summary>
    ''' Every Save overwrites this with Date.Now before serializing, so the stored value is the time
    ''' of the last write.
    ''' </summary>
    <DataMember()> Public Property SettingsVersion As Date
    <DataMember()> Public Property VersionInfo As String
    <DataMember()> Public Property AdminUser As String = "admin"
    ''' <summary>
    ''' Compared and replaced only through SetAdminPassword, which hashes with the same
    ''' Utils.GetMd5Hash.
    ''' </summary>
    <DataMember()> Public Property AdminPasswordHash As String = Utils.GetMd5Hash("admin")
    <DataMember()> Public Property Rules As New List(Of Rule)
    <DataMember()> Public Property UserFilters As New List(Of UserFilter)
    <DataMember()> Public Property WordFilters As New List(Of WordFilter)
    ''' <summary>
    ''' The default path is built from SettingsPath, so constructing any Settings, including the
    ''' defaults object used during deserialization, resolves the settings folder and creates it.
    ''' </summary>
    <DataMember()> Public Property DisclaimerOptions As New DisclaimerOptions With {.Path = Path.Combine(SettingsPath, "Disclaimer")}
    <DataMember()> Public Property QueueCount As Integer = 2
    <DataMember()> Public Property MaxProcessTime As Integer = 120
    <DataMember()> Public Property LogMaxDays As Integer = 30
    <DataMember()> Public Property LogMaxSize As Integer = 500
    <DataMember()> Public Property Language As String = "en"
    <DataMember()> Public Property ApplicationMode As String = String.Empty
    <DataMember()> Public Property ReceiveConnectorPort As Integer = 2525
    <DataMember()> Public Property CheckMaxMinQueue As Boolean
    <DataMember()> Public Property MaxQueue As Integer = 500
    <DataMember()> Public Property MinQueue As Integer = 100
    <DataMember()> Public Property SubmissionQueues As New List(Of String)
    <DataMember()> Public Property SchemaUser As String = String.Empty
    <DataMember()> Public Property SchemaUserPassword As String = String.Empty
    <DataMember()> Public Property SchemaUserDomain As String = String.Empty
    <DataMember()> Public Property SchemaMachine As String = String.Empty
    <DataMember()> Public Property ADRoots As New List(Of String)
    <DataMember()> Public Property InternalEmails As New List(Of String)
    <DataMember()> Public Property MaxDistribGroupMembersCount As Integer = 5
    <DataMember()> Public Property UseADCacheOnly As Boolean
    <DataMember()> Public Property CacheUpdaterTimeMinutes As Integer = 60
    <DataMember()> Public Property SearchContactsInAD As Boolean
    <DataMember()> Public Property AutoDiscoverUrl As String = String.Empty
    <DataMember()> Public Property CloudTenantId As String = String.Empty
    <DataMember()> Public Property CloudClientId As String = String.Empty
    <DataMember()> Public Property CloudClientSecret As String = String.Empty
    <DataMember()> Public Property SendReports As Boolean
    <DataMember()> Public Property ReportEmail As String = String.Empty
    <DataMember()> Public Property ErrorReportEmail As String = String.Empty
    <DataMember()> Public Property ReportFromEmail As String = "NOREPLY@mailvendor.example"
    <DataMember()> Public Property ReportPerMessage As Integer
    <DataMember()> Public Property ReportOnlySenders As New List(Of String)
    <DataMember()> Public Property ReportOnlySendersEnabled As Boolean
    <DataMember()> Public Property ReportsAttachOriginal As Boolean
    <DataMember()> Public Property VerboseCopyMessageToLog As Boolean
    <DataMember()> Public Property LicensedProductType As ProductType = ProductType.MailPolicy
    ''' <summary>
    ''' Each licence default comes from its own new LicensingOptions object.
    ''' </summary>
    <DataMember()> Public Property LicensedSerial As String = New LicensingOptions().LicensedSerial
    <DataMember()> Public Property LicensedUser As String = New LicensingOptions().LicensedUser
    <DataMember()> Public Property LicensedQuantity As Integer = 1
    <DataMember()> Public Property LicensedMaintenanceDate As Date = New LicensingOptions().LicensedMaintenanceDate
    <DataMember()> Public Property LicensedMaintenanceDuration As Integer
#End Region

#Region " Licence state "
    ''' <summary>
    ''' The day of the first start, kept encrypted with the version in VersionInfo.
    ''' </summary>
    Public ReadOnly Property InstallDate As Date
        Get
            Return Functions.GetVersionInstallDate(VersionInfo)
        End Get
    End Property

    ''' <summary>
    ''' Registered only with a serial that TryRegister accepted; it accepts none here, so whatever
    ''' serial settings.xml holds, this stays a trial.
    ''' </summary>
    Public ReadOnly Property IsTrialVersion As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property TrialDaysLeft As Integer
        Get
            If Not IsTrialVersion Then Return 0
            ' Whole days since InstallDate are subtracted from TrialDays and floored at 0.
            ' Installed 12 days ago gives 30 - 12 = 18; installed 45 days ago gives 0, not -15.
            Return Math.Max(0, TrialDays - CInt(Date.Today.Subtract(InstallDate.Date).TotalDays))
        End Get
    End Property

    Public ReadOnly Property IsDemoMode As Boolean
        Get
            ' Demo mode begins on the day TrialDaysLeft reaches 0, which is TrialDays days after
            ' InstallDate.
            Return IsTrialVersion AndAlso TrialDaysLeft = 0
        End Get
    End Property

    Public ReadOnly Property ValidToDate As Date
        Get
            ' For a trial the end is InstallDate plus TrialDays. Otherwise it is the maintenance
            ' date plus its duration in whole years, so a duration of 2 ends on the same calendar
            ' day two years later.
            If IsTrialVersion Then Return InstallDate.Date.AddDays(TrialDays)
            Return LicensedMaintenanceDate.AddYears(LicensedMaintenanceDuration)
        End Get
    End Property

    Public ReadOnly Property IsSupportExpired As Boolean
        Get
            ' Support counts as expired only from the day after ValidToDate; on ValidToDate itself
            ' it is still current.
            Return ValidToDate < Date.Today
        End Get
    End Property

    ''' <summary>
    ''' The newest version released up to ValidToDate.
    ''' </summary>
    Public ReadOnly Property MaxVersionToSupport As String
        Get
            ' A two-column table: column 0 holds the version and column 1 its release date as
            ' dd.MM.yyyy.
            Dim history = ApplicationVersionHistory
            ' The first row is the fallback when no release is on or before ValidToDate. The loop
            ' keeps the last qualifying row in table order, which is the newest only while the
            ' rows run in ascending date order.
            Dim result As String = history(0, 0)
            For i As Integer = 0 To history.GetLength(0) - 1
                If Date.ParseExact(history(i, 1), "dd.MM.yyyy", Nothing) <= ValidToDate Then result = history(i, 0)
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' No serial can be checked here, so none is taken and the licence state stays as it is.
    ''' </summary>
    Public Function TryRegister(serial As String, user As String, quantity As Integer, maintenanceDate As Date, maintenanceDuration As Integer, productType As ProductType) As Boolean
        Log.Warn("Registration refused: serial '{0}' for '{1}' is not valid.", serial, user)
        Return False
    End Function
#End Region

    Public Function SetAdminPassword(oldPassword As String, newPassword As String) As Boolean
        ' The old password is hashed and compared with the stored hash. On a mismatch nothing
        ' changes and nothing is written.
        If Utils.GetMd5Hash(oldPassword) <> AdminPasswordHash Then Return False
        AdminPasswordHash = Utils.GetMd5Hash(newPassword)
        ' Save writes Instance, not Me, so the new hash reaches disk only when this object is the
        ' current instance.
        Save()
        Return True
    End Function

#Region " Import, export "
    Public Function ExportSettingsToXml() As String
        Using writer As New StringWriter()
            ' Indent makes the export readable. This is the same text Save writes to settings.xml
            ' and TryLoadFromXml reads back.
            Using xml = XmlWriter.Create(writer, New XmlWriterSettings With {.Indent = True})
                Serializer.WriteObject(xml, Me)
            End Using
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Takes the chosen items from an exported settings text: with replace they take the place of
    ''' the current ones, otherwise items whose id is not here yet are added.
    ''' </summary>
    Public Sub ImportSettingsFromXml(xml As String, replace As Boolean, items As SettingsItems)
        ' TryLoadFromXml has already logged the cause of any failure; here it only surfaces as an
        ' ArgumentException.
        Dim source = TryLoadFromXml(xml)
        If source Is Nothing Then Throw New ArgumentException("The text holds no settings.")
        If items.HasFlag(SettingsItems.Rules) Then
            ' With replace the list is emptied first, so the id check below keeps the imported
            ' items. Without replace only new ids are added: current ids {1,2} plus imported {2,3}
            ' give {1,2,3}, and the existing 2 is kept unchanged.
            If replace Then Rules.Clear()
            Rules.AddRange(source.Rules.Where(Function(r) Not Rules.Any(Function(o) o.Id = r.Id)))
        End If
        If items.HasFlag(SettingsItems.UserFilters) Then
            If replace Then UserFilters.Clear()
            UserFilters.AddRange(source.UserFilters.Where(Function(f) Not UserFilters.Any(Function(o) o.Id = f.Id)))
        End If
        ' Like SetAdminPassword, this persists through Instance, so the import reaches disk only
        ' when this object is the instance.
        Save()
    End Sub

    Private Shared ReadOnly Property Serializer As DataContractSerializer
        Get
            ' A new serializer is built on each use. Because of the DataContract attributes with
            ' an empty namespace, only DataMember properties are read or written.
            Return New DataContractSerializer(GetType(Settings))
        End Get
    End Property

    ''' <summary>
    ''' Any failure, such as malformed XML, the wrong root element or a bad value, is logged and
    ''' returns Nothing, so callers test the result instead of catching. The result never becomes
    ''' the instance here.
    ''' </summary>
    Public Shared Function TryLoadFromXml(xml As String) As Settings
        Try
            Using reader = XmlReader.Create(New StringReader(xml))
                Return DirectCast(Serializer.ReadObject(reader), Settings)
            End Using
        Catch ex As Exception
            Log.Error(ex, "Settings could not be read")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataContractSerializer creates the object without running the constructor or property
    ''' initializers. So before members are read, every writable property is copied from a freshly
    ''' built Settings, and members missing from an older file keep their defaults instead of being
    ''' 0 or Nothing.
    ''' </summary>
    <OnDeserializing()>
    Private Sub OnDeserializing(context As StreamingContext)
        Dim defaults As New Settings
        For Each p In GetType(Settings).GetProperties().Where(Function(x) x.CanWrite)
            p.SetValue(Me, p.GetValue(defaults))
        Next
    End Sub
#End Region

#Region " Instance, load, save "
    Public Shared ReadOnly Property Instance As Settings
        Get
            SyncLock _syncRoot
                ' Loads on first access only, inside the lock. Save takes the same lock again
                ' during a first load, which works because SyncLock is re-entrant for the same
                ' thread.
                If _instance Is Nothing Then ImportFromFileWithoutSave(Location)
                Return _instance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reads the file (defaults when it is missing) and makes it the instance without writing it.
    ''' Only a new file is written, with the trial's start; an existing one without it is past its trial.
    ''' </summary>
    Public Shared Sub ImportFromFileWithoutSave(path As String)
        Dim loaded As Settings = Nothing
        Dim exists = File.Exists(path)
        ' An unreadable existing file falls back to defaults. They become the instance but are not
        ' written, so the file on disk stays as it was.
        If exists Then loaded = TryLoadFromXml(File.ReadAllText(path))
        SetInstance(If(loaded, New Settings))
        ' SetInstance has already run, so Save, which reads Instance, writes the new object
        ' instead of triggering another load.
        If Not exists Then
            _instance.VersionInfo = Functions.GetEncryptedVersionInfo(ApplicationVersion, Date.Today)
            Save()
        End If
    End Sub

    Private Shared Sub SetInstance(settings As Settings)
        Dim previous = _instance
        _instance = settings
        ' No event on the first load, when previous is Nothing, or when the same object is set
        ' again, as when Save is called with the current instance.
        If previous IsNot Nothing AndAlso previous IsNot settings Then RaiseEvent InstanceChanged(settings, previous)
    End Sub

    Public Shared Sub Save()
        Save(Location, Instance, True)
    End Sub

    ''' <summary>
    ''' Writes settings to path; with makeInstance they also become the instance.
    ''' </summary>
    Public Shared Sub Save(path As String, settings As Settings, makeInstance As Boolean)
        SyncLock _syncRoot
            ' The stamp goes onto the object passed in before it is serialized, so the file and
            ' the object carry the same SettingsVersion.
            settings.SettingsVersion = Date.Now
            ' IO.Path is spelled out because the parameter named path hides the Path class.
            EnsureDirectoryExist(IO.Path.GetDirectoryName(path))
            File.WriteAllText(path, settings.ExportSettingsToXml())
            ' The object becomes the instance only after WriteAllText succeeds; if the write
            ' throws, the previous instance stays.
            If makeInstance Then SetInstance(settings)
        End SyncLock
    End Sub

    Public Shared ReadOnly Property CurrentUser As String
        Get
            Return Environment.UserDomainName & "\" & Environment.UserName
        End Get
    End Property

    Public Shared Sub UpdateCurrentUser()
        Log.Info("Settings are used by {0}", CurrentUser)
    End Sub
#End Region

#Region " Folders "
    Public Shared ReadOnly Property ApplicationVersion As String
        Get
            Return modVersion.ApplicationVersion
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationVersionHistory As String(,)
        Get
            Return modVersion.ApplicationVersionHistory
        End Get
    End Property

    Public Shared ReadOnly Property AppPath As String
        Get
            ' The folder of the assembly that holds Settings; SettingsLocation.xml and the agent
            ' assembly are looked up there.
            Return Path.GetDirectoryName(GetType(Settings).Assembly.Location)
        End Get
    End Property

    Public Shared Function EnsureDirectoryExist(path As String) As String
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
        Return path
    End Function

    Private Shared Function Folder(ParamArray names As String()) As String
        ' Joins SettingsPath with the names and creates the folder on each access, e.g.
        ' Folder("SmtpPickup", "Failed") yields SmtpPickup\Failed under the settings folder.
        Return EnsureDirectoryExist(Path.Combine({SettingsPath}.Concat(names).ToArray()))
    End Function

    ''' <summary>
    ''' The data folder under the common application data; SettingsLocation.xml beside the program
    ''' (written by MPSettingsPathXMLWriter) can point elsewhere.
    ''' </summary>
    Public Shared ReadOnly Property ProgramDataPath As String
        Get
            Return EnsureDirectoryExist(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GALVENO", "MailPolicy"))
        End Get
    End Property

    Public Shared ReadOnly Property SettingsPath As String
        Get
            ' The location is resolved once per process and cached, so edits to
            ' SettingsLocation.xml apply only after a restart. The folder itself is re-created on
            ' each access if it has gone.
            If _settingsPath Is Nothing Then
                Dim pointer = Path.Combine(AppPath, "SettingsLocation.xml")
                _settingsPath = If(File.Exists(pointer), MPSettingsPathXMLReader(pointer), ProgramDataPath)
            End If
            Return EnsureDirectoryExist(_settingsPath)
        End Get
    End Property
    Private Shared _settingsPath As String

    Public Shared ReadOnly Property Location As String
        Get
            Return Path.Combine(SettingsPath, SettingsFileName)
        End Get
    End Property

    Public Shared ReadOnly Property DisclaimerPath As String
        Get
            ' Reading this loads Instance when needed. The folder comes from the stored
            ' DisclaimerOptions, which may differ from the default under SettingsPath.
            Return Instance.DisclaimerOptions.Path
        End Get
    End Property

    Public Shared ReadOnly Property CiSignSettings As clsCISignSettings
        Get
            Dim file = Path.Combine(SettingsPath, "GALVENO-Sign.xml")
            ' Read from disk on every access, with no caching; a missing file gives a new default
            ' clsCISignSettings.
            Return If(IO.File.Exists(file), clsCISignXML.XMLReaderCISign(file), New clsCISignSettings)
        End Get
    End Property

    Public Shared ReadOnly Property LogsPath As String
        Get
            Return Folder("Logs")
        End Get
    End Property

    Public Shared ReadOnly Property QueuePath As String
        Get
            Return Folder("Queue")
        End Get
    End Property

    Public Shared ReadOnly Property UpdaterPath As String
        Get
            Return Folder("Updater")
        End Get
    End Property

    Public Shared ReadOnly Property ProcessTempPath As String
        Get
            Return Folder("Temp")
        End Get
    End Property

    Public Shared ReadOnly Property TempPickupPath As String
        Get
            Return Folder("TempPickup")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpSenderPickup As String
        Get
            Return Folder("SmtpPickup")
        End Get
    End Property

    Public Shared ReadOnly Property SmtpSenderPickupFailed As String
        Get
            Return Folder("SmtpPickup", "Failed")
        End Get
    End Property

    ''' <summary>
    ''' The transport agent's assembly, installed beside the program.
    ''' </summary>
    Public Shared ReadOnly Property AgentPath As String
        Get
            Return Path.Combine(AppPath, "GALVENO.MailPolicy.TransportAgent.dll")
        End Get
    End Property

    Public Shared ReadOnly Property AdCacheFileDirectory As String
        Get
            Return Folder("ADCache")
        End Get
    End Property

    Public Const AdCacheFileSearchPattern As String = "adcache_*.zip"

    Public Shared Function AdCacheFilename(time As Date) As String
        ' The timestamp runs from year down to second on a 24-hour clock, so names sort in time
        ' order and match AdCacheFileSearchPattern. Two caches made within the same second get the
        ' same name.
        Return Path.Combine(AdCacheFileDirectory, "adcache_" & time.ToString("yyyyMMddHHmmss") & ".zip")
    End Function

    ''' <summary>
    ''' A test hook: while this file holds a number, ADControllerFactory fails that many connects.
    ''' </summary>
    Public Shared ReadOnly Property AdForceErrorFile As String
        Get
            Return Path.Combine(SettingsPath, "adforceerror.txt")
        End Get
    End Property
#End Region

End Class
