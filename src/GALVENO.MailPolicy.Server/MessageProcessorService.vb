' Handles a message through several service calls that share one process id. StartMessageProcess
' admits the message, or returns a Skip, IsDemoMode or Error state. Once it is admitted, the
' message's report, request and timing are stored in the item tracker. ProcessMessage, GetMessage,
' SendMessage and EndMessageProcess later read those tracker properties, so StartMessageProcess
' must succeed first. The shared _processQueue counts messages that are inside ProcessMessage, and
' StartMessageProcess waits on that count. Message processors are locked with Monitor in
' TakeMessageProcessor, and each caller releases the lock in its Finally block.
Imports System.Collections.Concurrent
Imports System.ServiceProcess
Imports System.Threading
Imports GALVENO.MailPolicy
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Public Class MessageProcessorService
  Implements IMessageProcessorService

  ''' <summary>
  ''' Shared by all instances; maps each process id currently inside ProcessMessage to its entry
  ''' time, and its Count is the capacity gate polled by StartMessageProcess.
  ''' </summary>
  Shared _processQueue As New ConcurrentDictionary(Of String, DateTime)
  Private Shared _log As ILogger = LogManager.GetLogger("MessageProcessorService")
  Shared _lastQueueTest As DateTime = DateTime.MinValue
  Private ReadOnly _messageProcessorManager As IMessageProcessorManager
  Private ReadOnly _messageTracker As ItemTracker
  Private ReadOnly _serverQueueMonitor As IServerQueueMonitor
  Private ReadOnly _ruleAnalyser As IRuleAnalyser
  Private ReadOnly _cacheService As ActiveDirectoryCacheService

  Public Sub New(messageProcessorManager As IMessageProcessorManager,
                 messageTracker As ItemTracker,
                 serverQueueMonitor As IServerQueueMonitor,
                 ruleAnalyser As IRuleAnalyser,
                 cacheService As ActiveDirectoryCacheService)

    _messageProcessorManager = messageProcessorManager
    _messageTracker = messageTracker
    _serverQueueMonitor = serverQueueMonitor
    _ruleAnalyser = ruleAnalyser

    _cacheService = cacheService
  End Sub

  ''' <summary>
  ''' Returns early with a Skip or IsDemoMode state and no tracker entry; any exception gives the
  ''' Error state, and the tracker entry is removed if it was created.
  ''' </summary>
  Public Function StartMessageProcess(request As StartMessageProcessRequest) As StartMessageProcessResponse Implements IMessageProcessorService.StartMessageProcess
    Dim response = New StartMessageProcessResponse()

    Dim startProcessTime As DateTime = DateTime.Now
    Dim processId As String = String.Empty
    Try
      Logging.MessageLog.Instance.GetAndClean("")
      NLog.MappedDiagnosticsContext.Set("messageID", request.MessageId)
      Dim report = New MessageReport()
      report.WriteGeneralInfo("GALVENO-Mail-Policy version", Settings.ApplicationVersion)
      report.WriteGeneralInfoFormat("User to access to Active Directory", "{0}\{1}", Settings.Instance.SchemaUserDomain, Settings.Instance.SchemaUser)
      report.WriteGeneralInfo("Server", $"{System.Environment.MachineName} ({System.Environment.OSVersion}). Exchange Version: {Exchange.Environment.GetExchangeVersion}")
      report.WriteGeneralInfo("Domain", System.Environment.UserDomainName)
      report.WriteGeneralInfoFormat("Process queue count", "{0} items", _processQueue.Count)

      ' The id is a millisecond timestamp, the message id and a new GUID joined by colons; the
      ' GUID keeps ids distinct even for the same message id in the same millisecond.
      response.ProcessId = $"{DateTime.Now:yyyyMMddHHmmssfff}:{request.MessageId}:{Guid.NewGuid()}"
      response.State = ProcessState.Start
      ' Copied here so the Catch block can tell whether an id, and possibly a tracker entry,
      ' exists to delete.
      processId = response.ProcessId

      If Program.ServiceState <> ServiceControllerStatus.Running Then
        response.State = ProcessState.Skip
        Return response
      End If

      ' This runs before the rule, demo and queue checks, so the sender and all recipient
      ' addresses are queued for reading even when the message is then skipped.
      _cacheService.QueueEmailsToRead(request.Recipients.Select(Function(f) f.Email).Concat({request.Sender.Email}).ToArray)

      If Not Settings.Instance.Rules.Any(Function(f) f.Enabled) Then
        response.State = ProcessState.Skip
        Return response
      End If

      If Settings.Instance.IsDemoMode Then

        response.State = ProcessState.IsDemoMode
        Return response
      End If

      If _serverQueueMonitor.IsQueueFull() Then
        response.State = ProcessState.Skip
        Return response
      End If

      If _ruleAnalyser.NeedSkipProcess(request) Then
        response.State = ProcessState.Skip
        Return response
      End If

      ' The tracker entry is created only after every skip check has passed; from here a failure
      ' must go through the Catch block, which deletes it.
      _messageTracker.AddItem(response.ProcessId)

      _messageTracker.ProcessTimer(response.ProcessId).StartProcess("wait queue before start")
      ' Polls every 100 ms while 20 or more messages are in ProcessMessage. The 5-minute limit
      ' counts from the method's start, so it includes the earlier checks, and the
      ' TimeoutException ends in the Error state.
      While True
        If _processQueue.Count >= 20 Then
          If DateTime.Now.Subtract(startProcessTime).TotalMinutes > 5 Then
            Throw New TimeoutException($"Failed to start process message. Timeout: {DateTime.Now.Subtract(startProcessTime).TotalMinutes:0.00}")
          End If
          System.Threading.Thread.Sleep(100)
        Else
          Exit While
        End If
      End While


      ' ProcessMessage, SetLog, GetMessage and SendMessage read these properties later by name, so
      ' the names must match those reads.
      _messageTracker.ProcessTimer(response.ProcessId).StartProcess("start StartMessageProcess from TA")
      _messageTracker.SetItemProperty(response.ProcessId, "MessageID", request.MessageId)
      _messageTracker.SetItemProperty(response.ProcessId, "StartProcessTime", startProcessTime)
      _messageTracker.SetItemProperty(response.ProcessId, "MessageReport", report)
      _messageTracker.SetItemProperty(response.ProcessId, "StartMessageProcessRequest", request)
      _messageTracker.SetItemProperty(response.ProcessId, "UpdateMessageInfo", New UpdateMessageInfo() With {
                                      .StartTime = startProcessTime,
                                      .Sender = request.Sender,
                                      .Headers = request.Headers
                                      })
    Catch ex As Exception
      _log.Error(ex, "Failed to start message process")
      response.State = ProcessState.Error
      If Not String.IsNullOrEmpty(processId) Then
        _messageTracker.DeleteItem(processId)
      End If
    End Try
    Return response
  End Function

  ''' <summary>
  ''' Always returns an empty response; an unknown process id only logs a warning, and other errors
  ''' are logged and not rethrown.
  ''' </summary>
  Public Function EndMessageProcess(request As EndMessageProcessRequest) As EndMessageProcessResponse Implements IMessageProcessorService.EndMessageProcess
    Dim response = New EndMessageProcessResponse()
    _messageTracker.ProcessTimer(request.ProcessId).StartProcess("start EndMessageProcess from TA")

    Try
      SetLog(request)

      If Not _messageTracker.Contains(request.ProcessId) Then
        _log.Warn("EndMessageProcess with request {0} not inside tracker", request.ProcessId)
        Return response
      End If

      ' Stored before FinalizeMessage runs, so the end request is already in the tracker entry
      ' when finalizing starts.
      _messageTracker.SetItemProperty(request.ProcessId, "EndMessageProcessRequest", request)

      _messageProcessorManager.FinalizeMessage(request.ProcessId)
    Catch ex As Exception
      _log.Error(ex, "Error on process TA EndMessageProcess request")
    End Try

    Return response
  End Function

  ''' <summary>
  ''' Serializes a generated mail that is stored under the property named by request.Id; there is no
  ''' Try block, so errors reach the caller.
  ''' </summary>
  Public Function GetMessage(request As GetMessageRequest) As GetMessageResponse Implements IMessageProcessorService.GetMessage
    SetLog(request)
    Dim response = New GetMessageResponse()
    _messageTracker.ProcessTimer(request.ProcessId).StartProcess($"prepare generated mail for send to TA {request.GenerateMessageId}")
    Using resultStream = New System.IO.MemoryStream()
      Dim mailItem = _messageTracker.GetItemPropertyAs(Of IMessage)(request.ProcessId, request.Id.ToString())
      If request.GenerateMessageId Then
        ' Ticks Mod 1000 is 0 to 999, so the second argument falls in 7000 to 7999; for example,
        ' ticks ending in 123 give 7123.
        mailItem.MessageId = Functions.GenerateMessageID(_messageTracker.GetItemPropertyAs(Of String)(request.ProcessId, "MessageID"), CInt(7000 + DateTime.Now.Ticks Mod 1000))
        ' Set after the new MessageId because the header value is derived from it.
        mailItem.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyHeader(mailItem.MessageId, "GeneratedMessage", System.Environment.MachineName))
      End If
      mailItem.WriteTo(resultStream)
      response.Message = resultStream.ToArray()

      ' With a debugger attached, a TNEF mail is parsed again and written as .eml and .html files;
      ' the position is reset because WriteTo left the stream at its end.
      If Debugger.IsAttached Then
        If TypeOf mailItem Is TnefMessage Then
          resultStream.Position = 0
          Dim mailItem2 As New TnefMessage(resultStream)
          Dim htmlBody = mailItem2.HtmlBody
          Dim fName = $"{DateTime.Now:yyyyMMddHHmmss}-{request.Id}"
          Using file = System.IO.File.Create($"C:\testMP\{fName}.eml")
            mailItem2.WriteTo(file)
          End Using
          System.IO.File.WriteAllText($"C:\testMP\{fName}.html", htmlBody)
        End If
      End If
    End Using
    _messageTracker.ProcessTimer(request.ProcessId).StartProcess($"send generated mail to TA {request.GenerateMessageId}")
    Return response
  End Function

  Public Function Ping() As Boolean Implements IMessageProcessorService.Ping
    Return True
  End Function


  ''' <summary>
  ''' Asks the manager again after each failed lock attempt, so the processor returned may differ
  ''' between tries; there is no overall limit. The caller must call Monitor.Exit on the same
  ''' thread.
  ''' </summary>
  Private Function TakeMessageProcessor(timeout As TimeSpan) As MessageProcessor2
    Dim _messageProcessor As MessageProcessor2
    Do
      _messageProcessor = _messageProcessorManager.GetAvailableMessageProcessor()
    Loop Until Monitor.TryEnter(_messageProcessor, timeout)

    Return _messageProcessor
  End Function

  ''' <summary>
  ''' While it runs, the process id sits in _processQueue, which lets StartMessageProcess count it;
  ''' the Finally block removes the id and releases the lock even after an error.
  ''' </summary>
  Public Function ProcessMessage(request As ProcessMessageRequestNew) As ProcessMessageResponseNew Implements IMessageProcessorService.ProcessMessage

    SetLog(request)
    Dim _messageProcessor As MessageProcessor2 = Nothing
    Dim response = New ProcessMessageResponseNew

    Try
      ' TryAdd leaves an existing entry unchanged if the same process id is already being
      ' processed.
      _processQueue.TryAdd(request.ProcessId, DateTime.Now)

      _messageProcessor = TakeMessageProcessor(TimeSpan.FromMilliseconds(300))

      Dim report = _messageTracker.GetItemPropertyAs(Of MessageReport)(request.ProcessId, "MessageReport")
      Dim startProcessTime = _messageTracker.GetItemPropertyAs(Of DateTime)(request.ProcessId, "StartProcessTime")

      report.WriteGeneralInfo("Message size", HealthMonitor.MemoryToString(request.Message.Length))
      report.WriteGeneralInfoFormat("Wait before process", "{0:0.00} sec", DateTime.Now.Subtract(startProcessTime).TotalSeconds)
      Using New Stopwatcher(Sub(f) report.WriteGeneralInfoFormat("Message processor time", "{0:0.00} sec", f.TotalSeconds))
        response = _messageProcessor.ProcessMessage(request)
      End Using
    Catch ex As Exception
      ' The exception is logged and not rethrown. The caller sees only the Error state.
      _log.Error(ex, "Failed to process message")
      ' If the failure happens before the processor returns, this sets the state on the empty
      ' response created above.
      response.State = ProcessState.Error
    Finally
      Dim removedDate As DateTime
      _processQueue.TryRemove(request.ProcessId, removedDate)
      If _messageProcessor IsNot Nothing Then Monitor.Exit(_messageProcessor)
    End Try

    ' Counters are updated after the lock is released; states other than Error and OK change no
    ' counter.
    Select Case response.State
      Case ProcessState.Error
        ServerDb.IncrementSkippedMessagesCounter()
      Case ProcessState.OK
        ServerDb.IncrementProcessedMessageCounter(DateTime.MinValue)
    End Select

    Return response
  End Function

  ''' <summary>
  ''' With no message bytes, resends a generated mail stored in the tracker, using recipients and
  ''' sender from the stored ProcessMessageResponse; otherwise it parses the supplied bytes. Errors
  ''' are logged and rethrown after the lock is released.
  ''' </summary>
  Public Function SendMessage(request As SendMessageRequest) As SendMessageResponse Implements IMessageProcessorService.SendMessage
    SetLog(request)
    Dim _messageProcessor As MessageProcessor2 = Nothing
    Dim response As New SendMessageResponse
    Dim messageItem As New SendMessageItem
    Try

      Dim processMessageResponse = _messageTracker.GetItemPropertyAs(Of ProcessMessageResponseNew)(request.ProcessId, "ProcessMessageResponse")

      _messageProcessor = TakeMessageProcessor(TimeSpan.FromSeconds(1))

      If request.Message Is Nothing Then
        ' First throws if no generated mail has the requested Id, and the exception is then logged
        ' and rethrown.
        Dim generatedMail = processMessageResponse.GeneratedMails.First(Function(f) f.Id = request.Id)
        messageItem.Message = _messageTracker.GetItemPropertyAs(Of IMessage)(request.ProcessId, request.Id.ToString())
        messageItem.TO = generatedMail.Recipients.Select(Function(f) DirectCast(f, IAddressItem)).ToList()
        messageItem.CC = New List(Of IAddressItem)
        messageItem.BCC = New List(Of IAddressItem)
        messageItem.Sender = generatedMail.Sender
        ' Only ever set to True here; otherwise SenderChanged keeps the SendMessageItem default.
        If generatedMail.ForceSendByMailPolicy = True Then
          messageItem.SenderChanged = True
        End If

        If request.GenerateMessageId Then
          messageItem.Message.MessageId = Functions.GenerateMessageID(_messageTracker.GetItemPropertyAs(Of String)(request.ProcessId, "MessageID"), CInt(7000 + DateTime.Now.Ticks Mod 1000))
          messageItem.Message.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyHeader(messageItem.Message.MessageId, "GeneratedMessage", System.Environment.MachineName))
        End If

      Else
        ' In both branches only TO gets recipients; CC and BCC stay empty.
        messageItem.Message = MessageFactory.Create(New IO.MemoryStream(request.Message))
        messageItem.TO = request.Recipients.Select(Function(f) DirectCast(f, IAddressItem)).ToList()
        messageItem.CC = New List(Of IAddressItem)
        messageItem.BCC = New List(Of IAddressItem)
        messageItem.Sender = request.Sender
      End If

      _messageProcessor.MessageSender.Submit(messageItem)

    Catch ex As Exception
      _log.Error(ex, "Failed to send generated message by MailPolicy")
      Throw
    Finally
      If _messageProcessor IsNot Nothing Then
        Monitor.Exit(_messageProcessor)
      End If
    End Try

    Return response
  End Function

  ''' <summary>
  ''' Sets the logging context only when the tracker holds a MessageID for this process; otherwise
  ''' the thread keeps whatever value it had before.
  ''' </summary>
  Private Sub SetLog(request As IProcessId)
    If _messageTracker.ContainsProperty(request.ProcessId, "MessageID") Then
      NLog.MappedDiagnosticsContext.Set("messageID", _messageTracker.GetItemPropertyAs(Of String)(request.ProcessId, "MessageID"))
    End If
  End Sub

  ''' <summary>
  ''' Swaps in the remote item's message id only for this one log call, then restores the previous
  ''' value; this is not in a Finally block, so an exception in LogMessage leaves the remote id set.
  ''' </summary>
  Public Sub Log(logItem As RemoteLogItem) Implements IMessageProcessorService.Log
    Dim oldMessageId = NLog.MappedDiagnosticsContext.Get("messageID")

    NLog.MappedDiagnosticsContext.Set("messageID", logItem.MessageId)
    _log.LogMessage(logItem.LogLevel, Nothing, logItem.Message)
    NLog.MappedDiagnosticsContext.Set("messageID", oldMessageId)
  End Sub

End Class
