' Runs a pool of message processors and a background finalizer that cleans up each processed
' message. Start resolves the configured number of processors from the Autofac scope and starts
' the finalizer, and GetAvailableMessageProcessor hands them out in turn while resizing the pool
' to match Settings. FinalizeMessage queues a process id for the single finalizer worker, which
' runs FinalizeMessageProc on an abortable thread pool with a timeout. That step deletes temp
' data, may send a report mail, and buffers update zips in _updateZips, which FlushZip writes to
' the updater folder at most every five seconds. Stop stops every processor and then cancels the
' finalizer.
Imports Autofac
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Public Class MessageProcessorManager
    Implements IMessageProcessorManager

    Private Shared Log As ILogger = LogManager.GetLogger("MessageProcessorManager")

    Private state As ServiceProcess.ServiceControllerStatus = ServiceProcess.ServiceControllerStatus.Stopped

    Private _processors As New List(Of MessageProcessor2)
    ''' <summary>
    ''' Round-robin cursor into _processors; it is always reduced modulo the current count before
    ''' use, so it stays valid after the pool shrinks.
    ''' </summary>
    Private _lastProcessor As Integer = 0
    ''' <summary>
    ''' Processors retired by a smaller queue count are parked here instead of being stopped at
    ''' once, so work already given to them can finish; they are either reused when the pool grows
    ''' or stopped after five idle minutes.
    ''' </summary>
    Private _oldProcessors As New List(Of MessageProcessor2)
    Private Shared _lastQueueCountCheck As Date = Date.MinValue
    Private Shared _queueCountCheckInterval As TimeSpan = TimeSpan.FromSeconds(30)

#Region "processors"
    ''' <summary>
    ''' Process ids waiting for finalization; FinalizeMessage may enqueue from any thread, while in
    ''' the code shown only the finalizer worker dequeues.
    ''' </summary>
    Private _finalizerQueue As New Collections.Concurrent.ConcurrentQueue(Of String)
    Private WithEvents _finalizeWorker As New ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}

    Private _messageTracker As ItemTracker
    Private _messageSenderFactory As IMessageSenderFactory
    Private _messageReportSender As IMessageSender = Nothing
    Private _messageUpdaterService As IMessageUpdaterService = Nothing
    Private _zipFlushTime As Date = Date.MinValue
    Private _finalizerThreadPool As AbortableThreadPool
    Private ReadOnly _cacheService As ActiveDirectoryCacheService
    Dim _finalizedItems As ULong
    Private _finalizeQueueSize As Integer = 0
    Private _finalizeQueueDiff As Integer = 0
    ''' <summary>
    ''' Update archives keyed by the target file path and waiting to be written; access is guarded
    ''' by SyncLock on this dictionary, because FinalizeMessageProc runs on pool threads while
    ''' FlushZip runs on the worker.
    ''' </summary>
    Private _updateZips As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Report counter that wraps at 65000 and is used only to vary the seed passed to
    ''' GenerateMessageID.
    ''' </summary>
    Private _sentReport As Integer = 0

