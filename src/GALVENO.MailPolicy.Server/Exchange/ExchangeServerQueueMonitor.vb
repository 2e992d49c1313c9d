' Decides whether mail-policy processing should be skipped because monitored Exchange submission
' queues are too full, switching between a MaxQueue and a MinQueue limit so the state does not
' flap. IsQueueFull returns the cached answer at once and, when _nextCheck has passed and no check
' is running, starts a background thread running CheckQueue. CheckQueue lists server queues
' through Powershell.GetQueue, keeps those whose Identity matches a configured SubmissionQueues
' entry, compares their message counts and, when the state flips, mails a Rules OFF or Rules ON
' report. _result, _checking and _nextCheck are shared between calling threads and the checker
' thread.
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports Independentsoft.Email.Mime

Namespace Exchange
    Class ExchangeServerQueueMonitor
        Implements IServerQueueMonitor

        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("QueueMonitor")
        ReadOnly _messageSenderFactory As IMessageSenderFactory
        ''' <summary>
        ''' MinValue makes the first enabled IsQueueFull call start a check; after a state flip
        ''' CheckQueue leaves this value unchanged, so the next call checks again straight away.
        ''' </summary>
        Dim _nextCheck As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Cached state, True meaning full; it is returned to callers and also selects which limit
        ''' CheckQueue compares against.
        ''' </summary>
        Private _result As Boolean = False
        ''' <summary>
        ''' Limits checking to one thread at a time; set under the lock in IsQueueFull and cleared
        ''' in the Finally of CheckQueue.
        ''' </summary>
        Private _checking As Boolean = False
        Private ReadOnly _checkLock As New Object

        Sub New(messageSenderFactory As IMessageSenderFactory)
            _messageSenderFactory = messageSenderFactory
        End Sub

        Public Function IsQueueFull() As Boolean Implements IServerQueueMonitor.IsQueueFull

            ' With monitoring disabled, no thread is started and the cached state is ignored.
            If Settings.Instance.CheckMaxMinQueue = False Then Return False

            'If date is greater that nextCheck - then run thread to check queues...
            SyncLock _checkLock
            ' Both conditions are tested and _checking is set inside the lock, so concurrent
            ' callers cannot each start a thread.
            If DateTime.Now > _nextCheck AndAlso Not _checking Then
                _checking = True
                Try
                    Dim th As New Threading.Thread(New Threading.ThreadStart(AddressOf CheckQueue))
                    th.Start()
                Catch ex As Exception
                    Log.Error(ex, "Failed to start check queue thread")
                    ' Cleared so that a later call can try to start the thread again.
                    _checking = False
                End Try
            End If
            End SyncLock

            ' Returns the state from the previous check; the thread just started only affects
            ' calls made after it finishes.
            Return _result
        End Function

        Private Sub CheckQueue()
            _checking = True
            ' Starts from the current state, so if no comparison runs the state is unchanged.
            Dim result As Boolean = _result
            Try

                'No submission queues configured in settings - just return false to make it possible to submit
                If Settings.Instance.SubmissionQueues.Count = 0 Then
                    ' Not full, and _nextCheck is not advanced, so the check is started again on
                    ' the next call once its time has passed.
                    _result = False
                    Return
                End If

                'Get settings submission queues
                Dim queues As New List(Of Management.Automation.PSObject)

                ' Every queue on the server is tested against every configured name; queues that
                ' match nothing are ignored.
                For Each queue As Management.Automation.PSObject In Powershell.GetQueue(Nothing)
                    Dim identity = queue.Properties("Identity").Value.ToString

                    'Check each configured queue to match queue name. Its possible to use wildcards * as well
                    For Each q In Settings.Instance.SubmissionQueues
                        ' A "*" becomes ".*" and IsMatch is unanchored, so "*Submission" becomes
                        ' ".*Submission" and matches "EX01\Submission"; other regex characters in
                        ' the setting keep their regex meaning.
                        If q.Contains("*") Then
                            Dim regexQueue = q.Replace("*", ".*")
                            If Text.RegularExpressions.Regex.IsMatch(identity, regexQueue) Then
                                queues.Add(queue)
                                ' Leaves only the inner loop, so a queue matching several settings
                                ' is added once.
                                Exit For
                            End If
                        Else
                            ' Without a "*" the setting must equal the whole Identity.
                            If q = identity Then
                                queues.Add(queue)
                                Exit For
                            End If
                        End If
                    Next
                Next

                If queues.Count > 0 Then
                    Log.Debug("Found queues to monitor:{0}", String.Join(", ", queues.Select(Function(f) f.Properties("Identity").Value.ToString).ToArray))
                Else
                    Log.Debug("No queues found that matches settings")
                    ' No matching queue counts as not full, and the same early return keeps the
                    ' later Max calls from running on an empty list.
                    _result = False
                    Return
                End If

                ' With MaxQueue 500 and MinQueue 100, a count of 600 turns the state to full;
                ' while full, a count of 300 keeps it full, and only when every queue is at 100 or
                ' below does it return to normal. Both tests use strict greater-than.
                If _result = True Then
                    'Check if any of the queues messagecount are greater than min
                    result = queues.Any(Function(f) CInt(f.Properties("MessageCount").Value) > Settings.Instance.MinQueue)
                Else
                    'Check if any of the queues messagecount are greater than max
                    result = queues.Any(Function(f) CInt(f.Properties("MessageCount").Value) > Settings.Instance.MaxQueue)
                End If

                ' A report mail is sent only when the state changes, not on every check.
                If Not _result = result Then
                    _result = result
                    If _result = True Then
                        Log.Warn("One of exchange queues reach MaxQueue. Rules is OFF")
                        SendMessageRulesOff(queues)
                    Else
                        Log.Info("Exchange queues back to normal state. Rules is ON")
                        SendMessageRulesOn(queues)
                    End If
                Else
                    ' A steady normal state is rechecked after 30 seconds and a steady full state
                    ' after 10.
                    If Not _result Then
                        'All queues are below factor then wait 30 seconds
                        _nextCheck = DateTime.Now.AddSeconds(30)
                    Else
                        'Wait for 10 seconds when in gray area between Min and Max
                        _nextCheck = DateTime.Now.AddSeconds(10)
                    End If
                End If
            Catch ex As Exception
                ' Any failure, including a MessageCount that cannot be converted to Integer,
                ' reports not full and retries after 5 seconds.
                Log.Error(ex, "Failed to check exchange queue")
                _result = False
                _nextCheck = DateTime.Now.AddSeconds(5)
            Finally
                ' Runs after the early Returns too, so the next IsQueueFull call can start a new
                ' check.
                _checking = False
            End Try
        End Sub

        ''' <summary>
        ''' Sends the full-queue alert to ReportEmail; a failure is only logged and does not change
        ''' the state already set by CheckQueue.
        ''' </summary>
        Private Sub SendMessageRulesOff(queues As List(Of Management.Automation.PSObject))
            Try
                Log.Debug("Preparing and sending warn message Queue Full")

                Dim sender = _messageSenderFactory.GetReportMessageSender()

                'Prepare message
                Dim sb As New Text.StringBuilder
                ' The figure shown is the highest MessageCount among the matched queues, which
                ' CheckQueue guarantees is a non-empty list.
                sb.AppendLine(String.Format("Queue of Server {0} has reached max {1} of max {2}.",
                                             System.Environment.MachineName,
                                             queues.Max(Function(f) CInt(f.Properties("MessageCount").Value)),
                                             Settings.Instance.MaxQueue))
                sb.AppendLine(String.Format("Mail-Policy will skip Messages until Queue is on value {0}", Settings.Instance.MinQueue))
                sb.AppendLine()
                sb.AppendLine("Queue details:")
                ' One line per matched queue, with its Identity and MessageCount.
                queues.ForEach(Sub(q)
                                   sb.AppendLine(String.Format("{0} : {1} messages", q.Properties("Identity").Value, q.Properties("MessageCount").Value))
                               End Sub)


                Dim message = New SimpleMessage
                Dim [to] As IAddressItem = New AddressItem(Settings.Instance.ReportEmail)
                message.MessageId = GenerateMessageID(String.Format("<{0}@mailpolicy.example>", Guid.NewGuid), 1)
                ' The header value is built from the new MessageId, the kind "MessageReport" and
                ' the machine name.
                message.SetHeaderValue("X-GALVENO-MailPolicy-Key", GenerateMailPolicyHeader(message.MessageId, "MessageReport", System.Environment.MachineName))
                message.SetHeaderValue("Subject", "GALVENO-Mail-Policy Rules OFF")
                message.SetHeaderValue("TO", [to].Email)
                message.SetHeaderValue("FROM", String.Format("""GALVENO-Mail-Policy Queue Monitor"" <{0}>", Settings.Instance.ReportFromEmail))
                message.SetHeaderValue("X-Priority", "1")
                message.SetHeaderValue("X-MSMail-Priority", "High")
                message.SetHeaderValue("Importance", "High")
                message.SetHeaderValue("Priority", "Urgent")
                message.TxtBody = sb.ToString

                Dim msg = MimeMessage.Create(message)
                ' The envelope uses ReportFromEmail as sender and the single report address as
                ' recipient, with empty CC and BCC arrays.
                sender.Submit(New SendMessageItem With {
                               .Message = msg,
                               .Sender = New AddressItem(Settings.Instance.ReportFromEmail),
                               .TO = {[to]},
                               .CC = New IAddressItem() {},
                               .BCC = New IAddressItem() {}
                })

                Log.Debug("Message sent to {0}", [to].Email)
            Catch ex As Exception
                Log.Warn(ex, "Failed to send message Rules OFF")
            End Try
        End Sub

        ''' <summary>
        ''' Sends the back-to-normal report after the state changes from full to not full, with the
        ''' same headers, recipients and error handling as SendMessageRulesOff.
        ''' </summary>
        Private Sub SendMessageRulesOn(queues As List(Of Management.Automation.PSObject))
            Try
                Log.Debug("Preparing and sending message Queue Normal")

                Dim sender = _messageSenderFactory.GetReportMessageSender()

                'Prepare message
                Dim sb As New Text.StringBuilder
                ' Argument {1} here is the highest MessageCount among the matched queues.
                sb.AppendLine(String.Format("Queue has reached Min-Level {1} on Server {0}, after MaxValue has reached.",
                                             System.Environment.MachineName,
                                             queues.Max(Function(f) CInt(f.Properties("MessageCount").Value)),
                                             Settings.Instance.MaxQueue))
                sb.AppendLine(String.Format("Mail-Policy is back in normal state and processing messages", Settings.Instance.MinQueue))
                sb.AppendLine()
                sb.AppendLine("Queue details:")
                queues.ForEach(Sub(q)
                                   sb.AppendLine(String.Format("{0} : {1} messages", q.Properties("Identity").Value, q.Properties("MessageCount").Value))
                               End Sub)

                Dim message = New SimpleMessage
                Dim [to] As IAddressItem = New AddressItem(Settings.Instance.ReportEmail)
                message.MessageId = GenerateMessageID(String.Format("<{0}@mailpolicy.example>", Guid.NewGuid), 1)
                message.SetHeaderValue("X-GALVENO-MailPolicy-Key", GenerateMailPolicyHeader(message.MessageId, "MessageReport", System.Environment.MachineName))
                message.SetHeaderValue("Subject", "GALVENO-Mail-Policy Rules ON")
                message.SetHeaderValue("TO", [to].Email)
                message.SetHeaderValue("FROM", String.Format("""GALVENO-Mail-Policy Queue Monitor"" <{0}>", Settings.Instance.ReportFromEmail))
                message.SetHeaderValue("X-Priority", "1")
                message.SetHeaderValue("X-MSMail-Priority", "High")
                message.SetHeaderValue("Importance", "High")
                message.SetHeaderValue("Priority", "Urgent")
                message.TxtBody = sb.ToString

                Dim msg = MimeMessage.Create(message)
                sender.Submit(New SendMessageItem With {
                               .Message = msg,
                               .Sender = New AddressItem(Settings.Instance.ReportFromEmail),
                               .TO = {[to]},
                               .CC = New IAddressItem() {},
                               .BCC = New IAddressItem() {}
                })

                Log.Debug("Message sent to {0}", [to].Email)
            Catch ex As Exception
                Log.Warn(ex, "Failed to send message Rules ON")
            End Try
        End Sub
    End Class
End Namespace
