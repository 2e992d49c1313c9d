Imports System.Text.RegularExpressions
Imports System.Threading
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Extensions
Imports GALVENO.MailPolicy.Core.HtmlAgilityPack
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.MessageExtensions
Imports Microsoft.Exchange.Data.Mime.Encoders

''' <summary>
''' Implements IMacroStringBuilderProvider so that rule code can obtain this processor from
''' RuleContext.GetService and fill macros for any user given by e-mail, distinguished name or
''' sAMAccountName.
''' </summary>
Public Class MessageProcessor2 : Implements IMacroStringBuilderProvider

    ''' <summary>
    ''' Коллекция для подсчета количества обработаных сообщений в разрезе писем
    ''' </summary>
    ''' <remarks>
    ''' В нее сохраняются письма, что обработала сереверная часть MailPolicy
    ''' Цель - проверить быстро ли срабатывает отправка уведомлений и 
    ''' посмотреть почему иногда некоторые письма теряются, а на них приходят уведомления.
    ''' </remarks>
    Friend Shared MailFlowItems As New List(Of MailFlowItem)
    ''' <summary>
    ''' object using as lock when load and unload settings. This object is Shared, because the Settings are shared for all objects
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _sharedLock As New Object

    ''' <summary>
    ''' Countdown shared by every instance, guarded by _sharedLock in ProcessMessage. It counts
    ''' messages until the next forced report. With ReportPerMessage = 3 the counter goes 3, 2, 1;
    ''' the third message sees 1, is flagged ForceReportSend and drops it to 0, and the counter is
    ''' reset to 3. So every third counted message is flagged. With ReportPerMessage = 1 every
    ''' message is flagged. With 0 the counter goes 0, -1, then back to 0, and no message is ever
    ''' flagged.
    ''' </summary>
    Private Shared MessageReportQueue As Integer = 0

#Region "Log"
    ''' <summary>
    ''' Shared logger used by the Shared helpers such as DecodeHeaderSafe, which have no instance
    ''' and so cannot use the per-instance Log.
    ''' </summary>
    Friend Shared SharedLog As ILogger = LogManager.GetLogger("MessageProcessor2")

    ''' <summary>
    ''' Per-instance logger. Assigning Name replaces it with a logger of the new name, so the output
    ''' of each processor can be told apart.
    ''' </summary>
    Private Log As ILogger = LogManager.GetLogger("MessageProcessor2")
#End Region
    Private _settingsChanged As Boolean = False
    ''' <summary>
    ''' Factory for create adController and messageSender
    ''' </summary>
    ''' <remarks></remarks>
    Private _messageSenderFactory As IMessageSenderFactory
    Private _adControllerFactory As IADControllerFactory
    ''' <summary>
    ''' Tracker shared with the caller and with the worker thread. Every piece of per-message state
    ''' (report, request, original message, generated messages, counters) goes in and out of it,
    ''' keyed by ProcessId.
    ''' </summary>
    Private _tracker As ItemTracker

    ''' <summary>
    ''' Raised through OnStatusChanged only when IsRunning really changes value, never on a repeated
    ''' assignment of the same value.
    ''' </summary>
    Public Event StatusChanged As EventHandler

    ''' <summary>
    ''' Stores the factories, tracker, thread pool and AD cache service, and creates the settings
    ''' provider. No connection is made here: Start must be called before ProcessMessage can work,
    ''' because ADController and MessageSender stay Nothing until then.
    ''' </summary>
    Public Sub New(messageSenderFactory As IMessageSenderFactory, adControllerFactory As IADControllerFactory, messageTracker As ItemTracker, threadPool As AbortableThreadPool, cacheService As ActiveDirectoryCacheService)
        _tracker = messageTracker
        _messageSenderFactory = messageSenderFactory
        _adControllerFactory = adControllerFactory
        SettingsProvider = New MessageProcessorSettingsProvider()
        _threadPool = threadPool
        _cacheService = cacheService
        ' Settings.InstanceChanged passes the new and the previous settings. The handler decides
        ' whether a Stop/Start cycle is needed.
        AddHandler Settings.InstanceChanged, AddressOf ShouldRestartAfterSettingsChanged
    End Sub

#Region " property and properties members "

    ''' <summary>
    ''' Объект для отправки отчетов
    ''' </summary>
    Private _messageReportSender As IMessageSender

    ''' <summary>
    ''' Объект для отправки изменённых писем
    ''' </summary>
    Private _messageSender As IMessageSender

    Private _adController As ActiveDirectory.ADController
    Private _adExchangeServer As ActiveDirectory.ADExchangeServer
    ''' <summary>
    ''' The pool runs the ProcessMessageFunction work items and is also passed to
    ''' ADController.DoWithAttempts. Stop polls its InQueue and InProcess counters to know when
    ''' processing has drained.
    ''' </summary>
    Private _threadPool As AbortableThreadPool
    ''' <summary>
    ''' RecognizeAddressLocation waits on this service for an AD object by e-mail before it falls
    ''' back to direct directory reads.
    ''' </summary>
    Private ReadOnly _cacheService As ActiveDirectoryCacheService

    ''' <summary>
    ''' Changed by edit/create rule. Need restart mail processor for reload rules.
    ''' </summary>
    ''' <remarks></remarks>
    Private _settingsProvider As ISettingsProvider

    Private _status As Boolean = False
    Private _startupTime As DateTime
    Private _name As String = "MessageProcessor2"

    ''' <summary>
    ''' Incremented once per ProcessMessage call, on success or failure. WriteTechnicalInformation
    ''' uses it to decide how often to write the health metrics.
    ''' </summary>
    Private _processedMessages As Integer = 0

    Public ReadOnly Property StartupTime As DateTime
        Get
            Return _startupTime
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            Log = LogManager.GetLogger(_name)
        End Set
    End Property

    Public Property ProcessedMessages As Integer
        Get
            Return _processedMessages
        End Get
        Set(value As Integer)
            Try
                _processedMessages = value
            Catch ex As Exception
                _processedMessages = 1
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only Start and Stop change the value, through the private setter. The event fires after the
    ''' field is updated, so handlers see the new state.
    ''' </summary>
    Public Property IsRunning As Boolean
        Get
            Return _status
        End Get
        Private Set(value As Boolean)
            ' Returning on an unchanged value keeps StatusChanged from firing again, for example
            ' when Start fails while the processor is already stopped.
            If value = _status Then Return
            _status = value
            OnStatusChanged(EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Класс для обновления писем
    ''' </summary>
    ''' <remarks>
    ''' Когда поизводилось обновление и связанные с этим переименование идентификаторов, изменения не отражались в
    ''' обновлении писем и обновление приводило к порче писем, при этом не удаляя из изменяемых. Письма пытались обновлять десятки раз
    ''' Свойство введено, потому что обновлять должна та же сущность, что и управляет очередью между потоками
    ''' </remarks>
    Public Property MessageUpdater As IMessageUpdater

#End Region

#Region " Property "

    Public Property ADController As ActiveDirectory.ADController
        Get
            Return _adController
        End Get
        Set(value As ActiveDirectory.ADController)
            _adController = value
        End Set
    End Property

    Public Property MessageSender As IMessageSender
        Get
            Return _messageSender
        End Get
        Set(ByVal value As IMessageSender)
            _messageSender = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to MessageSender while no dedicated report sender is assigned. Callers such as
    ''' TestDisclaimer therefore always get a sender once Start has run.
    ''' </summary>
    Public Property MessageReportSender As IMessageSender
        Get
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

    Private _startupError As String = ""


    ''' <summary>
    ''' Holds the text of the startup step in progress. After a failed Start it names the step that
    ''' threw, and after a successful Start it is empty.
    ''' </summary>
    Public Property StartupErrorState As String
        Get
            Return _startupError
        End Get
        Private Set(ByVal value As String)
            _startupError = value
        End Set
    End Property

    Private _startupException As Exception = Nothing

    Public Property StartupException As Exception
        Get
            Return _startupException
        End Get
        Private Set(value As Exception)
            _startupException = value
        End Set
    End Property

    ''' <summary>
    ''' объект для блокировки потока при изменении состояния процессора - для старта/остановки
    ''' </summary>
    ''' <remarks></remarks>
    Private _startupLock As New Object

#Region "Start/Stop"
    ''' <summary>
    ''' Serialised by _startupLock and does nothing when already running. Failures do not escape:
    ''' the exception is kept in StartupException, IsRunning stays False, and callers such as
    ''' ShouldRestartAfterSettingsChanged must check IsRunning afterwards. The steps are: get and
    ''' test the AD controller, dispose and replace the message sender, test both senders, wipe the
    ''' temp folder, reset the report countdown, and then set IsRunning.
    ''' </summary>
    Public Sub Start()
        SyncLock _startupLock
            If IsRunning Then
                Return
            End If

            ' The Stopwatcher callback runs when the Using block ends, on success or failure. It
            ' logs the total startup time and each named stage started with StartProcess.
            Using times As New Stopwatcher(Sub(f)
                                               Log.Debug("Message processor startup time: {0:0.00} sec", f.Elapsed.TotalSeconds)
                                               f.ProcessList.ForEach(Sub(k) Log.Debug(k))
                                           End Sub)

                Try
                    times.StartProcess("GetADController")
                    ' The message is set before the risky call so that, if the call throws,
                    ' StartupErrorState already describes the step that failed.
                    _startupError = "Connection to Active Directory FAILED."
                    ADController = _adControllerFactory.GetADController()
                    times.StartProcess("ADController test connection")
                    ADController.TestConnection()
                    _startupError = "Exchange Server not found in Active Directory."

                    _startupError = "Message sender initialization FAILED. " &
                                    "Check if Receive Connector is created and Active Directory user is configured correctly."

                    ' On a restart the previous sender is disposed, if it implements IDisposable,
                    ' before the factory creates a new one.
                    If MessageSender IsNot Nothing AndAlso TypeOf MessageSender Is IDisposable Then DirectCast(MessageSender, IDisposable).Dispose()
                    times.StartProcess("Testing Message Senders")

                    MessageSender = _messageSenderFactory.GetMessageSender
                    MessageSender.TestConnection()
                    ' If the factory returns Nothing, the property getter falls back to
                    ' MessageSender, so the TestConnection below then tests the main sender a
                    ' second time.
                    MessageReportSender = _messageSenderFactory.GetReportMessageSender
                    MessageReportSender.TestConnection()

                    Try
                        ' The whole per-process temp tree is deleted recursively. Any error, such
                        ' as the folder not existing, is ignored so that startup goes on.
                        IO.Directory.Delete(Settings.ProcessTempPath, True)
                    Catch ex As Exception

                    End Try
                    _startupError = "Last preparation"
                    ' Restarts the report countdown at the configured period. See
                    ' MessageReportQueue.
                    MessageReportQueue = SettingsProvider.ReportPerMessage
                    _startupTime = DateTime.Now
                    ' IsRunning becomes True only after every step has succeeded. This raises
                    ' StatusChanged.
                    IsRunning = True
                    _startupError = ""
                    Log.Info("Mail Processor started succesfully")
                    StartupException = Nothing
                Catch ex As Exception
                    ' StartupErrorState still holds the text of the failed step at this point. The
                    ' exception is kept for ShouldRestartAfterSettingsChanged, which wraps it when
                    ' it rethrows.
                    Log.Debug(ex, "Failed to start MailProcessor: {0}", StartupErrorState)
                    IsRunning = False
                    StartupException = ex
                End Try

            End Using
        End SyncLock

    End Sub

    ''' <summary>
    ''' Asynchronous stop
    ''' </summary>
    Public Sub [Stop]()
        ' Returns at once when the processor is not running.
        If Not IsRunning Then
            Return
        End If

        ' Blocks the calling thread, checking every 500 ms, until the pool has no queued and no
        ' running work items. There is no time limit, so a hung work item keeps the caller here.
        While _threadPool.InQueue + _threadPool.InProcess > 0
            Thread.Sleep(500)
        End While

        ' Setting IsRunning to False raises StatusChanged. The senders are not disposed here; the
        ' next Start disposes the old MessageSender before it creates a new one.
        IsRunning = False
        Log.Info("Mail Processor stopped succesfully")
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Время последней обработки письма
    ''' </summary>
    ''' <remarks></remarks>
    Public Property _lastProcessDateTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Updated when a message enters ProcessMessage and again when it finishes, so the value can be
    ''' used to see how recently processing was active.
    ''' </summary>
    Public ReadOnly Property LastProcessDateTime As DateTime
        Get
            Return _lastProcessDateTime
        End Get
    End Property

    Public Property SettingsProvider As ISettingsProvider
        Get
            Return _settingsProvider
        End Get
        Set(ByVal value As ISettingsProvider)
            _settingsProvider = value
        End Set
    End Property

    ''' <summary>
    ''' объект для блокировки потока при изменении состояния процессора - для обрабоки процесса сообщения
    ''' </summary>
    ''' <remarks></remarks>
    Private _restartLock As New Object

    ''' <summary>
    ''' Handler for Settings.InstanceChanged. Only changes to SchemaMachine, SchemaUser,
    ''' SchemaUserDomain or SchemaUserPassword need a restart; any other change returns after an
    ''' optional counter update. When Start fails during the restart, an exception is thrown to
    ''' whoever raised the event, with StartupException as the inner exception.
    ''' </summary>
    Private Sub ShouldRestartAfterSettingsChanged(ByVal currentSettings As Settings, ByVal previousSettings As Settings)
        Dim restartRequired As Boolean = False
        Log.Debug(String.Format("Settings changed, analysing if restart needed. New Version: {0}; old: {1}", currentSettings.SettingsVersion.ToFileTimeUtc(), previousSettings.SettingsVersion.ToFileTimeUtc()))
        ' The non-short-circuit Or accumulates the result of all four comparisons. One differing
        ' field is enough to require a restart.
        restartRequired = restartRequired Or (currentSettings.SchemaMachine <> previousSettings.SchemaMachine)
        restartRequired = restartRequired Or (currentSettings.SchemaUser <> previousSettings.SchemaUser)
        restartRequired = restartRequired Or (currentSettings.SchemaUserDomain <> previousSettings.SchemaUserDomain)
        restartRequired = restartRequired Or (currentSettings.SchemaUserPassword <> previousSettings.SchemaUserPassword)

        ' A new ReportPerMessage value resets the countdown at once, so the new period applies
        ' from the next message rather than after the old countdown runs out.
        If previousSettings IsNot Nothing AndAlso Not (previousSettings.ReportPerMessage = currentSettings.ReportPerMessage) Then
            MessageReportQueue = currentSettings.ReportPerMessage
        End If

        If Not restartRequired Then Return

        ' ProcessMessage holds this same lock for its whole run, so a restart waits for the
        ' message in flight and blocks new ones until Start has finished.
        SyncLock _restartLock
            Log.Debug("Restarting processor {0}", Name)
            [Stop]()
            Start()
            If Not IsRunning Then
                Throw New Exception("Mail Processor not started: " & StartupErrorState, StartupException)
            End If
        End SyncLock
    End Sub


#Region " Logic "
    ''' <summary>
    ''' обрабатывает сообщение
    ''' </summary>
    ''' <param name="request"></param>
    ''' <remarks>
    ''' метод вызывается классом ClientManager. В нем метод вызывается в отдельном потоке.
    ''' </remarks>
    Public Function ProcessMessage(ByVal request As ProcessMessageRequestNew) As ProcessMessageResponseNew

        'Проверка состояния чтобы не обрабатывать сообщения когда процесор на перезагрузке
        _tracker.ProcessTimer(request.ProcessId).StartProcess("wait _restartLock")
        ' The whole method body runs under _restartLock, so calls on the same instance are handled
        ' one after another and can never overlap with a settings-driven restart.
        SyncLock _restartLock
            _tracker.ProcessTimer(request.ProcessId).StartProcess("CheckAdController")
            _adControllerFactory.CheckAdController(ADController)
            Dim response As New ProcessMessageResponseNew With {.ProcessId = request.ProcessId}
            ' The response starts as ProcessInternalError and is registered in the tracker before
            ' parsing. Any early failure therefore leaves an error state; only
            ' ProcessMessageFunction sets FinishProcess.
            response.State = ProcessState.ProcessInternalError
            _tracker.SetItemProperty(request.ProcessId, Properties.ProcessMessageResponse, response)
            Dim originalMessage As IMessage

            _lastProcessDateTime = DateTime.Now
            ' The report and the StartMessageProcessRequest are read from the tracker. They must
            ' already be stored under this ProcessId: if either is missing, the use below throws
            ' and the outer Catch turns that into an error response.
            Dim messageReport As MessageReport = MessageTracker.GetItemPropertyAs(Of MessageReport)(request.ProcessId, Properties.MessageReport)

            originalMessage = Nothing

            Dim info As StartMessageProcessRequest = MessageTracker.GetItemPropertyAs(Of StartMessageProcessRequest)(request.ProcessId, Properties.StartMessageProcessRequest)

            Using stream As New IO.MemoryStream(request.Message)
                Try
                    _tracker.ProcessTimer(request.ProcessId).StartProcess("parse message")
                    ' The message is parsed from the request bytes. The result is stored in the
                    ' tracker below so that the worker thread can read it.
                    originalMessage = MessageFactory.Create(stream)

                    _tracker.ProcessTimer(request.ProcessId).StartProcess("write general info")
                    messageReport.WriteGeneralInfo("Message-ID", originalMessage.MessageId)
                    messageReport.WriteGeneralInfo("Message Class", originalMessage.MessageClass)
                    messageReport.WriteGeneralInfo("Content-Type", originalMessage.GetHeaderValue("Content-Type"))
                    If TypeOf originalMessage Is MimeMessage Then
                        messageReport.WriteGeneralInfo("MIME Root Part Content-Type", DirectCast(originalMessage, MimeMessage).MimeDocument.RootPart.ContentType)
                    End If
                    messageReport.WriteGeneralInfo("Content-Type", originalMessage.GetHeaderValue("Content-Type"))
                    messageReport.WriteGeneralInfo("Subject", originalMessage.GetHeaderValue("subject"))

                    Log.Debug(String.Format("New message started. ProcessID:{0}", request.ProcessId))
                    ' These tracker entries are the only way data reaches ProcessMessageFunction,
                    ' which runs on a pool thread with nothing but the response object.
                    ' MessagesSentCount starts at 0 for every message.
                    MessageTracker.SetItemProperty(request.ProcessId, Properties.OriginalMessage, originalMessage)
                    MessageTracker.SetItemProperty(request.ProcessId, Properties.MessageID, originalMessage.MessageId)
                    MessageTracker.SetItemProperty(request.ProcessId, Properties.Recipients, info.Recipients.ToArray)
                    MessageTracker.SetItemProperty(request.ProcessId, Properties.Sender, info.Sender)
                    MessageTracker.SetItemProperty(request.ProcessId, Properties.MessagesSentCount, 0)

                    ' _sharedLock is Shared, so the countdown is protected across every processor
                    ' instance, not only this one.
                    SyncLock _sharedLock
                        If SettingsProvider.ReportOnlySendersEnabled Then

                            Dim forceSend = False
                            For Each id As String In SettingsProvider.ReportOnlySenders
                                If String.Compare(id, info.Sender.Email, True) = 0 Then
                                    forceSend = True
                                    Exit For
                                End If
                            Next

                            ' In sender-list mode only a listed sender, compared ignoring case,
                            ' counts the counter down and is forced when it stands at 1. Other
                            ' senders leave the counter unchanged.
                            If forceSend Then
                                If MessageReportQueue = 1 Then
                                    MessageTracker.SetItemProperty(request.ProcessId, Properties.ForceReportSend, True)
                                End If
                                MessageReportQueue -= 1
                            End If
                        Else
                            ' Without a sender list every message counts down. The message that
                            ' finds the counter at 1 gets ForceReportSend set in the tracker; the
                            ' update step later checks only that the key exists.
                            If MessageReportQueue = 1 Then
                                MessageTracker.SetItemProperty(request.ProcessId, Properties.ForceReportSend, True)
                            End If
                            MessageReportQueue -= 1
                        End If
                        ' The counter is reset when it reaches zero or goes below it. With
                        ' ReportPerMessage = 2 the sequence is 2, 1 (flagged), then back to 2.
                        If MessageReportQueue <= 0 Then
                            MessageReportQueue = SettingsProvider.ReportPerMessage
                        End If
                    End SyncLock


                    _tracker.ProcessTimer(request.ProcessId).StartProcess("queue message to process")


                    ' The response object is the work item's state. The worker fills its
                    ' CleanRecipients, GeneratedMails and State while this thread waits.
                    Dim workItem = _threadPool.QueueUserWorkItem(AddressOf ProcessMessageFunction, response, False)
                    Dim timeout As TimeSpan = TimeSpan.FromSeconds(Settings.Instance.MaxProcessTime)
                    ' Waits at most MaxProcessTime seconds. With MaxProcessTime = 60, a message
                    ' still running after 60 s is cancelled (errors from Cancel are ignored),
                    ' marked as an internal error and reported with a TimeoutException.
                    If Not WaitHandle.WaitAll({workItem.ManualResetEvent}, timeout, False) Then
                        Try
                            _threadPool.Cancel(workItem, True)
                        Catch ex As Exception
                        End Try

                        response.State = ProcessState.ProcessInternalError
                        workItem.Error = New TimeoutException(String.Format("Message process more than {0} seconds. Message process will be aborted", Settings.Instance.MaxProcessTime))
                        messageReport.Error(workItem.Error, String.Format("Message process more than {0} seconds. Message process will be aborted", Settings.Instance.MaxProcessTime))

                    End If

                    ' Error is non-null either after the timeout branch or when the work item
                    ' recorded a failure. Either way the response is forced back to
                    ' ProcessInternalError even if the worker had set FinishProcess.
                    If workItem.Error IsNot Nothing Then
                        Log.Error(workItem.Error, "Process message failed")
                        response.State = ProcessState.ProcessInternalError
                    End If

                    MessageTracker.SetItemProperty(request.ProcessId, Properties.EndProcessTime, DateTime.Now)

                    _tracker.ProcessTimer(request.ProcessId).StartProcess("wait for finalize")
                    _lastProcessDateTime = DateTime.Now

                    ' Counted whether processing succeeded or not. WriteTechnicalInformation reads
                    ' the new value to decide whether to add the health metrics.
                    ProcessedMessages += 1
                    WriteTechnicalInformation(request.ProcessId)


                Catch ex As Exception
                    ' Parse errors and other failures are logged and returned as an error
                    ' response; nothing propagates to the caller.
                    Log.Error(ex, "Failed to process message")
                    response.State = ProcessState.ProcessInternalError
                End Try
            End Using

            Return response
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs on a pool thread with the response object as its state. It reads the message, sender,
    ''' recipients and update info from the tracker; finds where the delegate sender, sender and
    ''' each recipient are located; filters the rules; and runs the rules for each recipient in the
    ''' order the recipients were given. Then it prepares the generated messages with their update
    ''' work items, runs the merged post-actions, sets FinishProcess and lists the clean recipients.
    ''' An exception in the rule stage or the generation stage is reported and rethrown.
    ''' </summary>
    Private Function ProcessMessageFunction(ByVal state As Object) As Object
        Dim originalMessage As IMessage
        ' The token cancels 2 seconds after this point. It is shared by every
        ' RecognizeAddressLocation call for this message, so the window counts from here and not
        ' from each lookup.
        Dim _cancellationTokenSource As New CancellationTokenSource(TimeSpan.FromSeconds(2))

        Dim updateInfo As UpdateMessageInfo = Nothing

        Dim response As ProcessMessageResponseNew = CType(state, ProcessMessageResponseNew)
        Dim processProperties As New PropertyContainer
        Dim messageReport As MessageReport = MessageTracker.GetItemPropertyAs(Of MessageReport)(response.ProcessId, Properties.MessageReport)


        'Keys: messageVersion
        'Values: Messages
        Dim generatedMessages As New Dictionary(Of String, IMessage)

        'Keys: messageVersion
        'Values: addrItems (Recipients) 
        Dim messageVersionRecipients As New Dictionary(Of String, List(Of IAddressItem))
        ' The post-actions of all recipients are merged here after deduplication. They run only
        ' after every recipient has been processed.
        Dim postActions As New List(Of PostActionItem)
        ' Recipient macro sets keyed by SMTP address. A later recipient with the same address
        ' replaces the earlier set. Recipient-related post-actions read their macros from here.
        Dim recipientMacroSet As New Dictionary(Of String, MacroStringBuilder)
        ' Recipients whose rules left the original message version and did not block. They end up
        ' in response.CleanRecipients.
        Dim cleanRecipients As New List(Of IAddressItem)
        ' Sender-level macros shared by all recipients. Each recipient gets a clone, and after the
        ' rules run, changed values are copied back so the next recipient and the global
        ' post-actions see them.
        Dim originalMacroStringBuilder As New MacroStringBuilder

        originalMessage = Nothing
        ' The message ID goes into NLog's mapped diagnostics context, so log lines written on this
        ' thread carry it.
        NLog.MappedDiagnosticsContext.Set("messageID", MessageTracker.GetItemPropertyAs(Of IMessage)(response.ProcessId, Properties.OriginalMessage).MessageId)

        ' The dictionary is stored by reference, so versions added during the recipient loop are
        ' visible through the tracker.
        MessageTracker.SetItemProperty(response.ProcessId, Properties.GeneratedMessages, generatedMessages)
        response.CleanRecipients = New List(Of AddressItem)
        Dim adObjectSender As ActiveDirectory.ADObject = Nothing
        Dim senderLocation As AddressLocation
        Dim updateDirPath As String = ""

        SyncLock MailFlowItems
            ' Entries older than 5 minutes are removed under the lock. The live shared list is
            ' then handed to the rules through processProperties.
            MailFlowItems.Where(Function(f) DateTime.Now.Subtract(f.DateTime).TotalMinutes > 5).ToList().ForEach(Sub(f) MailFlowItems.Remove(f))
            processProperties.SetProperty(NameOf(MailFlowItems), MailFlowItems)
        End SyncLock

        Using times As New Stopwatcher(Sub(f) If f.ProcessList IsNot Nothing Then f.ProcessList.ForEach(Sub(t) Log.Debug(t)))
            Try

                _tracker.ProcessTimer(response.ProcessId).StartProcess("Init process")
                times.StartProcess("Init process")

                originalMessage = MessageTracker.GetItemPropertyAs(Of IMessage)(response.ProcessId, Properties.OriginalMessage)
                updateInfo = MessageTracker.GetItemPropertyAs(Of UpdateMessageInfo)(response.ProcessId, Properties.UpdateMessageInfo)
                ' One zip container per message. It is stored in the tracker and given to every
                ' recipient's RuleContext as UpdateContainer, so all rules add to the same
                ' archive.
                Dim updateContainer As New ZipWrapper()
                MessageTracker.SetItemProperty(response.ProcessId, Properties.UpdateContainer, updateContainer)

                Dim sender As IAddressItem = MessageTracker.GetItemPropertyAs(Of IAddressItem)(response.ProcessId, Properties.Sender)
                Dim recipients() As IAddressItem = MessageTracker.GetItemPropertyAs(Of IAddressItem())(response.ProcessId, Properties.Recipients)

                Dim delegateSender As IAddressItem = Nothing
                Dim delegateSenderADObject As ActiveDirectory.ADObject = Nothing
                Dim delegateSenderDirection As AddressLocation
                ' The delegate sender is taken from Resend-Sender, else Resend-From, else From.
                ' From is used only when it differs from the envelope sender (ignoring case) and a
                ' Sender header exists. Example: envelope sender a@x, From b@x and a Sender header
                ' present give delegate b@x. A From header that cannot be parsed is ignored.
                Dim delegateSenderEmail As String = originalMessage.GetHeaderValue("Resend-Sender")
                If String.IsNullOrEmpty(delegateSenderEmail) Then delegateSenderEmail = originalMessage.GetHeaderValue("Resend-From")
                If String.IsNullOrEmpty(delegateSenderEmail) Then
                    Try
                        Dim fromItem As New MimeAddressItem(originalMessage.GetHeaderValue("from"))
                        If String.Compare(fromItem.Email, sender.Email, True) <> 0 AndAlso Not String.IsNullOrEmpty(originalMessage.GetHeaderValue("Sender")) Then
                            delegateSenderEmail = originalMessage.GetHeaderValue("from")
                        End If
                    Catch ex As Exception

                    End Try

                End If

                ' The delegate sender is resolved like any address and gets "Delegate_"-prefixed
                ' macros. A failure here only writes a warning to the report; processing goes on
                ' without those macros.
                If Not String.IsNullOrEmpty(delegateSenderEmail) Then
                    Try
                        delegateSender = New MimeAddressItem(delegateSenderEmail)
                        RecognizeAddressLocation(delegateSender, delegateSenderADObject, delegateSenderDirection, messageReport, _cancellationTokenSource.Token)
                        messageReport.WriteGeneralInfo("Delegate Sender", delegateSender.Email)
                        If delegateSenderADObject IsNot Nothing Then
                            If TypeOf delegateSenderADObject Is ActiveDirectory.ADUser Then
                                messageReport.WriteGeneralInfo("Delegate Sender in Active Directory", "User")
                                messageReport.WriteGeneralInfo("Delegate Sender Mailbox database", DirectCast(delegateSenderADObject, ActiveDirectory.ADUser).HomeMDB)
                            ElseIf TypeOf delegateSenderADObject Is ActiveDirectory.ADContact Then
                                messageReport.WriteGeneralInfo("Delegate Sender in Active Directory", "Contact")
                            End If
                            messageReport.WriteGeneralInfo("Delegate Sender Distinguished Name", delegateSenderADObject.DistinguishedName)
                        Else
                            messageReport.WriteGeneralInfo("Delegate Sender in Active Directory", "Not found")
                        End If
                        messageReport.WriteGeneralInfo("Delegate Sender location is recognized as", Rule.GetLocationName(delegateSenderDirection))

                        AppendMacros(originalMacroStringBuilder, delegateSender, delegateSenderADObject, delegateSenderDirection, "Delegate_")
                    Catch ex As Exception
                        messageReport.Warn("Failed to parse Resend-From header {0}. {1}", delegateSenderEmail, LogManager.FormatExceptionString(ex, True, True, True))
                    End Try
                End If


                times.StartProcess("Recognize sender and recipients direction")

                messageReport.WriteGeneralInfo("Sender", sender.Email)
                If sender.NativeAddressType = "legacyExchangeDN" Then
                    messageReport.WriteGeneralInfo("Sender legasyExchangeDN", sender.NativeAddress)
                End If

                ' For a ServerAddressItem with an original recipient the report shows "original
                ' (native)", so expanded or redirected recipients can be traced.
                messageReport.WriteGeneralInfo("Recipients", String.Join("; ", recipients.Select(Function(f)
                                                                                                     If (TypeOf (f) Is ServerAddressItem) AndAlso DirectCast(f, ServerAddressItem).OriginalRecipient IsNot Nothing Then
                                                                                                         Return String.Format("{0} ({1})", DirectCast(f, ServerAddressItem).OriginalRecipient.NativeAddress, f.NativeAddress)
                                                                                                     Else
                                                                                                         Return f.NativeAddress
                                                                                                     End If
                                                                                                 End Function).ToArray))
                _tracker.ProcessTimer(response.ProcessId).StartProcess("recognise sender")

                ' The sender's location decides every recipient's direction below. updateInfo must
                ' already be in the tracker, because its Sender is set here.
                RecognizeAddressLocation(sender, adObjectSender, senderLocation, messageReport, _cancellationTokenSource.Token)
                updateInfo.Sender = CType(sender, AddressItem)

                If adObjectSender IsNot Nothing Then

                    If TypeOf adObjectSender Is ActiveDirectory.ADUser Then
                        messageReport.WriteGeneralInfo("Sender in Active Directory", "User")
                        messageReport.WriteGeneralInfo("Mailbox database", DirectCast(adObjectSender, ActiveDirectory.ADUser).HomeMDB)
                    ElseIf TypeOf adObjectSender Is ActiveDirectory.ADContact Then
                        messageReport.WriteGeneralInfo("Sender in Active Directory", "Contact")
                    End If
                    messageReport.WriteGeneralInfo("Distinguished Name", adObjectSender.DistinguishedName)
                Else
                    messageReport.WriteGeneralInfo("Sender in Active Directory", "Not found")
                End If
                messageReport.WriteGeneralInfo("Sender location is recognized as", Rule.GetLocationName(senderLocation))

                ' Sender macros use no prefix, and recipient macros use "Recipient_". The two sets
                ' therefore live side by side in the same builder.
                AppendMacros(originalMacroStringBuilder, sender, adObjectSender, senderLocation, "")

                ' BlockedRecipients starts empty, so the copy-back comparison after each recipient
                ' starts from a defined value.
                originalMacroStringBuilder.SetMacro("BlockedRecipients", "")

                Dim recipientsInfo As New List(Of MessageRecipient)

                _tracker.ProcessTimer(response.ProcessId).StartProcess("recognise recipients")

                For Each rec As IAddressItem In recipients
                    Dim recipientADObject As ActiveDirectory.ADObject = Nothing
                    Dim location As AddressLocation = AddressLocation.External
                    Dim direction As MessageDirection

                    RecognizeAddressLocation(rec, recipientADObject, location, messageReport, _cancellationTokenSource.Token)

                    ' RecognizeAddressLocation can still mark a contact Internal through the
                    ' internal e-mail list or the cache. This check forces contacts back to
                    ' External when SearchContactsInAD is off.
                    If Not Settings.Instance.SearchContactsInAD AndAlso recipientADObject IsNot Nothing AndAlso TypeOf recipientADObject Is ActiveDirectory.ADContact Then
                        location = AddressLocation.External
                    End If

                    ' Computed against the sender's location; see RecognizeMessageDirection for
                    ' the full table.
                    direction = RecognizeMessageDirection(senderLocation, location)
                    recipientsInfo.Add(New MessageRecipient(rec, location, direction, recipientADObject))
                Next

                _tracker.ProcessTimer(response.ProcessId).StartProcess("prepare rules")

                Dim rules As New List(Of Rule)
                ' Only enabled rules are considered. A rule without custom message classes is
                ' dropped when IsMessageUnsupported is True. A rule with custom classes skips that
                ' check and is kept only when at least one of its patterns matches the message
                ' class through MessageClassContains.
                For Each currentRule As Rule In SettingsProvider.GetRules.Where(Function(f) f.Enabled)

                    ' Here we giving the service that the rule is enabled so can run.
                    ' first we need to check is the message supported ?
                    ' if its not supported then we don't do such rule and give a clean message.
                    If Not currentRule.UseCustomMessageClasses Then
                        If IsMessageUnsupported(originalMessage) Then
                            Continue For
                        End If
                    End If
                    ' here we check the message class if we have custom classes per rule
                    ' configured. So when the message class is in the mailpolicy rule
                    ' then we run this rule only. 
                    ' so all the other rules which not contains this message class will not run.

                    If currentRule.UseCustomMessageClasses Then
                        For Each item In currentRule.CustomMessageClasses
                            If MessageClassContains(originalMessage.MessageClass, item) Then
                                rules.Add(currentRule)
                                Exit For
                            End If
                        Next
                        Continue For
                    End If
                    rules.Add(currentRule)
                Next

                ' The Or keeps any True value: the response is read-only when the content looks
                ' signed or encrypted, or when the start request asked for it.
                response.ReadOnly = response.ReadOnly Or IsMessageSupportedAsReadOnly(originalMessage)
                response.ReadOnly = response.ReadOnly Or MessageTracker.GetItemPropertyAs(Of StartMessageProcessRequest)(response.ProcessId, Properties.StartMessageProcessRequest).ReadOnly

                Dim processor As New RuleProcessor
                ' The version map is seeded with one clone of the original, keyed by its
                ' Message-ID. Every RuleContext below starts from this same stored object.
                processor.MessageVersions.Add(originalMessage.MessageId, originalMessage.Clone)
                times.StartProcess("Process rules for recipients")
                For Each recipient As MessageRecipient In recipientsInfo

                    _tracker.ProcessTimer(response.ProcessId).StartProcess(String.Format("init process recipient {0}", recipient.Address))

                    If (TypeOf (recipient.Address) Is ServerAddressItem) AndAlso DirectCast(recipient.Address, ServerAddressItem).OriginalRecipient IsNot Nothing Then
                        messageReport.StartRecipient(String.Format("{0} ({1})", DirectCast(recipient.Address, ServerAddressItem).OriginalRecipient.Email, recipient.Address.Email))
                    Else
                        messageReport.StartRecipient(recipient.Address.Email)
                    End If


                    Dim message As IMessage = Nothing
                    Using clt As New Stopwatcher(Sub(f) Log.Debug(String.Format("Recipient: Clone originalMessage time ({0}) {1:mm\:ss\.fffffff}", originalMessage.GetType().Name, f.Elapsed)))
                        ' This per-recipient clone is read only by AppendMessageMacros. The rules
                        ' work on the version held in processor.MessageVersions.
                        message = originalMessage.Clone
                    End Using

                    messageReport.WriteRecipientInfo("Direction", Rule.GetDirectionName(recipient.Direction))
                    messageReport.WriteRecipientInfo("Recipient location is recognized as", Rule.GetLocationName(recipient.Location))

                    If recipient.Address.NativeAddressType = "legacyExchangeDN" Then
                        messageReport.WriteRecipientInfo("Recipient legasyExchangeDN", recipient.Address.NativeAddress)
                    End If

                    If recipient.AdObject IsNot Nothing Then
                        If TypeOf recipient.AdObject Is ActiveDirectory.ADUser Then
                            messageReport.WriteRecipientInfo("Recipient in Active Directory", "User")
                            messageReport.WriteRecipientInfo("Mailbox database", DirectCast(recipient.AdObject, ActiveDirectory.ADUser).HomeMDB)
                        ElseIf TypeOf recipient.AdObject Is ActiveDirectory.ADContact Then
                            messageReport.WriteRecipientInfo("Recipient in Active Directory", "Contact")
                        End If
                        messageReport.WriteRecipientInfo("Distinguished Name", recipient.AdObject.DistinguishedName)
                    Else
                        messageReport.WriteRecipientInfo("Recipient in Active Directory", "Not found")
                    End If

                    ' The recipient builder starts from the current shared sender macros and then
                    ' adds the "Recipient_" macros and the message macros.
                    Dim rs As MacroStringBuilder = originalMacroStringBuilder.Clone
                    AppendMacros(rs, recipient.Address, recipient.AdObject, recipient.Location, "Recipient_")
                    AppendMessageMacros(rs, message, response)

                    ' MessageVersion starts equal to the original Message-ID. A rule that produces
                    ' a different message changes it, and that is what marks a generated message
                    ' below.
                    Dim context As New RuleContext(Me, recipient, processor.MessageVersions(originalMessage.MessageId), originalMessage, rs, response.ProcessId, sender, messageReport, recipientsInfo) With {._processProperties = processProperties, ._delegateSender = delegateSender}
                    context.UpdateMessageInfo = MessageTracker.GetItemPropertyAs(Of UpdateMessageInfo)(response.ProcessId, Properties.UpdateMessageInfo)
                    context.UpdateContainer = updateContainer
                    context.ReadOnly = response.ReadOnly
                    context.CurrentRecipientAdObject = recipient.AdObject
                    context.SenderAdObject = adObjectSender
                    context.CISignSettings = Settings.CiSignSettings
                    context.Timer = _tracker.ProcessTimer(response.ProcessId)
                    'Запись сотрудников в данные сообщений комплаенса:
                    Try
                        ' The sender/recipient pair is recorded, lowercased, before the rules run,
                        ' so rules that read MailFlowItems already see the current pair.
                        SyncLock MailFlowItems
                            MailFlowItems.Add(New MailFlowItem() With {.DateTime = DateTime.Now, .Sender = sender.Email.ToLower, .Recipient = recipient.Address.Email.ToLower})
                        End SyncLock
                        processor.ProcessRulesForRecipient(RuleProcessor.GetRulesForDirection(recipient.Direction, rules), context)

                    Catch ex As Exception
                        Throw
                    End Try

                    ' BlockedRecipients and ProcessedRecipients are copied first, then every macro
                    ' of the shared builder whose value changed. Macros that exist only in the
                    ' recipient builder, such as the "Recipient_" ones, are not copied back,
                    ' because the loop iterates the shared builder's names.
                    For Each macroName In {"BlockedRecipients", "ProcessedRecipients"}
                        If originalMacroStringBuilder.GetMacro(macroName) <> context.MacroStringBuilder.GetMacro(macroName) Then
                            originalMacroStringBuilder.SetMacro(macroName, context.MacroStringBuilder.GetMacro(macroName))
                        End If
                    Next
                    For Each macroName In originalMacroStringBuilder.Macros
                        If originalMacroStringBuilder.GetMacro(macroName) <> context.MacroStringBuilder.GetMacro(macroName) Then
                            originalMacroStringBuilder.SetMacro(macroName, context.MacroStringBuilder.GetMacro(macroName))
                        End If
                    Next

                    'Записываем список рассылки только для писем, что будут отправлены.
                    If context.Message IsNot Nothing AndAlso Not (context.Block) Then
                        Dim macro = originalMacroStringBuilder.GetMacro("ProcessedRecipients")
                        originalMacroStringBuilder.SetMacro("ProcessedRecipients", If(String.IsNullOrEmpty(macro), context.CurrentRecipient.Address.Email, macro & "; " & context.CurrentRecipient.Address.Email))
                        ' A changed version counts as a new message. Recipients found in AD update
                        ' the license counter, and the recipients are grouped by version: with A
                        ' and B both on version V1 and C untouched, there is one generated message
                        ' for [A, B] and C becomes a clean recipient.
                        If context.MessageVersion <> originalMessage.MessageId Then 'The message is a new message
                            If adObjectSender IsNot Nothing Then
                                LicenseCounter.UpdaterUser(sender.Email)
                            End If
                            If context.CurrentRecipient.AdObject IsNot Nothing Then
                                LicenseCounter.UpdaterUser(recipient.Address.Email)
                            End If


                            If generatedMessages.ContainsKey(context.MessageVersion) Then
                                messageVersionRecipients(context.MessageVersion).Add(recipient.Address)
                            Else
                                generatedMessages.Add(context.MessageVersion, context.Message.Clone)
                                messageVersionRecipients.Add(context.MessageVersion, New List(Of IAddressItem)(New IAddressItem() {recipient.Address}))
                            End If
                        Else
                            cleanRecipients.Add(recipient.Address)

                        End If
                    End If

                    ' An action is dropped as soon as an already collected action with the same
                    ' ActionID is neither recipient-related nor content-related with a different
                    ' MessageVersion. A content-related disclaimer added for V1 twice is kept
                    ' once; added for V1 and V2 it is kept twice.
                    For Each act As PostActionItem In context.PostActions
                        Dim modified = True
                        For Each current In postActions
                            If current.ActionID = act.ActionID Then
                                modified = False
                                If act.IsRecipientRelated Then
                                    modified = True
                                End If
                                If act.IsContentRelated AndAlso act.MessageVersion <> current.MessageVersion Then
                                    modified = True
                                End If
                            End If
                            If Not modified Then Exit For
                        Next
                        If modified Then postActions.Add(act)
                    Next
                    ' Stores the recipient's builder for the post-action stage. A duplicate SMTP
                    ' address keeps only the last one.
                    If Not recipientMacroSet.ContainsKey(recipient.Address.SmtpAddress) Then
                        recipientMacroSet.Add(recipient.Address.SmtpAddress, rs)
                    Else
                        recipientMacroSet(recipient.Address.SmtpAddress) = rs
                    End If

                Next
                ' Elapsed time of the outer Stopwatcher, so the figure covers everything since
                ' this method started, not the rule loop alone.
                messageReport.WriteGeneralInfo("Time of process rules", String.Format("{0:0.00} seconds", times.Elapsed.TotalSeconds))

            Catch ex As Exception
                ' The error is written to the report and then rethrown. The work item therefore
                ' records it, and ProcessMessage returns ProcessInternalError.
                messageReport.Error(ex)
                Log.Error(ex, "ERROR on process message")
                Throw
            End Try

            times.StartProcess("Preparing generated messages")
            ' now to the part of prepare the messages and send it.

            Try
                ' Each distinct generated version becomes one GeneratedMailInfo in the response
                ' and is stamped with a key header built from the original Message-ID, the info's
                ' Id and the machine name.
                For Each item In generatedMessages

                    _tracker.ProcessTimer(response.ProcessId).StartProcess($"send generated mail {item.Key}")

                    Dim generatedInfo As New GeneratedMailInfo()
                    response.GeneratedMails.Add(generatedInfo)

                    item.Value.SetHeaderValue("X-GALVENO-MailPolicy-Key",
                                              Functions.GenerateMailPolicyHeader(originalMessage.MessageId, generatedInfo.Id.ToString(), Environment.MachineName))

                    ' The envelope sender is the default. When a rule stored ChangedSender on the
                    ' version, the sender's AD display name is overwritten with the new display
                    ' name and committed (failures are ignored), and a TNEF version is marked to
                    ' be sent by this service.
                    Dim modifiedSender As IAddressItem = MessageTracker.GetItemPropertyAs(Of IAddressItem)(response.ProcessId, Properties.Sender)

                    Dim oldSenderName = ""
                    Dim obj As ActiveDirectory.ADObject = Nothing

                    If item.Value.Properties.ContainsProperty("ChangedSender", False) Then
                        modifiedSender = item.Value.Properties.GetPropertyAs(Of IAddressItem)(Properties.ChangedSender, False)
                        obj = ADController.GetObjectByEmail(modifiedSender.Email)
                        If obj IsNot Nothing Then
                            If Not String.IsNullOrEmpty(modifiedSender.DisplayName) Then
                                Try
                                    oldSenderName = obj.DisplayName
                                    obj.DisplayName = modifiedSender.DisplayName
                                    obj.CommitChanges(ADController)
                                Catch ex1 As Exception
                                End Try
                            End If

                        End If

                        If TypeOf item.Value Is TnefMessage Then
                            generatedInfo.ForceSendByMailPolicy = True
                        End If

                    End If

                    ' On Exchange versions before 2010 every generated mail is marked to be sent
                    ' by this service.
                    If Exchange.Environment.ExchangeVersion < 2010 Then
                        generatedInfo.ForceSendByMailPolicy = True
                    End If

                    ' The recipients come from the grouping built in the rule loop. The message is
                    ' stored in the tracker under the info's Id string for whoever sends it.
                    generatedInfo.Recipients = messageVersionRecipients(item.Key).Select(Function(f) New AddressItem(f.Email)).ToList
                    generatedInfo.Sender = New AddressItem(modifiedSender.Email)
                    MessageTracker.SetItemProperty(response.ProcessId, generatedInfo.Id.ToString, item.Value)

                    Dim updaterList As New List(Of MessageUpdateWorkItem)
                    MessageTracker.SetItemProperty(response.ProcessId, Properties.UpdaterItems, updaterList)
                    Try
                        ' A user sender gets one update work item for their mailbox. A group
                        ' sender gets one per member, capped at MaxDistribGroupMembersCount, and
                        ' members that cannot be read are skipped. Any other sender gets none.
                        ' Errors in this whole block are ignored.
                        If adObjectSender IsNot Nothing AndAlso TypeOf adObjectSender Is ActiveDirectory.ADUser Then

                            Dim updateItem As New MessageUpdateWorkItem()
                            updateItem.ItemLog.LogToGeneral = True
                            updateItem.OriginalMessageId = originalMessage.MessageId
                            updateItem.Attempts = 0
                            ' The first update attempt is scheduled 30 seconds from now, with
                            ' Attempts starting at 0.
                            updateItem.NextTry = DateTime.Now.AddSeconds(30)
                            updateItem.Context.Mailbox = DirectCast(adObjectSender, ActiveDirectory.ADUser).Mail
                            updateItem.StartTime = DateTime.Now
                            updateItem.Context.Credentials = New Net.NetworkCredential(SettingsProvider.SchemaUser, SettingsProvider.SchemaUserPassword, SettingsProvider.SchemaUserDomain)
                            updateItem.Context.Log = New LogSet(updateItem.ItemLog, LogManager.GetLogger("UpdateMessage"))
                            updateItem.Context.MessageTime = DateTime.Now
                            updateItem.Context.UpdaterPath = updateDirPath
                            updateItem.Context.Properties.SetProperty("MessageId", originalMessage.MessageId)
                            updateItem.Context.Properties.SetProperty("Subject", originalMessage.GetHeaderValue("subject"))
                            updateItem.Context.Properties.SetProperty("Thread-Index", originalMessage.GetHeaderValue("Thread-Index"))
                            updateItem.Context.Properties.SetProperty("Thread-Topic", originalMessage.GetHeaderValue("Thread-Topic"))
                            updateItem.Context.Properties.SetProperty("Date", originalMessage.GetHeaderValue("Date"))
                            updateItem.Context.Properties.SetProperty("From", originalMessage.GetHeaderValue("From"))
                            updateItem.Context.Properties.SetProperty("To", originalMessage.GetHeaderValue("To"))
                            ' Only the presence of the ForceReportSend key is tested, not its
                            ' value. It is set by the countdown in ProcessMessage.
                            updateItem.ForceSendReport = MessageTracker.ContainsProperty(response.ProcessId, Properties.ForceReportSend)
                            updaterList.Add(updateItem)


                        ElseIf adObjectSender IsNot Nothing AndAlso TypeOf adObjectSender Is ActiveDirectory.ADGroup Then
                            Dim ownerEmails As New List(Of String)
                            ' Take caps how many group members get an update item.
                            For Each ownerEmail In DirectCast(adObjectSender, ActiveDirectory.ADGroup).Members.Take(
                                SettingsProvider.MaxDistribGroupMembersCount)
                                Try
                                    Dim st = ADController.GetDirectoryEntry(ownerEmail)
                                    Dim adItem As ActiveDirectory.ADUser = ActiveDirectory.ADUser.GetUser(st, ADController.ADCache, ActiveDirectory.ActiveDirectoryExtensions.GetObjectGuid(st))
                                    Dim updateItem As New MessageUpdateWorkItem()
                                    updateItem.ItemLog.LogToGeneral = True
                                    updateItem.Attempts = 0
                                    updateItem.NextTry = DateTime.Now.AddSeconds(30)
                                    updateItem.Context.Mailbox = adItem.Mail
                                    updateItem.OriginalMessageId = originalMessage.MessageId
                                    updateItem.Context.Log = New LogSet(updateItem.ItemLog, LogManager.GetLogger("UpdateMessage"))
                                    updateItem.StartTime = DateTime.Now

                                    updateItem.Context.Credentials = New Net.NetworkCredential(SettingsProvider.SchemaUser, SettingsProvider.SchemaUserPassword, SettingsProvider.SchemaUserDomain)
                                    updateItem.Context.MessageTime = DateTime.Now
                                    updateItem.Context.UpdaterPath = updateDirPath
                                    updateItem.Context.Properties.SetProperty("MessageId", originalMessage.MessageId)
                                    updateItem.Context.Properties.SetProperty("Subject", originalMessage.GetHeaderValue("subject"))
                                    updateItem.Context.Properties.SetProperty("Thread-Index", originalMessage.GetHeaderValue("Thread-Index"))
                                    updateItem.Context.Properties.SetProperty("Thread-Topic", originalMessage.GetHeaderValue("Thread-Topic"))
                                    updateItem.Context.Properties.SetProperty("Date", originalMessage.GetHeaderValue("Date"))
                                    updateItem.Context.Properties.SetProperty("From", originalMessage.GetHeaderValue("From"))
                                    updateItem.Context.Properties.SetProperty("To", originalMessage.GetHeaderValue("To"))
                                    updaterList.Add(updateItem)

                                Catch ex As Exception

                                End Try

                            Next

                        End If
                    Catch ex As Exception

                    End Try
                    ' Counts one sent message per generated version in the tracker. Post-actions
                    ' that submit mail through PostActionContext add to the same counter.
                    IncrementMessageSentCount(response.ProcessId)

                Next
            Catch ex As Exception
                messageReport.Error(ex)
                Log.Error(ex, "ERROR on sending messages")
                Throw
            End Try

            times.StartProcess("Process post-actions")

            ' Recipient-related actions get that recipient's macro set and recipient; all others
            ' get the shared builder and MessageRecipient.Empty. A failing action is written to
            ' the report and the loop goes on with the next one.
            For Each item In postActions
                Dim postActionContext As New PostActionContext(Me)
                postActionContext._messageReport = messageReport
                postActionContext._processProperties = processProperties
                Try
                    If item.IsRecipientRelated Then
                        ' Every recipient in the loop above was added to recipientMacroSet, so the
                        ' lookup by SMTP address finds a set for any recipient-related action.
                        postActionContext._macros = recipientMacroSet(item.CurrentRecipient.Address.SmtpAddress)
                        postActionContext._currentRecipient = item.CurrentRecipient
                    Else
                        postActionContext._macros = originalMacroStringBuilder
                        postActionContext._currentRecipient = MessageRecipient.Empty
                    End If
                    postActionContext._originalMessage = originalMessage
                    postActionContext._processID = response.ProcessId
                    Log.Debug(String.Format("Running post action {0}.", item.ActionID), response.ProcessId)
                    If item.IsRecipientRelated Then Log.Debug(String.Format("Current recipient {0}.", postActionContext.CurrentRecipient.Address), response.ProcessId)

                    RuleProcessor.RunPostAction(item.ActionDelegate, item.Args, postActionContext, item.Description)
                Catch ex As Exception
                    postActionContext.MessageReport.Error(ex)

                End Try
            Next

            _tracker.ProcessTimer(response.ProcessId).StartProcess("finish rule process")
            ' FinishProcess is set only when every stage has been reached. ProcessMessage can
            ' still overwrite it after a timeout or a recorded error.
            response.State = ProcessState.FinishProcess

            ' The clean recipients are copied into the List(Of AddressItem) type the response
            ' exposes.
            Dim newCleanRecipients As New List(Of AddressItem)
            For Each item In cleanRecipients
                newCleanRecipients.Add(item)
            Next
            response.CleanRecipients = newCleanRecipients

            Return response
        End Using
    End Function

    'Не удалять
    'Нужно для совместимости с бетами
    Public Sub FinishProcess(ByVal processId As String)

    End Sub

    ''' <summary>
    ''' True for content that must not be modified: a Content-Type header or MIME root part
    ''' containing x-pkcs, multipart/signed or multipart/encrypted, or a TNEF message class
    ''' containing SMIME or MultipartSigned. The arrays messageClasses, classesMIO and
    ''' supportedJornalHeaders are empty, so their loops match nothing until entries are added.
    ''' </summary>
    Public Shared Function IsMessageSupportedAsReadOnly(ByVal message As Core.IMessage) As Boolean
        Dim messageClasses() As String = {}
        Dim contentTypes() As String = {"x-pkcs", "multipart/signed", "multipart/encrypted"}


        Dim contentType As String = message.GetHeaderValue("Content-Type")
        For Each item In contentTypes
            If contentType.ToLower.Contains(item) Then
                Return True
            End If
        Next

        Dim messageClass As String = message.GetHeaderValue("Content-Class")
        If Not String.IsNullOrEmpty(messageClass) Then
            ' A plain message class returns False before the MIME root part is examined. A message
            ' with Content-Class urn:content-classes:message and a multipart/signed root part, but
            ' no such Content-Type header, is therefore not read-only.
            If String.Compare(messageClass, "urn:content-classes:message", True) = 0 Then
                Return False
            End If
            For Each item In messageClasses
                If messageClass.StartsWith(item, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next
        End If

        Dim mimeMessage As MimeMessage = TryCast(message, MimeMessage)
        If mimeMessage IsNot Nothing Then
            contentType = mimeMessage.MimeDocument.RootPart.ContentType

            For Each item In contentTypes
                If contentType.ToLower.Contains(item) Then
                    Return True
                End If
            Next

        End If

        Dim tnefMessage As TnefMessage = TryCast(message, TnefMessage)

        Dim classesMIO() As String = {}

        Dim classesContenies() As String = {
            "SMIME",
            "MultipartSigned"
        }

        ' The While runs at most once and serves as a block that Exit While can leave early.
        While tnefMessage IsNot Nothing
            For Each msgClass As String In classesMIO
                If tnefMessage.MessageClass.ToLower.Contains(msgClass.ToLower) Then
                    Exit While
                End If
            Next

            For Each msgClass As String In classesContenies
                If tnefMessage.MessageClass.ToLower.Contains(msgClass.ToLower) Then
                    Return True
                End If
            Next

            Exit While
        End While

        'journal messages support
        Dim supportedJornalHeaders As String() = {}

        For Each journalH As String In message.GetHeaders()
            For Each supportedJournalH As String In supportedJornalHeaders
                If String.Compare(journalH, supportedJournalH, True) = 0 Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Without "*" the match is an exact comparison ignoring case. With "*", dots are escaped and
    ''' each "*" becomes ".+?" in an unanchored, case-insensitive regex. "IPM.Note.*" matches
    ''' "IPM.Note.SMIME" but not "IPM.Note", because at least one character must follow the dot.
    ''' Other regex characters in the pattern are not escaped.
    ''' </summary>
    Public Shared Function MessageClassContains(ByVal messageClass As String, ByVal messageClassPattern As String) As Boolean
        If Not messageClassPattern.Contains("*") Then
            Return String.Compare(messageClass, messageClassPattern, True) = 0
        Else
            Return Regex.Match(messageClass, messageClassPattern.Replace(".", "\.").Replace("*", ".+?"), RegexOptions.IgnoreCase).Success
        End If
    End Function

    ''' <summary>
    ''' Проверяет что сообщение полностью не поддерживается без проверки коллекции сообщений - например журнальные сообщения
    ''' Metadata messages
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Выделена из проверки поддержки сообщения, чтобы для таких сообщений членство в коллекции низших приоритетов не влияло на обработку сообщения
    ''' </remarks>
    Public Shared Function IsMessageTotallyUnsupported(ByVal message As IMessage) As Boolean
        ' Header names are compared ignoring case. Having either journal-report header anywhere
        ' makes the message totally unsupported.
        Dim unsupportedJornalHeaders As String() = {"X-MS-Journal-Report", "X-MS-Exchange-Organization-Journal-Report"}
        For Each journalH As String In message.GetHeaders()
            For Each unsupportedH As String In unsupportedJornalHeaders
                If String.Compare(journalH, unsupportedH, True) = 0 Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Checked in order: Content-Type header containing multipart/report or text/calendar; a MIME
    ''' body part whose content type contains one of them (compared case-sensitively);
    ''' Content-Class, where the plain message class returns False at once and mdn, dsn, task,
    ''' report or appointment prefixes return True; the message class; and finally the journal
    ''' headers.
    ''' </summary>
    Public Shared Function IsMessageUnsupported(ByVal message As IMessage) As Boolean

        Dim mimeMessage As MimeMessage = TryCast(message, MimeMessage)
        Dim invalidContentTypes As String() = {
            "multipart/report",
            "text/calendar"
        }


        Dim contentType As String = message.GetHeaderValue("Content-Type")
        For Each invalidContentType As String In invalidContentTypes

            If contentType.ToLower.Contains(invalidContentType) Then
                Return True
            End If
        Next

        ' Unlike the header check above, the body part content types are compared without
        ' lowercasing.
        If mimeMessage IsNot Nothing AndAlso mimeMessage.BodyParts.Any(Function(f) invalidContentTypes.Any(Function(k) f.ContentType.Contains(k))) Then
            Return True
        End If

        Dim messageClass As String = message.GetHeaderValue("Content-Class")
        If Not String.IsNullOrEmpty(messageClass) Then
            If String.Compare(messageClass, "urn:content-classes:message", True) = 0 Then
                Return False
            End If
            Dim invalidMessageClasses As String() = {
                "urn:content-classes:mdn",
                "urn:content-classes:dsn",
                "urn:content-classes:task",
                "urn:content-classes:reportmessage",
                "urn:content-classes:appointment"
            }
            For Each invalidMessageClass As String In invalidMessageClasses
                If messageClass.StartsWith(invalidMessageClass, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next

        End If
        ' The supported list is empty, so the outer test always passes and any class containing
        ' IPM.Schedule or REPORT.IPM.Note, for example IPM.Schedule.Meeting.Request, is
        ' unsupported.
        Dim supportedMessageClasses As String() = {
        }

        Dim notSupportedMessageClasses As String() = {
            "IPM.Schedule",
            "IPM.Schedule.Meeting",
            "REPORT.IPM.Note"
        }

        If Not supportedMessageClasses.Any(Function(f) message.MessageClass.ToLower.Contains(f.ToLower)) Then
            If notSupportedMessageClasses.Any(Function(f) message.MessageClass.ToLower.Contains(f.ToLower)) Then
                Return True
            End If
        End If

        'journal messages support
        Dim unsupportedJornalHeaders As String() = {"X-MS-Journal-Report", "X-MS-Exchange-Organization-Journal-Report"}
        For Each journalH As String In message.GetHeaders()
            For Each unsupportedH As String In unsupportedJornalHeaders
                If String.Compare(journalH, unsupportedH, True) = 0 Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    Protected Sub OnStatusChanged(ByVal e As EventArgs)
        RaiseEvent StatusChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Writes queue, age, lifetime and counter figures to the message's report; does nothing when
    ''' there is no report. Errors while writing are recorded in the report itself.
    ''' </summary>
    Public Sub WriteTechnicalInformation(ByVal processID As String)
        Dim report As MessageReport = MessageTracker.GetItemPropertyAs(Of MessageReport)(processID, Properties.MessageReport)
        If report Is Nothing Then Return
        Try
            report.WriteTechnicalInfo("MessageTracker queue", "{0} items", MessageTracker.Count)
            report.WriteTechnicalInfo("MessageTracker oldest item age", "{0} sec", CInt(DateTime.Now.Subtract(MessageTracker.OldestItemTime()).TotalSeconds))
            report.WriteTechnicalInfo("Mail Processor", String.Format("{0} of {1}", Name, Settings.Instance.QueueCount))
            report.WriteTechnicalInfo("Lifetime", DateTime.Now.Subtract(StartupTime).ToString())
            report.WriteTechnicalInfo("Processed messages", CObj(ProcessedMessages))
            ' Health metrics are written on every 20th processed message while the tracker holds
            ' fewer than 50 items, or on every 100th regardless. For example, message 40 with 60
            ' tracked items gets none, and message 100 always gets them.
            If ProcessedMessages Mod 20 = 0 AndAlso (MessageTracker.Count < 50 OrElse ProcessedMessages Mod 100 = 0) Then
                report.WriteTechnicalInfo("Health metrics", "")
                report.WriteTechnicalInfo("Total Physical Memory", HealthMonitor.MemoryToString(HealthMonitor.TotalPhysicalMemory()))
                report.WriteTechnicalInfo("Available Physical Memory", HealthMonitor.MemoryToString(HealthMonitor.AvailablePhysicalMemory()))
                report.WriteTechnicalInfo("Mail Policy Memory", HealthMonitor.MemoryToString(CULng(HealthMonitor.AppMemory())))
                ' GC.GetTotalMemory(True) forces a full collection before measuring, which is one
                ' reason this block runs only periodically.
                report.WriteTechnicalInfo("GC Memory Total", HealthMonitor.MemoryToString(CULng(GC.GetTotalMemory(True))))
                report.WriteTechnicalInfo("Active Directory", "")
                report.WriteTechnicalInfo("Cache Items Count", CObj(ADController.ADCache.ItemsCount))
                report.WriteTechnicalInfo("Cache Properties Count", CObj(ADController.ADCache.PropertiesCount))
                report.WriteTechnicalInfo("Domain controllers", String.Join(", ", ADController.DomainControllers))
            End If
        Catch ex As Exception
            report.WriteTechnicalInfo("Error on write technical info", LogManager.FormatExceptionString(ex, True, True, True))
        End Try
    End Sub

    ''' <summary>
    ''' Returns an attachment named filename &amp; ".zip" holding one entry with the text. The zip
    ''' wrapper is disposed before the bytes are taken, so whatever it writes on disposal is in the
    ''' archive.
    ''' </summary>
    Public Shared Function PackTextAsAttachment(ByVal filename As String, ByVal content As String) As IAttachment
        Dim attachment As New Attachment()
        Using stream As New IO.MemoryStream()
            Using zip As New ZipWrapper()
                zip.Init(stream)
                Using textStream As New IO.MemoryStream()
                    Using writer As New IO.StreamWriter(textStream)
                        writer.Write(content)
                        writer.Flush()
                        textStream.Position = 0
                        zip.AddEntry("", filename, textStream)
                    End Using
                End Using
            End Using
            attachment.DisplayName = filename & ".zip"
            attachment.AttachData = stream.ToArray()
        End Using
        Return attachment
    End Function

    ''' <summary>
    ''' Builds a zip attachment with the message as messageName &amp; ".eml", plus textbody.txt,
    ''' htmlbody.html and rtfbody.rtf for whichever bodies exist, and every entry of ReportFiles
    ''' under its key name.
    ''' </summary>
    Public Shared Function PackMessageAsAttachment(ByVal messageName As String, ByVal message As IMessage) As IAttachment
        Dim attachment As New Attachment()
        Using stream As New IO.MemoryStream()
            Using zip As New ZipWrapper()
                zip.Init(stream)
                Using messageStream As New IO.MemoryStream()
                    message.WriteTo(messageStream)
                    messageStream.Position = 0
                    zip.AddEntry("", messageName & ".eml", messageStream)
                End Using
                If message.ContainsTxtBody Then
                    Using textStream As New IO.MemoryStream()
                        Using writer As New IO.StreamWriter(textStream)
                            writer.Write(message.TxtBody)
                            writer.Flush()
                            textStream.Position = 0
                            zip.AddEntry("", "textbody.txt", textStream)
                        End Using
                    End Using
                End If
                If message.ContainsHtmlBody Then
                    Using htmlStream As New IO.MemoryStream()
                        Using writer As New IO.StreamWriter(htmlStream)
                            writer.Write(message.HtmlBody)
                            writer.Flush()
                            htmlStream.Position = 0
                            zip.AddEntry("", "htmlbody.html", htmlStream)
                        End Using
                    End Using
                End If
                If message.ContainsRtfBody Then
                    Using rtfStream As New IO.MemoryStream()
                        Using writer As New IO.StreamWriter(rtfStream)
                            writer.Write(message.RtfBody)
                            writer.Flush()
                            rtfStream.Position = 0
                            zip.AddEntry("", "rtfbody.rtf", rtfStream)
                        End Using
                    End Using
                End If
                For Each reportFile In message.ReportFiles()
                    Using fileStream As New IO.MemoryStream()
                        fileStream.Write(reportFile.Value, 0, reportFile.Value.Length)
                        fileStream.Flush()
                        fileStream.Position = 0
                        zip.AddEntry("", reportFile.Key, fileStream)
                    End Using
                Next
            End Using
            attachment.DisplayName = messageName & ".zip"
            attachment.AttachData = stream.ToArray()
        End Using
        Return attachment
    End Function

    ''' <summary>
    ''' Sends a disclaimer preview. It builds a test message from the options, or from a .msg
    ''' template when one exists and converts without error; applies the deserialised disclaimer
    ''' separately for each recipient, with macros resolved through AD; and submits each result
    ''' through MessageReportSender. It always returns True, and a failing template silently falls
    ''' back to the simple message.
    ''' </summary>
    Public Function TestDisclaimer(ByVal test As TestDisclaimerOptions) As Boolean
        Dim cancellationTokenSource As New CancellationTokenSource(TimeSpan.FromSeconds(2))
        Dim simpleMessage As New SimpleMessage()
        ' The Message-ID is generated from a fresh GUID with braces and dashes removed.
        simpleMessage.MessageId = Functions.GenerateMessageID(Guid.NewGuid().ToString().Replace("{", "").Replace("}", "").Replace("-", ""), 1)
        simpleMessage.SetHeaderValue("Subject", test.Subject)
        simpleMessage.SetHeaderValue("TO", String.Join("; ", test.To.Select(Function(f) String.Format("<{0}>", f)).ToArray))
        simpleMessage.SetHeaderValue("FROM", String.Format("<{0}>", test.From))
        simpleMessage.TxtBody = test.Body
        Dim testMessage As MimeMessage = MimeMessage.CreateReportMessage(simpleMessage, "delivery-status")

        If Not String.IsNullOrEmpty(test.Template) AndAlso IO.File.Exists(test.Template) Then
            Try
                Dim templateMessage As Independentsoft.Email.Mime.Message = New Independentsoft.Msg.Message(test.Template).ConvertToMimeMessage()
                templateMessage.MessageID = simpleMessage.MessageId
                templateMessage.Subject = test.Subject
                templateMessage.To.Clear()
                test.To.ForEach(Sub(f) templateMessage.To.Add(New Independentsoft.Email.Mime.Mailbox(f)))
                templateMessage.From = New Independentsoft.Email.Mime.Mailbox(test.From)
                templateMessage.Cc.Clear()
                templateMessage.Bcc.Clear()
                Using templateStream As New IO.MemoryStream()
                    templateMessage.Save(templateStream)
                    templateStream.Position = 0
                    testMessage = New MimeMessage(templateStream)
                End Using
            Catch ex As Exception
            End Try
        End If

        Dim senderItem As New AddressItem(test.From)
        Dim senderADObject As ActiveDirectory.ADObject = Nothing
        Dim senderLocation As AddressLocation
        Dim report As New MessageReport()
        Dim recipientMacroSet As New Dictionary(Of String, MacroStringBuilder)
        Dim recipients As New List(Of IAddressItem)
        Dim macroBuilder As New MacroStringBuilder()

        RecognizeAddressLocation(senderItem, senderADObject, senderLocation, report, cancellationTokenSource.Token)
        AppendMacros(macroBuilder, senderItem, senderADObject, senderLocation, "")

        For Each recipientEmail As String In test.To
            Dim recipientItem As New AddressItem(recipientEmail)
            ' Each recipient gets its own clone, so the disclaimer added for one recipient is not
            ' carried into the next.
            Dim recipientMessage As MimeMessage = DirectCast(testMessage.Clone(), MimeMessage)
            Dim recipientMacros As MacroStringBuilder = macroBuilder.Clone()
            Dim recipientADObject As ActiveDirectory.ADObject = Nothing
            Dim recipientLocation As AddressLocation = AddressLocation.External
            RecognizeAddressLocation(recipientItem, recipientADObject, recipientLocation, report, cancellationTokenSource.Token)
            Dim direction As MessageDirection = RecognizeMessageDirection(senderLocation, recipientLocation)
            AppendMacros(recipientMacros, recipientItem, recipientADObject, recipientLocation, "Recipient_")
            Dim disclaimerAction As New AddDisclaimerAction()
            disclaimerAction.Disclaimer = Helper.XmlDeserialize(Of Disclaimer)(test.Disclaimer)
            ' The context gets a fresh MessageReport and a new GUID as its process ID, separate
            ' from the report used for address lookups.
            Dim context As New RuleContext(Me, New MessageRecipient(recipientItem, recipientLocation, direction, recipientADObject), recipientMessage, recipientMessage, recipientMacros, Guid.NewGuid().ToString(), New AddressItem(test.From), New MessageReport(), New List(Of MessageRecipient)())
            context.SenderAdObject = senderADObject
            context.CurrentRecipientAdObject = recipientADObject
            context.CISignSettings = Settings.CiSignSettings
            context._processProperties = New PropertyContainer()
            disclaimerAction.PerformAction(context)
            Dim sender As IMessageSender = MessageReportSender
            Dim sendItem As New SendMessageItem()
            sendItem.Message = recipientMessage
            sendItem.Sender = New AddressItem(test.From)
            sendItem.TO = New IAddressItem() {New AddressItem(recipientEmail)}
            sendItem.CC = New IAddressItem() {}
            sendItem.BCC = New IAddressItem() {}
            sender.Submit(sendItem)
        Next

        Return True
    End Function
#End Region

#Region "Check Message for Process and auxiliary methods"

    Private Function CanSearchByServerAddress(address As ServerAddressItem) As Boolean
        If Not address.AdPropertiesFetched Then Return False
    End Function

    ''' <summary>
    ''' Needs fetched ADProperties containing distinguishedName; otherwise it returns Nothing. It
    ''' first reads the object by that DN through the global catalog and then, only if that found
    ''' nothing, through a normal read. Each read goes through DoWithAttempts with the arguments 3,
    ''' 5 seconds and 100 ms. A found object is returned; when nothing is found, the last captured
    ''' read error is rethrown.
    ''' </summary>
    Private Function GetADObjectFromServerAddress(address As ServerAddressItem, report As MessageReport) As ActiveDirectory.ADObject
        Dim result As ActiveDirectory.ADObject = Nothing
        ' The callback reads result when the Using block ends, so the debug line shows the final
        ' outcome.
        Using times As New Stopwatcher(Sub(f) report.Debug("GetADObjByServerAddress: {0:0.000} sec; result:{1}", f.Elapsed.TotalSeconds, result))
            Dim readError As Exception = Nothing
            If address Is Nothing Then Return Nothing
            If Not address.AdPropertiesFetched Then Return Nothing
            If address.ADProperties Is Nothing OrElse address.ADProperties.Count = 0 Then
                Log.Debug("No ADProperties in server address")
                Return Nothing
            End If
            For Each prop As DictionaryEntry In address.ADProperties
                Log.Debug("{0}:{1}", prop.Key, prop.Value)
            Next

            If address.ADProperties.ContainsKey("distinguishedName") Then

                ActiveDirectory.ADController.DoWithAttempts(
                    Sub()

                        If result Is Nothing Then

                            Try
                                ' UseGlobalCatalog is a flag on the shared controller. The Finally
                                ' always sets it back to False, even when the read throws.
                                ADController.UseGlobalCatalog = True
                                report.Debug("Trying read ad object by DN taken from GC AD({0})", address.ADProperties("distinguishedName"))
                                Using de = ADController.GetDirectoryEntry(address.ADProperties("distinguishedName"))
                                    result = ActiveDirectory.ADObjectFactory.GetADObject(de, ADController.ADCache, ActiveDirectory.ActiveDirectoryExtensions.GetObjectGuid(de))
                                End Using


                            Catch ex As Exception
                                report.Debug(ex, "Error on read {0}", address.ADProperties("distinguishedName"))
                                readError = ex
                                Throw
                            Finally
                                ADController.UseGlobalCatalog = False
                            End Try

                        End If

                    End Sub, _threadPool, 3, TimeSpan.FromSeconds(5), TimeSpan.FromMilliseconds(100), False)

                ActiveDirectory.ADController.DoWithAttempts(
                    Sub()


                        If result Is Nothing Then

                            Try
                                report.Debug("Trying read ad object by DN taken from AD({0})", address.ADProperties("distinguishedName"))
                                Using de = ADController.GetDirectoryEntry(address.ADProperties("distinguishedName"))
                                    result = ActiveDirectory.ADObjectFactory.GetADObject(de, ADController.ADCache, ActiveDirectory.ActiveDirectoryExtensions.GetObjectGuid(de))
                                End Using


                            Catch ex As Exception
                                report.Debug(ex, "Error on read {0}", address.ADProperties("distinguishedName"))
                                readError = ex
                                Throw
                            End Try
                        End If
                    End Sub, _threadPool, 3, TimeSpan.FromSeconds(5), TimeSpan.FromMilliseconds(100), False)

            End If

            If result IsNot Nothing Then
                Return result
            End If
            ' A global catalog failure followed by a successful normal read still returns the
            ' object, because result is checked first.
            If readError IsNot Nothing Then Throw readError
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Getting ADObject by LegasyExchangeDN attribute.
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="report"></param>
    ''' <returns></returns>
    Private Function GetADObjectFromLegasyExchangeDN(address As IAddressItem, report As MessageReport) As ActiveDirectory.ADObject
        Dim result As ActiveDirectory.ADObject = Nothing

        ' Only addresses whose native type is legacyExchangeDN are looked up. The controller is
        ' asked first, then each configured AD root over LDAP until one returns an object. An
        ' error in one root is reported and the next root is tried.
        If address.NativeAddressType <> "legacyExchangeDN" Then Return result
        Using times As New Stopwatcher(Sub(f) report.Debug("GetADObjectFromLegasyExchangeDN: {0:0.000} sec; result:{1}", f.Elapsed.TotalSeconds, result))

            If address.NativeAddressType = "legacyExchangeDN" Then
                result = ADController.GetMailRecipient(address.NativeAddress)
                If result Is Nothing Then
                    ActiveDirectory.ADController.DoWithAttempts(
                        Sub()
                            For Each adpath As String In SettingsProvider.GetADRoots
                                Try
                                    Log.Debug($"Searching user (legacyExchangeDN={address.NativeAddress}) in {adpath}")
                                    Using adRoot = ADController.GetDirectoryEntryByPath("LDAP://" & adpath)
                                        result = ActiveDirectory.ADController.GetMailRecipient(address.NativeAddress, adRoot, ADController.ADCache)
                                        If result IsNot Nothing Then Exit For
                                    End Using
                                Catch ex As Exception
                                    report.Error(ex, $"Failed to search user (legacyExchangeDN={address.NativeAddress}) in {adpath}")
                                End Try
                            Next
                        End Sub)
                End If
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' A global catalog lookup by e-mail comes first. When it finds nothing, each configured AD
    ''' root is searched over LDAP, matching mail or an smtp proxy address, until one returns an
    ''' object. The global catalog flag is reset in the Finally.
    ''' </summary>
    Private Function GetADObjectFromEmail(address As IAddressItem, report As MessageReport) As ActiveDirectory.ADObject
        Dim result As ActiveDirectory.ADObject = Nothing

        If result Is Nothing Then
            Try

                ADController.UseGlobalCatalog = True

                ActiveDirectory.ADController.DoWithAttempts(Sub() result = ADController.GetObjectByEmail(address.Email), _threadPool,
                                                                1, TimeSpan.FromSeconds(5), TimeSpan.FromMilliseconds(100), False)
            Finally
                ADController.UseGlobalCatalog = False
            End Try
        End If

        If result Is Nothing Then
            Using times As New Stopwatcher(Sub(f) report.Debug("GetADObjectFromEmail: {0:0.000} sec; result:{1}", f.Elapsed.TotalSeconds, result))

                ActiveDirectory.ADController.DoWithAttempts(Sub()
                                                                For Each adpath As String In SettingsProvider.GetADRoots
                                                                    Try
                                                                        Log.Debug($"Searching user (|(mail={address.Email})(proxyAddresses=smtp:{address.Email})) in {adpath}")
                                                                        Using adRoot = ADController.GetDirectoryEntryByPath("LDAP://" & adpath)
                                                                            result = ActiveDirectory.ADController.GetObjectByEmail(address.Email, adRoot, ADController.ADCache)
                                                                            If result IsNot Nothing Then Exit For
                                                                        End Using
                                                                    Catch ex As Exception
                                                                        report.Error(ex, $"Failed to search user (|(mail={address.Email})(proxyAddresses=smtp:{address.Email})) in {adpath}")
                                                                    End Try
                                                                Next
                                                            End Sub, _threadPool, 1, TimeSpan.FromSeconds(5), TimeSpan.FromMilliseconds(100), False)

            End Using
        End If


        Return result

    End Function

    ''' <summary>
    ''' Sets addressLocation to Internal or External and fills adObject when the address is found.
    ''' The order is: internal e-mail list, AD cache, a stop when only the cache may be used, the
    ''' cache service, a DN from the cache, server address properties, the original recipient,
    ''' legacyExchangeDN, primary e-mail, and finally the object's type. adObject is not cleared on
    ''' entry; every caller passes Nothing. report is typed ILogger, but the directory steps cast it
    ''' to MessageReport, and every caller here passes one.
    ''' </summary>
    Public Sub RecognizeAddressLocation(ByVal address As IAddressItem, ByRef adObject As ActiveDirectory.ADObject,
                                        ByRef addressLocation As AddressLocation, report As ILogger, cancellationToken As CancellationToken)

        addressLocation = AddressLocation.External

        report.Debug("RecognizeAddressLocation: {0}", address)
        Dim serverAddress As ServerAddressItem = TryCast(address, ServerAddressItem)

        If Not String.IsNullOrEmpty(address.Email) Then
            Dim domainName As String = address.Email
            Dim dParts As String() = address.Email.Split("@"c)
            ' The domain is the part after "@" only when there is exactly one "@"; otherwise the
            ' whole address is compared.
            If dParts.Length = 2 Then domainName = dParts(1)
            Dim adObjectResult As ActiveDirectory.ADObject
            For Each localEmail As String In SettingsProvider.GetInternalEmails()
                If String.Compare(localEmail, domainName, True) = 0 Then
                    report.Debug("RecognizeAddressLocation: Address found in Internal EMail list.")
                    addressLocation = AddressLocation.Internal
                    Exit For
                Else

                    Try

                        Dim regExPattern = localEmail
                        If Not regExPattern.Contains("@") Then regExPattern = $"@{regExPattern}"

                        For Each item As KeyValuePair(Of String, String) In Core.UserFilterResolver.ReplaceList
                            regExPattern = regExPattern.Replace(item.Key, item.Value)
                        Next


                        If Regex.Match(address.Email, regExPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline).Success Then
                            report.Debug("RecognizeAddressLocation: Address found in Internal EMail list by regex {0}.", regExPattern)
                            addressLocation = AddressLocation.Internal
                            Exit For
                        End If
                    Catch ex As Exception
                        report.Warn(ex, "RecognizeAddressLocation: Error on checking internal email list")
                    End Try
                End If
            Next

            ' The cache path needs both a cache on the controller and the shared Loaded flag. A
            ' Guid found by e-mail is turned into an object from the cache alone, without a
            ' directory entry.
            If ADController.ADCache IsNot Nothing AndAlso ActiveDirectory.ADCache.Loaded Then
                Dim itemId = ADController.ADCache.GetItemIdByEmail(address.Email)

                If itemId <> Guid.Empty Then
                    Try
                        adObject = ActiveDirectory.ADObjectFactory.GetADObject(Nothing, ADController.ADCache, itemId)
                        If adObject IsNot Nothing Then addressLocation = AddressLocation.Internal
                    Catch ex As Exception
                        report.Debug($"RecognizeAddressLocation: Error getting AD object for {address.Email}, {itemId}. Ex: {ex.Message}")
                    End Try

                End If
                If addressLocation = AddressLocation.Internal Then
                    If (itemId = Guid.Empty OrElse adObject Is Nothing) Then
                        report.Debug($"RecognizeAddressLocation: User not found in Cache. Email: {address.Email}; Guid; {If(itemId <> Guid.Empty, itemId.ToString, "empty")} adObject: null.")
                    End If

                End If
            End If

            ' With UseADCacheOnly and a loaded cache no directory lookups follow, so an address
            ' missing from the cache keeps only the result of the internal e-mail list.
            If Settings.Instance.UseADCacheOnly AndAlso ActiveDirectory.ADCache.Loaded Then
                Return
            End If

            report.Debug($"RecognizeAddressLocation: Continue search while not yet found. UseCacheOnly: {Settings.Instance.UseADCacheOnly}, Loaded: {ActiveDirectory.ADCache.Loaded}")

            ' Waits on the cache service, bounded by the caller's token. A hit sets Internal and
            ' returns at once.
            adObjectResult = _cacheService.WaitResult(address.Email, cancellationToken)
            If adObjectResult IsNot Nothing Then
                Try
                    adObject = adObjectResult
                    addressLocation = AddressLocation.Internal
                    Return
                Catch ex As Exception
                End Try
            Else
                ' Fallback: the DN stored in the cache for this e-mail is read directly from AD.
                ' Errors leave adObject and the location unchanged.
                Dim senderDn = ADController.ADCache.GetItemDnByEmail(address.Email)
                If Not String.IsNullOrEmpty(senderDn) Then
                    Try
                        Using directoryEntry = ADController.GetDirectoryEntry(senderDn)
                            adObject = ActiveDirectory.ADObjectFactory.GetADObject(directoryEntry, ADController.ADCache, ActiveDirectory.ActiveDirectoryExtensions.GetObjectGuid(directoryEntry))
                            addressLocation = AddressLocation.Internal
                        End Using
                    Catch ex As Exception

                    End Try

                End If
            End If

        End If

        If Settings.Instance.UseADCacheOnly AndAlso ActiveDirectory.ADCache.Loaded Then
            Return
        End If
        report.Debug($"RecognizeAddressLocation: Search in AD. UseCacheOnly: {Settings.Instance.UseADCacheOnly}, Loaded: {ActiveDirectory.ADCache.Loaded}")

        ' The server address path is used only when AD properties were fetched and at least one is
        ' present.
        Dim hasServerAddress = (serverAddress IsNot Nothing) AndAlso serverAddress.AdPropertiesFetched AndAlso
            (serverAddress.ADProperties.Count > 0)

        'Попытки найти пользователя в домене
        If hasServerAddress Then
            Try
                adObject = GetADObjectFromServerAddress(serverAddress, DirectCast(report, MessageReport))
                If adObject IsNot Nothing Then
                    report.Debug("RecognizeAddressLocation: User found in AD by serveraddress")
                    addressLocation = AddressLocation.Internal
                    Return
                End If
            Catch ex As Exception
                report.Debug(ex, "RecognizeAddressLocation: Error on reading address by serveraddress item")
            End Try
        End If

        ' For a ServerAddressItem the original recipient's e-mail is tried before the current
        ' address. This step fills adObject but leaves the location to the type check at the end.
        If adObject Is Nothing AndAlso serverAddress IsNot Nothing AndAlso serverAddress.OriginalRecipient IsNot Nothing Then
            Try
                adObject = GetADObjectFromEmail(serverAddress.OriginalRecipient, DirectCast(report, MessageReport))
                If adObject IsNot Nothing Then report.Debug("RecognizeAddressLocation: User found in AD by original email")


            Catch ex As Exception
                report.Debug(ex, "RecognizeAddressLocation: Error on GetADObjectFromEmail by original recipient")
            End Try

        End If


        If adObject Is Nothing Then


            If adObject Is Nothing Then
                Try
                    ' legacyExchangeDN is tried before the primary e-mail. Each step runs only
                    ' while adObject is still Nothing, and its errors are reported at debug level.
                    adObject = GetADObjectFromLegasyExchangeDN(address, DirectCast(report, MessageReport))
                    If adObject IsNot Nothing Then report.Debug("RecognizeAddressLocation: User found in AD by LegasyExchangeDN")
                Catch ex As Exception
                    report.Debug(ex, "RecognizeAddressLocation: Error on GetADObjectFromLegasyExchangeDN")
                End Try
            End If

            If adObject Is Nothing Then
                Try
                    adObject = GetADObjectFromEmail(address, DirectCast(report, MessageReport))
                    If adObject IsNot Nothing Then report.Debug("RecognizeAddressLocation: User found in AD by primaryemail")
                Catch ex As Exception
                    report.Debug(ex, "RecognizeAddressLocation: Error on GetADObjectFromEmail")
                End Try
            End If
        End If

        'If we found internal Email in Cache so not need search objects in AD
        If addressLocation = AddressLocation.Internal Then Return

        ' Users, groups and objects of any other type count as Internal. A contact counts as
        ' Internal only when SearchContactsInAD is on.
        If adObject IsNot Nothing Then
            If TypeOf adObject Is ActiveDirectory.ADUser Then
                addressLocation = AddressLocation.Internal
                Return
            ElseIf TypeOf adObject Is ActiveDirectory.ADGroup Then
                addressLocation = AddressLocation.Internal
                Return
            ElseIf TypeOf adObject Is ActiveDirectory.ADContact Then
                If Settings.Instance.SearchContactsInAD Then addressLocation = AddressLocation.Internal
                Return
            Else
                ' We not know what is here
                addressLocation = AddressLocation.Internal
                Return
            End If
        End If

    End Sub

    ''' <summary>
    ''' Internal sender: Internal or Unknown recipient gives Internal, anything else Out. Unknown
    ''' sender: Internal recipient gives InFromUnknown, else Transit. External sender: Internal
    ''' recipient gives In, else Transit. Any other sender value gives None. An External sender
    ''' writing to an External recipient is Transit.
    ''' </summary>
    Private Shared Function RecognizeMessageDirection(ByVal sender As AddressLocation, ByVal recipient As AddressLocation) As MessageDirection
        If sender = AddressLocation.Internal Then
            Select Case recipient
                Case AddressLocation.Unknown, AddressLocation.Internal : Return MessageDirection.Internal
            End Select
            Return MessageDirection.Out
        ElseIf sender = AddressLocation.Unknown Then
            Select Case recipient
                Case AddressLocation.Internal : Return MessageDirection.InFromUnknown
            End Select
            Return MessageDirection.Transit
        ElseIf sender = AddressLocation.External Then
            Select Case recipient
                Case AddressLocation.Internal : Return MessageDirection.In
            End Select
            Return MessageDirection.Transit
        End If

        Return MessageDirection.None
    End Function

    Private Sub IncrementMessageSentCount(ByVal processID As String)
        ' The count is read and written back as two separate tracker calls.
        MessageTracker.SetItemProperty(processID, Properties.MessagesSentCount, GetMessageSentCount(processID) + 1)
    End Sub

    Private Function GetMessageSentCount(ByVal processID As String) As Integer
        ' Returns 0 when the counter was never set for this process.
        If MessageTracker.ContainsProperty(processID, Properties.MessagesSentCount) Then
            Return MessageTracker.GetItemPropertyAs(Of Integer)(processID, Properties.MessagesSentCount)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Address values are written first and then replaced by AD values when an object exists, so
    ''' the AD displayName and mail win. Then come person attributes, user attributes, fifteen
    ''' extension attributes, split forms, non-empty custom attributes and the own variables. Every
    ''' name carries macroPrefix, so sender, recipient and delegate sets can share one builder.
    ''' </summary>
    Private Sub AppendMacros(ByVal builder As MacroStringBuilder, ByVal sender As IAddressItem, ByVal senderADObject As ActiveDirectory.ADObject, ByVal senderLocation As AddressLocation, ByVal macroPrefix As String)
        builder.SetMacro(macroPrefix & "displayName", sender.DisplayName)
        builder.SetMacro(macroPrefix & "mail", sender.Email)
        builder.SetMacro(macroPrefix & "sender", sender.Email)

        If senderADObject Is Nothing Then Return

        If TypeOf senderADObject Is ActiveDirectory.ADObject Then
            Dim o As ActiveDirectory.ADObject = senderADObject
            builder.SetMacro(macroPrefix & "displayName", o.DisplayName)
            builder.SetMacro(macroPrefix & "cn", o.CN)
            builder.SetMacro(macroPrefix & "distinguishedName", o.DistinguishedName)
            ' The proxy list is set only when present, so an earlier value under the same name in
            ' this builder stays.
            If o.ProxyAddresses IsNot Nothing AndAlso o.ProxyAddresses.Any Then builder.SetMacro(macroPrefix & "proxyAddresses", String.Join(", ", o.ProxyAddresses))
        End If

        If TypeOf senderADObject Is ActiveDirectory.ADOrganizationalPerson Then
            Dim cnt As ActiveDirectory.ADOrganizationalPerson = CType(senderADObject, ActiveDirectory.ADOrganizationalPerson)
            builder.SetMacro(macroPrefix & "division", cnt.Division)
            builder.SetMacro(macroPrefix & "middleName", cnt.MiddleName)
            builder.SetMacro(macroPrefix & "sip", cnt.SIP)
            builder.SetMacro(macroPrefix & "givenName", cnt.GivenName)
            builder.SetMacro(macroPrefix & "firstchargivenName", cnt.FirstCharGivenName)
            builder.SetMacro(macroPrefix & "initials", cnt.Initials)
            builder.SetMacro(macroPrefix & "sn", cnt.SurName)
            builder.SetMacro(macroPrefix & "description", cnt.Description)
            builder.SetMacro(macroPrefix & "PhysicalDeliveryOfficeName", cnt.PhysicalDeliveryOfficeName)
            builder.SetMacro(macroPrefix & "telephoneNumber", cnt.TelephoneNumber)
            builder.SetMacro(macroPrefix & "otherTelephone", String.Join(", ", cnt.OtherTelephoneNumber))
            builder.SetMacro(macroPrefix & "mail", cnt.Mail)
            builder.SetMacro(macroPrefix & "wWWHomepage", cnt.WWWHomePage)
            builder.SetMacro(macroPrefix & "url", String.Join(", ", cnt.OtherWWWHomePage))
            builder.SetMacro(macroPrefix & "streetAdress", cnt.StreetAddress)
            builder.SetMacro(macroPrefix & "postOfficeBox", cnt.PostOfficeBox)
            builder.SetMacro(macroPrefix & "l", cnt.Location)
            builder.SetMacro(macroPrefix & "st", cnt.State)
            builder.SetMacro(macroPrefix & "postalCode", cnt.PostalCode)
            builder.SetMacro(macroPrefix & "CO", cnt.Country)
            builder.SetMacro(macroPrefix & "c", cnt.CountryName)
            builder.SetMacro(macroPrefix & "homePhone", cnt.HomePhone)
            builder.SetMacro(macroPrefix & "otherHomePhone", String.Join(", ", cnt.OtherHomePhone))
            builder.SetMacro(macroPrefix & "pager", cnt.Pager)
            builder.SetMacro(macroPrefix & "otherPager", String.Join(", ", cnt.OtherPager))
            builder.SetMacro(macroPrefix & "mobile", cnt.Mobile)
            builder.SetMacro(macroPrefix & "otherMobile", String.Join(", ", cnt.OtherMobile))
            builder.SetMacro(macroPrefix & "facsimileTelephoneNumber", cnt.FacsimileTelephoneNumber)
            builder.SetMacro(macroPrefix & "otherFacsimileTelephoneNumber", String.Join(", ", cnt.OtherFacsimileTelephoneNumber))
            builder.SetMacro(macroPrefix & "ipPhone", cnt.IpPhone)
            builder.SetMacro(macroPrefix & "otherIpPhone", String.Join(", ", cnt.OtherIpPhone))
            builder.SetMacro(macroPrefix & "info", cnt.Comment)
            builder.SetMacro(macroPrefix & "title", cnt.Title)
            builder.SetMacro(macroPrefix & "department", cnt.Department)
            builder.SetMacro(macroPrefix & "destinationIndicator", cnt.DestinationIndicator)
            builder.SetMacro(macroPrefix & "company", cnt.Company)
            builder.SetMacro(macroPrefix & "manager", cnt.Manager)
            builder.SetMacro(macroPrefix & "personalTitle", cnt.PersonalTitle)
        End If

        If TypeOf senderADObject Is ActiveDirectory.ADUser Then
            Dim u As ActiveDirectory.ADUser = CType(senderADObject, ActiveDirectory.ADUser)
            builder.SetMacro(macroPrefix & "preferredLanguage", u.PreferredLanguage)
            builder.SetMacro(macroPrefix & "UserPrincipalName", u.UserPrincipalName)
            builder.SetMacro(macroPrefix & "sAMAccountName", u.Login)
            builder.SetMacro(macroPrefix & "profilePath", u.ProfilePath)
            builder.SetMacro(macroPrefix & "scriptPath", u.ScriptPath)
            builder.SetMacro(macroPrefix & "homeDirectory", u.HomeDirectory)
            builder.SetMacro(macroPrefix & "homeDrive", u.HomeDrive)
            builder.SetMacro(macroPrefix & "employeeType", u.EmployeeType)
            builder.SetMacro(macroPrefix & "msExchAssistantName", u.ExchangeAssistantName)
            builder.SetMacro(macroPrefix & "deliverAndRedirect", u.DeliverAndRedirect)
            builder.SetMacro(macroPrefix & "msExchHomeServerName", u.ExchangeHomeServerName)
            builder.SetMacro(macroPrefix & "departmentNumber", u.DepartmentNumber)
        End If

        If senderADObject IsNot Nothing Then
            ' The array must hold at least 15 items, because indexes 0 to 14 are read below.
            Dim xData As String() = ADController.GetExchangeExtensionAttributes(senderADObject)

            For i = 0 To 14
                ' Str puts a leading space before positive numbers and Trim removes it, which
                ' gives names xData1 to xData15.
                builder.SetMacro(macroPrefix & "xData" & Str(i + 1).Trim, xData(i))
            Next

            For i = 1 To 8
                ' xData2 to xData9 are also split on ";" into x0, x1 and x2, with x2 holding the
                ' remaining parts joined without separators. "a;b;c;d" gives x0 "a", x1 "b" and x2
                ' "cd". An empty value gives three empty macros.
                Dim parts As String() = (If(Not String.IsNullOrEmpty(xData(i)), xData(i), "")).Split(New String() {";"}, StringSplitOptions.None)
                Dim part0 As String = String.Join("", parts.Skip(0).Take(1))
                Dim part1 As String = String.Join("", parts.Skip(1).Take(1))
                Dim part2 As String = String.Join("", parts.Skip(2))
                builder.SetMacro(macroPrefix & "xData" & Str(i + 1).Trim & "x0", part0)
                builder.SetMacro(macroPrefix & "xData" & Str(i + 1).Trim & "x1", part1)
                builder.SetMacro(macroPrefix & "xData" & Str(i + 1).Trim & "x2", part2)
            Next

            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute1) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute1Name, senderADObject.CustomADAttribute1)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute2) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute2Name, senderADObject.CustomADAttribute2)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute3) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute3Name, senderADObject.CustomADAttribute3)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute4) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute4Name, senderADObject.CustomADAttribute4)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute5) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute5Name, senderADObject.CustomADAttribute5)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute6) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute6Name, senderADObject.CustomADAttribute6)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute7) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute7Name, senderADObject.CustomADAttribute7)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute8) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute8Name, senderADObject.CustomADAttribute8)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute9) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute9Name, senderADObject.CustomADAttribute9)
            If Not String.IsNullOrEmpty(senderADObject.CustomADAttribute10) Then builder.SetMacro(macroPrefix & ActiveDirectory.ADObject.CustomADAttribute10Name, senderADObject.CustomADAttribute10)
        End If

        ' Append Own macro for special members from diclaimer pool
        ' for both sender and recipient macros sets
        For iCnt As Integer = 0 To (Settings.CiSignSettings.OwnVariablesLength - 1)
            ' Own variables become ov1, ov2, … up to OwnVariablesLength, taken from the CI sign
            ' settings.
            builder.SetMacro(macroPrefix & "ov" & (iCnt + 1).ToString(), Settings.CiSignSettings.INI_DefmyOwnValues(iCnt))
        Next
    End Sub

    ''' <summary>
    ''' Adds message-level macros: subject, Message-ID, both date macros from the StartProcessTime
    ''' tracker entry, the envelope recipient list joined with "; ", and the decoded To and From
    ''' headers.
    ''' </summary>
    Private Sub AppendMessageMacros(ByVal builder As MacroStringBuilder, ByVal message As IMessage, request As IProcessId)

        builder.SetMacro("Subject", message.GetHeaderValue("subject")) ' contains string.Empty, if header not contains value
        builder.SetMacro("MessageID", message.MessageId)
        ' Both date macros use the same StartProcessTime value and the pattern yyyy-MM-dd
        ' HH-mm-ss.fff, with hyphens instead of colons in the time.
        builder.SetMacro("messagedatetime", String.Format("{0:yyyy-MM-dd HH-mm-ss.fff}", MessageTracker.GetItemPropertyAs(Of DateTime)(request.ProcessId, "StartProcessTime")))
        builder.SetMacro("maildatetime", String.Format("{0:yyyy-MM-dd HH-mm-ss.fff}", MessageTracker.GetItemPropertyAs(Of DateTime)(request.ProcessId, "StartProcessTime")))

        Dim recipients As IAddressItem() = MessageTracker.GetItemPropertyAs(Of IAddressItem())(request.ProcessId, Properties.Recipients)
        Dim recipient As New List(Of String)
        For Each addr In recipients
            recipient.Add(addr.Email)
        Next

        builder.SetMacro("MessageRecipients", String.Join("; ", recipient.ToArray))

        'Get Recipient header(s)
        Dim recipientHeaders As String = String.Format("{0}", message.GetHeaderValue("To"))
        ' String.Format turns a missing header into an empty string. Decoding failures keep the
        ' raw text, and null characters are removed.
        recipientHeaders = DecodeHeaderSafe(recipientHeaders, String.Empty).Replace(vbNullChar, "")
        builder.SetMacro("Recipient_HeaderRecipients", recipientHeaders)

        'Get sender header(s)
        Dim from As String = String.Format("{0}", message.GetHeaderValue("From"))
        from = DecodeHeaderSafe(from, String.Empty).Replace(vbNullChar, "")
        builder.SetMacro("Sender_Headermail", from)

    End Sub

#End Region
#Region "Header property decoding methods"

    ''' <summary>
    ''' Returns the decoded header, or the raw input when decoding throws. The interpolation turns
    ''' Nothing into an empty string.
    ''' </summary>
    Public Shared Function DecodeHeaderSafe(ByVal header As String, ByVal charset As String) As String
        Try
            Return DecodeHeader(header, charset)
        Catch ex As Exception
            SharedLog.Debug(ex, $"Error on decode header value: {header}")
        End Try

        Return $"{header}"

    End Function


    ''' <summary>
    ''' Decodes RFC 2047 encoded words in Q or B form. The charset argument is replaced by each
    ''' word's own charset, and an unknown charset falls back to UTF-8. A header without "=?"
    ''' followed later by "?=" is returned unchanged. Example: "=?utf-8?Q?Caf=C3=A9?=" has charset
    ''' "utf-8", type Q and payload "Caf=C3=A9", which decodes to "Café".
    ''' </summary>
    Public Shared Function DecodeHeader(ByVal header As String, ByVal charset As String) As String
        If header Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(header.Trim) Then Return header

        Dim iStart As Integer = header.IndexOf("=?")

        If iStart = -1 Then Return header
        Dim iEnd As Integer = header.IndexOf("?=")

        If iEnd = -1 Then Return header
        If iEnd < iStart Then Return header

        Dim words As String() = SplitHeader(header)
        Dim value As String = ""
        Dim spaces As String = ""
        Dim lastEncoded As Boolean = False
        Dim index As Integer = -1


        For i As Integer = 0 To words.Length - 1
            Dim isEncoded As Boolean = False

            ' Double quotes around each word are stripped, so a quoted encoded display name can
            ' still be recognised.
            words(i) = words(i).Trim(New Char() {""""c})

            If (words(i).IndexOf("=?") > -1) AndAlso (words(i).IndexOf("?=") > -1) Then
                'find charset

                Dim charsetEnd As Integer = words(i).IndexOf("?", 2)
                Dim encodingEnd As Integer = words(i).IndexOf("?", charsetEnd + 1)
                If encodingEnd = -1 Then Continue For
                charset = words(i).Substring(2, charsetEnd - 2)

                'find encoding (Q or B)
                Dim encodingType As String = words(i).Substring(charsetEnd + 1, 1)
                ' The last "?=" ends the payload. Any text after it in the same word, such as a
                ' trailing comma, is appended to the decoded text.
                index = words(i).LastIndexOf("?=")
                Dim encodedWord As String = ""

                If index > -1 Then
                    encodedWord = words(i).Substring(encodingEnd + 1, index - encodingEnd - 1)
                Else
                    encodedWord = words(i).Substring(encodingEnd + 1, words(i).Length - encodingEnd - 3)
                End If

                If (encodingType = "Q") OrElse (encodingType = "q") Then
                    Dim wordEncoding As Text.Encoding = Nothing

                    Try
                        wordEncoding = Text.Encoding.GetEncoding(charset)
                    Catch
                        wordEncoding = Text.Encoding.UTF8
                    End Try

                    ' In Q encoding "_" stands for a space, so it is replaced before
                    ' quoted-printable decoding.
                    Dim decodedWord As String = DecodeQuotedPrintable(encodedWord.Replace("_", " "), wordEncoding)
                    If (index > -1) AndAlso (words(i).Length > index + 2) Then decodedWord &= words(i).Substring(index + 2)
                    words(i) = decodedWord
                    isEncoded = True

                ElseIf (encodingType = "B") OrElse (encodingType = "b") Then
                    Dim wordEncoding As Text.Encoding = Nothing

                    Try
                        wordEncoding = Text.Encoding.GetEncoding(charset)
                    Catch
                        wordEncoding = Text.Encoding.UTF8
                    End Try

                    Dim decodedWord As String = DecodeBase64(encodedWord, wordEncoding)
                    If (index > -1) AndAlso (words(i).Length > index + 2) Then decodedWord &= words(i).Substring(index + 2)
                    words(i) = decodedWord
                    isEncoded = True

                End If

            End If

            ' Space and tab words between two encoded words are dropped; other spacing between
            ' words is kept: "Re: =?utf-8?B?QQ==?= =?utf-8?B?QQ==?= x" becomes "Re: AA x".
            If Not isEncoded AndAlso words(i).Trim.Length = 0 Then
                If value.Length > 0 Then spaces &= words(i)
            Else
                If Not (isEncoded AndAlso lastEncoded) Then value &= spaces
                spaces = ""
                value &= words(i)
                lastEncoded = isEncoded
            End If
        Next

        Return value
    End Function

    ''' <summary>
    ''' This method split header value to words: words, washspace, tabs, etc.
    ''' </summary>
    ''' <param name="header">String that content header</param>
    Private Shared Function SplitHeader(ByVal header As String) As String()
        ' Splits the header into words and separator items. Each space or tab becomes its own
        ' item, so DecodeHeader can decide which spacing to keep. "a  b" gives ["a", " ", " ",
        ' "b"], a trailing space gives a final " ", and a header with no space or tab is returned
        ' as a single item.
        Dim spaceChar As String = " "
        Dim tabChar As String = vbTab
        Dim spaceIndex As Integer = header.IndexOf(spaceChar)
        Dim tabIndex As Integer = header.IndexOf(tabChar)

        'Check that whitespace or tab
        If (spaceIndex = -1) AndAlso (tabIndex = -1) Then
            Return New String() {header}
        End If

        Dim encodedWords As New ArrayList
        Dim startIndex As Integer = 0
        Dim foundTab As Boolean = False


        While True
            Dim index As Integer = spaceIndex

            If (spaceIndex = -1) OrElse ((tabIndex > -1) AndAlso (tabIndex < spaceIndex)) Then
                index = tabIndex
                foundTab = True
            Else
                foundTab = False
            End If

            Dim word As String = header.Substring(startIndex, index - startIndex)


            If word.Length > 0 Then
                encodedWords.Add(word)
            End If

            If foundTab Then
                'If found tab.
                If word <> tabChar Then
                    encodedWords.Add(tabChar)
                End If
            Else
                'If found whitespace
                If word <> spaceChar Then
                    encodedWords.Add(spaceChar)
                End If
            End If

            ' The loop ends when the separator just found is the last character, so there is no
            ' empty word after it.
            If index > header.Length - 2 Then Exit While

            spaceIndex = header.IndexOf(spaceChar, index + 1)
            tabIndex = header.IndexOf(tabChar, index + 1)

            If (spaceIndex = -1) AndAlso (tabIndex = -1) Then
                word = header.Substring(index + 1)

                If word.Length > 0 Then
                    encodedWords.Add(word)
                End If

                Exit While
            End If

            startIndex = index + 1

        End While

        Dim wordArray(encodedWords.Count - 1) As String

        For i As Integer = 0 To encodedWords.Count - 1
            wordArray(i) = DirectCast(encodedWords(i), String)
        Next

        Return wordArray
    End Function

    ''' <summary>
    ''' Tries the local decoder first and falls back to the library's quoted-printable ByteEncoder
    ''' when it throws. The bytes are then turned into text with the given encoding.
    ''' </summary>
    Public Shared Function DecodeQuotedPrintable(ByVal encodedText As String, ByVal encoding As Text.Encoding) As String
        Try
            Dim decodedText As Byte() = DecodeQuotedPrintable(encodedText)
            Return encoding.GetString(decodedText, 0, decodedText.Length)
        Catch ex As Exception

            Using stream As New IO.MemoryStream(Text.Encoding.ASCII.GetBytes(encodedText))
                Using decodedStream As New IO.MemoryStream

                    Dim decoder As ByteEncoder = ByteEncoder.GetDecoder("quoted-printable")
                    decoder.Convert(stream, decodedStream)
                    Dim result As Byte() = decodedStream.ToArray
                    Return encoding.GetString(result, 0, result.Length)
                End Using
            End Using
        End Try

    End Function

    ''' <summary>
    ''' Replaces =09 and =20 with tab and space and removes soft line breaks "=" followed by CRLF.
    ''' It then decodes line by line at CRLF. Example: "A=3DB" gives the bytes of "A=B". A CR as the
    ''' very last byte reads past the array, and the exception sends the public overload to its
    ''' fallback decoder.
    ''' </summary>
    Private Shared Function DecodeQuotedPrintable(ByVal encodedText As String) As Byte()
        Try
            'Replace "=09" to tab and "=20" to whitespace
            encodedText = encodedText.Replace("=09", vbTab)
            encodedText = encodedText.Replace("=20", " ")
            'Removing new line symbol
            encodedText = encodedText.Replace("=" & vbNewLine, "")
            Dim encodedBytes As Byte()

            encodedBytes = Text.Encoding.ASCII.GetBytes(encodedText)
            'Init result buffer
            Dim result As Byte() = New Byte(encodedBytes.Length - 1) {}
            Dim position As Integer = 0

            Dim lineStart As Integer = 0
            Dim lineEnd As Integer = 0
            Dim lineStartPosition As Integer = 0
            Dim line As Byte() = Nothing


            For i As Integer = 0 To encodedBytes.Length - 1
                'Get line from encode text

                If encodedBytes(i) = 13 Then
                    If encodedBytes(i + 1) = 10 Then
                        lineEnd = i + 2
                    End If
                ElseIf i >= encodedBytes.Length - 1 Then
                    lineEnd = encodedBytes.Length
                Else
                    Continue For
                End If

                ' A line is copied from lineStartPosition up to lineEnd. When no CRLF has set
                ' lineEnd yet, the whole remaining text is taken as one line.
                If lineEnd > 1 Then
                    line = New Byte(lineEnd - lineStartPosition - 1) {}
                    Array.Copy(encodedBytes, lineStartPosition, line, 0, lineEnd - lineStartPosition)
                    lineStartPosition = lineEnd
                Else
                    line = New Byte(encodedBytes.Length - lineStartPosition - 1) {}
                    Array.Copy(encodedBytes, lineStartPosition, line, 0, encodedBytes.Length - lineStartPosition)
                    lineStartPosition = encodedBytes.Length
                End If

                'Decode line from quoted-printable
                For j As Integer = 0 To line.Length - 1
                    Dim b As Byte = line(j)

                    ' ASCII.GetBytes has already turned non-ASCII characters into "?", so only
                    ' byte 127 is dropped here.
                    If b > 126 Then Continue For

                    If b = 61 Then
                        ' An "=" in the last two positions of a line is dropped. When the hex
                        ' check fails, the "=" is dropped and the following characters are copied
                        ' as plain text.
                        If j < line.Length - 2 Then
                            Dim a As Integer = line(j + 1)
                            Dim a1 As Integer = line(j + 2)
                            Dim codeIsLetter As Boolean = Uri.IsHexDigit(ChrW(a)) AndAlso Uri.IsHexDigit(ChrW(a1))

                            If codeIsLetter Then
                                Dim hexString As String = Convert.ToString(Chr(a)) & Char.ToString(Chr(a1))
                                Dim decodedByte As Byte = Byte.Parse(hexString, Globalization.NumberStyles.HexNumber)
                                result(position) = decodedByte
                                position += 1
                                j = j + 2
                            End If
                        End If
                    Else
                        result(position) = b
                        position += 1
                    End If
                Next
            Next

            ' The buffer was sized for the undecoded length; only the first position bytes are
            ' returned.
            Dim decodedBytes As Byte() = New Byte(position - 1) {}
            Array.Copy(result, 0, decodedBytes, 0, position)


            Return decodedBytes
        Catch ex0 As Exception

            Throw
        End Try
        Return Nothing
    End Function


    Private Shared Function DecodeBase64(ByVal encodedText As String, ByVal encoding As Text.Encoding) As String
        Dim decodedText As Byte() = DecodeBase64(encodedText)
        Return encoding.GetString(decodedText, 0, decodedText.Length)
    End Function

    ''' <summary>
    ''' Removes CRLFs and trailing dots, then decodes. On failure it removes spaces and pads to a
    ''' multiple of four: "QQ" becomes "QQ==" and decodes to "A". A length that leaves remainder 1
    ''' is not padded. If the second attempt also fails, an empty array is returned.
    ''' </summary>
    Private Shared Function DecodeBase64(ByVal encodedText As String) As Byte()
        encodedText = encodedText.Replace(vbNewLine, String.Empty)
        encodedText = encodedText.TrimEnd(New Char() {"."c})
        Dim textBytes As Byte() = New Byte() {}

        Try
            textBytes = Convert.FromBase64String(encodedText)
        Catch
            encodedText = encodedText.Replace(" ", String.Empty)

            If encodedText.Length Mod 4 = 3 Then
                encodedText &= "="
            ElseIf encodedText.Length Mod 4 = 2 Then
                encodedText &= "=="
            End If
        End Try

        Try
            textBytes = Convert.FromBase64String(encodedText)
        Catch ex As Exception
        End Try

        Return textBytes
    End Function