#End Region

    ''' <summary>
    ''' Constructor for such message processor
    ''' </summary>
    Public Sub New(messageTracker As ItemTracker, messageSenderFactory As IMessageSenderFactory, messageUpdaterService As IMessageUpdaterService, threadPool As AbortableThreadPool, cacheService As ActiveDirectoryCacheService)
        _messageTracker = messageTracker
        _messageSenderFactory = messageSenderFactory
        _messageUpdaterService = messageUpdaterService
        _finalizerThreadPool = threadPool
        _cacheService = cacheService
    End Sub


    ''' <summary>
    ''' Get next message processor in turn, starting it if needed
    ''' </summary>
    ''' <returns>message processor</returns>
    Public Function GetAvailableMessageProcessor() As MessageProcessor2 Implements IMessageProcessorManager.GetAvailableMessageProcessor
        ' The lock serialises cursor updates and resizing with Stop, which clears the list under
        ' the same lock. With an empty list, before Start or after Stop, the Mod by zero throws.
        SyncLock _processors
            CheckQueueCountChanged()
            ' Example: with three processors and _lastProcessor = 2, index 2 is returned and the
            ' cursor wraps to 0. Processors added by CheckQueueCountChanged are not started there;
            ' they start here the first time they are picked.
            Dim result As MessageProcessor2 = _processors(_lastProcessor Mod _processors.Count)
            If Not result.IsRunning Then
                result.Start()
            End If
            _lastProcessor = (_lastProcessor + 1) Mod _processors.Count
            Return result
        End SyncLock
    End Function

    Public Sub Start() Implements IMessageProcessorManager.Start
        ' Only a stopped manager can start, so calling Start twice does not duplicate processors;
        ' a Stop that is still in progress also blocks a restart.
        If Not state = ServiceProcess.ServiceControllerStatus.Stopped Then
            Return
        End If
        ' The finalizer is started before the processors so that any message they complete can
        ' already be finalized.
        EnsureFinalizerStarted()
        Dim processor As MessageProcessor2
        ' Processors are numbered from 1. A QueueCount of zero or less creates none, and
        ' GetAvailableMessageProcessor would then fail.
        For i As Integer = 1 To Settings.Instance.QueueCount
            processor = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of MessageProcessor2)
            processor.Name = String.Format("MessageProcessor2#{0}", i)
            _processors.Add(processor)
            Debug(Log, "Adding message processor {0} to queue", processor.Name)
        Next
        For Each processor In _processors
            processor.Start()
        Next
        state = ServiceProcess.ServiceControllerStatus.Running
    End Sub

    Public Sub [Stop]() Implements IMessageProcessorManager.Stop
        ' StopPending blocks Start while the finalizer is being torn down. The processor lists are
        ' stopped and cleared under the same lock used by GetAvailableMessageProcessor, so no
        ' processor is handed out while they are being stopped.
        state = ServiceProcess.ServiceControllerStatus.StopPending
        SyncLock _processors
            For Each processor As MessageProcessor2 In _processors
                processor.Stop()
            Next
            For Each processor As MessageProcessor2 In _oldProcessors
                processor.Stop()
            Next
            _processors.Clear()
            _oldProcessors.Clear()
        End SyncLock
        ' waitTime is in seconds, so Stop may block for up to 200 seconds while a finalization is
        ' still running.
        SafeDestroyFinalizer(200)
        state = ServiceProcess.ServiceControllerStatus.Stopped
    End Sub

    ''' <summary>
    ''' Must be called while holding the _processors lock. It grows the pool first from parked
    ''' processors, then from new ones, and shrinks it by parking processors from the end.
    ''' </summary>
    Private Sub CheckQueueCountChanged()
        If DateTime.Now.Subtract(_lastQueueCountCheck) < _queueCountCheckInterval Then
            Return
        End If

        ' Nothing to do when the size already matches and no retired processors are waiting to be
        ' stopped.
        If Settings.Instance.QueueCount = _processors.Count AndAlso _oldProcessors.Count = 0 Then
            Return
        End If

        Dim processor As MessageProcessor2
        Do While _processors.Count < Settings.Instance.QueueCount
            If _oldProcessors.Count > 0 Then
                ' Reused processors are renamed by their new position. Example: shrinking 4 to 2
                ' parks #4 and then #3, so _oldProcessors is [#4, #3]; growing back to 3 takes the
                ' old #4 and names it MessageProcessor2#3.
                processor = _oldProcessors.First
                _oldProcessors.Remove(processor)
            Else
                processor = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of MessageProcessor2)
            End If
            _processors.Add(processor)
            processor.Name = String.Format("MessageProcessor2#{0}", _processors.Count)
        Loop

        Do While _processors.Count > Settings.Instance.QueueCount
            processor = _processors.Last
            _processors.Remove(processor)
            _oldProcessors.Add(processor)
        Loop

        ' ToList takes a snapshot so that items can be removed from _oldProcessors during the
        ' loop. Only processors idle for more than five minutes since LastProcessDateTime are
        ' stopped.
        For Each processor In _oldProcessors.Where(Function(f) DateTime.Now.Subtract(f.LastProcessDateTime).TotalMinutes > 5).ToList
            Debug(Log, "Removing message processor {0} from queue", processor.Name)
            processor.Stop()
            _oldProcessors.Remove(processor)
        Next
    End Sub

    ''' <summary>
    ''' The setting is saved only when the value changes. The pool itself adjusts later, on the next
    ''' GetAvailableMessageProcessor call that passes the check interval.
    ''' </summary>
    Public Sub SetQueueCount(count As Integer) Implements IMessageProcessorManager.SetQueueCount
        If Settings.Instance.QueueCount <> count Then
            Settings.Instance.QueueCount = count
            Settings.Save()
        End If
    End Sub

    Public Sub FinalizeMessage(processId As String) Implements IMessageProcessorManager.FinalizeMessage
        _messageTracker.ProcessTimer(processId).StartProcess("start FinalizeMessage")
        _finalizerQueue.Enqueue(processId)
        ' Braces in the id are doubled because Debug treats the text as a format string, where a
        ' single brace would break formatting.
        Debug(Log, $"Added {processId.Replace("{", "{{").Replace("}", "}}")} to finalizer. Finalizer queue:{_finalizerQueue.Count}; Message queue:{_messageTracker.Count}")
        ' Restarts the worker if it has finished or been destroyed, so a queued id is never left
        ' without a consumer.
        EnsureFinalizerStarted()
    End Sub


    Private Sub SafeDestroyFinalizer(Optional waitTime As Integer = 200)
        ' Nothing to do once the worker has already been destroyed; Stop and a failed start may
        ' both call this.
        If _finalizeWorker Is Nothing Then
            Return
        End If

        Try
            ' If it is busy, we try to cancel it.
            _finalizeWorker.CancelAsync()
            ' Allow time for it to finish reflection after entering the cancel state.
            Dim chekpoint = DateTime.Now
            ' CancelAsync only sets CancellationPending; the DoWork loop exits after its current
            ' pass, which can include a finalization of up to 180 seconds, so the wait polls
            ' IsBusy every 500 ms until waitTime seconds have passed.
            Do While _finalizeWorker.IsBusy AndAlso (DateTime.Now.Subtract(chekpoint).TotalSeconds < waitTime)
                Threading.Thread.Sleep(500)
            Loop
        Catch ex As Exception
            Debug(Log, ex, "Failed to cancel finalizer")
        End Try
        Try
            _finalizeWorker.Dispose()
        Catch ex As Exception
            Debug(Log, ex, "Failed to dispose finalizer")
            ' ignore
        Finally
            ' Clearing the field lets EnsureFinalizerStarted create a fresh worker. Assigning a
            ' new one to this WithEvents field wires the Handles methods up again.
            _finalizeWorker = Nothing
        End Try
    End Sub

    Private Sub EnsureFinalizerStarted()
        Try
            If _finalizeWorker Is Nothing Then
                _finalizeWorker = New ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
            End If
            If Not _finalizeWorker.IsBusy Then
                _finalizeWorker.RunWorkerAsync()
            End If
        Catch ex As Exception
            ' A worker that failed to start is torn down with a short 20-second wait, so the next
            ' call builds a new one rather than reusing a broken instance.
            Log.Error(ex, "Failed to run finalizer worker")
            SafeDestroyFinalizer(20)
        End Try
    End Sub


    ''' <summary>
    ''' Loops until cancellation, finalizing one process id at a time. The Finally block runs on
    ''' every pass, including the empty-queue Continue, when processId is still String.Empty.
    ''' </summary>
    Private Sub _finalizeWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _finalizeWorker.DoWork
        System.Threading.Thread.CurrentThread.Name = "Finalizer Worker Thread"
        Do While Not _finalizeWorker.CancellationPending
            Dim processId As String = String.Empty
            HealthMonitor.ClearResourcesIfNeeded()
            Try
                ' FlushZip limits itself to one write every five seconds, so calling it on each
                ' 500 ms pass keeps buffered update files moving even while the queue is idle.
                FlushZip()
                If _finalizerQueue.Count = 0 Then
                    Threading.Thread.Sleep(500)
                    Continue Do
                End If
                If _messageReportSender Is Nothing Then
                    Debug(Log, "Getting message sender for message reports")
                    ' The report sender is obtained lazily, on the first dequeued item, and reset
                    ' by RunWorkerCompleted after an error so that a restarted worker gets a new
                    ' one.
                    _messageReportSender = _messageSenderFactory.GetReportMessageSender()
                End If

                _finalizerQueue.TryDequeue(processId)
                _messageTracker.SetLogMessageId(processId)
                ' The third argument to QueueUserWorkItem is False. The worker then waits up to
                ' 180 seconds and asks the pool to cancel the task, passing True, if it has not
                ' signalled; failures from the cancel are swallowed so the loop continues.
                Dim task As WorkItem = _finalizerThreadPool.QueueUserWorkItem(Function(a0 As Object) FinalizeMessageProc(CStr(a0)), processId, False)
                If Not Threading.WaitHandle.WaitAll(New Threading.WaitHandle() {task.ManualResetEvent}, TimeSpan.FromSeconds(180), False) Then
                    Try
                        _finalizerThreadPool.Cancel(task, True)
                    Catch ex As Exception
                    End Try
                    Debug(Log, "Message finalize process more than 180 seconds. Message finalize process will be aborted")
                End If
            Catch ex As Exception
                Log.Error(ex, "Error on queue finalizer")
            Finally
                ' The tracker entry is removed whether finalization succeeded, failed or timed
                ' out, so the tracker does not keep entries for finished messages.
                _messageTracker.DeleteItem(processId)

                ' ensure MDC removed
                Logging.MessageLog.Instance.GetAndClean(NLog.MappedDiagnosticsContext.Get("messageID"))
                ' The message log for the current messageID is drained and the diagnostic context
                ' reset, so the next item's log lines are not tagged with this id.
                NLog.MappedDiagnosticsContext.Set("messageID", String.Empty)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Returns True when done or when the item is already gone from the tracker, and False on any
    ''' exception; the worker does not read the result.
    ''' </summary>
    Private Function FinalizeMessageProc(processId As String) As Boolean
        Try
            If Not _messageTracker.Contains(processId) Then
                Return True
            End If

            _messageTracker.ProcessTimer(processId).StartProcess("start FinalizeMessageProc")
            _messageTracker.SetLogMessageId(processId)

            Debug(Log, "Starting finalize {0}", processId)
            Dim endProcessRequest As EndMessageProcessRequest = _messageTracker.GetItemPropertyAs(Of EndMessageProcessRequest)(processId, "EndMessageProcessRequest")

            ' clean temp data
            If IO.Directory.Exists(MessageProcessor2.GetProcessTempPath(processId)) Then
                ' A locked temp folder only logs a warning, so the report and update steps still
                ' run.
                Try
                    IO.Directory.Delete(MessageProcessor2.GetProcessTempPath(processId), True)
                Catch ex As Exception
                    Warn(Log, $"cant delete {MessageProcessor2.GetProcessTempPath(processId)}: {ex.Message}")
                End Try
            End If
            PrepareAndSendMessageReport(processId)
            _messageTracker.ProcessTimer(processId).StartProcess("prepare update item")
            Dim updateInfo = _messageTracker.GetItemPropertyAs(Of UpdateMessageInfo)(processId, "UpdateMessageInfo")
            Dim updateContainer = _messageTracker.GetItemPropertyAs(Of ZipWrapper)(processId, "UpdateContainer")
            ' An update archive is produced only when the end request exists and allows updates,
            ' update info exists, and the container holds at least one file.
            If endProcessRequest IsNot Nothing AndAlso Not endProcessRequest.DisableMessageUpdate AndAlso updateInfo IsNot Nothing AndAlso updateContainer IsNot Nothing AndAlso updateContainer.Files.Any Then
                Using sw As New IO.StringWriter
                    sw.Write(ServiceStack.Text.XmlSerializer.SerializeToString(updateInfo))
                    ' The serialized update info is added to the container as updateInfo.xml
                    ' before the archive is written out.
                    updateContainer.AddEntry("", "updateInfo.xml", Utils.BytesToMemoryStream(System.Text.Encoding.UTF8.GetBytes(sw.GetStringBuilder.ToString)))
                End Using
                Using m As New IO.MemoryStream
                    ' The zip bytes are captured in memory and the container is disposed. The
                    ' bytes are then buffered under UpdaterPath\{Id}.data for FlushZip. A second
                    ' entry with the same Id makes Dictionary.Add throw, which is caught below and
                    ' returns False.
                    updateContainer.Init(m)
                    updateContainer.Dispose()
                    updateContainer = Nothing
                    SyncLock _updateZips
                        _updateZips.Add($"{Settings.UpdaterPath}\{updateInfo.Id}.data", m.ToArray)
                    End SyncLock
                End Using
            End If

            Return True
        Catch ex As Exception
            Log.Error(ex, "Error on finalizing item {0}", processId)
            Return False
        Finally
        End Try
    End Function

    Private Sub _finalizeWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _finalizeWorker.RunWorkerCompleted
        Try
            ' A forced flush writes out any buffered update files whenever the worker ends,
            ' whether it was cancelled or failed.
            FlushZip(True)
            If Not e.Error Is Nothing Then
                Log.Error(e.Error, "Finalizer queue stopped with errors")
                _messageReportSender = Nothing
            End If

            HealthMonitor.ClearResourcesIfNeeded()
        Catch ex As Exception
            Log.Error(ex, "Failed to process finalizer stop")
            ' ignore
        End Try
    End Sub

#Region "Send Messages"
    ''' <summary>
    ''' Sends nothing without a report address or a stored MessageReport. Unless the item carries
    ''' ForceReportSend, a report also needs SendReports enabled and at least one error or warning,
    ''' so only forced reports can carry the success status.
    ''' </summary>
    Public Sub PrepareAndSendMessageReport(processID As String)
        If String.IsNullOrEmpty(Settings.Instance.ReportEmail) Then
            Return
        End If

        Dim report As MessageReport = _messageTracker.GetItemPropertyAs(Of MessageReport)(processID, "MessageReport")
        If report Is Nothing Then
            Return
        End If

        If Not _messageTracker.ContainsProperty(processID, "ForceReportSend") Then
            If Not Settings.Instance.SendReports Then
                Return
            End If

            If Not report.HasErrors AndAlso Not report.HasWarnings Then
                Return
            End If
        End If


        _messageTracker.ProcessTimer(processID).StartProcess("send report")

        ' The counter wraps: 64999 + 1 becomes 0.
        _sentReport = (_sentReport + 1) Mod 65000

        Try
            report.Title = "Message Report"
            report.MainHeader = "Mail-Policy Message Report"
            If report.HasErrors Then
                report.Status = My.Resources.MessageReportStatus_Error
                report.StatusIcon = "errorBig"
            ElseIf report.HasWarnings Then
                report.Status = My.Resources.MessageReportStatus_Warning
                report.StatusIcon = "warningBig"
            Else
                report.Status = My.Resources.MessageReportStatus_Success
                report.StatusIcon = "successBig"
            End If
            Dim templatePath As String = Program.Path & "\MessageReport\en"

            Dim reportMessage As New SimpleMessage()
            Dim reportTo As IAddressItem = New AddressItem(Settings.Instance.ReportEmail)
            Try
                ' Example seed: _sentReport 5, Ticks ending in 437 and no earlier reports for this
                ' item gives 1000 + 5 + 437 + 0 = 1442.
                reportMessage.MessageId = GenerateMessageID(_messageTracker.GetItemPropertyAs(Of String)(processID, "MessageID"), CInt(1000 + _sentReport + (DateTime.Now.Ticks Mod 1000) + GetMessageSentCount(processID)))

                reportMessage.SetHeaderValue("X-GALVENO-MailPolicy-Key", GenerateMailPolicyHeader(reportMessage.MessageId, "MessageReport", Global.System.Environment.MachineName))
                reportMessage.SetHeaderValue("Subject", "GALVENO-Mail-Policy message report")
                reportMessage.SetHeaderValue("TO", reportTo.Email)
                reportMessage.SetHeaderValue("FROM", $"""GALVENO-Mail-Policy Message Report"" <{Settings.Instance.ReportFromEmail}>")
                report.WriteGeneralInfoFormat("Start time", "{0:yyyy-MM-dd HH-mm-ss-fff}", _messageTracker.GetItemPropertyAs(Of Date)(processID, "StartProcessTime"))
                report.WriteGeneralInfoFormat("End time", "{0:yyyy-MM-dd HH-mm-ss-fff}", _messageTracker.GetItemPropertyAs(Of Date)(processID, "EndProcessTime"))
                ' The per-item count rises before the attachments and template are built, so a
                ' report that later fails to build still counts toward the next seed.
                IncrementMessageSentCount(processID)

                If Settings.Instance.ReportsAttachOriginal Then
                    Dim attachment As IAttachment
                    Try
                        attachment = MessageProcessor2.PackMessageAsAttachment("OriginalMessage", _messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage"))
                    Catch ex As Exception
                        ' If packing fails, the original is attached as a raw .eml stream under
                        ' the same display name.
                        attachment = New Attachment()
                        attachment.DisplayName = "OriginalMessage.eml"
                        Using stream As New IO.MemoryStream()
                            _messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage").WriteTo(stream)
                            attachment.AttachData = stream.ToArray()
                        End Using
                        attachment.Filename = attachment.DisplayName
                        attachment.LongFilename = attachment.DisplayName
                    End Try
                    reportMessage.Attachments.Add(attachment)

                    Dim generatedMessages = _messageTracker.GetItemPropertyAs(Of Dictionary(Of String, IMessage))(processID, "GeneratedMessages")
                    If generatedMessages IsNot Nothing Then
                        Dim iGeneratedCounter As Integer = 1
                        For Each item In generatedMessages
                            Try
                                ' The counter advances only when an attachment is added, so a
                                ' message that cannot be attached at all does not use up a number.
                                attachment = MessageProcessor2.PackMessageAsAttachment($"GeneratedMessage#{iGeneratedCounter:G2}", item.Value)
                                reportMessage.Attachments.Add(attachment)
                                iGeneratedCounter += 1
                            Catch ex As Exception
                                Try
                                    attachment = New Attachment()
                                    attachment.DisplayName = $"GeneratedMessage#{iGeneratedCounter:G2}.eml"
                                    attachment.Filename = attachment.DisplayName
                                    attachment.LongFilename = attachment.DisplayName
                                    Using stream As New IO.MemoryStream()
                                        item.Value.WriteTo(stream)
                                        attachment.AttachData = stream.ToArray()
                                    End Using
                                    reportMessage.Attachments.Add(attachment)
                                    iGeneratedCounter += 1
                                Catch eExp As Exception
                                End Try
                            End Try
                        Next
                    End If
                End If

                ' generate feedback report
                report.Title = "Message Report"
                ' The XSLT is read from the English template folder each time. A missing file
                ' throws into the catch below, which logs the failure and sends nothing.
                Dim xsl As New System.Xml.Xsl.XslCompiledTransform()
                Using s As System.IO.FileStream = System.IO.File.OpenRead(templatePath & "\report.xslt")
                    Using reader As New System.Xml.XmlTextReader(s)
                        xsl.Load(reader)
                    End Using
                End Using
                reportMessage.HtmlBody = report.GenerateReport(xsl)
                HtmlHelper.ReplaceImageSourcesWithAttachments(reportMessage, templatePath)

                reportMessage.SetHeaderValue("Subject", "Message report")

                ' Details.log receives the per-message log collected under the original message's
                ' id; GetAndClean also removes it from the message log.
                Dim a = MessageProcessor2.PackTextAsAttachment("Details.log", Logging.MessageLog.Instance.GetAndClean(_messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage").MessageId))
                reportMessage.Attachments.Add(a)
            Catch ex As Exception
                Log.Error(ex, My.Resources.GenerateMessageReportFailed)
                Return
            End Try

            ' Only reports with errors or warnings get the three urgency headers; a forced success
            ' report is sent at normal priority.
            Dim messageToSend = MimeMessage.CreateReportMessage(reportMessage, "delivery-status")
            If report.HasErrors Or report.HasWarnings Then
                messageToSend.SetHeaderValue("X-Priority", "1")
                messageToSend.SetHeaderValue("Priority", "Urgent")
                messageToSend.SetHeaderValue("Importance", "high")
            End If
            _messageReportSender.Submit(New SendMessageItem() With {.Message = messageToSend, .Sender = New AddressItem(Settings.Instance.ReportFromEmail), .TO = {reportTo}, .CC = {}, .BCC = {}})
        Catch ex As Exception
            Log.Error(ex, "Failed to send error report")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the count on the tracker item; the first call writes 1, because GetMessageSentCount
    ''' returns 0 when the property is missing.
    ''' </summary>
    Private Sub IncrementMessageSentCount(processID As String)
        _messageTracker.SetItemProperty(processID, "MessagesSentCount", GetMessageSentCount(processID) + 1)
    End Sub

    Private Function GetMessageSentCount(processID As String) As Integer
        If _messageTracker.ContainsProperty(processID, "MessagesSentCount") Then
            Return _messageTracker.GetItemPropertyAs(Of Integer)(processID, "MessagesSentCount")
        Else
            Return 0
        End If
    End Function
#End Region

    Private Sub FlushZip(Optional force As Boolean = False)
        SyncLock _updateZips
            ' The flush runs when more than five seconds have passed since the last attempt, or
            ' when forced by the caller.
            If DateTime.Now.Subtract(_zipFlushTime).TotalSeconds > 5 Then
                force = True
            End If
            If Not force Then
                Return
            End If
            Dim c As Integer = 0
            Try
                ' Iterating over a copy allows entries to be removed from _updateZips inside the
                ' loop. An entry whose write fails stays buffered and is retried on the next
                ' flush.
                Dim items As Dictionary(Of String, Byte()) = _updateZips.ToDictionary(Function(f) f.Key, Function(f) f.Value)
                For Each item In items
                    Try
                        IO.File.WriteAllBytes(item.Key, item.Value)
                        Debug(Log, "Update file {0} saved", item.Key)
                        _updateZips.Remove(item.Key)
                        c += 1
                    Catch ex As Exception
                        Log.Error(ex, "Failed to write update data to {0}", item.Key)
                    End Try
                Next
                If c > 0 Then
                    ' Updater files are checked only after at least one new file was written.
                    ' CheckUpdaterFiles applies its own five-minute limit.
                    CheckUpdaterFiles()
                End If
            Catch ex As Exception
                Debug(Log, ex, "Failed to flush zips")
            Finally
                ' The timestamp is set even when writes fail, so failing writes are retried at
                ' most every five seconds.
                _zipFlushTime = DateTime.Now
            End Try

        End SyncLock
    End Sub

    Dim _lastUpdaterCheck As Date = DateTime.Now
    Dim _prevUpdaterFiles() As String = Nothing
    ''' <summary>
    ''' Set whenever a check finds the updater folder empty, or finds that a .data file seen at the
    ''' previous check is gone.
    ''' </summary>
    Property LastRemovedUpdaterFiles As DateTime = DateTime.Now
    Private Sub CheckUpdaterFiles()
        If DateTime.Now.Subtract(_lastUpdaterCheck).TotalMinutes < 5 Then
            Return
        End If
        _lastUpdaterCheck = DateTime.Now
        Dim files As String() = Nothing
        Try
            ' On the first check the previous listing is the current one, so the only case that
            ' counts as a removal is an empty folder.
            If _prevUpdaterFiles Is Nothing Then
                _prevUpdaterFiles = IO.Directory.GetFiles(Settings.UpdaterPath, "*.data")
            End If
            files = IO.Directory.GetFiles(Settings.UpdaterPath, "*.data")
            If _prevUpdaterFiles.Length = 0 Then
                LastRemovedUpdaterFiles = Date.Now
                Return
            End If

            For Each f In _prevUpdaterFiles
                ' Example: previously {a.data, b.data}, now {b.data, c.data}; a.data is missing,
                ' so the time is updated and the scan stops.
                If files.Contains(f) Then
                Else
                    LastRemovedUpdaterFiles = Date.Now
                    Return
                End If
            Next
        Catch ex As Exception
            Debug(Log, ex, "Error on check updater files")
        Finally
            ' The current listing becomes the baseline for the next check. If listing throws,
            ' files is Nothing here, so the next check lists the folder again and starts with a
            ' fresh baseline.
            _prevUpdaterFiles = files
        End Try
    End Sub

End Class
