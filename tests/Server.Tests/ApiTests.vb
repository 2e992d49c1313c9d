Imports System.IO
Imports System.Net
Imports GALVENO.MailPolicy.Core.Filters
Imports ServiceStack.ServiceClient.Web
Imports Rule = GALVENO.MailPolicy.Core.Rule

''' <summary>
''' The HTTP API as the admin console calls it: Core's ApiServer against the started server.
''' A restart is played by reading settings.xml back (ImportFromFileWithoutSave), as the server does at start.
''' </summary>
<Collection("Server")>
Public Class ApiTests
    Implements IClassFixture(Of RunningServer), IDisposable

    Private Const Url As String = "http://localhost:32345/"
    ''' <summary>
    ''' xUnit builds one instance per test, so the snapshot is taken before each test. Exporting and
    ''' parsing back yields a separate object that later API changes do not touch.
    ''' </summary>
    Private ReadOnly _before As Settings = Settings.TryLoadFromXml(Settings.Instance.ExportSettingsToXml())

    ''' <summary>
    ''' The fixture is taken only so that the server is running before any test.
    ''' </summary>
    Public Sub New(server As RunningServer)
    End Sub

    ''' <summary>
    ''' Puts the settings back through the API: a new instance with other AD credentials would restart the processors.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each setter goes through the API, so the restored values are saved the same way the
        ' tests saved theirs. Mail processing is switched on last, in case a test left it off.
        Dim api = SignedIn()
        api.SetRules(_before.Rules)
        api.SetUserFilters(_before.UserFilters)
        api.SetWordFilters(_before.WordFilters)
        api.SetSystemOptions(New SystemOptions With {.Processes = _before.QueueCount})
        api.SetReportingPotions(New ReportingOptions With {.SendReports = _before.SendReports, .ReportEmail = _before.ReportEmail, .ReportOnlySenders = _before.ReportOnlySenders})
        api.SetActiveDirectoryOptions(New ActiveDirectoryOptions With {.SchemaUser = _before.SchemaUser, .SchemaUserPassword = _before.SchemaUserPassword, .SchemaUserDomain = _before.SchemaUserDomain,
            .SchemaUserDomainController = _before.SchemaMachine, .ADRoots = _before.ADRoots, .InternalEmails = _before.InternalEmails, .MaxDistribGroupMembersCount = _before.MaxDistribGroupMembersCount})
        api.SetDisclaimerOptions(_before.DisclaimerOptions)
        api.SetExchangeOptions(New ExchangeOptions With {.AutoDiscoverUrl = _before.AutoDiscoverUrl})
        api.SetMailProcessing(True)
    End Sub

    ''' <summary>
    ''' Every test signs in with "admin" by default, so a test that changes the password must set it
    ''' back.
    ''' </summary>
    Private Shared Function SignedIn(Optional password As String = "admin") As ApiServer
        Dim result As New ApiServer()
        Assert.True(result.Login(Url, "admin", password))
        Return result
    End Function

    ''' <summary>
    ''' Reloads settings.xml without saving, so only what the API wrote to the file survives. Checks
    ''' made after Restart prove that a value was stored, not just held in memory.
    ''' </summary>
    Private Shared Sub Restart()
        Settings.ImportFromFileWithoutSave(Settings.Location)
    End Sub

    ''' <summary>
    ''' Runs the request, requires a WebServiceException, and returns its status code.
    ''' </summary>
    Private Shared Function Refusal(request As System.Action) As HttpStatusCode
        Return CType(Assert.Throws(Of WebServiceException)(request).StatusCode, HttpStatusCode)
    End Function

    ''' <summary>
    ''' A failed login leaves the client without a session, so each call answers 401. The refused
    ''' switch-off leaves mail processing enabled, as a signed-in client then sees.
    ''' </summary>
    <Fact>
    Public Sub LoginIsRefusedWithAWrongPasswordAndRoutesWithoutLogin()
        Dim api As New ApiServer()
        Assert.False(api.Login(Url, "admin", "wrong"))
        Assert.Equal(HttpStatusCode.Unauthorized, Refusal(Sub() api.GetRules()))
        Assert.Equal(HttpStatusCode.Unauthorized, Refusal(Sub() api.SetMailProcessing(False)))
        Assert.True(SignedIn().GetTransportAgentInfo().IsMailProcessingEnabled)
    End Sub

    ''' <summary>
    ''' The change must check the old password and persist across a restart. The last step restores
    ''' "admin" for the other tests.
    ''' </summary>
    <Fact>
    Public Sub ChangeLoginNeedsTheOldPasswordAndTakesTheNewOne()
        Dim api = SignedIn()
        Assert.False(api.ChangeLogin("wrong", "s3cret"))
        Assert.True(api.ChangeLogin("admin", "s3cret"))
        Restart()
        Assert.False(New ApiServer().Login(Url, "admin", "admin"))
        Assert.True(SignedIn("s3cret").ChangeLogin("s3cret", "admin"))
    End Sub

    ''' <summary>
    ''' String arrays let several fields be compared in one assertion. The Id and Enabled False must
    ''' both survive the restart.
    ''' </summary>
    <Fact>
    Public Sub RulesAndFiltersArePutSavedAndReadBack()
        Dim api = SignedIn()
        Dim rule As New Rule With {.Name = "Footer", .Enabled = False}
        rule.Actions.Add(New AddDisclaimerAction())
        api.SetRules({rule})
        api.SetUserFilters({New UserFilter With {.Name = "Sales", .UseEmailMasks = True, .EmailMasks = New ComponentModel.BindingList(Of String) From {"*@sales.example"}}})
        Dim words As New WordFilter With {.Name = "Secret", .WordScore = 3}
        words.Items.Add(New WordFilterItem With {.Word = "confidential", .Score = 2})
        api.SetWordFilters({words})
        Restart()

        Dim stored = api.GetRules().Single()
        Assert.Equal({rule.Id, "Footer", "False"}, {stored.Id, stored.Name, stored.Enabled.ToString()})
        Assert.IsType(Of AddDisclaimerAction)(stored.Actions.Single())
        Assert.Equal("*@sales.example", api.GetUserFilters().Single().EmailMasks.Single())
        Dim storedWords = api.GetWordFilters().Single()
        Assert.Equal({"Secret", "3", "confidential", "2"}, {storedWords.Name, storedWords.WordScore.ToString(), storedWords.Items.Single().Word, storedWords.Items.Single().Score.ToString()})
    End Sub

    ''' <summary>
    ''' Each option group is set to non-default values, reloaded from the file, and read back
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub OptionsArePutSavedAndReadBack()
        Dim api = SignedIn()
        api.SetSystemOptions(New SystemOptions With {.Processes = 3})
        api.SetReportingPotions(New ReportingOptions With {.SendReports = True, .ReportEmail = "admin@corp.example", .ReportOnlySenders = New List(Of String) From {"alice@corp.example"}})
        api.SetActiveDirectoryOptions(New ActiveDirectoryOptions With {.SchemaUser = "svc", .SchemaUserDomainController = "dc1.corp.example", .ADRoots = New List(Of String) From {"DC=corp,DC=example"}, .InternalEmails = New List(Of String) From {"corp.example"}, .MaxDistribGroupMembersCount = 9})
        api.SetDisclaimerOptions(New DisclaimerOptions With {.Path = Path.Combine(RunningServer.DataPath, "OtherDisclaimers")})
        api.SetExchangeOptions(New ExchangeOptions With {.AutoDiscoverUrl = "mail.corp.example"})
        Restart()

        Assert.Equal(3, api.GetSystemOptions().Processes)
        Dim reporting = api.GetReportingPotions()
        Assert.Equal({"True", "admin@corp.example", "alice@corp.example"}, {reporting.SendReports.ToString(), reporting.ReportEmail, reporting.ReportOnlySenders.Single()})
        Dim storedAd = api.GetActiveDirectoryOptions()
        Assert.Equal({"svc", "dc1.corp.example", "DC=corp,DC=example", "corp.example", "9"}, {storedAd.SchemaUser, storedAd.SchemaUserDomainController, storedAd.ADRoots.Single(), storedAd.InternalEmails.Single(), storedAd.MaxDistribGroupMembersCount.ToString()})
        Assert.Equal(Path.Combine(RunningServer.DataPath, "OtherDisclaimers"), api.GetDisclaimerOptions().Path)
        Assert.Equal("mail.corp.example", api.GetExchangeOptions().AutoDiscoverUrl)
    End Sub

    ''' <summary>
    ''' Setting a serial through the API leaves the trial in place: the serial stays the default and
    ''' never reaches the file.
    ''' </summary>
    <Fact>
    Public Sub LicensingShowsTheTrialAndRefusesASerial()
        Dim api = SignedIn()
        api.SetLicensingOptions(New LicensingOptions With {.LicensedSerial = "ABCDE-12345-FGHIJ-67890", .LicensedUser = "Corp", .LicensedQuantity = 50})
        Dim licence = api.GetLicensingOptions()
        Assert.True(licence.IsTrialVersion)
        Assert.Equal(New LicensingOptions().LicensedSerial, licence.LicensedSerial)
        ' ValidToDate is InstallDate plus TrialDays, and TrialDaysLeft subtracts whole days since
        ' install, so ten days after install it is TrialDays − 10.
        Assert.Equal(Settings.Instance.InstallDate.AddDays(Settings.TrialDays), licence.ValidToDate)
        Assert.Equal(Settings.TrialDays - (Date.Today - Settings.Instance.InstallDate).Days, licence.TrialDaysLeft)
        Assert.False(licence.IsDemoMode)
        Assert.Equal(Settings.ApplicationVersion, licence.MaxVersionToSupport)
        Assert.DoesNotContain("ABCDE", File.ReadAllText(Settings.Location))
    End Sub

    ''' <summary>A restart on settings.xml as edit leaves it; check gets the licence then, and the file is put back.</summary>
    Private Shared Sub RestartOnEditedSettings(edit As Func(Of String, String), check As Action(Of LicensingOptions))
        ' The file is edited, reloaded and checked. Finally writes the original text back and
        ' reloads it, so a failing check cannot leave the edited settings to later tests.
        Dim xml = File.ReadAllText(Settings.Location)
        Try
            File.WriteAllText(Settings.Location, edit(xml))
            Settings.ImportFromFileWithoutSave(Settings.Location)
            check(SignedIn().GetLicensingOptions())
        Finally
            File.WriteAllText(Settings.Location, xml)
            Settings.ImportFromFileWithoutSave(Settings.Location)
        End Try
    End Sub

    ''' <summary>A restart on a settings.xml edited by hand: a serial written into it stays a trial.</summary>
    <Fact>
    Public Sub AHandWrittenSerialStaysATrial()
        ' The hand-written serial is reported as given but still counts as a trial, not demo mode.
        RestartOnEditedSettings(Function(xml) xml.Replace(New LicensingOptions().LicensedSerial, "ABCDE-FGHIJ-KLMNO-PQRST"),
            Sub(licence) Assert.Equal({"ABCDE-FGHIJ-KLMNO-PQRST", "True", "False"}, {licence.LicensedSerial, licence.IsTrialVersion.ToString(), licence.IsDemoMode.ToString()}))
    End Sub

    ''' <summary>A restart on a settings.xml whose trial start was removed starts no new trial.</summary>
    <Fact>
    Public Sub ASettingsFileWithoutTheTrialStartIsPastItsTrial()
        ' With VersionInfo emptied, the server reports demo mode with zero days left, and the
        ' reload writes no new value into the element.
        RestartOnEditedSettings(Function(xml) Text.RegularExpressions.Regex.Replace(xml, "<VersionInfo>[^<]*</VersionInfo>", "<VersionInfo></VersionInfo>"),
            Sub(licence)
                Assert.Equal({"True", "0"}, {licence.IsDemoMode.ToString(), licence.TrialDaysLeft.ToString()})
                Assert.Contains("<VersionInfo></VersionInfo>", File.ReadAllText(Settings.Location))
            End Sub)
    End Sub

    ''' <summary>
    ''' EXCHANGE_SHELL_STATE names the file that records the transport agent's state, and switching
    ''' processing off must mark the agent disabled there. Processing is switched back on at the
    ''' end.
    ''' </summary>
    <Fact>
    Public Sub MailProcessingSwitchesTheTransportAgentInTheShell()
        Dim api = SignedIn()
        Dim shellState = Environment.GetEnvironmentVariable("EXCHANGE_SHELL_STATE")
        api.SetMailProcessing(False)
        Assert.False(api.GetTransportAgentInfo().IsMailProcessingEnabled)
        Assert.Contains("Identity=""CIMailPolicyAgent"" Enabled=""false""", File.ReadAllText(shellState))
        api.SetMailProcessing(True)
        Assert.True(api.GetTransportAgentInfo().IsMailProcessingEnabled)
    End Sub

    ''' <summary>
    ''' Statistics are reset first so counting starts at zero, and the counters are bumped through
    ''' ServerDb directly. One processed and one skipped message show as 1 in the total, hour and
    ''' 24-hour figures, with 0 errors. Resetting also empties the mail flow items.
    ''' </summary>
    <Fact>
    Public Sub InfoCountsMessagesUntilTheStatisticsAreReset()
        Dim api = SignedIn()
        api.ResetStatistic()
        ServerDb.IncrementProcessedMessageCounter(Date.Now)
        ServerDb.IncrementSkippedMessagesCounter()
        Dim info = api.GetServerInfo()
        Assert.Equal({Settings.ApplicationVersion, Environment.MachineName}, {info.ApplicationVersion, info.ServerName})
        Assert.Equal({1L, 1L, 1L, 0L}, {info.Statistics.ProcessedMessages.Value, info.Statistics.ProcessedMessagesHour.Value, info.Statistics.SkippedMessages24Hour.Value, info.Statistics.Errors.Value})
        api.ResetStatistic()
        Assert.Equal(0L, api.GetServerInfo().Statistics.ProcessedMessages.Value)
        Assert.Empty(api.GetMailFlowItems())
    End Sub

    ''' <summary>
    ''' Importing with False adds the exported rule after the current one ("Later", "Exported").
    ''' Importing with True replaces the list, and the result survives a restart.
    ''' </summary>
    <Fact>
    Public Sub SettingsExportImportsAddingOrReplacing()
        Dim api = SignedIn()
        api.SetRules({New Rule With {.Name = "Exported"}})
        Dim xml = api.ExportSettingsToXML()
        api.SetRules({New Rule With {.Name = "Later"}})
        api.ImportSettingsToXML(xml, False)
        Assert.Equal({"Later", "Exported"}, api.GetRules().Select(Function(r) r.Name))
        api.ImportSettingsToXML(xml, True)
        Restart()
        Assert.Equal({"Exported"}, api.GetRules().Select(Function(r) r.Name))
    End Sub

    <Fact>
    Public Sub TestDisclaimerDropsTheDisclaimedTestMailIntoThePickup()
        Dim pickup = New ADControllerFactory().GetADController().GetDomainExchangeServers().OfType(Of ActiveDirectory.ADExchangeServer2007).Single(Function(x) x.Name = Environment.MachineName).PickupDirectory
        Dim receiver As New SmtpReceiver(Settings.Instance.ReceiveConnectorPort, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword, Path.Combine(RunningServer.DataPath, "disclaimer-test"))
        receiver.Start()
        Try
            Dim text = Path.Combine(RunningServer.DataPath, "test-disclaimer.txt")
            File.WriteAllText(text, "Sent by @@displayName")
            Dim subject = "Disclaimer test " & Guid.NewGuid().ToString("N")
            Assert.True(SignedIn().TestDisclaimer(New TestDisclaimerOptions With {.From = "alice@corp.example", .To = New List(Of String) From {"bob@corp.example"},
                .Subject = subject, .Body = "Hello", .Disclaimer = Helper.XmlSerialize(New Disclaimer With {.TextDisclaimer = text})}))
            Dim mail = Directory.GetFiles(pickup).Select(Function(f) MimeKit.MimeMessage.Load(f)).Single(Function(m) m.Subject = subject)
            Assert.Equal("bob@corp.example", mail.To.Mailboxes.Single().Address)
            Assert.Equal("Hello" & vbLf & "Sent by Alice Smith", mail.BodyParts.OfType(Of MimeKit.TextPart)().Single().Text)
        Finally
            receiver.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A malformed import is refused with 400 and a null options body with 500, and neither changes
    ''' the stored Processes value.
    ''' </summary>
    <Fact>
    Public Sub ABadRequestIsRefusedAndChangesNothing()
        Dim api = SignedIn()
        Dim processes = api.GetSystemOptions().Processes
        Assert.Equal(HttpStatusCode.BadRequest, Refusal(Sub() api.ImportSettingsToXML("<no-settings/>", True)))
        Assert.Equal(HttpStatusCode.InternalServerError, Refusal(Sub() api.SetSystemOptions(Nothing)))
        Assert.Equal(processes, api.GetSystemOptions().Processes)
    End Sub
End Class