#End Region
#Region " Tracker "
    Friend ReadOnly Property MessageTracker As ItemTracker
        Get
            Return _tracker
        End Get
    End Property
#End Region

#Region "Static methods"
    ''' <summary>
    ''' One post-action queued by a rule through RuleContext.AddPostAction. ActionID, MessageVersion
    ''' and the two relation flags drive the deduplication in ProcessMessageFunction, and
    ''' CurrentRecipient selects the macro set it runs with.
    ''' </summary>
    Public Class PostActionItem

        Friend ActionID As String

        Friend ActionDelegate As PostActionDelegate

        Friend Args As Object()

        Friend IsContentRelated As Boolean

        Friend IsRecipientRelated As Boolean

        Friend MessageVersion As String

        Friend CurrentRecipient As MessageRecipient

        Friend Description As String


    End Class


    Public Shared Function GenerateProcessID(ByVal messageID As String, ByVal time As DateTime) As String
        ' The GUID makes every ID unique even when the time text repeats. The hh pattern has no
        ' AM/PM marker, so 1 AM and 1 PM print the same time.
        Return [String].Format("time:{0};message-id:{1};snaphot:{2}", time.ToString("yyyy-MM-dd hh-mm-ss"), messageID, Guid.NewGuid().ToString())
    End Function

    ''' <summary>
    ''' Keeps only letters and digits of the process ID, so ":", ";", "&lt;", "@" and spaces
    ''' disappear, and places the folder under Settings.ProcessTempPath, which Start deletes on
    ''' every startup.
    ''' </summary>
    Public Shared Function GetProcessTempPath(ByVal processID As String) As String
        Dim processFolder As String = [String].Empty

        For Each ch As Char In processID
            If Char.IsLetterOrDigit(ch) Then
                processFolder &= ch
            End If
        Next

        processFolder = Settings.ProcessTempPath & "\" & processFolder
        Return processFolder
    End Function


    ''' <summary>
    ''' Same class test as in IsMessageUnsupported, with IPM.TaskRequest added. A blank class is
    ''' treated as supported, so the result is False.
    ''' </summary>
    Public Shared Function IsClassUnsupported(ByVal messageClass As String) As Boolean
        Dim supportedMessageClasses As String() = {
        }

        If String.IsNullOrWhiteSpace(messageClass) Then Return False

        Dim notSupportedMessageClasses As String() = {
            "IPM.Schedule",
            "IPM.Schedule.Meeting",
            "REPORT.IPM.Note",
            "IPM.TaskRequest"
        }

        If Not supportedMessageClasses.Any(Function(f) messageClass.ToLower.Contains(f.ToLower)) Then
            If notSupportedMessageClasses.Any(Function(f) messageClass.ToLower.Contains(f.ToLower)) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Построение макросов для заданного пользователя
    ''' </summary>
    ''' <param name="builder">объект макросов для добавления значений</param>
    ''' <param name="emailOrLogonName">email или логин пользователя</param>
    ''' <param name="macroPrefix">приставка к макросу</param>
    ''' <returns>если пользователь не найден то False</returns>
    Public Function AppendMacros(ByVal builder As MacroStringBuilder, ByVal emailOrLogonName As String, ByVal macroPrefix As String) As Boolean Implements IMacroStringBuilderProvider.AppendMacros
        ' An e-mail returns True even when no AD object is found; then only displayName, mail and
        ' sender are set. Text containing "cn=", in any case, is read as a distinguished name,
        ' anything else as sAMAccountName. Those two return False when the entry is not found or
        ' is neither a person nor a group.
        Log.Debug("Checking type of {0}", emailOrLogonName)
        Dim mainMailItem As IAddressItem = Nothing
        Dim adItem As ActiveDirectory.ADObject = Nothing

        ' A valid e-mail goes straight to an AD lookup. If nothing is found, adItem stays Nothing
        ' and the method still returns True with only the address macros.
        Dim isEmail As Boolean = MessageHelper.IsEmailValid(emailOrLogonName)

        If isEmail Then

            mainMailItem = New AddressItem(emailOrLogonName)
            Log.Debug("This is email. Trying find user in AD")
            adItem = ADController.GetObjectByEmail(emailOrLogonName)

        Else
            ' "cn=" anywhere in the text, in any case, makes it a distinguished name. The entry
            ' must exist and be a person or a group with its mail taken as the address; otherwise
            ' the method returns False.
            If emailOrLogonName.IndexOf("cn=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Log.Debug("This is distinguishedName. Trying find user in AD")
                'distinguishedName
                Using de = ADController.GetDirectoryEntry(emailOrLogonName)
                    If de Is Nothing Then
                        Log.Debug("Entry {0} is not found", emailOrLogonName)
                        Return False
                    End If

                    adItem = ActiveDirectory.ADObjectFactory.GetADObject(de, ADController.ADCache, ActiveDirectory.ActiveDirectoryExtensions.GetObjectGuid(de))

                    If TypeOf adItem Is ActiveDirectory.ADOrganizationalPerson Then
                        mainMailItem = New AddressItem(DirectCast(adItem, ActiveDirectory.ADOrganizationalPerson).Mail)
                    ElseIf TypeOf adItem Is ActiveDirectory.ADGroup Then
                        mainMailItem = New AddressItem(DirectCast(adItem, ActiveDirectory.ADGroup).Mail)
                    End If

                    If mainMailItem Is Nothing Then
                        Log.Debug("Entry {0} not contains email", emailOrLogonName)
                        Return False
                    End If


                End Using

            Else
                Log.Debug("This is samAccountName. Trying find user in AD")
                'samAccountName()
                adItem = ADController.GetUserBysamAccountName(emailOrLogonName)
                If adItem Is Nothing Then
                    Log.Debug("samAccountName {0} is not found", emailOrLogonName)
                    Return False
                End If

                If TypeOf adItem Is ActiveDirectory.ADOrganizationalPerson Then
                    mainMailItem = New AddressItem(DirectCast(adItem, ActiveDirectory.ADOrganizationalPerson).Mail)
                ElseIf TypeOf adItem Is ActiveDirectory.ADGroup Then
                    mainMailItem = New AddressItem(DirectCast(adItem, ActiveDirectory.ADGroup).Mail)
                End If

                If mainMailItem Is Nothing Then
                    Log.Debug("Entry {0} not contains email", emailOrLogonName)
                    Return False
                End If

            End If

        End If

        ' The same macro routine as for message addresses, so a provider call yields the same
        ' macro names as the sender or recipient sets.
        AppendMacros(builder, mainMailItem, adItem, AddressLocation.Internal, macroPrefix)
        Return True
    End Function

    ''' <summary>
    ''' Создает путь к папке в которой находятся файлы исходного сообщения по информации об обновлении.
    ''' </summary>
    ''' <param name="info">Информация об обновлении письма</param>
    ''' <returns></returns>
    Public Shared Function GetUpdateMessagePath(ByVal info As UpdateMessageInfo) As String
        ' The folder of the original message's files is Settings.UpdaterPath followed by the
        ' update Id, for example UpdaterPath\42 for Id 42.
        Return String.Format("{0}\{1}", Settings.UpdaterPath, info.Id)
    End Function

