' Hands out message processors in turn from a pool sized by Settings.Instance.QueueCount, and
' finalizes processed items on a background worker. Start resolves and starts the pool, and Stop
' halts every processor and waits for the worker. GetAvailableMessageProcessor resizes the pool to
' match the setting on each call: surplus processors are parked and stopped once idle.
' FinalizeMessage queues a process id and starts the worker if it is idle. The worker deletes the
' item's temp folder, stamps its end time, may send a report, and removes the item from the
' tracker. Locking on _processors guards the pool, and locking on _finalizerQueue guards the
' queue.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Public Class MessageProcessorProvider
    Implements IMessageProcessorProvider

    Private Shared Log As ILogger = LogManager.GetLogger("MessageProcessorProvider")

	''' <summary>
	''' Start runs only from Stopped. Stop sets StopPending so that the completion handler does not
	''' restart the worker while shutdown is under way.
	''' </summary>
	Private state As System.ServiceProcess.ServiceControllerStatus = System.ServiceProcess.ServiceControllerStatus.Stopped


	Private _processors As List(Of MessageProcessor) = New List(Of MessageProcessor)()
    ''' <summary>
    ''' Index of the next processor to hand out. It is kept in range with Mod, because the pool can
    ''' shrink between calls.
    ''' </summary>
    Private _lastProcessor As Integer = 0
    ''' <summary>
    ''' Processors taken out of the active pool when QueueCount drops. They are reused before new
    ''' ones are resolved, and are stopped after five idle minutes.
    ''' </summary>
    Private _oldProcessors As List(Of MessageProcessor) = New List(Of MessageProcessor)()

    Private _finalizerQueue As Queue(Of String) = New Queue(Of String)()
	Private WithEvents _finalizeWorker As BackgroundWorker = New BackgroundWorker() With {.WorkerSupportsCancellation = True}

	Private _messageTracker As ItemTracker
    Private _messageSenderFactory As IMessageSenderFactory
    Private _messageReportSender As IMessageSender = Nothing

    ''' <summary>
    ''' Counts every finalization request. It only serves to log the queue sizes on every tenth
    ''' request.
    ''' </summary>
    Private _finalizedItems As UInt64

    Public Sub New(messageTracker As ItemTracker, messageSenderFactory As IMessageSenderFactory)
        _messageTracker = messageTracker
        _messageSenderFactory = messageSenderFactory
    End Sub

    Public Function GetAvailableMessageProcessor() As MessageProcessor Implements IMessageProcessorProvider.GetAvailableMessageProcessor
        SyncLock _processors
            CheckQueueCountChanged()
            ' With three processors and _lastProcessor at 4, index 4 Mod 3 = 1 is returned and
            ' _lastProcessor becomes 2. An empty pool, from a QueueCount of 0 or a call before
            ' Start, makes Mod throw DivideByZeroException.
            Dim mp = _processors(_lastProcessor Mod _processors.Count)
            ' A processor reused from _oldProcessors, or one that has stopped, is started on
            ' demand.
            If Not mp.IsRunning Then
                mp.Start()
            End If

            _lastProcessor = (_lastProcessor + 1) Mod _processors.Count
            Return mp
        End SyncLock
    End Function

	Public Sub Start() Implements IMessageProcessorProvider.Start
		' A second Start while Running or StopPending does nothing.
		If state <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
			Return
		End If

		Dim n As Integer = Settings.Instance.QueueCount

		SyncLock _processors
			For i As Integer = 1 To n
				Dim mp As MessageProcessor = Autofac.ResolutionExtensions.Resolve(Of MessageProcessor)(AutofacHostBuilderConfigurator.LifetimeScope)
				mp.Name = String.Format("MessageProcessor#{0}", i)
				_processors.Add(mp)
				Log.Debug("Adding message processor {0} to queue", mp.Name)
			Next

			For Each mp In _processors
				mp.Start()
			Next
		End SyncLock

		state = System.ServiceProcess.ServiceControllerStatus.Running

		' Picks up any ids that were queued before the provider was running.
		RunFinalizerIfQueued()
	End Sub

	Public Sub [Stop]() Implements IMessageProcessorProvider.Stop
		state = System.ServiceProcess.ServiceControllerStatus.StopPending

		SyncLock _processors
			For Each mp In _processors
				mp.Stop()
			Next

			For Each mp In _oldProcessors
				mp.Stop()
			Next

			_processors.Clear()
			_oldProcessors.Clear()
		End SyncLock

		' Cancellation takes effect only between items, because DoWork checks CancellationPending
		' at the top of each loop. This wait polls every 500 ms until the current item is done.
		If _finalizeWorker.IsBusy Then
			_finalizeWorker.CancelAsync()

			While _finalizeWorker.IsBusy
				Thread.Sleep(500)
			End While
		End If

		state = System.ServiceProcess.ServiceControllerStatus.Stopped
	End Sub

	Private Sub CheckQueueCountChanged()
		' Nothing to do when the size already matches and no parked processors are waiting to time
		' out.
		If Settings.Instance.QueueCount = _processors.Count AndAlso _oldProcessors.Count = 0 Then
			Return
		End If

		' When growing, parked processors are reused first. Each added processor is renamed after
		' its new position, so growing from 2 to 3 names the added one MessageProcessor#3.
		While _processors.Count < Settings.Instance.QueueCount
			Dim mp As MessageProcessor

			If _oldProcessors.Count > 0 Then
				mp = _oldProcessors.First()
				_oldProcessors.Remove(mp)
			Else
				mp = Autofac.ResolutionExtensions.Resolve(Of MessageProcessor)(AutofacHostBuilderConfigurator.LifetimeScope)
			End If

			_processors.Add(mp)
			mp.Name = String.Format("MessageProcessor#{0}", _processors.Count)
		End While

		' Shrinks from the end: going from 4 to 2 parks #4, then #3. They keep running, so work
		' they already hold can finish.
		While _processors.Count > Settings.Instance.QueueCount
			Dim mp = _processors.Last()
			_processors.Remove(mp)
			_oldProcessors.Add(mp)
		End While

		' ToList takes a snapshot so that items can be removed inside the loop. A processor is
		' stopped only once more than five minutes have passed since its LastProcessDateTime.
		For Each mp In _oldProcessors.Where(Function(f) DateTime.Now.Subtract(f.LastProcessDateTime).TotalMinutes > 5).ToList()
			Log.Debug("Removing message processor {0} from queue", mp.Name)
			mp.[Stop]()
			_oldProcessors.Remove(mp)
		Next
    End Sub

    ''' <summary>
    ''' Only persists the new value. The pool is resized lazily, on the next
    ''' GetAvailableMessageProcessor call.
    ''' </summary>
    Public Sub SetQueueCount(count As Integer) Implements IMessageProcessorProvider.SetQueueCount
        If Settings.Instance.QueueCount <> count Then
            Settings.Instance.QueueCount = count
            Settings.Save()
        End If
    End Sub

    Public Sub FinalizeMessage(processId As String) Implements IMessageProcessorProvider.FinalizeMessage
        SyncLock _finalizerQueue
            _finalizerQueue.Enqueue(processId)
            _finalizedItems += 1

            ' Logs on the 10th, 20th, 30th request, and so on.
            If _finalizedItems Mod 10 = 0 Then
                Log.Debug("Finalize queue:{0}; ItemQueue:{1}", _finalizerQueue.Count, _messageTracker.Count)
            End If

            RunFinalizerIfQueued()
        End SyncLock
    End Sub

    Private Sub RunFinalizerIfQueued()
        SyncLock _finalizerQueue
            ' The IsBusy test runs under the queue lock, so RunWorkerAsync is not called while the
            ' worker is already running.
            If _finalizerQueue.Count > 0 AndAlso Not _finalizeWorker.IsBusy Then
                _finalizeWorker.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

    Private Sub _finalizeWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles _finalizeWorker.DoWork
        ' The count is read without the lock. This loop is the only place that dequeues, so a
        ' count above zero means the Dequeue below has an item to take.
        While _finalizerQueue.Count > 0
            If _finalizeWorker.CancellationPending Then
                e.Cancel = True
                Exit While
            End If
            Dim processId As String = String.Empty
            ' The report sender is created lazily on the worker thread. The completion handler
            ' clears it after an error, so the next run gets a fresh one.
            If _messageReportSender Is Nothing Then
                _messageReportSender = _messageSenderFactory.GetReportMessageSender()
            End If

            SyncLock _finalizerQueue
                processId = _finalizerQueue.Dequeue()
            End SyncLock

            Try
				' A temp folder that cannot be deleted is only logged, and finalization of the
				' item goes on.
				If IO.Directory.Exists(MessageProcessor.GetProcessTempPath(processId)) Then
					Try
						IO.Directory.Delete(MessageProcessor.GetProcessTempPath(processId), True)
					Catch ex As Exception
						Log.Warn($"cant delete {MessageProcessor.GetProcessTempPath(processId)}: {ex.message}")
					End Try
				End If

                _messageTracker.SetItemProperty(processId, "EndProcessTime", DateTime.Now)
                PrepareAndSendMessageReport(processId)
            Catch ex As Exception
                Log.[Error](ex, "Error on finalizing item {0}", processId)
                ' Rethrowing ends this worker run, and RunWorkerCompleted sees it in e.Error. Ids
                ' still in the queue wait until the next FinalizeMessage or Start starts the
                ' worker.
                Throw
            Finally
                ' The tracker entry is removed on success or failure. The report must therefore be
                ' built before this point, because it reads the entry's properties.
                _messageTracker.DeleteItem(processId)
            End Try
        End While
    End Sub

    Private Sub _finalizeWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _finalizeWorker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            Log.[Error](e.Error, "Finalizer queue stopped with errors")
            _messageReportSender = Nothing
        End If

        ' The worker restarts itself only after a clean run, and not during shutdown, to catch ids
        ' queued while it was finishing.
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso state <> System.ServiceProcess.ServiceControllerStatus.StopPending Then
            RunFinalizerIfQueued()
        End If

        HealthMonitor.ClearResourcesIfNeeded()
    End Sub

    ''' <summary>
    ''' A report is sent only when ReportEmail is set and a MessageReport is stored for the item. It
    ''' also needs errors, warnings, or a ForceReportSend property on the item.
    ''' </summary>
    Public Sub PrepareAndSendMessageReport(processID As String)
        If String.IsNullOrEmpty(Settings.Instance.ReportEmail) Then
            Return
        End If

        ' see if we have a report.
        Dim report = _messageTracker.GetItemPropertyAs(Of GALVENO.MailPolicy.Core.MessageReport)(processID, "MessageReport")

        If report Is Nothing Then
            ' nothing to do
            Return
        End If

		If Not _messageTracker.ContainsProperty(processID, "ForceReportSend") Then
			If Not report.HasErrors AndAlso Not report.HasWarnings Then
				' lets see if we want to update on success also
				Return
			End If
		End If


		Try
            report.Title = "Message Report"
            report.MainHeader = "Mail-Policy Message Report"
            ' Errors take precedence over warnings when choosing the status text and icon.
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

            Dim resPath = String.Concat(Program.Path, "\MessageReport\en")

            ' getting the message notifier.
            Dim reportMessage = New SimpleMessage()
            Dim atemp As IAddressItem = New AddressItem(Settings.Instance.ReportEmail)

            Try
                ' The id combines the original MessageID with the number of reports already sent
                ' for this item. The count is raised just below, so a second report gets a
                ' different id.
                reportMessage.MessageId = Functions.GenerateMessageID(_messageTracker.GetItemPropertyAs(Of String)(processID, "MessageID"), GetMessageSentCount(processID))
                reportMessage.SetHeaderValue("Subject", "GALVENO-Mail-Policy message report")
                reportMessage.SetHeaderValue("TO", atemp.Email)
                reportMessage.SetHeaderValue("FROM", $"""GALVENO-Mail-Policy Message Report"" <{Settings.Instance.ReportFromEmail}>")

                report.WriteGeneralInfoFormat("Start time", "{0:yyyy-MM-dd HH-mm-ss-fff}", _messageTracker.GetItemPropertyAs(Of DateTime)(processID, "StartProcessTime"))

                IncrementMessageSentCount(processID)

                ' lets see if we should attach the original message and the gnerated messages
                If Settings.Instance.ReportsAttachOriginal Then
                    Dim originalAttachment As IAttachment
                    Try
                        ' If packing the original message fails, its raw bytes are attached as
                        ' OriginalMessage.eml instead.
                        originalAttachment = MessageProcessor.PackMessageAsAttachment("OriginalMessage", _messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage"))
                    Catch ex As Exception
                        originalAttachment = New Attachment()
                        originalAttachment.DisplayName = "OriginalMessage.eml"

                        Using ms = New MemoryStream()
                            _messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage").WriteTo(ms)
                            originalAttachment.AttachData = ms.ToArray()
                        End Using

                        originalAttachment.Filename = originalAttachment.DisplayName
                        originalAttachment.LongFilename = originalAttachment.DisplayName
                    End Try

                    reportMessage.Attachments.Add(originalAttachment)

										' let see the attachment structure
										Dim gm As Dictionary(Of string, IMessage) = _messageTracker.GetItemPropertyAs(Of Dictionary(Of string, IMessage))(processID, "GeneratedMessages")

										if Not gm is Nothing then
											Dim gmID As Integer = 1

											For Each k As KeyValuePair(Of String, IMessage) In gm
														Try
														' G2 on an integer keeps two significant digits: 1
														' gives "1" and 12 gives "12", but 123 gives
														' "1.2E+02". gmID advances only when an attachment
														' is added, so numbering has no gaps, and a message
														' whose fallback also fails is left out.
														originalAttachment = MessageProcessor.PackMessageAsAttachment(String.Format("GeneratedMessage#{0:G2}", gmID), k.Value)
																reportMessage.Attachments.Add(originalAttachment)
																gmID += 1
														Catch ex1 As Exception
																Try
																		originalAttachment = new Attachment()
																		originalAttachment.DisplayName = String.Format("GeneratedMessage#{0:G2}.eml", gmID)
																		originalAttachment.Filename = originalAttachment.DisplayName
																		originalAttachment.LongFilename = originalAttachment.DisplayName

																		Using ms = New MemoryStream()
																				k.Value.WriteTo(ms)
																				originalAttachment.AttachData = ms.ToArray()
																		End Using

																		reportMessage.Attachments.Add(originalAttachment)
																		gmID += 1
																Catch end1 As Exception

																End Try
														End Try
											Next
										End If
                End If

                report.Title = "Message Report"
                Dim compiledReport = New Xml.Xsl.XslCompiledTransform()

                ' The XSLT is read and compiled from MessageReport\en under Program.Path on every
                ' report.
                Using xsltStream = IO.File.OpenRead(resPath + "\report.xslt")
                    Using xrs_xslt = New Xml.XmlTextReader(xsltStream)
                        compiledReport.Load(xrs_xslt)
                    End Using
                End Using

                reportMessage.HtmlBody = report.GenerateReport(compiledReport)
				HtmlHelper.ReplaceImageSourcesWithAttachments(reportMessage, resPath)
                reportMessage.SetHeaderValue("Subject", "Message report")

                ' The details log is taken from MessageLog and cleared there, keyed by the
                ' original message's MessageId.
                Dim detailsAttachment = MessageProcessor.PackTextAsAttachment("Details.log", Logging.MessageLog.Instance.GetAndClean(_messageTracker.GetItemPropertyAs(Of IMessage)(processID, "OriginalMessage").MessageId))
                reportMessage.Attachments.Add(detailsAttachment)
            Catch ex As Exception
                Log.[Error](ex, My.Resources.GenerateMessageReportFailed)
                Return
            End Try

            ' sending the message
            Dim notifyMessage = MimeMessage.CreateReportMessage(reportMessage, "delivery-status")

            If report.HasErrors Or report.HasWarnings Then
                ' we mark the report as urgent
                notifyMessage.SetHeaderValue("X-Priority", "1")
                notifyMessage.SetHeaderValue("Priority", "Urgent")
                notifyMessage.SetHeaderValue("Importance", "high")
            End If

            _messageReportSender.Submit(New SendMessageItem() With {.Message = notifyMessage, .Sender = New AddressItem(Settings.Instance.ReportFromEmail), .TO = {atemp}, .CC = {}, .BCC = {}})
        Catch ex As Exception
            Log.[Error](ex, "Failed to send error report")
        End Try
    End Sub

    Private Sub IncrementMessageSentCount(processID As String)
        ' A missing counter reads as 0, so the first report stores 1.
        _messageTracker.SetItemProperty(processID, "MessagesSentCount", GetMessageSentCount(processID) + 1)
    End Sub

    Private Function GetMessageSentCount(processID As String) As Integer
        If _messageTracker.ContainsProperty(processID, "MessagesSentCount") Then
            Return _messageTracker.GetItemPropertyAs(Of Integer)(processID, "MessagesSentCount")
        Else
            Return 0
        End If
    End Function
End Class
