' Runs a background loop that scans the updater folder for zip archives named *.data, reads each
' archive's updateInfo.xml, resolves the message sender in Active Directory and asks the message
' updater to update that sender's mailbox. Per-file update info, including its list of failed
' attempts, is held in _table between cycles, and a file is deleted once it is handled, once its
' sender cannot be found, or once it has more than 10 recorded attempts. Start launches the loop,
' Stop cancels it and blocks until it ends, and a loop that ends with an error is restarted after
' 5 seconds. A separate method builds an HTML update report from an XSLT template and submits it
' through MessageReportSender.
Imports NLog
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports System.ServiceModel
Imports System.Linq
Imports Microsoft.Exchange.Data.Mime
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports Autofac
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Exchange.Data.Common
Imports System.Net.Mail
Imports ServiceStack.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports Microsoft.Exchange.Data.TextConverters

Public Class MessageUpdaterServiceZip
	Friend Shared Log As Core.Logging.ILogger = Core.Logging.LogManager.GetLogger("MessageUpdaterService")

	''' <summary>
	''' Cancellation must be enabled so Stop can call CancelAsync; the loop checks
	''' CancellationPending between files and while it waits between cycles.
	''' </summary>
	Private WithEvents MessageUpdaterWorker As New BackgroundWorker With {
		.WorkerSupportsCancellation = True
	}
	Private UpdaterQueue As New List(Of MessageUpdateWorkItem)
	Private UpdaterQueueLock As New List(Of MessageUpdateWorkItem)
	Private UpdaterWorkItems As New List(Of MessageUpdateWorkItem)
	Private SettingsProvider As core.ISettingsProvider
	Private _lastUpdaterTime As DateTime = DateTime.MinValue
	Private _messageSenderFactory As IMessageSenderFactory
	Private _messageUpdater As Core.IMessageUpdater
	Private _adControllerFactory As IADControllerFactory
	Private MessageReportSender As IMessageSender
	Public Sub New(ByVal messageSenderFactory As IMessageSenderFactory, ByVal messageUpdater As Core.IMessageUpdater, ByVal adControllerFactory As IADControllerFactory)
		_messageSenderFactory = messageSenderFactory
		_messageUpdater = messageUpdater
		SettingsProvider = New MessageProcessorSettingsProvider()
		_adControllerFactory = adControllerFactory
	End Sub
	''' <summary>
	''' Maps each data file path to its deserialized update info, with Nothing meaning the archive
	''' has not been read yet. The archive is never rewritten here, so attempts added during
	''' processing live only in this dictionary.
	''' </summary>
	Private _table As New Dictionary(Of String, Core.UpdateMessageInfo)()
	Private _prevDataFiles As String() = {}
	''' <summary>
	''' A busy worker is left alone, because RunWorkerAsync throws if it is called while the worker
	''' is running.
	''' </summary>
	Public Sub [Start]()
		If MessageUpdaterWorker.IsBusy Then
			Return
		End If
		MessageUpdaterWorker.RunWorkerAsync()
	End Sub

	''' <summary>
	''' Blocks the caller, polling every 500 ms. Cancellation is only checked between files, so Stop
	''' may wait until the file being processed is finished.
	''' </summary>
	Public Sub [Stop]()
		MessageUpdaterWorker.CancelAsync()
		While MessageUpdaterWorker.IsBusy
			Thread.Sleep(500)
		End While
	End Sub

	Private Sub MessageUpdaterWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles MessageUpdaterWorker.DoWork
		' The AD controller and credential are created lazily and reused across files and cycles.
		' Any exception clears both so the next file builds fresh ones.
		Dim controller As Core.ActiveDirectory.ADController = Nothing
		Dim credential As System.Net.NetworkCredential = Nothing
		While MessageUpdaterWorker.CancellationPending = False
			Dim cycleTime As DateTime = DateTime.Now
			Try
				' The folder is listed again on every cycle, so new files are picked up and
				' deleted files disappear from the scan.
				For Each datafile As String In Directory.GetFiles(Settings.Instance.UpdaterPath, "*.data")

					If MessageUpdaterWorker.CancellationPending Then
						Exit For
					End If
					Dim attempts As UpdateMessageInfo = Nothing
					Dim result As Boolean = False

					Dim currentTime As DateTime = DateTime.Now
					Dim updaterContext As UpdaterContext = Nothing
					Try
						' A first-seen file gets a Nothing placeholder, which tells the check
						' below to read the archive once.
						If Not _table.ContainsKey(datafile) Then
							SyncLock _table
								_table.Add(datafile, Nothing)
							End SyncLock
						End If
						Using fileStream = File.OpenRead(datafile)
							Using zipFile = New ICSharpCode.SharpZipLib.Zip.ZipFile(fileStream)

								If _table(datafile) Is Nothing Then
									attempts = XmlSerializer.DeserializeFromStream(Of Core.UpdateMessageInfo)(zipFile.GetInputStream(zipFile.GetEntry("updateInfo.xml")))
									_table(datafile) = attempts
								Else
									attempts = _table(datafile)
								End If

								' Gives a message 30 seconds after its start time before any
								' update is tried. A message whose StartTime is 20 seconds in the
								' past is skipped and checked again in a later cycle.
								If DateTime.Now.Subtract(attempts.StartTime).TotalSeconds < 30 Then
									Continue For
								End If

								' Attempts are keyed by the time of the attempt, so the largest
								' key is the latest try. A file whose last attempt is under 15
								' seconds old waits.
								If attempts.Attempts.Count > 0 AndAlso DateTime.Now.Subtract(attempts.Attempts.Max(Function(f) f.Key)).TotalSeconds < 15 Then
									Continue For
								End If
								' Only the stored header text is parsed, so that the Message-ID
								' and the other headers copied into the context can be read.
								Dim message = New MimeDocument(New DecodingOptions(CType(131071, DecodingFlags)), MimeLimits.Unlimited)

								Using stream = New MemoryStream()
									Dim headerBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(attempts.Headers)
									stream.Write(headerBytes, 0, headerBytes.Length)
									stream.Position = 0
									message.Load(stream, CachingMode.Copy)
								End Using
								' Puts the Message-ID into the NLog mapped diagnostics context so
								' log lines for this file carry it. The Finally block clears it
								' again.
								MappedDiagnosticsContext.Set("messageID", message.RootPart.GetHeaderValue("Message-ID"))

								If controller Is Nothing Then
									controller = _adControllerFactory.GetADController()
								End If

								If credential Is Nothing Then
									credential = New System.Net.NetworkCredential(Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword, Settings.Instance.SchemaUserDomain)
								End If
								updaterContext = New UpdaterContext() With {.Credentials = credential}
								updaterContext.MessageTime = attempts.StartTime
								updaterContext.UpdaterPath = datafile
								updaterContext.Attempts = attempts.Attempts
								updaterContext.Properties.SetProperty("MessageId", message.RootPart.GetHeaderValue("Message-ID"))
								updaterContext.Properties.SetProperty("Subject", message.RootPart.GetHeaderValue("Subject"))
								updaterContext.Properties.SetProperty("Thread-Index", message.RootPart.GetHeaderValue("Thread-Index"))
								updaterContext.Properties.SetProperty("Thread-Topic", message.RootPart.GetHeaderValue("Thread-Topic"))
								updaterContext.Properties.SetProperty("Date", message.RootPart.GetHeaderValue("Date"))
								updaterContext.Properties.SetProperty("From", message.RootPart.GetHeaderValue("From"))
								updaterContext.Properties.SetProperty("To", message.RootPart.GetHeaderValue("To"))

								' The controller's own lookup comes first. If it returns nothing,
								' each configured AD root is searched, the search stops at the
								' first match, and an error in one root is logged before the next
								' root is tried.
								Dim senderAD As ADObject = controller.GetObjectByEmail(attempts.Sender.Email)
								If senderAD Is Nothing Then
									ADController.DoWithAttempts(
									Sub()
										For Each rootItem In SettingsProvider.GetADRoots()
											Try
												Log.Debug(String.Format("Searching user (|(mail={0})(proxyAddresses=smtp:{0})) in {1}", attempts.Sender.Email, rootItem))
												Using root = controller.GetDirectoryEntryByPath(String.Format("LDAP://{0}", rootItem))
													senderAD = ADController.GetObjectByEmail(attempts.Sender.Email, root, controller.ADCache)
													If senderAD IsNot Nothing Then
														Exit For
													End If
												End Using
											Catch ex As Exception
												Log.Error(ex, String.Format("Failed to search user (|(mail={0})(proxyAddresses=smtp:{0})) in {1}", attempts.Sender.Email, rootItem))
											End Try
										Next
									End Sub
									)

								End If
								' An unknown sender counts as handled. The Finally block still
								' runs on Continue For, so the file is deleted.
								If senderAD Is Nothing Then
									Log.Debug("Sender {0} is not found in AD. Skipping message", attempts.Sender.Email)
									result = True
									Continue For
								End If
								updaterContext.Log = Log
								' For a group, up to MaxDistribGroupMembersCount members are tried
								' in turn, each as the target mailbox, and the first successful
								' update ends the loop. If no member succeeds, a single "Not
								' found" attempt is recorded for the whole group.
								If TypeOf senderAD Is Core.ActiveDirectory.ADGroup Then
									Dim notFoundMembers As List(Of String) = New List(Of String)
									For Each member As String In CType(senderAD, Core.ActiveDirectory.ADGroup).Members.Take(SettingsProvider.MaxDistribGroupMembersCount)
										Dim adUser As ADUser
										Using mem As System.DirectoryServices.DirectoryEntry = controller.GetDirectoryEntry(member)
											adUser = ADUser.GetUser(mem, controller.ADCache, mem.GetObjectGuid())
										End Using
										updaterContext.Mailbox = adUser.Mail
										If _messageUpdater.UpdateMessage(updaterContext) Then
											result = True
											Exit For
										End If
									Next
									If Not result Then
										attempts.Attempts.Add(currentTime, "Not found")
									End If
								ElseIf TypeOf senderAD Is Core.ActiveDirectory.ADUser Then
									updaterContext.Mailbox = CType(senderAD, ADUser).Mail
									If _messageUpdater.UpdateMessage(updaterContext) Then
										result = True
									Else
										attempts.Attempts.Add(currentTime, "Not found")
									End If
								Else
									' Sender objects that are neither a group nor a user are
									' logged and treated as handled, so their file is deleted.
									Log.Debug("Sender type:{0}", senderAD.ToString())
									result = True
								End If
							End Using
						End Using

					Catch ex As Exception
						' Clearing these forces the next file to reconnect to AD and rebuild the
						' credential.
						credential = Nothing
						controller = Nothing
						If attempts IsNot Nothing Then
							attempts.Attempts.Add(currentTime, Core.Logging.LogManager.FormatExceptionString(ex, True, True, True))
						End If
						Log.Error(ex, "Error on updating item {0}", datafile)
					Finally
						If attempts IsNot Nothing Then
							' More than 10 entries forces removal: the eleventh recorded failure
							' makes result True, and the file is deleted below.
							If attempts.Attempts.Count > 10 Then
								result = True
								Log.Warn("Message not found in mailbox {1} after {0} attempts. Message will be skipped", attempts.Attempts.Count, If(updaterContext IsNot Nothing, updaterContext.Mailbox, ""))
							End If
						End If

						' The table entry is removed before the delete. If File.Delete fails, the
						' file stays in the folder and its info is read from the archive again
						' next cycle.
						If result Then
							Try
								SyncLock _table
									_table.Remove(datafile)
								End SyncLock
								File.Delete(datafile)

							Catch delex As Exception
								Log.Error(delex, "Failed to delete file {0}", datafile)
							End Try
						End If
						MappedDiagnosticsContext.Set("messageID", Nothing)
					End Try


				Next ' datafile
			Catch ex As Exception
				Log.Error(ex, "Error on update cycle")
			End Try

			' Each cycle starts at least 5 seconds after the previous one began. Sleeping in 500
			' ms slices lets a cancellation end the wait quickly.
			While DateTime.Now.Subtract(cycleTime).TotalSeconds < 5 And Not MessageUpdaterWorker.CancellationPending
				Thread.Sleep(500)
			End While
		End While

	End Sub

	''' <summary>
	''' Only a loop that ended with an error is restarted. A completion after cancellation does
	''' nothing, so Stop is final. The 5-second sleep blocks the thread that raised this event.
	''' </summary>
	Private Sub MessageUpdaterWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles MessageUpdaterWorker.RunWorkerCompleted
		If e.Error IsNot Nothing Then
			Log.Error(e.Error, "Updater service stopped with errors and will be restarted in 5 seconds")
			Try
				Thread.Sleep(5000)
				MessageUpdaterWorker.RunWorkerAsync()
			Catch ex As Exception
				Log.Error(ex, "Failed to restart updater service")
			End Try
		End If
	End Sub


	''' <summary>
	''' Does nothing when SendReports is off. A LastError other than empty or "NOTFOUND" marks the
	''' report as an error. Otherwise the report is sent only when ForceSendReport is set, marked as
	''' a success.
	''' </summary>
	Private Sub PrepareAndSendUpdaterReport(item As MessageUpdateWorkItem)
		Try
			Dim report As Core.MessageReport
			If Not SettingsProvider.SendReports Then
				Return
			End If

			report = item.ItemLog
			If String.IsNullOrEmpty(item.Context.LastError) = False AndAlso item.Context.LastError <> "NOTFOUND" Then
				report.Status = My.Resources.Resources.MessageReportStatus_Error
				report.StatusIcon = "errorBig"
			Else
				If Not item.ForceSendReport Then
					Return
				Else
					report.Status = My.Resources.Resources.MessageReportStatus_Success
					report.StatusIcon = "successBig"
				End If
			End If

			report.Title = "Sent Items Update Report"
			report.MainHeader = "Mail-Policy Sent Items Update Report"
			' The report.xslt template and the images it references are read from the
			' MessageReport\en folder under Program.Path.
			Dim reportDirectory = Program.Path + "\MessageReport\en"
			Dim message = New Core.SimpleMessage()
			Dim sendTo As Core.IAddressItem = New Core.AddressItem(SettingsProvider.ReportEmail)
			' The report's Message-ID is generated from the original message's ID so the two can
			' be related.
			message.MessageId = GALVENO.MailPolicy.Core.Functions.GenerateMessageID(item.OriginalMessageId, 1000)
			message.SetHeaderValue("X-GALVENO-MailPolicy-Key", Core.Functions.GenerateMailPolicyHeader(message.MessageId, "UPDATE REPORT", Environment.MachineName))
			message.SetHeaderValue("Subject", "GALVENO-Mail-Policy Sent Items Update Report")
			message.SetHeaderValue("TO", sendTo.Email)
			message.SetHeaderValue("FROM", String.Format("""GALVENO-Mail-Policy Update Message Report"" <{0}>", Settings.Instance.ReportFromEmail))

			report.WriteGeneralInfoFormat("Start time", "{0:yyyy-MM-dd hh-mm-ss-fff}", item.StartTime)
			' The "End time" row is filled from NextTry.
			report.WriteGeneralInfoFormat("End time", "{0:yyyy-MM-dd hh-mm-ss-fff}", item.NextTry)
			item.Context.Properties.ToList().ForEach(Sub(f) report.WriteGeneralInfoFormat(f.Key, CStr(f.Value)))

			report.Title = "Sent Items Update Report"

			Dim xslTransform As New XslCompiledTransform()

			Using xsltStream As FileStream = File.OpenRead(reportDirectory + "\report.xslt")
				Using reader As XmlTextReader = New XmlTextReader(xsltStream)
					xslTransform.Load(reader)
				End Using
			End Using

			message.HtmlBody = report.GenerateReport(xslTransform)
			' Image sources in the generated HTML are replaced with attachments taken from the
			' report folder, so the mail does not depend on that folder.
			Core.HtmlHelper.ReplaceImageSourcesWithAttachments(message, reportDirectory)
			message.SetHeaderValue("Subject", "Sent Items Update Report")
			Dim mimeMessage = Global.GALVENO.MailPolicy.Server.MimeMessage.CreateReportMessage(message, "delivery-status")
			' Reports containing errors or warnings get urgent and high-importance headers.
			If report.HasErrors Or report.HasWarnings Then
				mimeMessage.SetHeaderValue("X-Priority", "1")
				mimeMessage.SetHeaderValue("Priority", "Urgent")
				mimeMessage.SetHeaderValue("Importance", "high")
			End If
			MessageReportSender.Submit(New SendMessageItem() With {.Message = mimeMessage, .Sender = New Core.AddressItem(Settings.Instance.ReportFromEmail), .TO = {sendTo}, .CC = {}, .BCC = {}})
		Catch ex As Exception
			' Any failure while building or sending the report is logged here and not passed on to
			' the caller.
			Log.Error(ex, "Failed to send update error report")
		End Try
	End Sub
End Class