#End Region

#Region "Contexts"
    ''' <summary>
    ''' Context handed to each post-action after all recipients have been processed.
    ''' ProcessMessageFunction sets its fields directly: report, process properties, macros,
    ''' recipient, original message and process ID.
    ''' </summary>
    Private Class PostActionContext
        Implements IPostActionContext

        Friend _currentRecipient As MessageRecipient
        Friend _owner As MessageProcessor2
        Friend _originalMessage As IMessage
        Friend _macros As MacroStringBuilder
        Friend _processID As String
        Friend _adProvider As ActiveDirectory.ADController
        Friend _messageReport As MessageReport
        Friend _processProperties As PropertyContainer

        Public Sub New(ByVal owner As MessageProcessor2)
            _owner = owner
        End Sub

        Public Sub New(ByVal owner As MessageProcessor2, ByVal currentRecipient As MessageRecipient, ByVal originalMessage As IMessage, ByVal macros As MacroStringBuilder, ByVal processID As String, ByVal messageReport As MessageReport)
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
        ''' Stamps the key header with this message's own ID and a fresh GUID, submits it through
        ''' the owner's main sender with empty CC and BCC, and adds one to the process's
        ''' sent-message counter.
        ''' </summary>
        Private Sub SubmitMessage(ByVal message As IMessage, ByVal sender As IAddressItem, ByVal recipients As IEnumerable(Of IAddressItem)) Implements IPostActionContext.SubmitMessage
            message.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyHeader(message.MessageId, Guid.NewGuid().ToString(), Environment.MachineName))
            Dim messageSender As IMessageSender = _owner.MessageSender
            Dim sendItem As New SendMessageItem()
            sendItem.Message = message
            sendItem.Sender = sender
            sendItem.TO = recipients
            sendItem.CC = New List(Of IAddressItem)
            sendItem.BCC = New List(Of IAddressItem)
            messageSender.Submit(sendItem)
            _owner.IncrementMessageSentCount(ProcessID)
        End Sub

        Public ReadOnly Property ADProvider As ActiveDirectory.ADController Implements IPostActionContext.ADProvider
            Get
                ' Created on first use by cloning the owner's controller and kept for the rest of
                ' this context. RuleContext.GetService, by contrast, hands out the owner's
                ' controller itself.
                If _adProvider Is Nothing Then _adProvider = _owner.ADController.Clone()
                Return _adProvider
            End Get
        End Property

        Public ReadOnly Property MessagesSentCount As Integer Implements IPostActionContext.MessagesSentCount
            Get
                ' Reads the counter that IncrementMessageSentCount maintains in the tracker for
                ' this process.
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
    ''' Per-recipient state that the rules read and change. After the rules run,
    ''' ProcessMessageFunction reads Message, Block, MessageVersion, PostActions and the
    ''' MacroStringBuilder back from it to group versions, collect clean recipients and merge
    ''' post-actions.
    ''' </summary>
    Public Class RuleContext
        Implements IRuleContext

        Friend _dynamicActions As New List(Of Core.Action)
        Friend _recipients As IEnumerable(Of MessageRecipient)
        Friend _currentRecipient As MessageRecipient
        Friend _owner As MessageProcessor2
        Friend _message As IMessage
        Friend _originalMessage As IMessage
        Friend _originalMessageStream As IO.MemoryStream
        Friend _messageVersion As String
        Friend _macros As MacroStringBuilder
        Friend _stop As Boolean
        Friend _block As Boolean
        Friend _processID As String
        Friend _sender As IAddressItem
        Friend _delegateSender As IAddressItem
        Friend _adProvider As ActiveDirectory.ADController
        Friend _messageReport As MessageReport
        Friend _processProperties As PropertyContainer
        Friend _ruleProperties As New PropertyContainer
        Private _postActions As New List(Of PostActionItem)
        Private _readOnly As Boolean = False

        Public Sub New(ByVal owner As MessageProcessor2, ByVal currentRecipient As MessageRecipient, ByVal message As IMessage, ByVal originalMessage As IMessage, ByVal macros As MacroStringBuilder, ByVal processID As String, ByVal sender As IAddressItem, ByVal messageReport As MessageReport, ByVal recipients As IEnumerable(Of MessageRecipient))
            _owner = owner
            _currentRecipient = currentRecipient
            _message = message
            _originalMessage = originalMessage
            ' The version starts as the message's own ID. Rules that produce a new message set a
            ' different value, and that marks the recipient for a generated message.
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
        ''' Captures the context's current MessageVersion and recipient at the moment the rule adds
        ''' the action. Actions that are not recipient-related get MessageRecipient.Empty, so they
        ''' run with the shared macros.
        ''' </summary>
        Public Sub AddPostAction(ByVal actionID As String, ByVal actionDelegate As PostActionDelegate, ByVal args As Object(), ByVal isContentRelated As Boolean, ByVal isRecipientRelated As Boolean, ByVal description As String) Implements IRuleContext.AddPostAction
            Dim item As New PostActionItem()
            item.ActionID = actionID
            item.ActionDelegate = actionDelegate
            item.Args = args
            item.IsContentRelated = isContentRelated
            item.IsRecipientRelated = isRecipientRelated
            item.MessageVersion = _messageVersion
            item.CurrentRecipient = _currentRecipient
            item.Description = description
            If Not item.IsRecipientRelated Then item.CurrentRecipient = MessageRecipient.Empty
            _postActions.Add(item)
        End Sub

        Public ReadOnly Property Recipients As IEnumerable(Of MessageRecipient) Implements IRuleContext.Recipients
            Get
                Return _recipients
            End Get
        End Property

        Public ReadOnly Property CurrentRecipient As MessageRecipient Implements IRuleContext.CurrentRecipient
            Get
                Return _currentRecipient
            End Get
        End Property

        Public ReadOnly Property MacroStringBuilder As MacroStringBuilder Implements IRuleContext.MacroStringBuilder
            Get
                Return _macros
            End Get
        End Property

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
            Set(value As Boolean)
                _block = value
            End Set
        End Property

        Public Property [Stop] As Boolean Implements IRuleContext.[Stop]
            Get
                Return _stop
            End Get
            Set(value As Boolean)
                _stop = value
            End Set
        End Property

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
                ' Before replacing the sender, the old sender's macros are saved under the "BU"
                ' prefix. The new sender is then resolved in AD with a fresh 2-second token,
                ' SenderAdObject is updated, and the unprefixed sender macros are rewritten.
                _owner.AppendMacros(MacroStringBuilder, _sender, Me.SenderAdObject, AddressLocation.Internal, "BU")
                _sender = value
                Dim senderADObject As ActiveDirectory.ADObject = Nothing
                Dim senderLocation As AddressLocation
                _owner.RecognizeAddressLocation(_sender, senderADObject, senderLocation, MessageReport, New CancellationTokenSource(TimeSpan.FromSeconds(2)).Token)
                Me.SenderAdObject = senderADObject
                _owner.AppendMacros(MacroStringBuilder, value, Me.SenderAdObject, AddressLocation.Internal, "")
            End Set
        End Property

        Public ReadOnly Property MessageReport As MessageReport Implements IRuleContext.MessageReport
            Get
                Return _messageReport
            End Get
        End Property

        ''' <summary>
        ''' Serves four types: this processor as the macro provider, a new zip wrapper on every
        ''' call, the owner's AD controller (kept after the first request), and the settings
        ''' provider. Any other type gives Nothing.
        ''' </summary>
        Public Function GetService(ByVal serviceType As Type) As Object Implements IRuleContext.GetService
            If serviceType.Equals(GetType(IMacroStringBuilderProvider)) Then
                Return _owner
            ElseIf serviceType.Equals(GetType(IZip)) Then
                Return New ZipWrapper()
            ElseIf serviceType.Equals(GetType(ActiveDirectory.ADController)) Then
                If _adProvider Is Nothing Then _adProvider = _owner.ADController
                Return _adProvider
            ElseIf serviceType.Equals(GetType(ISettingsProvider)) Then
                Return _owner.SettingsProvider
            Else
                Return Nothing
            End If
        End Function

        Public ReadOnly Property ProcessProperties As PropertyContainer Implements IRuleContext.ProcessProperties
            Get
                Return _processProperties
            End Get
        End Property

        Public ReadOnly Property ProcessTempPath As String Implements IRuleContext.ProcessTempPath
            Get
                ' The per-process folder is created on first access, so rules can write into it
                ' without checking that it exists.
                Dim path As String = GetProcessTempPath(ProcessID)
                If Not IO.Directory.Exists(path) Then IO.Directory.CreateDirectory(path)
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

        Public Property [ReadOnly] As Boolean Implements IRuleContext.[ReadOnly]
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
            End Set
        End Property

        Public Property CurrentRecipientAdObject As ActiveDirectory.ADObject Implements IRuleContext.CurrentRecipientAdObject

        Public Property SenderAdObject As ActiveDirectory.ADObject Implements IRuleContext.SenderAdObject

        Public ReadOnly Property DynamicActions As List(Of Core.Action) Implements IRuleContext.DynamicActions
            Get
                Return _dynamicActions
            End Get
        End Property

        Public Property UpdateMessageInfo As UpdateMessageInfo Implements IRuleContext.UpdateMessageInfo

        Public Property UpdateContainer As IZip Implements IRuleContext.UpdateContainer

        Public Property CISignSettings As clsCISignSettings Implements IRuleContext.CISignSettings

        Public Property Timer As Stopwatcher Implements IRuleContext.Timer
    End Class

    ''' <summary>
    ''' Keys of the per-process tracker entries shared between ProcessMessage, the worker and
    ''' post-actions.
    ''' </summary>
    Public Class Properties
        Public Const EndMessageProcessRequest As String = "EndMessageProcessRequest"
        Public Const UpdateContainer As String = "UpdateContainer"
        Public Const UpdateMessageInfo As String = "UpdateMessageInfo"
        Public Const UpdaterItems As String = "UpdaterItems"
        Public Const StartMessageProcessRequest As String = "StartMessageProcessRequest"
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
        ''' <summary>
        ''' The G2 format gives two significant digits: 5 becomes "GeneratedMessage#5", and 123
        ''' becomes "GeneratedMessage#1.2E+02".
        ''' </summary>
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
#End Region


End Class
