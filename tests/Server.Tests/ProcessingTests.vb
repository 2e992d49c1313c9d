Imports System.IO
Imports System.Threading
Imports Autofac
Imports GALVENO.MailPolicy.Core.Conditions
Imports Action = GALVENO.MailPolicy.Core.Action
Imports Rule = GALVENO.MailPolicy.Core.Rule

''' <summary>
''' The transport agent's calls as the MessageProcessor pipe hands them to MessageProcessorServiceWrapper,
''' against the started server, the directory stand-in and an SMTP receiver on the receive connector's port.
''' The mails are the example agent's (examples/TransportAgent/mails).
''' </summary>
<Collection("Server")>
Public Class ProcessingTests
    Implements IClassFixture(Of RunningServer), IDisposable

    ''' <summary>
    ''' Read when the instance is built, before the constructor changes anything; Dispose saves it
    ''' back, so each test starts from the same settings.
    ''' </summary>
    Private ReadOnly _before As String = Settings.Instance.ExportSettingsToXml()
    ''' <summary>
    ''' A new folder for each test instance, because the tests count the files in it and expect only
    ''' their own mails there.
    ''' </summary>
    Private ReadOnly _received As String = Path.Combine(RunningServer.DataPath, "received-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _receiver As SmtpReceiver
    Private ReadOnly _agent As IMessageProcessorService

    ''' <summary>
    ''' Builds the rules every test here relies on: a disclaimer only for outbound mail, a "[Corp]"
    ''' subject prefix for all directions except subjects with "Automatic reply", and a copy to
    ''' carol only for inbound mail.
    ''' </summary>
    Public Sub New(server As RunningServer)
        Dim s = Settings.TryLoadFromXml(_before)
        s.InternalEmails = New List(Of String) From {"corp.example"}
        s.ReportEmail = "postmaster@corp.example"
        ' With ReportEmail set, the tests expect a "Message report" to postmaster in the pickup
        ' folder after each message.
        s.ReportPerMessage = 1
        Dim disclaimer = Path.Combine(RunningServer.DataPath, "disclaimer.txt")
        ' The tests expect this template to end the text body as "Alice Smith, Sales Manager" for
        ' the sender alice, so both placeholders are filled from a directory entry.
        File.WriteAllText(disclaimer, "@@displayName, ##title")
        s.Rules = New List(Of Rule) From {
            New Rule With {.Name = "Disclaimer", .RuleDirection = MessageDirection.Outbound,
                .Actions = New List(Of Action) From {New AddDisclaimerAction With {.UpdateSentItems = True, .Disclaimer = New Disclaimer With {.TextDisclaimer = disclaimer}}}},
            New Rule With {.Name = "Subject", .RuleDirection = MessageDirection.Internal Or MessageDirection.Outbound Or MessageDirection.Inbound,
                .Actions = New List(Of Action) From {New ChangeSubjectAction With {.NewSubject = "[Corp] @@subject"}},
                .Exceptions = New List(Of Condition) From {New SubjectTextCondition With {.SearchList = New List(Of String) From {"Automatic reply"}}}},
            New Rule With {.Name = "Copy", .RuleDirection = MessageDirection.Inbound,
                .Actions = New List(Of Action) From {New SendCopyOfOriginalMessageAction With {.Recipients = New List(Of String) From {"carol@corp.example"}}}}}
        ' Saved before the receiver and the wrapper are created, so both start with these
        ' settings.
        Settings.Save(Settings.Location, s, True)
        ' Takes SMTP on the receive connector's port with the schema user's credentials and writes
        ' each mail it gets as one file in _received.
        _receiver = New SmtpReceiver(s.ReceiveConnectorPort, s.SchemaUser, s.SchemaUserPassword, _received)
        _receiver.Start()
        _agent = New MessageProcessorServiceWrapper()
    End Sub

    ''' <summary>
    ''' Stops the receiver before the settings are restored. The service state is reset because one
    ''' test sets it to StopPending.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _receiver.Stop()
        Program.ServiceState = ServiceProcess.ServiceControllerStatus.Running
        ' The senders and recipients of the last five minutes are kept for the whole process (the API's
        ' MailFlowItems); the mails of these tests are not left there for other tests.
        DirectCast(GetType(MessageProcessor2).GetField("MailFlowItems", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), IList).Clear()
        ' Restores the snapshot; rules added by single tests go with it.
        Settings.Save(Settings.Location, Settings.TryLoadFromXml(_before), True)
    End Sub

    ''' <summary>
    ''' Climbs from the test output folder to the folder holding BackEnd.slnx. If none is found,
    ''' GetDirectoryName ends with Nothing and Path.Combine throws.
    ''' </summary>
    Private Shared Function Mail(name As String) As Byte()
        Dim folder = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "BackEnd.slnx"))
            folder = Path.GetDirectoryName(folder)
        End While
        Return File.ReadAllBytes(Path.Combine(folder, "examples", "TransportAgent", "mails", name))
    End Function

    ''' <summary>
    ''' A new MessageId per call, so the same mail can be started more than once without clashes.
    ''' </summary>
    Private Function Start(sender As String, ParamArray recipients As String()) As StartMessageProcessResponse
        Return _agent.StartMessageProcess(New StartMessageProcessRequest With {.MessageId = "<" & Guid.NewGuid().ToString() & "@corp.example>",
            .Sender = New ServerAddressItem(sender), .Recipients = recipients.Select(Function(r) New ServerAddressItem(r)).ToList()})
    End Function

    Private Function Process(mailName As String, sender As String, ParamArray recipients As String()) As ProcessMessageResponseNew
        Dim started = Start(sender, recipients)
        ' ProcessMessage below only works on a ProcessId whose start returned Start.
        Assert.Equal(ProcessState.Start, started.State)
        Return _agent.ProcessMessage(New ProcessMessageRequestNew With {.ProcessId = started.ProcessId, .Message = Mail(mailName)})
    End Function

    ''' <summary>
    ''' Polls every 200 ms until the value is not Nothing or the time is up. On timeout it returns
    ''' the last value, which can be Nothing; 20 seconds gives about 100 polls.
    ''' </summary>
    Private Shared Function WaitFor(Of T)(value As Func(Of T), seconds As Integer) As T
        Dim until = Date.Now.AddSeconds(seconds)
        Dim result = value()
        While result Is Nothing AndAlso Date.Now < until
            Thread.Sleep(200)
            result = value()
        End While
        Return result
    End Function

    <Fact>
    Public Sub MailIsChangedPerRecipientSentReportedAndLeftForTheUpdater()
        ' One finished ProcessMessage must raise this counter by exactly one.
        Dim processed = ServerDb.Processed
        ' bob is internal and dave external, so only dave's version takes the outbound disclaimer;
        ' dave's generated mail is then the one with him as its only recipient.
        Dim started = Start("alice@corp.example", "bob@corp.example", "dave@partner.example")
        Dim result = _agent.ProcessMessage(New ProcessMessageRequestNew With {.ProcessId = started.ProcessId, .Message = Mail("1-plain.eml")})
        Assert.Equal(ProcessState.FinishProcess, result.State)
        Assert.Equal(processed + 1, ServerDb.Processed)

        Dim external = result.GeneratedMails.Single(Function(g) g.Recipients.Single().Email = "dave@partner.example")
        ' GetMessage returns the bytes of one generated mail, chosen by the process and the mail's
        ' Id.
        Dim fetched = MimeKit.MimeMessage.Load(New MemoryStream(_agent.GetMessage(New GetMessageRequest With {.ProcessId = started.ProcessId, .Id = external.Id}).Message))
        Assert.Equal("[Corp] Quarterly figures", fetched.Subject)
        Assert.EndsWith("Alice Smith, Sales Manager", fetched.TextBody.TrimEnd())
        ' The generated mail's Id is carried in this header.
        Assert.Contains(external.Id.ToString(), fetched.Headers("X-GALVENO-MailPolicy-Key"))

        ' Sending by Id delivers the stored version; the receiver's file starts with the envelope
        ' sender and then the recipient.
        _agent.SendMessage(New SendMessageRequest With {.ProcessId = started.ProcessId, .Id = external.Id})
        Dim sent = File.ReadAllText(Directory.GetFiles(_received).Single())
        Assert.StartsWith("Return-Path: <alice@corp.example>" & vbCrLf & "X-Receiver: dave@partner.example" & vbCrLf, sent)
        Assert.Contains("Subject: [Corp] Quarterly figures", sent)
        ' Without an Id, the given bytes go to the given sender and recipients; there are two
        ' files now, hence Contains rather than Single.
        _agent.SendMessage(New SendMessageRequest With {.ProcessId = started.ProcessId, .Message = Mail("1-plain.eml"),
            .Sender = New AddressItem("alice@corp.example"), .Recipients = {New AddressItem("erin@customer.example")}})
        Assert.Contains(Directory.GetFiles(_received), Function(f) File.ReadAllText(f).Contains("X-Receiver: erin@customer.example"))

        ' The pickup folder of the Exchange server on this machine. Files that are already there,
        ' and in the updater folder, are listed first so that only new ones count.
        Dim pickup = New ADControllerFactory().GetADController().GetDomainExchangeServers().OfType(Of ActiveDirectory.ADExchangeServer2007).Single(Function(x) x.Name = Environment.MachineName).PickupDirectory
        Dim before = Directory.GetFiles(pickup).Concat(Directory.GetFiles(Settings.UpdaterPath)).ToList()
        ' Ending the process is what brings the report to postmaster and the updater's .data zip;
        ' both appear later, hence the waits.
        _agent.EndMessageProcess(New EndMessageProcessRequest With {.ProcessId = started.ProcessId})
        Dim report = WaitFor(Function() Directory.GetFiles(pickup).Except(before).FirstOrDefault(), 20)
        Assert.Contains("Subject: Message report", File.ReadAllText(report))
        Assert.Contains("X-Receiver: postmaster@corp.example", File.ReadAllText(report))
        Dim data = WaitFor(Function() Directory.GetFiles(Settings.UpdaterPath, "*.data").Except(before).FirstOrDefault(), 10)
        ' The updater file is a zip that must hold the body and the update description.
        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(data)
            Assert.NotNull(zip.GetEntry("body.txt"))
            Assert.NotNull(zip.GetEntry("updateInfo.xml"))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ADisclaimerTakesTheValuesOfTheDirectoryEntryItsHeaderNames(oneCall As Boolean)
        ' Rules(0) is the constructor's disclaimer rule. With a header name set, the values come
        ' from the entry named in that header, here Bob's, not from the sender Alice.
        DirectCast(Settings.Instance.Rules(0).Actions(0), AddDisclaimerAction).Disclaimer.HeaderName = "X-Owner"
        ' The header line is placed before the mail's bytes, so it becomes the mail's first
        ' header.
        Dim owned = Text.Encoding.ASCII.GetBytes("X-Owner: CN=Bob Jones,OU=Staff,DC=corp,DC=example" & vbCrLf).Concat(Mail("1-plain.eml")).ToArray()
        Dim fetched As MimeKit.MimeMessage
        If oneCall Then
            Assert.True(New TransportAgentServiceWrapper().ProcessMessage(New ProcessMessageRequest With {.MessageId = "<ta-4@corp.example>", .Message = owned,
                .Sender = New AddressItem("alice@corp.example"), .Recipients = {New AddressItem("erin@customer.example")}}).Processed)
            ' erin is the only recipient and the copy rule is inbound only, so exactly one file
            ' arrives.
            fetched = MimeKit.MimeMessage.Load(Directory.GetFiles(_received).Single())
        Else
            Dim started = Start("alice@corp.example", "erin@customer.example")
            Dim result = _agent.ProcessMessage(New ProcessMessageRequestNew With {.ProcessId = started.ProcessId, .Message = owned})
            fetched = MimeKit.MimeMessage.Load(New MemoryStream(_agent.GetMessage(New GetMessageRequest With {.ProcessId = started.ProcessId, .Id = result.GeneratedMails.Single().Id}).Message))
        End If
        Assert.EndsWith("Bob Jones, Account Executive", fetched.TextBody.TrimEnd())
    End Sub

    ''' <summary>
    ''' The older endpoint: the whole mail in one call; the rules run per recipient with the sender's AD
    ''' values, the server sends each version and reports the message.
    ''' </summary>
    <Fact>
    Public Sub TransportAgentServiceProcessesAndSendsTheMail()
        Dim agent As New TransportAgentServiceWrapper()
        Assert.Equal(TransportAgentServiceState.Ready, agent.GetState())
        Dim pickup = New ADControllerFactory().GetADController().GetDomainExchangeServers().OfType(Of ActiveDirectory.ADExchangeServer2007).Single(Function(x) x.Name = Environment.MachineName).PickupDirectory
        Dim before = Directory.GetFiles(pickup)
        Dim result = agent.ProcessMessage(New ProcessMessageRequest With {.MessageId = "<ta-1@corp.example>", .Message = Mail("1-plain.eml"),
            .Sender = New AddressItem("alice@corp.example"), .Recipients = {New AddressItem("bob@corp.example"), New AddressItem("erin@customer.example")}})
        ' Both recipients get a changed version: bob through the subject rule and erin through the
        ' subject rule and the disclaimer, so none is clean.
        Assert.Equal({"True", "", "0"}, {result.Processed.ToString(), result.ProcessError, result.CleanRecipients.Length.ToString()})
        ' Keyed by each file's second line, the X-Receiver line that follows Return-Path.
        Dim sent = Directory.GetFiles(_received).ToDictionary(Function(f) File.ReadLines(f).ElementAt(1), Function(f) MimeKit.MimeMessage.Load(f))
        Assert.Equal({"X-Receiver: bob@corp.example", "X-Receiver: erin@customer.example"}, sent.Keys.OrderBy(Function(k) k))
        Assert.EndsWith("Alice Smith, Sales Manager", sent("X-Receiver: erin@customer.example").TextBody.TrimEnd())
        Assert.Equal("[Corp] Quarterly figures", sent("X-Receiver: bob@corp.example").Subject)
        ' The disclaimer rule is outbound only, so the internal recipient's body has no title.
        Assert.DoesNotContain("Sales Manager", sent("X-Receiver: bob@corp.example").TextBody)
        Dim report = WaitFor(Function() Directory.GetFiles(pickup).Except(before).FirstOrDefault(), 20)
        Assert.Contains("Subject: Message report", File.ReadAllText(report))
    End Sub

    <Fact>
    Public Sub TransportAgentServiceTakesARuleWhoseMessageClassesHaveAWildcard()
        ' An internal rule that matches message classes by "IPM.*". The mail to bob must come out
        ' with the "[Note]" prefix alone.
        Settings.Instance.Rules.Add(New Rule With {.Name = "Notes", .RuleDirection = MessageDirection.Internal, .UseCustomMessageClasses = True,
            .CustomMessageClasses = New List(Of String) From {"IPM.*"}, .Actions = New List(Of Action) From {New ChangeSubjectAction With {.NewSubject = "[Note] @@subject"}}})
        Dim result = New TransportAgentServiceWrapper().ProcessMessage(New ProcessMessageRequest With {.MessageId = "<ta-3@corp.example>", .Message = Mail("1-plain.eml"),
            .Sender = New AddressItem("alice@corp.example"), .Recipients = {New AddressItem("bob@corp.example")}})
        Assert.True(result.Processed)
        Assert.Equal("[Note] Quarterly figures", MimeKit.MimeMessage.Load(Directory.GetFiles(_received).Single()).Subject)
    End Sub

    ''' <summary>
    ''' Recipients that end on the same message version share one generated mail; unchanged ones are clean.
    ''' Post-actions run once per message.
    ''' </summary>
    <Theory>
    <InlineData("1-plain.eml", "alice@corp.example", "bob@corp.example carol@corp.example", "bob@corp.example carol@corp.example", "", 0)>
    <InlineData("1-plain.eml", "alice@corp.example", "bob@corp.example dave@partner.example", "bob@corp.example|dave@partner.example", "", 0)>
    <InlineData("3-tnef.eml", "alice@corp.example", "bob@corp.example dave@partner.example", "bob@corp.example|dave@partner.example", "", 0)>
    <InlineData("4-no-rule.eml", "bob@corp.example", "carol@corp.example alice@corp.example", "", "carol@corp.example alice@corp.example", 0)>
    <InlineData("5-unknown-sender.eml", "mallory@outside.example", "alice@corp.example erin@customer.example", "alice@corp.example", "erin@customer.example", 1)>
    Public Sub RecipientsGetTheVersionTheirRulesMake(mailName As String, sender As String, recipients As String, versions As String, clean As String, copies As Integer)
        Dim result = Process(mailName, sender, recipients.Split(" "c))
        Assert.Equal(ProcessState.FinishProcess, result.State)
        ' Each generated mail becomes its recipients joined by spaces; the mails are sorted and
        ' joined by "|". Example: bob and carol are both internal and share one version, while bob
        ' and dave differ by the outbound disclaimer and give two.
        Assert.Equal(versions, String.Join("|", result.GeneratedMails.Select(Function(g) String.Join(" ", g.Recipients.Select(Function(r) r.Email))).OrderBy(Function(g) g)))
        Assert.Equal(clean, String.Join(" ", result.CleanRecipients.Select(Function(r) r.Email)))
        ' The copy rule's post-action sends the original to carol once per message, whatever the recipients.
        Assert.Equal(copies, Directory.GetFiles(_received).Length)
    End Sub

    ''' <summary>
    ''' A post-action runs once per message, on both endpoints, also where the recipients end on different
    ''' versions and the rules run again for each of them.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EachPostActionRunsOnceAlsoForRecipientsOfAnotherVersion(oneCall As Boolean)
        ' Two copy rules that both match, since bob is internal and erin outbound. Each copy must
        ' still arrive once, although the two recipients end on different versions.
        For Each copyTo In {"frank@corp.example", "grace@corp.example"}
            Settings.Instance.Rules.Add(New Rule With {.Name = "Copy to " & copyTo, .RuleDirection = MessageDirection.Internal Or MessageDirection.Outbound,
                .Actions = New List(Of Action) From {New SendCopyOfOriginalMessageAction With {.Recipients = New List(Of String) From {copyTo}}}})
        Next
        If oneCall Then
            Assert.True(New TransportAgentServiceWrapper().ProcessMessage(New ProcessMessageRequest With {.MessageId = "<ta-2@corp.example>", .Message = Mail("1-plain.eml"),
                .Sender = New AddressItem("alice@corp.example"), .Recipients = {New AddressItem("bob@corp.example"), New AddressItem("erin@customer.example")}}).Processed)
        Else
            Assert.Equal(ProcessState.FinishProcess, Process("1-plain.eml", "alice@corp.example", "bob@corp.example", "erin@customer.example").State)
        End If
        ' Keeps only files whose second line names frank or grace, so the versions sent to bob and
        ' erin do not count.
        Dim copies = Directory.GetFiles(_received).Select(Function(f) File.ReadLines(f).ElementAt(1)).Where(Function(l) l Like "X-Receiver: [fg]*")
        Assert.Equal({"X-Receiver: frank@corp.example", "X-Receiver: grace@corp.example"}, copies.OrderBy(Function(l) l))
    End Sub

    <Theory>
    <InlineData("none", ProcessState.Start)>
    <InlineData("service not running", ProcessState.Skip)>
    <InlineData("no enabled rule", ProcessState.Skip)>
    <InlineData("demo mode", ProcessState.IsDemoMode)>
    <InlineData("queue full", ProcessState.Skip)>
    Public Sub StartSkipsAndTracksOnlyWhatItProcesses(reason As String, expected As ProcessState)
        ' Only the "queue full" case replaces the agent; all other cases change shared state that
        ' Dispose restores.
        Dim agent = _agent
        Select Case reason
            Case "service not running" : Program.ServiceState = ServiceProcess.ServiceControllerStatus.StopPending
            Case "no enabled rule" : Settings.Instance.Rules.ForEach(Sub(r) r.Enabled = False)
            ' Version info dated TrialDays days back; the start must then answer IsDemoMode.
            Case "demo mode" : Settings.Instance.VersionInfo = Functions.GetEncryptedVersionInfo(Settings.ApplicationVersion, Date.Today.AddDays(-Settings.TrialDays))
            ' A new service from the container with a queue monitor that always reports a full
            ' queue.
            Case "queue full" : agent = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of IMessageProcessorService)(TypedParameter.From(Of IServerQueueMonitor)(New FullQueue()))
        End Select
        Dim response = agent.StartMessageProcess(New StartMessageProcessRequest With {.MessageId = "<skip@corp.example>",
            .Sender = New ServerAddressItem("alice@corp.example"), .Recipients = New List(Of ServerAddressItem) From {New ServerAddressItem("bob@corp.example")}})
        Assert.Equal(expected, response.State)
        Dim tracker = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of ItemTracker)()
        ' Only a started process is kept in the tracker; a skipped one leaves nothing behind.
        Assert.Equal(expected = ProcessState.Start, tracker.Contains(response.ProcessId))
        If expected = ProcessState.Start Then
            ' A started process carries a MessageReport holding the version and the queue count.
            ' The item is deleted here because no ProcessMessage or EndMessageProcess follows.
            Dim report = tracker.GetItemPropertyAs(Of MessageReport)(response.ProcessId, "MessageReport").GenerateReport()
            Assert.Contains("GALVENO-Mail-Policy version", report)
            Assert.Contains("Process queue count", report)
            tracker.DeleteItem(response.ProcessId)
        End If
    End Sub

    ''' <summary>
    ''' A start waits while 20 messages are being processed: here 20 ProcessMessage calls wait for the
    ''' processors, which the test holds, and then fail, as no StartMessageProcess came before them;
    ''' failed messages count as skipped.
    ''' </summary>
    <Fact>
    Public Sub StartWaitsWhileTwentyMessagesAreInProcess()
        Dim skipped = ServerDb.Skipped
        Dim manager = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of IMessageProcessorManager)()
        ' Takes QueueCount processors from the manager and locks each on this thread, so the
        ' ProcessMessage calls below block on them.
        Dim processors = Enumerable.Range(0, Settings.Instance.QueueCount).Select(Function(i) manager.GetAvailableMessageProcessor()).ToList()
        processors.ForEach(Sub(p) Monitor.Enter(p))
        ' 21 slots: 0 to 19 for the ProcessMessage calls and 20 for the start.
        Dim states(20) As ProcessState
        Dim threads = Enumerable.Range(0, 21).Select(Function(i) New Thread(
            Sub()
                If i < 20 Then
                    ' "busy" ids were never started and the message is empty, so these calls end
                    ' in Error once they get a processor.
                    states(i) = _agent.ProcessMessage(New ProcessMessageRequestNew With {.ProcessId = "busy" & i, .Message = {}}).State
                Else
                    states(i) = Start("alice@corp.example", "bob@corp.example").State
                End If
            End Sub)).ToList()
        Try
            threads.Take(20).ToList().ForEach(Sub(t) t.Start())
            ' Gives the 20 calls time to be in process before the start comes.
            Thread.Sleep(500)
            threads(20).Start()
            ' The start must still be waiting after one second while the processors are held.
            Assert.False(threads(20).Join(1000))
        Finally
            ' Released in Finally so the waiting threads can end even when the assertion fails.
            processors.ForEach(Sub(p) Monitor.Exit(p))
        End Try
        Assert.All(threads, Sub(t) Assert.True(t.Join(10000)))
        Assert.Equal(ProcessState.Start, states(20))
        Assert.All(states.Take(20), Sub(state) Assert.Equal(ProcessState.Error, state))
        ' All 20 failed messages count as skipped.
        Assert.Equal(skipped + 20, ServerDb.Skipped)
    End Sub

    ''' <summary>
    ''' A queue monitor that always reports a full queue, so a start through it returns Skip.
    ''' </summary>
    Private Class FullQueue
        Implements IServerQueueMonitor

        Public Function IsQueueFull() As Boolean Implements IServerQueueMonitor.IsQueueFull
            Return True
        End Function
    End Class
End Class
