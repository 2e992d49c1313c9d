' Runs a single background loop that retries message updates for queued work items and cleans up
' after them. Callers hand items to QueueUpdateItem, which adds them to a locked intake queue and
' starts the worker if it is idle. About once a second the worker moves queued items into its own
' work list and calls the message updater, spacing retries further apart after each failure.
' Finished or abandoned items are handled on the next pass: a report is mailed if files remain in
' their updater directory, then the directory is deleted.
Imports System.IO
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports System.ComponentModel

Public Class MessageUpdaterService
    Implements IMessageUpdaterService
    Friend Shared Log As ILogger = LogManager.GetLogger("MessageUpdaterService")

    ''' <summary>
    ''' The loop in DoWork leaves only when cancellation is requested, so once started the worker
    ''' keeps polling until cancelled.
    ''' </summary>
    Private WithEvents MessageUpdaterWorker As New BackgroundWorker With {.WorkerSupportsCancellation = True}

    ''' <summary>
    ''' Intake list filled by QueueUpdateItem and drained by the worker; both sides use
    ''' UpdaterQueueLock.
    ''' </summary>
    Private UpdaterQueue As New List(Of MessageUpdateWorkItem)
    ''' <summary>
    ''' Used only as the lock object guarding UpdaterQueue.
    ''' </summary>
    Private UpdaterQueueLock As New List(Of MessageUpdateWorkItem)
    ''' <summary>
    ''' Touched only on the worker thread, so it needs no lock.
    ''' </summary>
    Private UpdaterWorkItems As New List(Of MessageUpdateWorkItem)
    Private SettingsProvider As ISettingsProvider
    Private _lastUpdaterTime As DateTime = Date.MinValue
    Private _messageSenderFactory As IMessageSenderFactory
    Private _messageUpdater As IMessageUpdater

    Public Sub New(messageSenderFactory As IMessageSenderFactory, messageUpdater As IMessageUpdater)
        _messageSenderFactory = messageSenderFactory
        _messageUpdater = messageUpdater
        SettingsProvider = New MessageProcessorSettingsProvider()
    End Sub

    Private Sub MessageUpdaterWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles MessageUpdaterWorker.DoWork
        ' Items finished in one pass are cleaned up at the top of the next pass, after the
        ' one-second sleep.
        Dim completed As New List(Of MessageUpdateWorkItem)
        Dim updateLog As ILogger = LogManager.GetLogger("MessageUpdater_Worker")

        While True

            If MessageUpdaterWorker.CancellationPending Then
                Exit While
            End If

            For Each item In completed

                Try
                    ' Files still present mean the update did not finish, so a report may be due;
                    ' an empty or missing directory means success and sends nothing.
                    If Directory.Exists(item.Context.UpdaterPath) AndAlso Directory.GetFiles(item.Context.UpdaterPath, "*.*", SearchOption.AllDirectories).Length > 0 Then
                        PrepareAndSendUpdaterReport(item)
                    End If


                    ' The report is built before LastError is logged and cleared here, so the
                    ' report still sees the error text.
                    If Not String.IsNullOrEmpty(item.Context.LastError) Then
                        updateLog.Error(item.Context.LastError)
                        item.Context.LastError = ""
                    End If

                    If Directory.Exists(item.Context.UpdaterPath) Then
                        Directory.Delete(item.Context.UpdaterPath, True)
                    End If
                Catch ex As Exception
                    updateLog.Error(ex, "Failed to clean up updater directory")
                Finally
                    UpdaterWorkItems.Remove(item)
                End Try

            Next

            ' Each item is cleaned up once; a failed cleanup is logged and the item is dropped
            ' from the work list.
            completed.Clear()

            ' Moving the whole queue under the lock lets QueueUpdateItem keep adding while this
            ' pass works on its own list.
            SyncLock UpdaterQueueLock
                UpdaterWorkItems.AddRange(UpdaterQueue)
                UpdaterQueue.Clear()
            End SyncLock

            If Date.Now.Subtract(_lastUpdaterTime).TotalMinutes > 30 Then
                _lastUpdaterTime = Date.Now
            End If

            For Each item In UpdaterWorkItems
                If MessageUpdaterWorker.CancellationPending Then Exit Sub
                Dim complete As Boolean = False

                ' A missing or empty updater directory counts as already updated, so the updater
                ' is never called for it.
                If Not Directory.Exists(item.Context.UpdaterPath) Then
                    complete = True
                Else
                    If Directory.GetFiles(item.Context.UpdaterPath, "*.*", SearchOption.AllDirectories).Length = 0 Then
                        complete = True
                    End If
                End If

                If complete Then
                    completed.Add(item)
                Else

                    ' Checked before NextTry, so an item past this count is abandoned even while
                    ' it is waiting for its next try.
                    If item.Attempts > 10 Then
                        item.Context.Log.Debug("Message was not updated after {0} attempts. Update failed.", item.Attempts)
                        completed.Add(item)
                    Else
                        Try
                            ' An item still backing off is skipped without using up an attempt.
                            If Date.Now < item.NextTry Then
                                Continue For
                            End If
                            ' Sets the message ID in the logging context so log lines from the
                            ' update call carry it; the Finally block clears it again.
                            NLog.MappedDiagnosticsContext.Set("messageID", item.OriginalMessageId)
                            complete = _messageUpdater.UpdateMessage(item.Context)
                            item.Context.Log.Debug(If(complete, "Message update succesfully", "Message not updated. Attempt:" & item.Attempts.ToString))
                            If complete Then
                                completed.Add(item)
                            Else
                                ' Backoff grows linearly: when Attempts goes from 2 to 3, the next
                                ' try is 60 seconds later. A failure that takes Attempts past 5
                                ' abandons the item at once.
                                item.Attempts += 1
                                If item.Attempts > 5 Then
                                    completed.Add(item)
                                Else
                                    item.NextTry = Date.Now.AddSeconds(item.Attempts * 20)
                                End If
                            End If
                        Catch ex As Exception
                            ' An exception counts as a failed attempt and uses the same backoff.
                            item.Context.Log.Error(ex, "Failed to update")
                            ' This path has no cap of its own, so repeated exceptions keep
                            ' retrying until the Attempts > 10 check above abandons the item.
                            item.Attempts += 1
                            item.NextTry = Date.Now.AddSeconds(item.Attempts * 20)
                        Finally
                            NLog.MappedDiagnosticsContext.Set("messageID", String.Empty)
                        End Try
                    End If

                End If

            Next

            Threading.Thread.Sleep(1000)
        End While

    End Sub

    Private Sub MessageUpdaterWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles MessageUpdaterWorker.RunWorkerCompleted

    End Sub

    Private MessageReportSender As IMessageSender

    ''' <summary>
    ''' Exceptions are logged here and not rethrown, so the caller still deletes the directory and
    ''' drops the item.
    ''' </summary>
    Private Sub PrepareAndSendUpdaterReport(item As MessageUpdateWorkItem)
        Try
            Dim report As Core.MessageReport
            ' Reports are sent only when settings allow it. A real error gets an error report, and
            ' "NOTFOUND" is not counted as one. With no error, a success report is sent only when
            ' ForceSendReport is set.
            If Not SettingsProvider.SendReports Then Exit Sub
            report = item.ItemLog
            If Not String.IsNullOrEmpty(item.Context.LastError) AndAlso item.Context.LastError <> "NOTFOUND" Then
                report.Status = My.Resources.MessageReportStatus_Error
                report.StatusIcon = "errorBig"
            Else
                If Not item.ForceSendReport Then Exit Sub

                report.Status = My.Resources.MessageReportStatus_Success
                report.StatusIcon = "successBig"
            End If

            report.Title = "Sent Items Update Report"
            report.MainHeader = "Mail-Policy Sent Items Update Report"
            ' The XSLT and the images for the report are read from the MessageReport\en folder
            ' under the program path on every call.
            Dim rootPath = Program.Path & "\MessageReport\en"
            Dim msg As New SimpleMessage

            Dim admin As IAddressItem = New AddressItem(SettingsProvider.ReportEmail)

            msg.MessageId = Functions.GenerateMessageID(item.OriginalMessageId, 1000)
            msg.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyHeader(msg.MessageId, "UPDATE REPORT", Environment.MachineName))
            msg.SetHeaderValue("Subject", "GALVENO-Mail-Policy Sent Items Update Report")
            msg.SetHeaderValue("TO", admin.Email)
            msg.SetHeaderValue("FROM", $"""GALVENO-Mail-Policy Update Message Report"" <{Settings.Instance.ReportFromEmail}>")
            report.WriteGeneralInfoFormat("Start time", "{0:yyyy-MM-dd HH-mm-ss-fff}", item.StartTime)
            report.WriteGeneralInfoFormat("End time", "{0:yyyy-MM-dd HH-mm-ss-fff}", item.NextTry)
            ' Each context property becomes one general-info row in the report.
            item.Context.Properties.ToList.ForEach(Sub(v)
                                                       report.WriteGeneralInfoFormat(v.Key, "{0}", CStr(v.Value))
                                                   End Sub)
            report.Title = "Sent Items Update Report"

            Dim template As New Xml.Xsl.XslCompiledTransform
            Using stream1 = File.OpenRead(rootPath & "\report.xslt")
                Using xmlReader = New System.Xml.XmlTextReader(stream1)
                    template.Load(xmlReader)
                End Using
            End Using

            msg.HtmlBody = report.GenerateReport(template)
            ' Image sources in the generated HTML are swapped for attachments read from rootPath.
            HtmlHelper.ReplaceImageSourcesWithAttachments(msg, rootPath)

            msg.SetHeaderValue("Subject", "Sent Items Update Report")

            Dim reportMessage As MimeMessage = MimeMessage.CreateReportMessage(msg, "delivery-status")

            ' High-priority headers are added when the report holds any errors or warnings.
            If report.HasErrors Or report.HasWarnings Then
                reportMessage.SetHeaderValue("X-Priority", "1")
                reportMessage.SetHeaderValue("Priority", "Urgent")
                reportMessage.SetHeaderValue("Importance", "high")
            End If

            MessageReportSender.Submit(New SendMessageItem() With {.Message = reportMessage, .Sender = New AddressItem(Settings.Instance.ReportFromEmail), .TO = {admin}, .CC = {}, .BCC = {}})

        Catch ex As Exception
            Log.Error(ex, "Failed to send update error report")
        End Try
    End Sub

    ''' <summary>
    ''' Adding the item and starting the worker happen under the same lock the worker uses to drain
    ''' the queue.
    ''' </summary>
    Public Sub QueueUpdateItem(item As MessageUpdateWorkItem) Implements IMessageUpdaterService.QueueUpdateItem
        SyncLock UpdaterQueueLock
            UpdaterQueue.Add(item)
            If Not MessageUpdaterWorker.IsBusy Then
                MessageUpdaterWorker.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

End Class
