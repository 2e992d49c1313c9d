' Applies mail policy rules to each message this process receives, and runs them on a thread pool.
' Start connects to the directory and to the message senders. ProcessMessage stores the message,
' its sender and its recipients in the shared item tracker under a process ID, decides whether the
' report is forced, and queues ProcessMessageProc with a time limit. The worker works out where
' the sender and each recipient are located, runs the enabled rules once per recipient, submits
' each distinct modified version, queues mailbox update work and then runs the collected post
' actions. ProcessMessage and the restart on a settings change hold the same lock, so a restart
' cannot overlap a message in progress.
Imports GALVENO.MailPolicy.Core
Imports System.IO
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging
Imports System.Text.RegularExpressions
Imports EventSinkTool
Imports System.Net
Imports System.ServiceModel
Imports GALVENO.MailPolicy.Server.Administration
Imports GALVENO.MailPolicy.Core.Outlook.Server
Imports System.Web
Imports System.Linq
Imports ServiceStack.Text
Imports GALVENO.MailPolicy.Core.LogLevel

''' <summary>
''' One instance holds one directory controller, a main sender and an optional report sender, and
''' gives macro lookups to rules through IMacroStringBuilderProvider. IsRunning becomes True only
''' after Start succeeds.
''' </summary>
Public Class MessageProcessor
    Implements IMacroStringBuilderProvider

    ''' <summary>
    ''' Friend so that nested context classes and helpers can log through it. Setting Name replaces
    ''' it with a logger of the new name.
    ''' </summary>
    Friend Log As ILogger = LogManager.GetLogger("MessageProcessor")
    Private _settingsChanged As Boolean = False
    Private _messageSenderFactory As IMessageSenderFactory
    Private _adControllerFactory As IADControllerFactory
    Private _messageUpdaterService As IMessageUpdaterService
    ''' <summary>
    ''' Every message's state is stored here by process ID. ProcessMessage writes it, and the pool
    ''' worker and the post action contexts read it back, so all of them must use the same ID.
    ''' </summary>
    Private _tracker As ItemTracker

    ''' <summary>
    ''' The processor is idle after construction. Start must be called before messages are
    ''' processed, because MessageSender and ADController are only set there.
    ''' </summary>
    Public Sub New(messageSenderFactory As IMessageSenderFactory, adControllerFactory As IADControllerFactory, messageUpdaterService As IMessageUpdaterService, messageTracker As ItemTracker, threadPool As AbortableThreadPool)
        _tracker = messageTracker
        _messageSenderFactory = messageSenderFactory
        _adControllerFactory = adControllerFactory
        _messageUpdaterService = messageUpdaterService
        ' Defaults to MessageProcessorSettingsProvider. The public setter lets a caller swap the
        ' source of rules, internal addresses and report settings.
        Me.SettingsProvider = New MessageProcessorSettingsProvider
        _threadPool = threadPool
        ' Every settings change is passed to ShouldRestartAfterSettingsChanged, which restarts the
        ' processor only when the schema account fields differ.
        AddHandler Settings.InstanceChanged, AddressOf ShouldRestartAfterSettingsChanged
    End Sub

    Public Event StatusChanged As EventHandler
    ''' <summary>
    ''' Set only by a successful Start. Before that it keeps the default DateTime, so the Lifetime
    ''' that WriteTechnicalInformation reports then spans from that minimum date.
    ''' </summary>
    Public ReadOnly Property StartupTime As Date
        Get
            Return _startupTime
        End Get
    End Property
    Private _name As String = "MessageProcessor"
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            ' The logger is rebuilt here, so log output switches to the new name from the next
            ' entry on.
            Log = LogManager.GetLogger(_name)
        End Set
    End Property
    ''' <summary>
    ''' WriteTechnicalInformation reports this counter. Its value comes only through the public
    ''' setter.
    ''' </summary>
    Private _processedMessages As Integer = 0
    Public Property ProcessedMessages As Integer
        Get
            Return _processedMessages
        End Get
        Set(ByVal value As Integer)
            _processedMessages = value
        End Set
    End Property


    Private _status As Boolean = False
    Public Property IsRunning As Boolean
        Get
            Return _status
        End Get
        Private Set(ByVal value As Boolean)
            ' Assigning the current value returns at once, so StatusChanged is raised only on a
            ' real change between running and stopped.
            If value = _status Then Exit Property

            _status = value

            OnStatusChanged(EventArgs.Empty)
        End Set
    End Property

    Private _settingsProvider As ISettingsProvider
    Public Property SettingsProvider As ISettingsProvider
        Get
            Return _settingsProvider
        End Get
        Set(ByVal value As ISettingsProvider)
            _settingsProvider = value
        End Set
    End Property

    Private _messageUpdater As IMessageUpdater
    Public Property MessageUpdater As IMessageUpdater
        Get
            Return _messageUpdater
        End Get
        Set(ByVal value As IMessageUpdater)
            _messageUpdater = value
        End Set
    End Property

    ''' <summary>
    ''' Start replaces this with a fresh controller from the factory on every start, so a restart
    ''' also renews the directory connection.
    ''' </summary>
    Public Property ADController As ADController
        Get
            Return _adController
        End Get
        Set(ByVal value As ADController)
            _adController = value
        End Set
    End Property


    Private _messageSender As IMessageSender

    Public Property MessageSender As IMessageSender
        Get
            Return _messageSender
        End Get
        Set(ByVal value As IMessageSender)
            _messageSender = value
        End Set
    End Property
    Private _messageReportSender As IMessageSender
    Public Property MessageReportSender As IMessageSender
        Get
            ' When no separate report sender is set, reports go through MessageSender. Setting
            ' this to Nothing brings that fallback back.
            If _messageReportSender Is Nothing Then
                Return MessageSender
            Else
                Return _messageReportSender
            End If
        End Get
        Set(ByVal value As IMessageSender)
            _messageReportSender = value
        End Set
    End Property

    Private _startupTime As DateTime
    Private _adController As ADController
    Private _adExchangeServer As ADExchangeServer
    Private _threadPool As AbortableThreadPool
    ''' <summary>
    ''' Shared by every processor instance. It counts down the messages left before one is marked
    ''' ForceReportSend, and Start reloads it from ReportPerMessage.
    ''' </summary>
    Private Shared MessageReportQueue As Integer = 0
    ''' <summary>
    ''' Guards MessageReportQueue. The counter is Shared, so an instance lock would not serialize
    ''' the countdown across instances.
    ''' </summary>
    Private Shared MessageReportQueueLock As New Object
    ''' <summary>
    ''' Shared list of recent sender and recipient pairs, locked on the list object itself. Each
    ''' worker run removes entries older than five minutes before passing the list to the rules.
    ''' </summary>
    Friend Shared MailFlowItems As New List(Of MailFlowItem)
    ''' <summary>
    ''' Holds the description of the start stage being attempted. If Start fails, it still names the
    ''' stage that threw.
    ''' </summary>
    Private _startupError As String = ""
    Private _startupException As Exception = Nothing
    Public Property StartupErrorState As String
        Get
            Return _startupError
        End Get
        Private Set(ByVal value As String)
            _startupError = value
        End Set
    End Property
    Public Property StartupException As Exception
        Get
            Return _startupException
        End Get
        Private Set(ByVal value As Exception)
            _startupException = value
        End Set
    End Property

    ''' <summary>
    ''' Serializes Start calls. Stop does not take this lock and only waits for the pool to drain.
    ''' </summary>
    Private _startupLock As New Object
    ''' <summary>
    ''' Does nothing when already running. Every failure is caught and recorded in StartupErrorState
    ''' and StartupException instead of being thrown, so callers must check IsRunning afterwards.
    ''' </summary>
    Public Sub Start()
        SyncLock _startupLock
            If IsRunning Then Exit Sub
            Try
                ' Each stage sets its description before doing the work. When a call then throws,
                ' the catch block logs the message for the stage that failed.
                StartupErrorState = "Connection to Active Directory FAILED."
                ADController = _adControllerFactory.GetADController
                ' A failed connection test throws here, so no sender is created and IsRunning
                ' stays False.
                ADController.TestConnection()

                StartupErrorState = "Exchange Server not found in Active Directory."


                StartupErrorState = "Message sender initialization FAILED. Check if Receive Connector is created and Active Directory user is configured correctly."
                ' On a restart the previous sender is disposed before being replaced, so its
                ' connection is released.
                If (MessageSender IsNot Nothing AndAlso TypeOf MessageSender Is IDisposable) Then
                    DirectCast(MessageSender, IDisposable).Dispose()
                End If
                MessageSender = _messageSenderFactory.GetMessageSender()
                ' Both senders are tested at start, so a misconfigured receive connector is found
                ' before any message is accepted.
                MessageSender.TestConnection()

                ' Assigning here sets the backing field, so from now on the report sender no
                ' longer falls back to MessageSender.
                MessageReportSender = _messageSenderFactory.GetReportMessageSender()
                MessageReportSender.TestConnection()

                Try
                    ' Clears all per-process temp folders left from earlier runs. Any error, such
                    ' as the folder not existing, is ignored.
                    Directory.Delete(Settings.ProcessTempPath, True)
                Catch ex As Exception
                End Try
                StartupErrorState = "Last preparation"
                ' The report countdown restarts on each start. With ReportPerMessage = 3 the third
                ' message after start is the first one forced.
                MessageReportQueue = SettingsProvider.ReportPerMessage
                _startupTime = DateTime.Now
                ' Raises StatusChanged only after every connection test has passed.
                IsRunning = True
                StartupErrorState = ""
                Log.Info("Mail Processor started succesfully")
                StartupException = Nothing
            Catch ex As Exception
                Log.Debug(ex, "Failed to start MailProcessor: {0}", StartupErrorState)
                IsRunning = False
                StartupException = ex
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops accepting nothing by itself. It waits, polling every 500 ms, until the pool has
    ''' nothing queued or running, then clears IsRunning. Work in progress is never cancelled here.
    ''' </summary>
    Public Sub [Stop]()
        If Not IsRunning Then Exit Sub
        ' InQueue and InProcess are read without a lock, so the loop ends only once both are seen
        ' at zero together.
        While _threadPool.InQueue + _threadPool.InProcess > 0
            Threading.Thread.Sleep(500)
        End While
        IsRunning = False
        Log.Info("Mail Processor stopped succesfully")
    End Sub

    ''' <summary>
    ''' Written at the start and at the end of each ProcessMessage call. Until the first message it
    ''' keeps Date.MinValue.
    ''' </summary>
    Public Property _lastProcessDateTime As Date = Date.MinValue
    Public ReadOnly Property LastProcessDateTime As Date
        Get
            Return _lastProcessDateTime
        End Get
    End Property

    Private _restartLock As New Object
    ''' <summary>
    ''' Only a change to the schema machine, user, domain or password causes a restart. Any other
    ''' settings change leaves the running processor untouched.
    ''' </summary>
    Private Sub ShouldRestartAfterSettingsChanged(currentSettings As Settings, previousSettings As Settings)
        Dim detectedChange As Boolean = False
        Log.Debug("Settings changed, analysing if restart needed")
        detectedChange = detectedChange Or (currentSettings.SchemaMachine <> previousSettings.SchemaMachine)
        detectedChange = detectedChange Or (currentSettings.SchemaUser <> previousSettings.SchemaUser)
        detectedChange = detectedChange Or (currentSettings.SchemaUserDomain <> previousSettings.SchemaUserDomain)
        detectedChange = detectedChange Or (currentSettings.SchemaUserPassword <> previousSettings.SchemaUserPassword)

        If detectedChange Then
            ' ProcessMessage holds the same lock for its whole run, so a restart waits for the
            ' current message and no message starts between Stop and Start.
            SyncLock _restartLock
                Log.Debug("Restarting processor {0}", Name)
                [Stop]()
                Start()
                ' Start never throws, so a failed restart is turned into an exception here. It
                ' carries the failed stage and the original startup exception to whoever raised
                ' the settings change.
                If Not IsRunning Then Throw New Exception("Mail Processor not started: " & StartupErrorState, StartupException)
            End SyncLock
        End If
    End Sub


    ''' <summary>
    ''' Entry point for one message. The caller must already have stored a MessageReport in the
    ''' tracker under info.ProcessId. It returns the worker's response on success, or info with
    ''' Processed False on a timeout.
    ''' </summary>
    Public Function ProcessMessage(info As ProcessMessageResponse, message As IMessage, recipients As IAddressItem(), sender As IAddressItem) As ProcessMessageResponse
        ' Starts timing before waiting, so time spent blocked on the restart lock shows up as its
        ' own stage.
        MessageTracker.ProcessTimer(info.ProcessId).StartProcess("wait _restartLock")
        ' Messages on one processor instance are handled one at a time, including the whole wait
        ' for the pool worker.
        SyncLock _restartLock
            MessageTracker.ProcessTimer(info.ProcessId).StartProcess("write general info")
            _lastProcessDateTime = Date.Now
            ' The report is read from the tracker, not created, so it belongs to the caller that
            ' set up the process.
            Dim report = MessageTracker.GetItemPropertyAs(Of MessageReport)(info.ProcessId, Properties.MessageReport)
            report.WriteGeneralInfo("Message-ID", message.MessageId)
            report.WriteGeneralInfo("Message Class", message.MessageClass)
            report.WriteGeneralInfo("Content-Type", message.GetHeaderValue("Content-Type"))
            If TypeOf message Is MimeMessage Then
                ' For MIME messages the root part's own Content-Type is recorded as well, because
                ' it can differ from the header value.
                report.WriteGeneralInfo("MIME Root Part Content-Type", DirectCast(message, MimeMessage).MimeDocument.RootPart.ContentType)
            End If
            report.WriteGeneralInfo("Content-Type", message.GetHeaderValue("Content-Type"))
            report.WriteGeneralInfo("Subject", message.GetHeaderValue("subject"))

            Log.Debug(String.Format("New message started. ProcessID:{0}", info.ProcessId))
            ' ProcessMessageProc reads the original message, sender and recipients back from the
            ' tracker under this ID, so they must be stored before the item is queued.
            MessageTracker.SetItemProperty(info.ProcessId, Properties.OriginalMessage, message)
            'Run process for each message separate. Because if 1 message was generated each recipient can get modified message
            MessageTracker.SetItemProperty(info.ProcessId, Properties.MessageID, message.MessageId)
            MessageTracker.SetItemProperty(info.ProcessId, Properties.Recipients, recipients)
            MessageTracker.SetItemProperty(info.ProcessId, Properties.Sender, sender)
            ' The sent count starts at zero. Each generated message ID is derived from it, giving
            ' indexes 0, 1, 2 within one process.
            MessageTracker.SetItemProperty(info.ProcessId, Properties.MessagesSentCount, 0)

            ' The counter is shared between instances, so the countdown and its reset happen under
            ' one lock.
            SyncLock MessageReportQueueLock
            If SettingsProvider.ReportOnlySendersEnabled Then
                Dim foundSender As Boolean = False
                ' Case-insensitive whole-string match against the envelope sender's email. The
                ' first match ends the search.
                For Each reportOnlySender In SettingsProvider.ReportOnlySenders
                    If String.Compare(reportOnlySender, sender.Email, True) = 0 Then
                        foundSender = True
                        Exit For
                    End If
                Next
                ' In this branch only messages from listed senders count the counter down. With
                ' ReportPerMessage = 1, every message from a listed sender is marked, and messages
                ' from other senders never are.
                If foundSender Then
                    If MessageReportQueue = 1 Then
                        MessageTracker.SetItemProperty(info.ProcessId, Properties.ForceReportSend, True)
                    End If
                    MessageReportQueue = MessageReportQueue - 1
                End If
            Else
                ' The message that finds the counter at exactly 1 is forced. With ReportPerMessage
                ' = 2 and a start value of 2, the first message takes it to 1, and the second is
                ' forced, takes it to 0 and causes the reset.
                If MessageReportQueue = 1 Then
                    MessageTracker.SetItemProperty(info.ProcessId, Properties.ForceReportSend, True)
                End If
                MessageReportQueue = MessageReportQueue - 1
            End If

            ' Resetting at zero or below starts the next cycle. If ReportPerMessage is 0 or
            ' negative, the counter never reads 1, so no message is ever forced.
            If MessageReportQueue <= 0 Then MessageReportQueue = SettingsProvider.ReportPerMessage
            End SyncLock

            MessageTracker.ProcessTimer(info.ProcessId).StartProcess("queue to process")
            ' The response object is passed as the work item state. ProcessMessageProc casts it
            ' back and returns it as the item's result.
            Dim item As WorkItem = _threadPool.QueueUserWorkItem(AddressOf ProcessMessageProc, info, False)
            ' Blocks until the item's event is signalled or MaxProcessTime seconds pass. For
            ' example, 60 waits at most one minute, and a timeout returns False.
            Dim result = Threading.WaitHandle.WaitAll(New Threading.WaitHandle() {item.ManualResetEvent}, TimeSpan.FromSeconds(Settings.Instance.MaxProcessTime))
            If result = False Then
                MessageTracker.ProcessTimer(info.ProcessId).StartProcess("cancelling on timeout")
                Try
                    ' Any exception from the pool while cancelling is ignored. The timeout itself
                    ' is still recorded on the item below.
                    _threadPool.Cancel(item, True)
                Catch ex As Exception

                End Try
                info.Processed = False
                ' Setting Error makes the branch below log the failure instead of reading Result
                ' from an item that did not finish.
                item.Error = New TimeoutException(String.Format("Message process more than {0} seconds. Message process will be aborted", Settings.Instance.MaxProcessTime))
                report.Error(item.Error, String.Format("Message process more than {0} seconds. Message process will be aborted", Settings.Instance.MaxProcessTime))

            End If
            If item.Error Is Nothing Then
                ' On success the worker's returned response replaces info and is stored in the
                ' tracker. With an error, the caller gets back the info it passed in.
                info = DirectCast(item.Result, ProcessMessageResponse)
                MessageTracker.SetItemProperty(info.ProcessId, Properties.ProcessMessageResponse, info)
            Else
                Log.Error(item.Error, "Process message failed")
            End If
            _lastProcessDateTime = DateTime.Now
            ' Runs for both outcomes, so timed-out and failed messages still get directory, memory
            ' and lifetime figures in their report.
            WriteTechnicalInformation(info.ProcessId)
            Return info
        End SyncLock
    End Function

    Public Sub FinishProcess(ByVal processId As String)
    End Sub

    ''' <summary>
    ''' Runs only while started. It tests the directory and main sender connections again, and a
    ''' failure stops the processor, which waits for queued work first.
    ''' </summary>
    Public Sub TestState()
        If Me.IsRunning = True Then
            Try
                Log.Info(My.Resources.MailProcessorStartTestState)

                Me.ADController.TestConnection()
                Me.MessageSender.TestConnection()
                Dim version = SettingsProvider.ApplicationVersion
                Log.Info(My.Resources.MailProcessorStartTestStateSuccessful)
            Catch ex As Exception
                Log.Error(ex, My.Resources.MailProcessorStartTestStateFailed)
                [Stop]()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True for signed or encrypted content, detected from the Content-Type header, the
    ''' MIME root part, or TNEF message class markers. A Content-Class of exactly
    ''' urn:content-classes:message returns False before the root part and TNEF checks run.
    ''' </summary>
    Public Shared Function IsMessageSupportedAsReadOnly(ByVal message As IMessage) As Boolean
        Dim contentTypeSearch As String() = {"x-pkcs", "multipart/signed", "multipart/encrypted"}
        Dim messageClassSearch As String() = New String() {}

        Dim contentTypeString As String = message.GetHeaderValue("Content-Type")
        For Each type In contentTypeSearch
            ' The match is a lowercase substring test, so "multipart/signed; protocol=..."
            ' matches. It relies on GetHeaderValue returning a string rather than Nothing.
            If contentTypeString.ToLower.Contains(type) Then
                Return True
            End If
        Next

        Dim messageClassString As String = message.GetHeaderValue("Content-Class")
        If Not String.IsNullOrEmpty(messageClassString) Then
            If (String.Compare(messageClassString, "urn:content-classes:message", True) = 0) Then Return False
            For Each searchMask In messageClassSearch
                If messageClassString.StartsWith(searchMask, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        ' A non-MIME message has no root part, so it goes straight to the message class checks.
        If Not TypeOf message Is MimeMessage Then GoTo findMessageClass

        ' The root part is checked as well, because the header Content-Type alone may not show the
        ' signing or encryption.
        contentTypeString = DirectCast(message, MimeMessage).MimeDocument.RootPart.ContentType

        For Each type In contentTypeSearch
            If contentTypeString.ToLower.Contains(type) Then
                Return True
            End If
        Next

findMessageClass:
        Dim messageClassMarkers As String() = New String() {}
        Dim tnefMessageClassMarkers As String() = New String() {"SMIME", "MultipartSigned"}
        ' For TNEF messages the class is matched as a lowercase substring. For example, a class
        ' containing "SMIME" or "MultipartSigned" anywhere returns True.
        If TypeOf message Is TnefMessage Then

            Dim tnefMessage As TnefMessage = DirectCast(message, TnefMessage)
            For Each marker In messageClassMarkers
                If tnefMessage.MessageClass.ToLower.Contains(marker.ToLower) Then
                    GoTo checkHeaders
                End If
            Next

            For Each marker In tnefMessageClassMarkers
                If tnefMessage.MessageClass.ToLower.Contains(marker.ToLower) Then
                    Return True
                End If
            Next
        End If
checkHeaders:

        Dim headers As String() = New String() {}
        For Each header In message.GetHeaders()
            For Each alertHeader In headers
                If String.Compare(header, alertHeader, True) = 0 Then
                    Return True
                End If
            Next
        Next
        ' Reached when no content type, content class, TNEF marker or header check matched.
        Return False
    End Function

    ''' <summary>
    ''' When messageClassPattern has no asterisk, this is an exact, case-insensitive comparison with
    ''' messageClass.
    ''' </summary>
    Public Shared Function MessageClassContains(ByVal messageClass As String, ByVal messageClassPattern As String) As Boolean
        If Not messageClassPattern.Contains("*") Then
            Return String.Compare(messageClass, messageClassPattern, True) = 0
        Else
            ' Dots are escaped and each asterisk becomes ".+?". For example, "IPM.Note.*" becomes
            ' "IPM\.Note\..+?", which matches "IPM.Note.Custom" but not "IPM.Note", because the
            ' asterisk needs at least one character. The regex is not anchored, so a match
            ' anywhere inside the class counts.
            Return Regex.Match(messageClass, messageClassPattern.Replace(".", "\.").Replace("*", ".+?"), RegexOptions.IgnoreCase).Success
        End If
    End Function

    ''' <summary>
    ''' Returns True when the message carries either journal report header, compared as whole names
    ''' ignoring case. Messages without those headers give False.
    ''' </summary>
    Public Shared Function IsMessageTotallyUnsupported(ByVal message As IMessage) As Boolean
        Dim noSigningContentClassSearch As String() = New String() {
            "X-MS-Journal-Report",
            "X-MS-Exchange-Organization-Journal-Report"
        }
        Dim headers = message.GetHeaders()
        For Each header In headers
            For Each noSignHeader In noSigningContentClassSearch
                If String.Compare(header, noSignHeader, True) = 0 Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns True for message kinds that rules without custom message classes skip: reports,
    ''' calendar items, delivery and read notifications, tasks, appointments, meeting and report
    ''' classes, and journal reports. ProcessMessageProc uses it to filter rules.
    ''' </summary>
    Public Shared Function IsMessageUnsupported(ByVal message As IMessage) As Boolean
        Dim msg As MimeMessage = TryCast(message, MimeMessage)

        Dim contentTypeSearch As String() = {"multipart/report", "text/calendar"}
        ' The header test is lowercase substring matching. For example, "Multipart/Report;
        ' report-type=delivery-status" matches "multipart/report".
        Dim contentTypeString As String = message.GetHeaderValue("Content-Type")
        For Each type In contentTypeSearch
            If contentTypeString.ToLower.Contains(type) Then
                Return True
            End If
        Next
        If msg IsNot Nothing Then
            ' For MIME messages any body part whose Content-Type contains "multipart/report" or
            ' "text/calendar" also counts. This check is case-sensitive.
            If msg.BodyParts.Any(Function(f) contentTypeSearch.Any(Function(k) f.ContentType.Contains(k))) Then
                Return True
            End If
        End If

        Dim contentClassSearch As String() = {
            "urn:content-classes:mdn",
            "urn:content-classes:dsn",
            "urn:content-classes:task",
            "urn:content-classes:reportmessage",
            "urn:content-classes:appointment"
        }

        Dim messageClassString As String = message.GetHeaderValue("Content-Class")
        If Not String.IsNullOrEmpty(messageClassString) Then
            ' An explicit ordinary message content class ends the check as supported, even if a
            ' later class or journal header would have matched.
            If (String.Compare(messageClassString, "urn:content-classes:message", True) = 0) Then Return False
            For Each searchMask In contentClassSearch
                ' Prefix matching ignoring case, so "urn:content-classes:dsn-extra" matches as
                ' well.
                If messageClassString.StartsWith(searchMask, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        Dim messageClassMarkers As String() = New String() {}
        ' Matched as lowercase substrings of the message class. "IPM.Schedule" alone already
        ' covers every class that starts with it, such as "IPM.Schedule.Meeting.Request".
        Dim tnefMessageClassMarkers As String() = New String() {"IPM.Schedule", "IPM.Schedule.Meeting", "REPORT.IPM.Note"}

        If messageClassMarkers.Any(Function(f) message.MessageClass.ToLower.Contains(f.ToLower)) Then
            GoTo tnef
        ElseIf tnefMessageClassMarkers.Any(Function(f) message.MessageClass.ToLower.Contains(f.ToLower)) Then
            Return True
        End If

tnef:
        Dim headers As String() = {
            "X-MS-Journal-Report",
            "X-MS-Exchange-Organization-Journal-Report"
        }
        ' Journal report headers make a message unsupported, using the same whole-name,
        ' case-insensitive comparison as IsMessageTotallyUnsupported.
        For Each header In message.GetHeaders()
            For Each alertHeader In headers
                If String.Compare(header, alertHeader, True) = 0 Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Called only by the IsRunning setter, and only when the value really changes.
    ''' </summary>
    Protected Sub OnStatusChanged(ByVal e As EventArgs)
        RaiseEvent StatusChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Adds directory cache sizes, processor identity, uptime, the processed counter and memory
    ''' figures to the message's report. It does nothing when the tracker holds no report for the
    ''' ID.
    ''' </summary>
    Public Sub WriteTechnicalInformation(processID As String)
        Dim report As MessageReport = Me.MessageTracker.GetItemPropertyAs(Of MessageReport)(processID, Properties.MessageReport)
        If report Is Nothing Then Exit Sub
        report.WriteTechnicalInfo("Active Directory Cache", "")
        report.WriteTechnicalInfo("Items Count", Me.ADController.ADCache.ItemsCount)
        report.WriteTechnicalInfo("Properties Count", Me.ADController.ADCache.PropertiesCount)

        ' Shows this processor's Name against the configured queue count, as "<name> of <count>".
        report.WriteTechnicalInfo("Mail Processor", String.Format("{0} of {1}", Name, Settings.Instance.QueueCount))
        report.WriteTechnicalInfo("Lifetime", DateTime.Now.Subtract(Me.StartupTime).ToString)
        report.WriteTechnicalInfo("Processed messages", Me.ProcessedMessages)
        report.WriteTechnicalInfo("GC Memory", "")
        ' Passing True makes GetTotalMemory wait for a garbage collection before measuring, and
        ' this runs for every processed message.
        report.WriteTechnicalInfo("Total", GC.GetTotalMemory(True))
        report.WriteTechnicalInfo("Highest generation ", GC.MaxGeneration)
        report.WriteTechnicalInfo("Total Physical Memory", HealthMonitor.TotalPhysicalMemory())
        report.WriteTechnicalInfo("Available Physical Memory", HealthMonitor.AvailablePhysicalMemory())
    End Sub

    ''' <summary>
    ''' Wraps the text in a zip with one entry named filename and returns it as an attachment named
    ''' filename.zip.
    ''' </summary>
    Public Shared Function PackTextAsAttachment(filename As String, content As String) As IAttachment
        Dim attachment As Attachment = New Attachment
        Using fileStream = New MemoryStream()
            Dim zip As ZipWrapper = New ZipWrapper
            Try
                zip.Init(fileStream)
                Using textStream As New MemoryStream()
                    ' The writer is flushed and the stream rewound before AddEntry, so the entry
                    ' reads the whole text from its start.
                    Using writer As New StreamWriter(textStream)
                        writer.Write(content)
                        writer.Flush()
                        textStream.Position = 0
                        zip.AddEntry("", filename, textStream)
                    End Using
                End Using
            Finally
                ' The zip is disposed before ToArray is read, so anything it writes on disposal is
                ' part of the returned bytes.
                zip?.Dispose()
            End Try
            attachment.DisplayName = String.Format("{0}.zip", filename)
            attachment.AttachData = fileStream.ToArray
        End Using
        Return attachment
    End Function

    ''' <summary>
    ''' Builds a zip holding the message as messageName.eml, plus textbody.txt, htmlbody.html and
    ''' rtfbody.rtf for each body the message has, named messageName.zip.
    ''' </summary>
    Public Shared Function PackMessageAsAttachment(messageName As String, message As IMessage) As IAttachment
        Dim attachment As New Attachment
        Using fileStream = New MemoryStream()
            Dim zip As New ZipWrapper
            Try
                zip.Init(fileStream)
                Using msgStream As New MemoryStream
                    ' The message is serialized into memory and rewound, so the zip entry gets its
                    ' full content.
                    message.WriteTo(msgStream)
                    msgStream.Position = 0
                    zip.AddEntry("", String.Format("{0}.eml", messageName), msgStream)
                End Using
                ' A body is added only when its Contains flag is set. A plain-text message yields
                ' just the .eml and textbody.txt entries.
                If message.ContainsTxtBody Then
                    Using textStream As New MemoryStream()
                        Using writer As New StreamWriter(textStream)
                            writer.Write(message.TxtBody)
                            writer.Flush()
                            textStream.Position = 0
                            zip.AddEntry("", "textbody.txt", textStream)
                        End Using
                    End Using
                End If
                If message.ContainsHtmlBody Then
                    Using textStream As New MemoryStream()
                        Using writer As New StreamWriter(textStream)
                            writer.Write(message.HtmlBody)
                            writer.Flush()
                            textStream.Position = 0
                            zip.AddEntry("", "htmlbody.html", textStream)
                        End Using
                    End Using
                End If
                If message.ContainsRtfBody Then
                    Using textStream As New MemoryStream()
                        Using writer As New StreamWriter(textStream)
                            writer.Write(message.RtfBody)
                            writer.Flush()
                            textStream.Position = 0
                            zip.AddEntry("", "rtfbody.rtf", textStream)
                        End Using
                    End Using
                End If
            Finally
                ' Disposal happens before ToArray, as in PackTextAsAttachment, so the archive
                ' bytes are complete when read.
                zip?.Dispose()
            End Try
            attachment.DisplayName = String.Format("{0}.zip", messageName)
            attachment.AttachData = fileStream.ToArray
        End Using
        Return attachment
    End Function

    ''' <summary>
    ''' Sends a sample message through one disclaimer definition to each test recipient through
    ''' MessageReportSender. It returns True whenever it finishes, and lookup, deserialization or
    ''' send failures escape as exceptions.
    ''' </summary>
    Public Function TestDisclaimer(test As TestDisclaimerOptions) As Boolean
        Dim testMessage As New SimpleMessage
        ' The message ID seed is a GUID with braces and dashes removed, leaving 32 hex digits,
        ' which GenerateMessageID turns into an ID.
        testMessage.MessageId = Functions.GenerateMessageID(Guid.NewGuid.ToString.Replace("{", "").Replace("}", "").Replace("-", ""), 1)
        testMessage.SetHeaderValue("Subject", test.Subject)
        testMessage.SetHeaderValue("TO", String.Join("; ", test.To.Select(Function(f) String.Format("<{0}>", f)).ToArray))
        testMessage.SetHeaderValue("FROM", String.Format("<{0}>", test.From))
        testMessage.TxtBody = test.Body
        ' By default the test goes out as a delivery-status report message built from the simple
        ' message.
        Dim testSendMessage As MimeMessage = MimeMessage.CreateReportMessage(testMessage, "delivery-status")
        ' A template is used only when the path exists. Any failure while loading or converting it
        ' is ignored, and the default report message is kept.
        If Not String.IsNullOrEmpty(test.Template) AndAlso IO.File.Exists(test.Template) Then
            Try
                Dim im As Independentsoft.Msg.Message = New Independentsoft.Msg.Message(test.Template)
                Dim miMessage As Independentsoft.Email.Mime.Message = im.ConvertToMimeMessage
                miMessage.MessageID = testMessage.MessageId
                miMessage.Subject = test.Subject
                miMessage.To.Clear()
                ' Recipients and sender come from the test options, and Cc and Bcc are cleared, so
                ' the template cannot send copies to its own addresses.
                test.To.ForEach(Sub(f) miMessage.To.Add(New Independentsoft.Email.Mime.Mailbox(f)))
                miMessage.From = New Independentsoft.Email.Mime.Mailbox(test.From)
                miMessage.Cc.Clear()
                miMessage.Bcc.Clear()
                Using txtStream As New MemoryStream
                    miMessage.Save(txtStream)
                    txtStream.Position = 0
                    testSendMessage = New MimeMessage(txtStream)
                End Using
            Catch ex As Exception
            End Try
        End If
        Dim senderTestAddress = New AddressItem(test.From)
        Dim senderTestADObject As ADObject = Nothing
        Dim senderTestAddressLocation As AddressLocation
        ' Lookups for the test are written to this throwaway report. The rule context below gets
        ' another new report, so the test leaves no entries in any real message report.
        Dim tempReport As New MessageReport
        Dim senderMacroBuilder As New MacroStringBuilder
        RecognizeAddressLocation(senderTestAddress, senderTestADObject, senderTestAddressLocation, tempReport)
        ' Sender macros have no prefix and are set once, then cloned for each recipient, so one
        ' recipient's macros never appear in another's.
        AppendMacros(senderMacroBuilder, senderTestAddress, senderTestADObject, senderTestAddressLocation, "")
        For Each recipient In test.To
            Dim recipientTestAddress As New AddressItem(recipient)
            ' Each recipient gets its own clone, so a disclaimer added for one recipient does not
            ' pile onto the next.
            Dim recipientMessage As MimeMessage = DirectCast(testSendMessage.Clone, MimeMessage)
            Dim macroBuilder As MacroStringBuilder = senderMacroBuilder.Clone
            Dim recipientTestADObject As ADObject = Nothing
            Dim recipientTestAddressLocation As AddressLocation
            RecognizeAddressLocation(recipientTestAddress, recipientTestADObject, recipientTestAddressLocation, tempReport)

            Dim _messageDirection As MessageDirection =
                RecognizeMessageDirection(senderTestAddressLocation, recipientTestAddressLocation)
            AppendMacros(macroBuilder, recipientTestAddress, recipientTestADObject, recipientTestAddressLocation,
                         "Recipient_")

            Dim disAction As New AddDisclaimerAction
            ' The disclaimer XML is deserialized again on each pass, so each action starts from
            ' the unchanged definition.
            disAction.Disclaimer = Helper.XmlDeserialize(Of Disclaimer)(test.Disclaimer)

            Dim context As New RuleContext(Me, New MessageRecipient(recipientTestAddress,
                                                                    recipientTestAddressLocation,
                                                                    _messageDirection, recipientTestADObject),
                                           recipientMessage, Nothing, macroBuilder, Guid.NewGuid.ToString,
                                           New AddressItem(test.From), New MessageReport(),
                                           New List(Of MessageRecipient))
            context.SenderAdObject = senderTestADObject
            context.CurrentRecipientAdObject = recipientTestADObject
            ' A new property container means the test action sees no mail flow history and no
            ' properties from real messages.
            context._processProperties = New PropertyContainer()
            disAction.PerformAction(context)

            Dim sender As IMessageSender = MessageReportSender
            Dim submitArgs As New SendMessageItem With {
                .Message = recipientMessage,
                .Sender = New AddressItem(test.From),
                .TO = New IAddressItem() {New AddressItem(recipient)},
                .CC = New IAddressItem() {},
                .BCC = New IAddressItem() {}
            }
            ' Each recipient gets a separate submission holding only that address, with empty Cc
            ' and Bcc lists.
            sender.Submit(submitArgs)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The pool worker for one message. It runs the rule phase, the send phase and then the post
    ''' action phase. Exceptions in the first two phases are logged to the report and rethrown,
    ''' while post action failures are only written to the report.
    ''' </summary>
    Private Function ProcessMessageProc(state As Object) As Object
        Dim info As ProcessMessageResponse = DirectCast(state, ProcessMessageResponse)
        Dim processProperties As New PropertyContainer
        Dim report As MessageReport = MessageTracker.GetItemPropertyAs(Of MessageReport)(info.ProcessId, Properties.MessageReport)
        ' Keyed by message version ID. Recipients whose rules produced the same version share one
        ' generated message and one submission.
        Dim generatedMessages As New Dictionary(Of String, IMessage)
        Dim generatedRecipients As New Dictionary(Of String, List(Of IAddressItem))
        Dim postActions As New List(Of PostActionItem)
        Dim recipientMacros As New Dictionary(Of String, MacroStringBuilder)
        Dim cleanRecipients As New List(Of IAddressItem)
        Dim messageMacros As New MacroStringBuilder
        Dim originalMessage As IMessage = Nothing
        ' Tags this thread's log entries with the message ID for the rest of the worker run.
        NLog.MappedDiagnosticsContext.Set("messageID", MessageTracker.GetItemPropertyAs(Of IMessage)(info.ProcessId, Properties.OriginalMessage).MessageId)
        ' Registered before processing, so other code holding the process ID can see generated
        ' versions as they are added.
        MessageTracker.SetItemProperty(info.ProcessId, Properties.GeneratedMessages, generatedMessages)
        ' Starts empty, so a response from a failed run reports no clean recipients.
        info.CleanRecipients = New List(Of AddressItem)().ToArray
        Dim senderADObject As ADObject = Nothing
        Dim senderLocation As AddressLocation = AddressLocation.External
        Dim updaterPath As String = ""
        SyncLock MailFlowItems
            ' An item logged 5 minutes and 1 second ago is removed here. Items logged 5 minutes
            ' ago or less remain for the rules of this message.
            Dim expiredItems As List(Of MailFlowItem) = MailFlowItems.Where(Function(f) DateTime.Now.Subtract(f.DateTime).TotalMinutes > 5).ToList
            expiredItems.ForEach(Sub(f) MailFlowItems.Remove(f))
            processProperties.SetProperty("MailFlowItems", MailFlowItems)
        End SyncLock
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Try
            MessageTracker.ProcessTimer(info.ProcessId).StartProcess("prepare rule process")
            originalMessage = MessageTracker.GetItemPropertyAs(Of IMessage)(info.ProcessId, Properties.OriginalMessage)
            Dim sender As IAddressItem = MessageTracker.GetItemPropertyAs(Of IAddressItem)(info.ProcessId, Properties.Sender)
            Dim updateContainer As New ZipWrapper
            Dim recipients As IAddressItem() = MessageTracker.GetItemPropertyAs(Of IAddressItem())(info.ProcessId, Properties.Recipients)
            ' The updater folder name is the MD5 hash of the original message ID, so every run for
            ' the same message uses the same folder.
            updaterPath = String.Format("{0}\{1}", Settings.UpdaterPath, Functions.GetMd5Hash(originalMessage.MessageId))
            Settings.EnsureDirectoryExist(updaterPath)
            Settings.EnsureDirectoryExist(updaterPath & "\attachments")
            Dim delegateSender As IAddressItem = Nothing
            Dim delegateADObject As ADObject = Nothing
            Dim delegateLocation As AddressLocation = AddressLocation.External
            ' The delegate sender is taken from Resend-Sender, then Resend-From, then From. From
            ' is used only when it differs from the envelope sender and a Sender header is
            ' present.
            Dim resendSender As String = originalMessage.GetHeaderValue("Resend-Sender")
            If String.IsNullOrEmpty(resendSender) Then resendSender = originalMessage.GetHeaderValue("Resend-From")
            If String.IsNullOrEmpty(resendSender) Then
                Try
                    Dim fromAddress As New MimeAddressItem(originalMessage.GetHeaderValue("from"))
                    ' For example, with envelope sender a@x, "From: b@x" and a Sender header
                    ' present, From b@x becomes the delegate sender.
                    If String.Compare(fromAddress.Email, sender.Email, True) <> 0 AndAlso Not String.IsNullOrEmpty(originalMessage.GetHeaderValue("Sender")) Then
                        resendSender = originalMessage.GetHeaderValue("from")
                    End If
                Catch ex As Exception
                End Try
            End If
            If Not String.IsNullOrEmpty(resendSender) Then
                Try
                    delegateSender = New MimeAddressItem(resendSender)
                    RecognizeAddressLocation(delegateSender, delegateADObject, delegateLocation, report)
                    report.WriteGeneralInfo("Delegate Sender", delegateSender.Email)
                    If delegateADObject IsNot Nothing Then
                        If TypeOf delegateADObject Is ADUser Then
                            report.WriteGeneralInfo("Delegate Sender in Active Directory", "User")
                            report.WriteGeneralInfo("Delegate Sender Mailbox database", DirectCast(delegateADObject, ADUser).HomeMDB)
                        ElseIf TypeOf delegateADObject Is ADContact Then
                            report.WriteGeneralInfo("Delegate Sender in Active Directory", "Contact")
                        End If
                        report.WriteGeneralInfo("Delegate Sender Distinguished Name", delegateADObject.DistinguishedName)
                    Else
                        report.WriteGeneralInfo("Delegate Sender in Active Directory", "Not found")
                    End If
                    report.WriteGeneralInfo("Delegate Sender location is recognized as", Rule.GetLocationName(delegateLocation))
                    ' Delegate details become macros prefixed "Delegate_", such as Delegate_mail,
                    ' next to the unprefixed sender macros.
                    AppendMacros(messageMacros, delegateSender, delegateADObject, delegateLocation, "Delegate_")
                Catch ex As Exception
                    ' A delegate address that cannot be parsed or looked up becomes a report
                    ' warning, and processing goes on without a delegate.
                    report.Warn("Failed to parse Resend-From header {0}. {1}", resendSender, LogManager.FormatExceptionString(ex, True, True, True))
                End Try
            End If
            report.WriteGeneralInfo("Sender", sender.Email)
            If sender.NativeAddressType = "legacyExchangeDN" Then report.WriteGeneralInfo("Sender legasyExchangeDN", sender.NativeAddress)
            Dim recipientsText As String = ""
            For Each recipient In recipients
                ' Builds a "; "-separated list of native addresses, such as "a@x; b@x". No
                ' separator comes before the first one.
                recipientsText &= String.Format(If(recipientsText = "", "{0}", "; {0}"), recipient.NativeAddress)
            Next
            report.WriteGeneralInfo("Recipients", recipientsText)
            MessageTracker.ProcessTimer(info.ProcessId).StartProcess("recognise sender")
            RecognizeAddressLocation(sender, senderADObject, senderLocation, report)
            If senderADObject IsNot Nothing Then
                If TypeOf senderADObject Is ADUser Then
                    report.WriteGeneralInfo("Sender in Active Directory", "User")
                    report.WriteGeneralInfo("Mailbox database", DirectCast(senderADObject, ADUser).HomeMDB)
                ElseIf TypeOf senderADObject Is ADContact Then
                    report.WriteGeneralInfo("Sender in Active Directory", "Contact")
                End If
                report.WriteGeneralInfo("Distinguished Name", senderADObject.DistinguishedName)
            Else
                report.WriteGeneralInfo("Sender in Active Directory", "Not found")
            End If
            report.WriteGeneralInfo("Sender location is recognized as", Rule.GetLocationName(senderLocation))
            ' Sender macros are unprefixed and BlockedRecipients starts empty. Every recipient's
            ' macro set is cloned from this builder.
            AppendMacros(messageMacros, sender, senderADObject, senderLocation, "")
            messageMacros.SetMacro("BlockedRecipients", "")
            Dim rules As New List(Of Rule)
            ' Only enabled rules are considered. Rules without custom classes are dropped for
            ' unsupported messages. Rules with custom classes ignore that check and are added
            ' once, when any of their class patterns matches.
            For Each currentRule In SettingsProvider.GetRules().ToList.Where(Function(f) f.Enabled).ToList
                If Not currentRule.UseCustomMessageClasses AndAlso IsMessageUnsupported(originalMessage) Then Continue For
                If currentRule.UseCustomMessageClasses Then
                    For Each customMessageClass In currentRule.CustomMessageClasses
                        If MessageClassContains(originalMessage.MessageClass, customMessageClass) Then
                            rules.Add(currentRule)
                            Exit For
                        End If
                    Next
                Else
                    rules.Add(currentRule)
                End If
            Next
            MessageTracker.ProcessTimer(info.ProcessId).StartProcess("recognise recipients")
            Dim messageRecipients As New List(Of MessageRecipient)
            For Each recipient In recipients
                Dim recipientADObject As ADObject = Nothing
                Dim recipientLocation As AddressLocation = AddressLocation.External
                RecognizeAddressLocation(recipient, recipientADObject, recipientLocation, report)
                ' Direction comes from both locations. For example, an internal sender with an
                ' external recipient gives Outgoing.
                Dim direction As MessageDirection = RecognizeMessageDirection(senderLocation, recipientLocation)
                messageRecipients.Add(New MessageRecipient(recipient, recipientLocation, direction, recipientADObject))
            Next
            Dim processor As New RuleProcessor
            ' Every recipient context starts from this one stored clone. Rules that change it do
            ' so under a new MessageVersion, so the original ID keeps naming the untouched
            ' content.
            processor.MessageVersions.Add(originalMessage.MessageId, originalMessage.Clone)
            For Each currentRecipient In messageRecipients
                MessageTracker.ProcessTimer(info.ProcessId).StartProcess(String.Format("preare process for recipient {0}", currentRecipient.Address))
                report.StartRecipient(currentRecipient.Address.Email)
                ' The per-recipient clone is used only to fill message macros. The rule context
                ' gets the stored version above.
                Dim recipientMessage As IMessage = originalMessage.Clone
                report.WriteRecipientInfo("Direction", Rule.GetDirectionName(currentRecipient.Direction))
                report.WriteRecipientInfo("Recipient location is recognized as", Rule.GetLocationName(currentRecipient.Location))
                If currentRecipient.Address.NativeAddressType = "legacyExchangeDN" Then report.WriteRecipientInfo("Recipient legasyExchangeDN", currentRecipient.Address.NativeAddress)
                If currentRecipient.AdObject IsNot Nothing Then
                    If TypeOf currentRecipient.AdObject Is ADUser Then
                        report.WriteRecipientInfo("Recipient in Active Directory", "User")
                        report.WriteRecipientInfo("Mailbox database", DirectCast(currentRecipient.AdObject, ADUser).HomeMDB)
                    ElseIf TypeOf currentRecipient.AdObject Is ADContact Then
                        report.WriteRecipientInfo("Recipient in Active Directory", "Contact")
                    End If
                    report.WriteRecipientInfo("Distinguished Name", currentRecipient.AdObject.DistinguishedName)
                Else
                    report.WriteRecipientInfo("Recipient in Active Directory", "Not found")
                End If
                ' Each recipient's macros are a clone of the current message macros plus
                ' "Recipient_"-prefixed recipient values and subject, ID, date and recipient list
                ' macros.
                Dim recipientMacroBuilder As MacroStringBuilder = messageMacros.Clone
                AppendMacros(recipientMacroBuilder, currentRecipient.Address, currentRecipient.AdObject, currentRecipient.Location, "Recipient_")
                AppendMessageMacros(recipientMacroBuilder, recipientMessage, info)
                Dim context As New RuleContext(Me, currentRecipient, processor.MessageVersions(originalMessage.MessageId), originalMessage, recipientMacroBuilder, info.ProcessId, sender, report, messageRecipients)
                ' Process properties are shared by all recipients of this message. Each context
                ' has its own RuleProperties.
                context._processProperties = processProperties
                context._delegateSender = delegateSender
                context.UpdateContainer = updateContainer
                context.ReadOnly = info.ReadOnly
                context.UpdateMessageInfo = MessageTracker.GetItemPropertyAs(Of UpdateMessageInfo)(info.ProcessId, Properties.UpdateMessageInfo)
                context.CurrentRecipientAdObject = currentRecipient.AdObject
                context.SenderAdObject = senderADObject
                context.CISignSettings = Settings.CiSignSettings
                context.Timer = MessageTracker.ProcessTimer(info.ProcessId)
                Try
                    SyncLock MailFlowItems
                        ' The pair is logged, lowercased, before the rules run, so those rules
                        ' already see this message in the mail flow list.
                        MailFlowItems.Add(New MailFlowItem With {.DateTime = DateTime.Now, .Sender = sender.Email.ToLower, .Recipient = currentRecipient.Address.Email.ToLower})
                    End SyncLock
                    processor.ProcessRulesForRecipient(RuleProcessor.GetRulesForDirection(currentRecipient.Direction, rules), context)
                Catch ex As Exception
                    Throw
                End Try
                ' The two recipient lists are copied back first, then every macro already in the
                ' message builder. Later recipients therefore start from values that earlier rules
                ' changed. Macros that exist only in the context builder are not carried over.
                For Each macroName In New String() {"BlockedRecipients", "ProcessedRecipients"}
                    If messageMacros.GetMacro(macroName) <> context.MacroStringBuilder.GetMacro(macroName) Then messageMacros.SetMacro(macroName, context.MacroStringBuilder.GetMacro(macroName))
                Next
                For Each macroName In messageMacros.Macros
                    If messageMacros.GetMacro(macroName) <> context.MacroStringBuilder.GetMacro(macroName) Then messageMacros.SetMacro(macroName, context.MacroStringBuilder.GetMacro(macroName))
                Next
                ' A recipient whose rules blocked it, or left no message, is neither clean nor
                ' part of any generated message.
                If context.Message IsNot Nothing AndAlso Not context.Block Then
                    Dim processedRecipients As String = messageMacros.GetMacro("ProcessedRecipients")
                    messageMacros.SetMacro("ProcessedRecipients", If(String.IsNullOrEmpty(processedRecipients), context.CurrentRecipient.Address.Email, processedRecipients & "; " & context.CurrentRecipient.Address.Email))
                    ' A changed version means the rules changed the content. For example, A and B
                    ' ending on version V share one generated message to A and B, while an
                    ' unchanged C becomes a clean recipient.
                    If context.MessageVersion <> originalMessage.MessageId Then
                        ' The license counter is updated for the sender and the recipient only
                        ' when they have directory objects and the content was changed.
                        If senderADObject IsNot Nothing Then LicenseCounter.UpdaterUser(sender.Email)
                        If currentRecipient.AdObject IsNot Nothing Then LicenseCounter.UpdaterUser(currentRecipient.Address.Email)
                        If generatedMessages.ContainsKey(context.MessageVersion) Then
                            generatedRecipients(context.MessageVersion).Add(currentRecipient.Address)
                        Else
                            generatedMessages.Add(context.MessageVersion, context.Message)
                            generatedRecipients.Add(context.MessageVersion, New List(Of IAddressItem)(New IAddressItem() {currentRecipient.Address}))
                        End If
                    Else
                        cleanRecipients.Add(currentRecipient.Address)
                    End If
                End If
                ' A post action whose ActionID is already queued is skipped, unless it is
                ' recipient-related or content-related with a different message version. Two rules
                ' queuing ID X for the same version therefore keep only the first.
                For Each postAction In context.PostActions
                    Dim addAction As Boolean = True
                    For Each existingAction In postActions
                        If existingAction.ActionID = postAction.ActionID Then
                            addAction = False
                            If postAction.IsRecipientRelated Then addAction = True
                            If postAction.IsContentRelated AndAlso postAction.MessageVersion <> existingAction.MessageVersion Then addAction = True
                        End If
                        If Not addAction Then Exit For
                    Next
                    If addAction Then postActions.Add(postAction)
                Next
                ' Macros are kept per SMTP address for recipient-related post actions. If an
                ' address appears twice, the later recipient's builder replaces the earlier one.
                If Not recipientMacros.ContainsKey(currentRecipient.Address.SmtpAddress) Then
                    recipientMacros.Add(currentRecipient.Address.SmtpAddress, recipientMacroBuilder)
                Else
                    recipientMacros(currentRecipient.Address.SmtpAddress) = recipientMacroBuilder
                End If
            Next
            watch.Stop()
            report.WriteGeneralInfo("Time of process rules", String.Format("{0:0.00} seconds", watch.Elapsed.TotalSeconds))
        Catch ex As Exception
            report.Error(ex)
            Log.Error(ex, "ERROR on process message")
            Throw
        End Try
        watch = Stopwatch.StartNew()
        Try
            For Each generated In generatedMessages
                ' The key header and the new message ID both come from the original ID, and the ID
                ' also uses the current sent count, so each generated message in a process gets a
                ' distinct ID.
                generated.Value.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyKey(originalMessage.MessageId))
                generated.Value.MessageId = Functions.GenerateMessageID(originalMessage.MessageId, GetMessageSentCount(info.ProcessId))
                Dim submitSender As IAddressItem = MessageTracker.GetItemPropertyAs(Of IAddressItem)(info.ProcessId, Properties.Sender)
                Dim previousDisplayName As String = String.Empty
                Dim changedSenderADObject As ADObject = Nothing
                ' A rule can submit a version under another sender. When that address has a
                ' directory object and the new sender has a display name, the object's display
                ' name is overwritten and committed. Errors there are ignored.
                If generated.Value.Properties.ContainsProperty(Properties.ChangedSender, False) Then
                    submitSender = generated.Value.Properties.GetPropertyAs(Of IAddressItem)(Properties.ChangedSender, False)
                    changedSenderADObject = ADController.GetObjectByEmail(submitSender.Email)
                    If changedSenderADObject IsNot Nothing AndAlso Not String.IsNullOrEmpty(submitSender.DisplayName) Then
                        Try
                            previousDisplayName = changedSenderADObject.DisplayName
                            changedSenderADObject.DisplayName = submitSender.DisplayName
                            changedSenderADObject.CommitChanges(ADController)
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Dim activeSender As IMessageSender = MessageSender
                Dim submitArgs As New SendMessageItem With {
                    .Message = generated.Value,
                    .Sender = submitSender,
                    .TO = generatedRecipients(generated.Key),
                    .CC = New List(Of IAddressItem),
                    .BCC = New List(Of IAddressItem),
                    .SenderChanged = generated.Value.Properties.ContainsProperty(Properties.ChangedSender, False)
                }
                ' Submitted only to the recipients grouped under this version, with empty Cc and
                ' Bcc.
                activeSender.Submit(submitArgs)
                Try
                    ' After each submission, a sender who is a directory user gets one mailbox
                    ' update item, first retried after 30 seconds. A group sender gets one item
                    ' per member. Failures in this block are ignored, so the sent message stays
                    ' sent.
                    If senderADObject IsNot Nothing AndAlso TypeOf senderADObject Is ADUser Then
                        Dim updateItem As New MessageUpdateWorkItem
                        updateItem.ItemLog.LogToGeneral = True
                        updateItem.OriginalMessageId = originalMessage.MessageId
                        updateItem.Attempts = 0
                        updateItem.NextTry = DateTime.Now.AddSeconds(30)
                        updateItem.Context.Mailbox = DirectCast(senderADObject, ADOrganizationalPerson).Mail
                        updateItem.StartTime = DateTime.Now
                        updateItem.Context.Credentials = New NetworkCredential(SettingsProvider.SchemaUser, SettingsProvider.SchemaUserPassword, SettingsProvider.SchemaUserDomain)
                        updateItem.Context.Log = New LogSet(New ILogger() {updateItem.ItemLog, LogManager.GetLogger("UpdateMessage")})
                        updateItem.Context.MessageTime = DateTime.Now
                        updateItem.Context.UpdaterPath = updaterPath
                        updateItem.Context.Properties.SetProperty("MessageId", originalMessage.MessageId)
                        updateItem.Context.Properties.SetProperty("Subject", originalMessage.GetHeaderValue("subject"))
                        updateItem.Context.Properties.SetProperty("Thread-Index", originalMessage.GetHeaderValue("Thread-Index"))
                        updateItem.Context.Properties.SetProperty("Thread-Topic", originalMessage.GetHeaderValue("Thread-Topic"))
                        updateItem.Context.Properties.SetProperty("Date", originalMessage.GetHeaderValue("Date"))
                        updateItem.Context.Properties.SetProperty("From", originalMessage.GetHeaderValue("From"))
                        updateItem.Context.Properties.SetProperty("To", originalMessage.GetHeaderValue("To"))
                        ' The update item carries the forced-report flag whenever the countdown in
                        ' ProcessMessage marked this process.
                        updateItem.ForceSendReport = MessageTracker.ContainsProperty(info.ProcessId, Properties.ForceReportSend)
                        _messageUpdaterService.QueueUpdateItem(updateItem)
                    ElseIf senderADObject IsNot Nothing AndAlso TypeOf senderADObject Is ADGroup Then
                        ' Only the first MaxDistribGroupMembersCount members are queued. With 200
                        ' members and a limit of 50, only the first 50 are. Each member's failure
                        ' is skipped on its own.
                        For Each member In DirectCast(senderADObject, ADGroup).Members.Take(SettingsProvider.MaxDistribGroupMembersCount)
                            Try
                                Dim memberUser As ADUser
                                Using entry As DirectoryServices.DirectoryEntry = ADController.GetDirectoryEntry(member)
                                    memberUser = ADUser.GetUser(entry, ADController.ADCache, entry.GetObjectGuid())
                                End Using
                                Dim memberItem As New MessageUpdateWorkItem
                                memberItem.ItemLog.LogToGeneral = True
                                memberItem.Attempts = 0
                                memberItem.NextTry = DateTime.Now.AddSeconds(30)
                                memberItem.Context.Mailbox = memberUser.Mail
                                memberItem.OriginalMessageId = originalMessage.MessageId
                                memberItem.Context.Log = New LogSet(New ILogger() {memberItem.ItemLog, LogManager.GetLogger("UpdateMessage")})
                                memberItem.StartTime = DateTime.Now
                                memberItem.Context.Credentials = New NetworkCredential(SettingsProvider.SchemaUser, SettingsProvider.SchemaUserPassword, SettingsProvider.SchemaUserDomain)
                                memberItem.Context.MessageTime = DateTime.Now
                                memberItem.Context.UpdaterPath = updaterPath
                                memberItem.Context.Properties.SetProperty("MessageId", originalMessage.MessageId)
                                memberItem.Context.Properties.SetProperty("Subject", originalMessage.GetHeaderValue("subject"))
                                memberItem.Context.Properties.SetProperty("Thread-Index", originalMessage.GetHeaderValue("Thread-Index"))
                                memberItem.Context.Properties.SetProperty("Thread-Topic", originalMessage.GetHeaderValue("Thread-Topic"))
                                memberItem.Context.Properties.SetProperty("Date", originalMessage.GetHeaderValue("Date"))
                                memberItem.Context.Properties.SetProperty("From", originalMessage.GetHeaderValue("From"))
                                memberItem.Context.Properties.SetProperty("To", originalMessage.GetHeaderValue("To"))
                                _messageUpdaterService.QueueUpdateItem(memberItem)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' Raised only after a successful submission, so the next generated message gets
                ' the next index. A failed submission ends the whole send phase through the outer
                ' catch.
                IncrementMessageSentCount(info.ProcessId)
            Next
        Catch ex As Exception
            report.Error(ex)
            Log.Error(ex, "ERROR on sending messages")
            Throw
        End Try
        watch.Stop()
        report.WriteGeneralInfo("Time of sending generated messages", String.Format("{0:0.00} seconds", watch.Elapsed.TotalSeconds))
        watch = Stopwatch.StartNew()
        ' Post actions run only after all generated messages are sent. Each one's failure goes to
        ' the report and the remaining actions still run.
        For Each postAction In postActions
            Dim postContext As New PostActionContext(Me)
            postContext._messageReport = report
            postContext._processProperties = processProperties
            Try
                If postAction.IsRecipientRelated Then
                    ' Recipient-related actions get that recipient's macros. Other actions get the
                    ' final message-level macros and an empty recipient.
                    postContext._macros = recipientMacros(postAction.CurrentRecipient.Address.SmtpAddress)
                    postContext._currentRecipient = postAction.CurrentRecipient
                Else
                    postContext._macros = messageMacros
                    postContext._currentRecipient = MessageRecipient.Empty
                End If
                postContext._originalMessage = originalMessage
                postContext._processID = info.ProcessId
                Log.Debug(String.Format("Running post action {0}.", postAction.ActionID), info.ProcessId)
                If postAction.IsRecipientRelated Then Log.Debug(String.Format("Current recipient {0}.", postContext.CurrentRecipient.Address), info.ProcessId)
                RuleProcessor.RunPostAction(postAction.ActionDelegate, postAction.Args, postContext, postAction.Description)
            Catch ex As Exception
                postContext.MessageReport.Error(ex)
            End Try
        Next
        ' Set whenever both earlier phases finished, even if some post actions failed.
        info.Processed = True
        Dim cleanAddresses As New List(Of AddressItem)
        For Each cleanRecipient In cleanRecipients
            ' Clean recipients must be AddressItem instances, since any other IAddressItem type
            ' makes this cast throw.
            cleanAddresses.Add(DirectCast(cleanRecipient, AddressItem))
        Next
        info.CleanRecipients = cleanAddresses.ToArray
        watch.Stop()
        report.WriteGeneralInfo("Time of post actions", String.Format("{0:0.00} seconds", watch.Elapsed.TotalSeconds))
        Return info
    End Function

    ''' <summary>
    ''' Yields only Internal or External. An address matching the internal email list is Internal
    ''' and is still looked up in AD, so that its macros can be filled.
    ''' </summary>
    Private Sub RecognizeAddressLocation(address As IAddressItem, ByRef addressObject As ADObject, ByRef location As AddressLocation, report As MessageReport)
        ' Each internal email entry is first compared whole, ignoring case, and then used as a
        ' regex after the UserFilterResolver replacements. An entry that is not a valid regex is
        ' skipped.
        location = AddressLocation.External
        If Not String.IsNullOrEmpty(address.Email) Then
            For Each internalEmail In SettingsProvider.GetInternalEmails()
                If String.Compare(internalEmail, address.Email, True) = 0 Then
                    location = AddressLocation.Internal
                    Exit For
                End If
                Try
                    Dim pattern As String = internalEmail
                    For Each replacement In UserFilterResolver.ReplaceList
                        pattern = pattern.Replace(replacement.Key, replacement.Value)
                    Next
                    ' The pattern is not anchored, so an entry matches when it appears anywhere
                    ' inside the address.
                    If Regex.Match(address.Email, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline).Success Then
                        location = AddressLocation.Internal
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        ' Addresses given as legacyExchangeDN are looked up through the controller first. If
        ' nothing is found, each configured root is searched, through DoWithAttempts, until one
        ' returns a recipient.
        If address.NativeAddressType = "legacyExchangeDN" Then
            addressObject = DirectCast(ADController.GetMailRecipient(address.NativeAddress), ADObject)
            If addressObject Is Nothing Then
                Dim foundRecipient As ADObject = Nothing
                ActiveDirectory.ADController.DoWithAttempts(
                    Sub()
                        For Each root In SettingsProvider.GetADRoots()
                            Try
                                Log.Debug(String.Format("Searching user (legacyExchangeDN={0}) in {1}", address.NativeAddress, root))
                                Using entry As DirectoryServices.DirectoryEntry = ADController.GetDirectoryEntryByPath("LDAP://" & root)
                                    foundRecipient = DirectCast(ActiveDirectory.ADController.GetMailRecipient(address.NativeAddress, entry, ADController.ADCache), ADObject)
                                    ' Leaving the loop inside Using still disposes the entry
                                    ' before the loop ends.
                                    If foundRecipient IsNot Nothing Then Exit For
                                End Using
                            Catch ex As Exception
                                ' A failed root is written to both the report and the log, and the
                                ' search moves on to the next root.
                                report.Error(String.Format("Failed to search user (legacyExchangeDN={0}) in {1}", address.NativeAddress, root))
                                report.Error(ex)
                                Log.Error(ex, String.Format("Failed to search user (legacyExchangeDN={0}) in {1}", address.NativeAddress, root))
                            End Try
                        Next
                    End Sub)
                addressObject = foundRecipient
            End If
        End If
        ' The email lookup runs only when the legacy DN lookup found nothing, and uses the same
        ' controller-first, then root-by-root order.
        If addressObject Is Nothing And Not String.IsNullOrEmpty(address.Email) Then
            addressObject = ADController.GetObjectByEmail(address.Email)
            If addressObject Is Nothing Then
                Dim foundObject As ADObject = Nothing
                ActiveDirectory.ADController.DoWithAttempts(
                    Sub()
                        For Each root In SettingsProvider.GetADRoots()
                            Try
                                Log.Debug(String.Format("Searching user (|(mail={0})(proxyAddresses=smtp:{0})) in {1}", address.Email, root))
                                Using entry As DirectoryServices.DirectoryEntry = ADController.GetDirectoryEntryByPath("LDAP://" & root)
                                    foundObject = ActiveDirectory.ADController.GetObjectByEmail(address.Email, entry, ADController.ADCache)
                                    If foundObject IsNot Nothing Then Exit For
                                End Using
                            Catch ex As Exception
                                report.Error(String.Format("Failed to search user (|(mail={0})(proxyAddresses=smtp:{0})) in {1}", address.Email, root))
                                report.Error(ex)
                                Log.Error(ex, String.Format("Failed to search user (|(mail={0})(proxyAddresses=smtp:{0})) in {1}", address.Email, root))
                            End Try
                        Next
                    End Sub)
                addressObject = foundObject
            End If
        End If
        ' Finding any directory object, user or not, makes the location Internal, even when no
        ' internal email entry matched.
        If addressObject IsNot Nothing AndAlso TypeOf addressObject Is ADUser Then
            location = AddressLocation.Internal
        ElseIf addressObject IsNot Nothing AndAlso Not TypeOf addressObject Is ADUser Then
            location = AddressLocation.Internal
        End If
    End Sub

    ''' <summary>
    ''' Maps sender and recipient locations to a direction. Internal to Internal or Organization
    ''' gives Internal, and Internal to External gives Outgoing. Organization to Internal gives
    ''' OrganizationToInternal, and External to Internal gives Incoming. Any other pair with a known
    ''' sender gives ExternalToExternal, and an unknown sender location gives None.
    ''' </summary>
    Private Shared Function RecognizeMessageDirection(sender As AddressLocation, recipient As AddressLocation) As MessageDirection
        Select Case sender
            Case AddressLocation.Internal
                Select Case recipient
                    Case AddressLocation.Organization, AddressLocation.Internal
                        Return MessageDirection.Internal
                    Case Else
                        Return MessageDirection.Outgoing
                End Select
            Case AddressLocation.Organization
                Select Case recipient
                    Case AddressLocation.Internal
                        Return MessageDirection.OrganizationToInternal
                    Case Else
                        Return MessageDirection.ExternalToExternal
                End Select
            Case AddressLocation.External
                Select Case recipient
                    Case AddressLocation.Internal
                        Return MessageDirection.Incoming
                    Case Else
                        Return MessageDirection.ExternalToExternal
                End Select
            Case Else
                Return MessageDirection.None
        End Select
    End Function

    ''' <summary>
    ''' The read and the write are separate tracker calls. Both ProcessMessageProc and
    ''' PostActionContext.SubmitMessage use it, so one counter covers every message sent for the
    ''' process.
    ''' </summary>
    Private Sub IncrementMessageSentCount(processID As String)
        MessageTracker.SetItemProperty(processID, Properties.MessagesSentCount, GetMessageSentCount(processID) + 1)
    End Sub

    ''' <summary>
    ''' Returns 0 when the property is absent, so the first generated message gets index 0 even
    ''' without initialization.
    ''' </summary>
    Private Function GetMessageSentCount(processID As String) As Integer
        If MessageTracker.ContainsProperty(processID, Properties.MessagesSentCount) Then
            Return MessageTracker.GetItemPropertyAs(Of Integer)(processID, Properties.MessagesSentCount)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sets macros named prefix plus attribute, for example "Recipient_mail". Values from the
    ''' address are set first and directory values overwrite them, so with an object found, mail
    ''' comes from the object's Mail.
    ''' </summary>
    Private Sub AppendMacros(builder As MacroStringBuilder, sender As IAddressItem, senderADObject As ADObject, senderLocation As AddressLocation, macroPrefix As String)
        builder.SetMacro(macroPrefix & "displayName", sender.DisplayName)
        builder.SetMacro(macroPrefix & "mail", sender.Email)
        builder.SetMacro(macroPrefix & "sender", sender.Email)
        ' Without a directory object only displayName, mail and sender are set, from the address.
        If senderADObject Is Nothing Then Exit Sub
        If TypeOf senderADObject Is ADObject Then
            With senderADObject
                builder.SetMacro(macroPrefix & "displayName", .DisplayName)
                builder.SetMacro(macroPrefix & "cn", .CN)
                builder.SetMacro(macroPrefix & "distinguishedName", .DistinguishedName)
            End With
        End If
        ' People and contacts add their name, phone, address and organization attributes.
        ' Multi-valued attributes are joined with ", ".
        If TypeOf senderADObject Is ADOrganizationalPerson Then
            With DirectCast(senderADObject, ADOrganizationalPerson)
                builder.SetMacro(macroPrefix & "givenName", .GivenName)
                builder.SetMacro(macroPrefix & "firstchargivenName", .FirstCharGivenName)
                builder.SetMacro(macroPrefix & "initials", .Initials)
                builder.SetMacro(macroPrefix & "sn", .SurName)
                builder.SetMacro(macroPrefix & "description", .Description)
                builder.SetMacro(macroPrefix & "PhysicalDeliveryOfficeName", .PhysicalDeliveryOfficeName)
                builder.SetMacro(macroPrefix & "telephoneNumber", .TelephoneNumber)
                builder.SetMacro(macroPrefix & "otherTelephone", String.Join(", ", .OtherTelephoneNumber))
                builder.SetMacro(macroPrefix & "mail", .Mail)
                builder.SetMacro(macroPrefix & "wWWHomepage", .WWWHomePage)
                builder.SetMacro(macroPrefix & "url", String.Join(", ", .OtherWWWHomePage))
                builder.SetMacro(macroPrefix & "streetAdress", .StreetAddress)
                builder.SetMacro(macroPrefix & "postOfficeBox", .PostOfficeBox)
                builder.SetMacro(macroPrefix & "l", .Location)
                builder.SetMacro(macroPrefix & "st", .State)
                builder.SetMacro(macroPrefix & "postalCode", .PostalCode)
                builder.SetMacro(macroPrefix & "CO", .Country)
                builder.SetMacro(macroPrefix & "c", .CountryName)
                builder.SetMacro(macroPrefix & "homePhone", .HomePhone)
                builder.SetMacro(macroPrefix & "otherHomePhone", String.Join(", ", .OtherHomePhone))
                builder.SetMacro(macroPrefix & "pager", .Pager)
                builder.SetMacro(macroPrefix & "otherPager", String.Join(", ", .OtherPager))
                builder.SetMacro(macroPrefix & "mobile", .Mobile)
                builder.SetMacro(macroPrefix & "otherMobile", String.Join(", ", .OtherMobile))
                builder.SetMacro(macroPrefix & "facsimileTelephoneNumber", .FacsimileTelephoneNumber)
                builder.SetMacro(macroPrefix & "otherFacsimileTelephoneNumber", String.Join(", ", .OtherFacsimileTelephoneNumber))
                builder.SetMacro(macroPrefix & "ipPhone", .IpPhone)
                builder.SetMacro(macroPrefix & "otherIpPhone", String.Join(", ", .OtherIpPhone))
                builder.SetMacro(macroPrefix & "info", .Comment)
                builder.SetMacro(macroPrefix & "title", .Title)
                builder.SetMacro(macroPrefix & "department", .Department)
                builder.SetMacro(macroPrefix & "company", .Company)
                builder.SetMacro(macroPrefix & "manager", .Manager)
                builder.SetMacro(macroPrefix & "personalTitle", .PersonalTitle)
            End With
        End If
        ' Only user objects add account, profile and home folder macros.
        If TypeOf senderADObject Is ADUser Then
            With DirectCast(senderADObject, ADUser)
                builder.SetMacro(macroPrefix & "preferredLanguage", .PreferredLanguage)
                builder.SetMacro(macroPrefix & "sAMAccountName", .Login)
                builder.SetMacro(macroPrefix & "UserPrincipalName", .UserPrincipalName)
                builder.SetMacro(macroPrefix & "profilePath", .ProfilePath)
                builder.SetMacro(macroPrefix & "scriptPath", .ScriptPath)
                builder.SetMacro(macroPrefix & "homeDirectory", .HomeDirectory)
                builder.SetMacro(macroPrefix & "homeDrive", .HomeDrive)
            End With
        End If
        If senderADObject IsNot Nothing Then
            Dim extensionAttributes As String() = ADController.GetExchangeExtensionAttributes(senderADObject)
            ' Indexes 0 to 14 become xData1 to xData15. Str adds a leading space for the sign, so
            ' Trim turns " 1" into "1". The returned array must have at least 15 entries.
            For i As Integer = 0 To 14
                builder.SetMacro(macroPrefix & "xData" & Str(i + 1).Trim, extensionAttributes(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds subject, message ID, processing time and the full envelope recipient list. Both time
    ''' macros hold the current time, not a header date.
    ''' </summary>
    Private Sub AppendMessageMacros(builder As MacroStringBuilder, message As IMessage, info As ProcessMessageResponse)
        builder.SetMacro("Subject", message.GetHeaderValue("subject"))
        builder.SetMacro("MessageID", message.MessageId)
        ' The format uses hyphens in the time part too, giving values like "yyyy-MM-dd HH-mm-ss"
        ' with no colons.
        builder.SetMacro("messagedatetime", DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss"))
        builder.SetMacro("maildatetime", DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss"))
        Dim recipients As IAddressItem() = MessageTracker.GetItemPropertyAs(Of IAddressItem())(info.ProcessId, Properties.Recipients)
        Dim emails As New List(Of String)
        For Each recipient In recipients
            emails.Add(recipient.Email)
        Next
        ' Lists every envelope recipient of the message, joined with "; ", whichever recipient the
        ' builder is for.
        builder.SetMacro("MessageRecipients", String.Join("; ", emails.ToArray))
    End Sub

    ''' <summary>
    ''' Friend so that the nested context classes can read and update per-process tracker
    ''' properties.
    ''' </summary>
    Friend ReadOnly Property MessageTracker As ItemTracker
        Get
            Return _tracker
        End Get
    End Property

    Public Shared Function GenerateProcessID(messageID As String, time As DateTime) As String
        ' Uses "hh", a 12-hour clock, so morning and evening times give the same text. The
        ' trailing GUID keeps every ID unique.
        Return String.Format("time:{0};message-id:{1};snaphot:{2}", time.ToString("yyyy-MM-dd hh-mm-ss"), messageID, Guid.NewGuid)
    End Function

    Public Shared Function GetProcessTempPath(processID As String) As String
        Dim folderName As String = String.Empty
        ' Keeps only letters and digits, so the ID becomes a usable folder name. For example,
        ' "ab-1;c" becomes folder "ab1c" under ProcessTempPath, which Start clears.
        For Each c As Char In processID
            If Char.IsLetterOrDigit(c) Then folderName &= c
        Next
        folderName = Settings.ProcessTempPath & "\" & folderName
        Return folderName
    End Function

    ''' <summary>
    ''' Accepts an email address, a distinguished name (detected by "cn=" in any case) or a
    ''' sAMAccountName, and always fills macros as Internal. For an email address it returns True
    ''' even when no AD object is found, with only the address macros set. It returns False when the
    ''' DN or account is missing or has no mail.
    ''' </summary>
    Public Function AppendMacros(builder As MacroStringBuilder, emailOrLogonName As String, macroPrefix As String) As Boolean Implements IMacroStringBuilderProvider.AppendMacros
        Log.Debug("Checking type of {0}", emailOrLogonName)
        Dim address As IAddressItem = Nothing
        Dim directoryObject As ADObject = Nothing
        ' Valid email syntax is checked first. For example, "CN=Sales,OU=Groups,DC=corp,DC=local"
        ' goes to the DN branch, and "user01" goes to the account branch.
        If MessageHelper.IsEmailValid(emailOrLogonName) Then
            address = New AddressItem(emailOrLogonName)
            Log.Debug("This is email. Trying find user in AD")
            ' A missing user still leaves the address set, so the call below fills only the
            ' address macros and returns True.
            directoryObject = ADController.GetUserByEmail(emailOrLogonName)
        ElseIf emailOrLogonName.IndexOf("cn=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Log.Debug("This is distinguishedName. Trying find user in AD")
            Dim entry As DirectoryServices.DirectoryEntry = ADController.GetDirectoryEntry(emailOrLogonName)
            If entry Is Nothing Then
                Log.Debug("Entry {0} is not found", emailOrLogonName)
                Return False
            End If
            ' The directory entry is disposed as soon as the object is built from it. The address
            ' then comes from a person's or group's Mail.
            Using entry
                directoryObject = ADObjectFactory.GetADObject(entry, ADController.ADCache, entry.GetObjectGuid())
            End Using
            If TypeOf directoryObject Is ADOrganizationalPerson Then
                address = New AddressItem(DirectCast(directoryObject, ADOrganizationalPerson).Mail)
            ElseIf TypeOf directoryObject Is ADGroup Then
                address = New AddressItem(DirectCast(directoryObject, ADGroup).Mail)
            End If
            If address Is Nothing Then
                Log.Debug("Entry {0} not contains email", emailOrLogonName)
                Return False
            End If
        Else
            Log.Debug("This is samAccountName. Trying find user in AD")
            directoryObject = ADController.GetUserBysamAccountName(emailOrLogonName)
            If directoryObject Is Nothing Then
                Log.Debug("samAccountName {0} is not found", emailOrLogonName)
                Return False
            End If
            If TypeOf directoryObject Is ADOrganizationalPerson Then
                address = New AddressItem(DirectCast(directoryObject, ADOrganizationalPerson).Mail)
            ElseIf TypeOf directoryObject Is ADGroup Then
                address = New AddressItem(DirectCast(directoryObject, ADGroup).Mail)
            End If
            If address Is Nothing Then
                Log.Debug("Entry {0} not contains email", emailOrLogonName)
                Return False
            End If
        End If
        ' Whatever form the input took, the macros are filled the same way and under the caller's
        ' prefix.
        AppendMacros(builder, address, directoryObject, AddressLocation.Internal, macroPrefix)
        Return True
    End Function

#Region "Helper classes"
    ''' <summary>
    ''' Created by RuleContext.AddPostAction, de-duplicated across recipients in ProcessMessageProc,
    ''' and run only after all generated messages are sent.
    ''' </summary>
    Public Class PostActionItem
        ''' <summary>
        '''  ActionID is rule.ActionID.
        ''' </summary>
        Friend ActionID As String
        Friend ActionDelegate As PostActionDelegate
        Friend Args As Object()
        ''' <summary>
        ''' IsRecipientRelated keeps one copy per recipient and selects that recipient's macros.
        ''' IsContentRelated keeps one copy per distinct message version.
        ''' </summary>
        Friend IsContentRelated, IsRecipientRelated As Boolean
        ''' <summary>
        ''' Contains the ID of the object that this action works on (original message/ modified message/ generated message)
        ''' </summary>
        Friend MessageVersion As String
        Friend CurrentRecipient As MessageRecipient
        Friend Description As String
    End Class

    ''' <summary>
    ''' Context for a running post action. ProcessMessageProc fills its fields directly for each
    ''' action instead of using the full constructor.
    ''' </summary>
    Private Class PostActionContext
        Implements IPostActionContext
        Friend _currentRecipient As MessageRecipient
        Friend _owner As MessageProcessor
        Friend _originalMessage As IMessage
        Friend _macros As MacroStringBuilder
        Friend _processID As String
        Friend _adProvider As ADController
        Friend _messageReport As MessageReport
        Friend _processProperties As PropertyContainer

        Public Sub New(owner As MessageProcessor)
            _owner = owner
        End Sub
        Public Sub New(owner As MessageProcessor, currentRecipient As MessageRecipient, originalMessage As IMessage, macros As MacroStringBuilder, processID As String, messageReport As MessageReport)
            _owner = owner
            _currentRecipient = currentRecipient
            _originalMessage = originalMessage
            _macros = macros
            _processID = processID
            _messageReport = messageReport
        End Sub

        Public ReadOnly Property ProcessProperties As PropertyContainer Implements IPostActionContext.ProcessProperties
            Get
                Return _processProperties
            End Get
        End Property
        Public ReadOnly Property CurrentRecipient As MessageRecipient Implements IPostActionContext.CurrentRecipient
            Get
                Return _currentRecipient
            End Get
        End Property
        Public ReadOnly Property MacroStringBuilder As MacroStringBuilder Implements IPostActionContext.MacroStringBuilder
            Get
                Return _macros
            End Get
        End Property
        Public ReadOnly Property OriginalMessage As IMessage Implements IPostActionContext.OriginalMessage
            Get
                Return _originalMessage
            End Get
        End Property
        Public ReadOnly Property SettingsProvider As ISettingsProvider Implements IPostActionContext.SettingsProvider
            Get
                Return _owner.SettingsProvider
            End Get
        End Property
        ''' <summary>
        ''' Sends through the main sender and then raises the process's sent count, keeping it in
        ''' step with generated message numbering.
        ''' </summary>
        Private Sub SubmitMessage(message As IMessage, sender As IAddressItem, recipients As IEnumerable(Of IAddressItem)) Implements IPostActionContext.SubmitMessage
            Dim messageSender As IMessageSender = _owner.MessageSender
            Dim submitArgs As New SendMessageItem With {
                .Message = message,
                .Sender = sender,
                .TO = recipients,
                .CC = New List(Of IAddressItem),
                .BCC = New List(Of IAddressItem)
            }
            messageSender.Submit(submitArgs)
            _owner.IncrementMessageSentCount(ProcessID)
        End Sub

        Public ReadOnly Property ADProvider As ADController Implements IPostActionContext.ADProvider
            Get
                If _adProvider Is Nothing Then
                    ' The owner's controller is cloned once per context, on first use, and the
                    ' clone is reused after that.
                    _adProvider = _owner.ADController.Clone
                End If
                Return _adProvider
            End Get
        End Property

        Public ReadOnly Property MessagesSentCount As Integer Implements IPostActionContext.MessagesSentCount
            Get
                ' Read straight from the tracker, so it includes messages sent by
                ' ProcessMessageProc and by earlier post actions.
                Return _owner.MessageTracker.GetItemPropertyAs(Of Integer)(ProcessID, Properties.MessagesSentCount)
            End Get
        End Property
        Public ReadOnly Property ProcessID As String Implements IPostActionContext.ProcessID
            Get
                Return _processID
            End Get
        End Property

        Public ReadOnly Property MessageReport As MessageReport Implements IPostActionContext.MessageReport
            Get
                Return _messageReport
            End Get
        End Property
    End Class
    ''' <summary>
    ''' State for one recipient while its rules run. It holds the current message and version, the
    ''' block and stop flags, macros, queued post actions and the services rules can request.
    ''' </summary>
    Public Class RuleContext
        Implements IRuleContext
        Friend _dynamicActions As New List(Of Core.Action)
        Friend _recipients As IEnumerable(Of MessageRecipient)
        ReadOnly Property Recipients As IEnumerable(Of MessageRecipient) Implements IRuleContext.Recipients
            Get
                Return _recipients
            End Get
        End Property
        Friend _currentRecipient As MessageRecipient
        ReadOnly Property CurrentRecipient As MessageRecipient Implements IRuleContext.CurrentRecipient
            Get
                Return _currentRecipient
            End Get
        End Property
        Friend _owner As MessageProcessor
        Friend _message As IMessage
        Friend _originalMessage As IMessage
        Friend _messageVersion As String
        ReadOnly Property MacroStringBuilder As MacroStringBuilder Implements IRuleContext.MacroStringBuilder
            Get
                Return _macros
            End Get
        End Property
        Friend _macros As MacroStringBuilder
        Friend _stop As Boolean
        Friend _block As Boolean
        Friend _processID As String
        Friend _sender As IAddressItem
        Friend _delegateSender As IAddressItem
        Friend _adProvider As ADController
        Friend _messageReport As MessageReport
        Friend _processProperties As PropertyContainer
        Friend _ruleProperties As New PropertyContainer
        Friend _updateMessagePath As String = ""

        Public Sub New(owner As MessageProcessor, currentRecipient As MessageRecipient, message As IMessage, originalMessage As IMessage, macros As MacroStringBuilder, processID As String, sender As IAddressItem, messageReport As MessageReport, recipients As IEnumerable(Of MessageRecipient))
            _owner = owner
            _currentRecipient = currentRecipient
            _message = message
            _originalMessage = originalMessage
            ' The version starts as the message's own ID. ProcessMessageProc treats any other
            ' final version as modified content.
            _messageVersion = _message.MessageId
            _macros = macros
            _stop = False
            _block = False
            _processID = processID
            _sender = sender
            _messageReport = messageReport
            _recipients = recipients
        End Sub
        ''' <summary>
        ''' Takes a snapshot of the version and recipient at the time of the call, so a later
        ''' version change by another rule does not affect an action already queued.
        ''' </summary>
        Public Sub AddPostAction(actionID As String, actionDelegate As PostActionDelegate, args() As Object, isContentRelated As Boolean, isRecipientRelated As Boolean, description As String) Implements IRuleContext.AddPostAction
            Dim postAction As New PostActionItem
            postAction.ActionID = actionID
            postAction.ActionDelegate = actionDelegate
            postAction.Args = args
            postAction.IsContentRelated = isContentRelated
            postAction.IsRecipientRelated = isRecipientRelated
            postAction.MessageVersion = _messageVersion
            postAction.CurrentRecipient = _currentRecipient
            postAction.Description = description
            If Not postAction.IsRecipientRelated Then
                ' Actions that are not recipient-related carry an empty recipient, and so run with
                ' message-level macros.
                postAction.CurrentRecipient = MessageRecipient.Empty
            End If
            _postActions.Add(postAction)
        End Sub

        Public Property Message As IMessage Implements IRuleContext.Message
            Get
                Return _message
            End Get
            Set(value As IMessage)
                _message = value
            End Set
        End Property
        Public Property MessageVersion As String Implements IRuleContext.MessageVersion
            Get
                Return _messageVersion
            End Get
            Set(value As String)
                _messageVersion = value
            End Set
        End Property
        Public ReadOnly Property OriginalMessage As IMessage Implements IRuleContext.OriginalMessage
            Get
                Return _originalMessage
            End Get
        End Property
        Public Property Block As Boolean Implements IRuleContext.Block
            Get
                Return _block
            End Get
            Set(ByVal value As Boolean)
                _block = value
            End Set
        End Property
        Public Property [Stop] As Boolean Implements IRuleContext.Stop
            Get
                Return _stop
            End Get
            Set(ByVal value As Boolean)
                _stop = value
            End Set
        End Property

        Private _postActions As New List(Of PostActionItem)
        Public ReadOnly Property PostActions As List(Of PostActionItem)
            Get
                Return _postActions
            End Get
        End Property
        Public ReadOnly Property ProcessID As String Implements IRuleContext.ProcessID
            Get
                Return _processID
            End Get
        End Property
        Public Property Sender As IAddressItem Implements IRuleContext.Sender
            Get
                Return _sender
            End Get
            Set(value As IAddressItem)
                _sender = value
            End Set
        End Property


        Public ReadOnly Property MessageReport As MessageReport Implements IRuleContext.MessageReport
            Get
                Return _messageReport
            End Get
        End Property

        ''' <summary>
        ''' Rules get the owner as macro provider, a new zip object on each request, a per-context
        ''' clone of the directory controller, and the owner's settings. Any other type returns
        ''' Nothing.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            If serviceType.Equals(GetType(IMacroStringBuilderProvider)) Then
                Return _owner
            ElseIf serviceType.Equals(GetType(IZip)) Then
                Return New ZipWrapper
            ElseIf serviceType.Equals(GetType(ActiveDirectory.ADController)) Then
                If _adProvider Is Nothing Then
                    _adProvider = _owner.ADController.Clone
                End If
                Return _adProvider
            ElseIf serviceType.Equals(GetType(ISettingsProvider)) Then
                Return _owner.SettingsProvider
            End If
            Return Nothing
        End Function

        Public ReadOnly Property ProcessProperties As PropertyContainer Implements IRuleContext.ProcessProperties
            Get
                Return _processProperties
            End Get
        End Property
        Public ReadOnly Property ProcessTempPath As String Implements IRuleContext.ProcessTempPath
            Get
                ' The folder is derived from the process ID and created on first access, so all
                ' rules of one process share it.
                Dim path As String = MessageProcessor.GetProcessTempPath(ProcessID)
                If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
                Return path
            End Get
        End Property
        Public ReadOnly Property AppPath As String Implements IRuleContext.AppPath
            Get
                Return Settings.AppPath
            End Get
        End Property
        Public ReadOnly Property DelegateSender As IAddressItem Implements IRuleContext.DelegateSender
            Get
                Return _delegateSender
            End Get
        End Property
        Public ReadOnly Property RuleProperties As PropertyContainer Implements IRuleContext.RuleProperties
            Get
                Return _ruleProperties
            End Get
        End Property

        Private _readOnly As Boolean = False

        Public Property [ReadOnly] As Boolean Implements IRuleContext.ReadOnly
            Get
                Return _readOnly
            End Get
            Set(ByVal value As Boolean)
                _readOnly = value
            End Set
        End Property

        Public Property CurrentRecipientAdObject As ADObject Implements IRuleContext.CurrentRecipientAdObject
        Public Property SenderAdObject As ADObject Implements IRuleContext.SenderAdObject
        ReadOnly Property DynamicActions As List(Of Core.Action) Implements IRuleContext.DynamicActions
            Get
                Return _dynamicActions
            End Get
        End Property
        Public Property UpdateMessageInfo As UpdateMessageInfo Implements IRuleContext.UpdateMessageInfo
        Public Property UpdateContainer As IZip Implements IRuleContext.UpdateContainer
        Public Property CISignSettings As clsCISignSettings Implements IRuleContext.CISignSettings
        Public Property Timer As Stopwatcher Implements IRuleContext.Timer
    End Class

#End Region

    ''' <summary>
    ''' Key names for tracker and property container entries. The entries containing {0} are format
    ''' strings, so String.Format(GeneratedMessage, 3) gives "GeneratedMessage#3".
    ''' </summary>
    Public Class Properties
        Public Const Timer As String = "Timer"
        ''' <summary>
        ''' NameOf gives the literal "UpdateMessageInfo", the same form as the other keys.
        ''' </summary>
        Public Const UpdateMessageInfo As String = NameOf(UpdateMessageInfo)
        Public Const MessagesSentCount As String = "MessagesSentCount"
        Public Const MessageReport As String = "MessageReport"
        Public Const ForceReportSend As String = "ForceReportSend"
        Public Const MessageID As String = "MessageID"
        Public Const IMessageObject As String = "IMessageObject"
        Public Const OriginalMessage As String = "OriginalMessage"
        Public Const Sender As String = "Sender"
        Public Const ChangedSender As String = "ChangedSender"
        Public Const Recipients As String = "Recipients"
        Public Const ProcessMessageResponse As String = "ProcessMessageResponse"
        Public Const GeneratedMessages As String = "GeneratedMessages"
        Public Const CleanRecipients As String = "CleanRecipients"
        Public Const GeneratedMessage As String = "GeneratedMessage#{0:G2}"
        Public Const GeneratedMessageRecipients As String = "GeneratedMessage#{0:G2}Recipients"
        Public Const PerformPostActions As String = "PerformPostActions"
        Public Const PostActions As String = "PostActions"
        Public Const MessageLog As String = "MessageLog"
        Public Const MessageMacroBuilder As String = "MessageMacroBuilder"
        Public Const RecipientMacroBuilder As String = "RecipientMacroBuilder({0})"
        Public Const StartProcessTime As String = "StartProcessTime"
        Public Const EndProcessTime As String = "EndProcessTime"
    End Class
End Class
