' Plays the Exchange transport agent: starts the server's own host in-process and hands the mails in mails\ to MessageProcessorServiceWrapper, the class the agent's named pipe dispatches to, in the agent's order (or, with --one-call, each whole mail to TransportAgentServiceWrapper).
Imports System.IO
Imports System.Threading
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Conditions
Imports GALVENO.MailPolicy.Server
Imports Microsoft.Win32
Imports Topshelf

Public Module Program
    ''' <summary>
    ''' The receive connector port that Configure gives the server. In Exchange mode SmtpReceiver
    ''' also listens on it; in SMTP mode the receiver takes SmtpMessageSenderFactory.SmtpPort
    ''' instead.
    ''' </summary>
    Const Port As Integer = 2525
    ''' <summary>
    ''' This account and the password below go into the server's schema-user settings in Configure
    ''' and onto SmtpReceiver's command line in StartReceiver, so the server and the receiver get
    ''' the same pair.
    ''' </summary>
    Const SchemaUser As String = "CN=svc-mailpolicy,CN=Users,DC=corp,DC=example"
    Const SchemaPassword As String = "Passw0rd!MailPolicy"
    ''' <summary>
    ''' Key under HKEY_LOCAL_MACHINE whose ExchangeVersion value SetMode removes for SMTP mode and
    ''' writes back for Exchange mode.
    ''' </summary>
    Const ProductKey As String = "SOFTWARE\ci solution\MailPolicy"
    ''' <summary>
    ''' The service key that SetMode creates in SMTP mode and deletes, with its whole subtree, in
    ''' Exchange mode.
    ''' </summary>
    Const SmtpServiceKey As String = "SYSTEM\CurrentControlSet\Services\SMTPSVC"
    ''' <summary>
    ''' Captured before Main sends Console.Out to TextWriter.Null, so lines written through Output
    ''' still reach the real console while the in-process server's console lines are dropped.
    ''' </summary>
    Private ReadOnly Output As TextWriter = Console.Out

    ''' <summary>
    ''' TransportAgent.exe [--smtp] [--one-call] [data folder]: Exchange mode unless --smtp; the data
    ''' folder (default: mailpolicy-example in the temp folder) is emptied first.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        ' Flags may stand anywhere among the arguments. The data folder is the first argument not
        ' starting with "--": "--one-call run --smtp" sets both flags and uses the folder run;
        ' with no such argument it is mailpolicy-example in the temp folder.
        Dim smtpMode = args.Contains("--smtp")
        Dim oneCall = args.Contains("--one-call")
        ' GetFullPath makes a relative folder absolute against the current directory, so every
        ' path later written into the settings file and the environment is absolute.
        Dim data = Path.GetFullPath(If(args.FirstOrDefault(Function(a) Not a.StartsWith("--")), Path.Combine(Path.GetTempPath(), "mailpolicy-example")))
        ' Deleting recursively and recreating means settings, received mails, mailboxes and state
        ' from an earlier run never carry over; anything else in the folder is lost as well.
        If Directory.Exists(data) Then Directory.Delete(data, True)
        Directory.CreateDirectory(data)
        Dim received = Path.Combine(data, "received")
        ' CreateSubKey opens the key, creating it if it is absent, and GetValue returns Nothing
        ' when ExchangeVersion is not set. The value read here is what the Finally hands back to
        ' SetMode.
        Dim exchangeVersion = Registry.LocalMachine.CreateSubKey(ProductKey).GetValue("ExchangeVersion")
        ' Without a stored version this run uses "15.1". In Exchange mode SetMode writes that
        ' value, and the Finally's SetMode(False, Nothing) only deletes the SMTP key, so "15.1"
        ' stays in the registry afterwards.
        SetMode(smtpMode, If(exchangeVersion, "15.1"))
        Dim receiver As Process = Nothing
        ' Created before the Try so that the Finally can always call Stop on its service, even
        ' when setup fails before the server starts.
        Dim host As New Host()
        ' The server logs to the console too; only the agent's lines go to the real output.
        Console.SetOut(TextWriter.Null)
        Try
            ' Points the settings location at the data folder. It is written before Configure
            ' changes Settings.Instance and saves it.
            File.WriteAllText(Path.Combine(Settings.AppPath, "SettingsLocation.xml"), $"<Optionen><Option SettingsLocation=""{data}""/></Optionen>")
            ' Set only for this process and before the in-process server starts. They put the
            ' shell state, mailbox store and event binding store inside the data folder, so the
            ' next run wipes them with it.
            Environment.SetEnvironmentVariable("EXCHANGE_SHELL_STATE", Path.Combine(data, "exchange-state.xml"))
            Environment.SetEnvironmentVariable("MAILBOX_STORE", Path.Combine(data, "mailboxes"))
            Environment.SetEnvironmentVariable("EVENTSINK_STORE", Path.Combine(data, "eventbindings.xml"))
            Configure(data)
            ' SMTP mode also adds the anonymous argument, and in both modes the receiver stores
            ' what it gets in data\received.
            Dim receiverPort = If(smtpMode, Smtp.SmtpMessageSenderFactory.SmtpPort, Port)
            receiver = StartReceiver(receiverPort, received, smtpMode)
            ' Kills the receiver if the process ends without the Finally having done so; both
            ' places check HasExited before killing.
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not receiver.HasExited Then receiver.Kill()
            Output.WriteLine($"Mode: {If(smtpMode, "SMTP", "Exchange")}; settings and work folders in {data}")

            ' The Host passed in is the HostControl the service sees; its Stop stops this same
            ' MainService.
            host.Service.Start(host)
            ' Polls every 200 ms for up to 60 s and ends early once ServiceState reports Stopped,
            ' so a server that fails during start-up does not hold the run for the full minute.
            Dim until = Date.Now.AddSeconds(60)
            While Not host.Service.IsStarted AndAlso Date.Now < until AndAlso GALVENO.MailPolicy.Server.Program.ServiceState <> ServiceProcess.ServiceControllerStatus.Stopped
                Thread.Sleep(200)
            End While
            ' The server's own console output is dropped, so the message points to its log folder
            ' for the cause.
            If Not host.Service.IsStarted Then Throw New InvalidOperationException("The server did not start; see " & Settings.LogsPath)
            Output.WriteLine("Server started")

            ' Exchange mode sends reports and mails with a changed sender through the Exchange server's pickup folder.
            Dim pickup = If(smtpMode, received, PickupFolder())
            ' Files already present are recorded so that Except leaves only files from this run,
            ' both for the report count and for the listing; in SMTP mode this is the received
            ' folder, which starts empty.
            Dim pickupBefore = Directory.GetFiles(pickup)
            Dim agent As New MessageProcessorServiceWrapper()
            ' The mails folder lies beside the executable; mails go out in order of full path,
            ' e.g. 01-out.eml before 02-in.eml.
            Dim mails = Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "mails"), "*.eml").OrderBy(Function(f) f).ToList()
            Dim processed = 0
            For Each mail In mails
                ' Only mails that HandOver reports as processed are counted, because the wait
                ' below expects one report per processed mail.
                If HandOver(agent, mail, oneCall) Then processed += 1
            Next

            ' The finalizer sends one report per processed mail and writes the .data files every 5 s.
            Dim reportsDone = Function() Directory.GetFiles(pickup).Except(pickupBefore).Count(Function(f) File.ReadAllText(f).Contains("Subject: Message report")) >= processed
            until = Date.Now.AddSeconds(30)
            ' Waits at most 30 s in 500 ms steps. Running out of time does not fail the run; the
            ' listings then show whatever arrived.
            While Not reportsDone() AndAlso Date.Now < until
                Thread.Sleep(500)
            End While
            ' One second longer than the interval stated above, so at least one full write of the
            ' .data files falls after the reports.
            Thread.Sleep(6000)

            Output.WriteLine()
            Output.WriteLine($"SMTP receiver ({received}):")
            ListMails(Directory.GetFiles(received))
            ' In SMTP mode the pickup folder is the received folder, which is already listed.
            If Not smtpMode Then
                Output.WriteLine($"Pickup folder ({pickup}):")
                ListMails(Directory.GetFiles(pickup).Except(pickupBefore))
            End If
            Output.WriteLine($"Updater ({Settings.UpdaterPath}):")
            For Each file In Directory.GetFiles(Settings.UpdaterPath, "*.data")
                ' Each .data file is opened as a zip archive and only its entry names are printed;
                ' Using closes the archive before the next file.
                Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(file)
                    Output.WriteLine($"  {Path.GetFileName(file)}: {String.Join(", ", zip.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry).Select(Function(e) e.Name))}")
                End Using
            Next
            ' The sent figure is the number of lines in ServerDb.txt, in the settings folder, that
            ' begin with "Sent" and a tab.
            Output.WriteLine($"ServerDb: processed {ServerDb.Processed}, skipped {ServerDb.Skipped}, sent {File.ReadLines(Path.Combine(Settings.SettingsPath, "ServerDb.txt")).Count(Function(l) l.StartsWith("Sent" & vbTab))}")
            Return 0
        Catch ex As Exception
            ' Written to Output because Console.Out is muted; exit code 1 tells a failed run from
            ' a successful one (0).
            Output.WriteLine("Failed: " & ex.ToString())
            Return 1
        Finally
            host.Service.Stop(host)
            If receiver IsNot Nothing AndAlso Not receiver.HasExited Then receiver.Kill()
            ' Deletes the SMTP service key and writes back ExchangeVersion only if it existed at
            ' start.
            SetMode(False, exchangeVersion)
        End Try
    End Function

    ''' <summary>
    ''' What the agent does for one mail: start, process, fetch and send each generated message,
    ''' end; with oneCall, the whole mail in one call, the server sending what the rules changed.
    ''' Returns whether the mail was processed.
    ''' </summary>
    Private Function HandOver(agent As IMessageProcessorService, file As String, oneCall As Boolean) As Boolean
        Dim mail = MimeKit.MimeMessage.Load(file)
        ' Sender wins over From. When there is neither a Sender nor a From mailbox, First throws,
        ' and Main's Catch ends the run with exit code 1.
        Dim sender = If(mail.Sender, mail.From.Mailboxes.First())
        ' Recipients are the To mailboxes followed by the Cc mailboxes. Bcc is not used and
        ' duplicates are kept.
        Dim recipients = mail.To.Mailboxes.Concat(mail.Cc.Mailboxes).Select(Function(m) New ServerAddressItem(m.Address)).ToList()
        Output.WriteLine()
        Output.WriteLine($"{Path.GetFileName(file)}: {sender.Address} -> {String.Join(", ", recipients.Select(Function(r) r.Email))}, ""{mail.Subject}""")
        Dim raw = IO.File.ReadAllBytes(file)
        If oneCall Then
            ' The one-call path gets the whole message, with sender and recipients as AddressItem
            ' values, and involves no process id.
            Dim response = New TransportAgentServiceWrapper().ProcessMessage(New ProcessMessageRequest With {.MessageId = mail.MessageId, .Message = raw,
                .Sender = New AddressItem(sender.Address), .Recipients = recipients.Select(Function(r) New AddressItem(r.Email)).ToArray()})
            Output.WriteLine($"  ProcessMessage: processed {response.Processed}, unchanged for: {If(response.CleanRecipients.Any, String.Join(", ", response.CleanRecipients.Select(Function(r) r.Email)), "-")}, error: {If(String.IsNullOrEmpty(response.ProcessError), "-", response.ProcessError)}")
            Return response.Processed
        End If
        ' Header text is everything before the first CRLF CRLF, decoded as ASCII, so bytes above
        ' 127 become "?". A file with bare LF line ends has no such pair, and the whole message is
        ' taken as header text.
        Dim headerText = Text.Encoding.ASCII.GetString(raw).Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(0)

        ' The returned ProcessId ties together every later call for this mail.
        Dim start = agent.StartMessageProcess(New StartMessageProcessRequest With {.MessageId = mail.MessageId, .Headers = headerText, .Sender = New ServerAddressItem(sender.Address), .Recipients = recipients})
        Output.WriteLine($"  StartMessageProcess: {Name(start.State)}")
        ' Any other state, e.g. Skip or Error, ends the mail here. No further call follows, not
        ' even EndMessageProcess, and the mail is not counted.
        If start.State <> ProcessState.Start Then Return False

        Dim result = agent.ProcessMessage(New ProcessMessageRequestNew With {.ProcessId = start.ProcessId, .Message = raw})
        Output.WriteLine($"  ProcessMessage: {Name(result.State)}, {result.GeneratedMails.Count} generated, unchanged for: {If(result.CleanRecipients.Any, String.Join(", ", result.CleanRecipients.Select(Function(r) r.Email)), "-")}")
        For Each generated In result.GeneratedMails
            ' Each generated mail is fetched by its Id and parsed only to print its subject and
            ' size.
            Dim message = agent.GetMessage(New GetMessageRequest With {.ProcessId = start.ProcessId, .Id = generated.Id})
            Dim subject = MimeKit.MimeMessage.Load(New MemoryStream(message.Message)).Subject
            Output.WriteLine($"  GetMessage for {String.Join(", ", generated.Recipients.Select(Function(r) r.Email))}: ""{subject}"", {message.Message.Length} bytes{If(generated.ForceSendByMailPolicy, ", to be sent by the server", "")}")
            ' No Exchange queue takes the message back here, so the server sends every one.
            agent.SendMessage(New SendMessageRequest With {.ProcessId = start.ProcessId, .Id = generated.Id})
            Output.WriteLine("  SendMessage: sent")
        Next
        ' The last call for this ProcessId, made after every generated mail has been sent.
        agent.EndMessageProcess(New EndMessageProcessRequest With {.ProcessId = start.ProcessId})
        Output.WriteLine("  EndMessageProcess")
        Return True
    End Function

    ''' <summary>
    ''' The state's name as the server's processing calls it (Core's enum gives each value two names).
    ''' </summary>
    Private Function Name(state As ProcessState) As String
        ' Fixed spellings for the four states printed; other values fall back to ToString.
        Select Case state
            Case ProcessState.Start : Return "Start"
            Case ProcessState.Skip : Return "Skip"
            Case ProcessState.FinishProcess : Return "FinishProcess"
            Case ProcessState.Error : Return "Error"
            Case Else : Return state.ToString()
        End Select
    End Function

    Private Sub Configure(data As String)
        ' Changes the shared settings instance in place; nothing is persisted until Save at the
        ' end.
        Dim settings = GALVENO.MailPolicy.Server.Settings.Instance
        settings.SchemaUser = SchemaUser
        settings.SchemaUserPassword = SchemaPassword
        settings.SchemaUserDomain = "corp.example"
        settings.InternalEmails = New List(Of String) From {"corp.example"}
        settings.ReceiveConnectorPort = Port
        settings.SendReports = True
        ' One report per message, which Main's wait for reports counts on.
        settings.ReportPerMessage = 1
        settings.ReportEmail = "postmaster@corp.example"

        Dim disclaimer = Path.Combine(data, "disclaimer")
        ' The three formats carry the same text: a "--" line, a line with the @@displayName and
        ' ##title fields, and the confidential line. ListMails finds bodies by that confidential
        ' line and prints the line after "--".
        File.WriteAllText(disclaimer & ".txt", "--" & vbCrLf & "@@displayName, ##title" & vbCrLf & "Corp Example Ltd - confidential" & vbCrLf)
        File.WriteAllText(disclaimer & ".htm", "<html><body><p style=""color:gray"">--<br>@@displayName, ##title<br>Corp Example Ltd - confidential</p></body></html>")
        File.WriteAllText(disclaimer & ".rtf", "{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}\pard\f0\fs20 --\par" & vbCrLf & "@@displayName, ##title\par" & vbCrLf & "Corp Example Ltd - confidential\par}")
        ' Outbound mail gets the disclaimer. Internal and outbound mail gets a subject prefix
        ' unless the subject contains "Automatic reply". Inbound mail and mail from unknown
        ' senders gets another prefix and a copy to one internal address. Directions combine as
        ' flags with Or.
        settings.Rules = New List(Of Rule) From {
            New Rule With {.Name = "Disclaimer for external recipients", .RuleDirection = MessageDirection.Outbound,
                .Actions = New List(Of GALVENO.MailPolicy.Core.Action) From {New AddDisclaimerAction With {.UpdateSentItems = True,
                    .Disclaimer = New Disclaimer With {.UseDelegateSender = True, .TextDisclaimer = disclaimer & ".txt", .HtmlDisclaimer = disclaimer & ".htm", .RtfDisclaimer = disclaimer & ".rtf"}}}},
            New Rule With {.Name = "Subject tag", .RuleDirection = MessageDirection.Internal Or MessageDirection.Outbound,
                .Actions = New List(Of GALVENO.MailPolicy.Core.Action) From {New ChangeSubjectAction With {.NewSubject = "[Corp] @@subject"}},
                .Exceptions = New List(Of Condition) From {New SubjectTextCondition With {.SearchList = New List(Of String) From {"Automatic reply"}}}},
            New Rule With {.Name = "External sender warning", .RuleDirection = MessageDirection.Inbound Or MessageDirection.InFromUnknown,
                .Actions = New List(Of GALVENO.MailPolicy.Core.Action) From {New ChangeSubjectAction With {.NewSubject = "[External] @@subject"},
                    New SendCopyOfOriginalMessageAction With {.Recipients = New List(Of String) From {"carol@corp.example"}}}}}
        GALVENO.MailPolicy.Server.Settings.Save()
    End Sub

    Private Function StartReceiver(receiverPort As Integer, folder As String, anonymous As Boolean) As Process
        ' Runs SmtpReceiver.exe from the executable's folder under mono. It passes port, schema
        ' user, password, folder and, for anonymous, the word anonymous, with paths and
        ' credentials quoted.
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(AppContext.BaseDirectory, "SmtpReceiver.exe")}"" {receiverPort} ""{SchemaUser}"" ""{SchemaPassword}"" ""{folder}""{If(anonymous, " anonymous", "")}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim receiver = Process.Start(info)
        ' Blocks until the receiver writes its first output line and echoes only that line, so
        ' Main goes on only after the receiver has printed it. Later output is redirected but not
        ' read.
        Output.WriteLine(receiver.StandardOutput.ReadLine())
        Return receiver
    End Function

    ''' <summary>
    ''' The pickup folder of this machine's Exchange server object in the directory.
    ''' </summary>
    Private Function PickupFolder() As String
        Dim controller = New ADControllerFactory().GetADController()
        ' Picks the Exchange server object whose name equals the machine name, ignoring case. If
        ' none matches, server is Nothing, reading PickupDirectory throws, and Main's Catch
        ' returns 1.
        Dim server = controller.GetDomainExchangeServers().OfType(Of ActiveDirectory.ADExchangeServer2007)().FirstOrDefault(Function(s) String.Equals(s.Name, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
        Return server.PickupDirectory
    End Function

    ''' <summary>
    ''' One line per mail file: envelope recipients, subject, and the bodies that carry the
    ''' disclaimer with its signature line (a TNEF mail's bodies are read from its winmail.dat).
    ''' </summary>
    Private Sub ListMails(files As IEnumerable(Of String))
        ' Oldest write first, so the listing follows the order in which files were written.
        For Each file In files.OrderBy(Function(f) IO.File.GetLastWriteTime(f))
            ' Only the leading X-Receiver and Return-Path lines are read; reading stops at the
            ' first other line. Substring(12) drops the 12-character "X-Receiver: " prefix, so
            ' "X-Receiver: x" gives "x".
            Dim receivers = IO.File.ReadLines(file).TakeWhile(Function(l) l.StartsWith("X-Receiver: ") OrElse l.StartsWith("Return-Path: ")).Where(Function(l) l.StartsWith("X-Receiver: ")).Select(Function(l) l.Substring(12))
            Dim mail = MimeKit.MimeMessage.Load(file)
            ' A TNEF body is converted to a message first so that its own text parts are searched;
            ' otherwise the mail's body parts are. Only text parts containing the confidential
            ' line are kept.
            Dim bodies = If(TryCast(mail.Body, MimeKit.Tnef.TnefPart)?.ConvertToMessage(), mail).BodyParts.OfType(Of MimeKit.TextPart)().Where(Function(p) p.Text.Contains("Corp Example Ltd - confidential")).ToList()
            Dim disclaimer = ""
            If bodies.Any Then
                ' Splits the first such body on CRLF or LF, skips to the line that trims to "--",
                ' and takes the line after it, or Nothing when there is none.
                Dim signature = bodies(0).Text.Split({vbCrLf, vbLf}, StringSplitOptions.None).SkipWhile(Function(l) l.Trim() <> "--").ElementAtOrDefault(1)
                ' Subtypes are joined with "+", e.g. "plain+html" when both parts carry the
                ' disclaimer.
                disclaimer = $", disclaimer in {String.Join("+", bodies.Select(Function(p) p.ContentType.MediaSubtype))}: ""{signature}"""
            End If
            Output.WriteLine($"  {Path.GetFileName(file)}: to {String.Join(", ", receivers)}, ""{mail.Subject}""{disclaimer}")
        Next
    End Sub

    Private Sub SetMode(smtpMode As Boolean, exchangeVersion As Object)
        Dim product = Registry.LocalMachine.CreateSubKey(ProductKey)
        If smtpMode Then
            ' With False, the delete does nothing when the value is absent.
            product.DeleteValue("ExchangeVersion", False)
            Registry.LocalMachine.CreateSubKey(SmtpServiceKey)
        Else
            ' With False, the delete does nothing when the key is absent; otherwise the whole
            ' subtree goes.
            Registry.LocalMachine.DeleteSubKeyTree(SmtpServiceKey, False)
            If exchangeVersion IsNot Nothing Then product.SetValue("ExchangeVersion", exchangeVersion)
        End If
    End Sub

    ''' <summary>
    ''' The minimal HostControl that MainService needs in-process. Stop stops the service, while
    ''' RequestAdditionalTime and Restart do nothing.
    ''' </summary>
    Private Class Host
        Implements HostControl
        Public ReadOnly Service As New MainService()

        Public Sub RequestAdditionalTime(timeRemaining As TimeSpan) Implements HostControl.RequestAdditionalTime
        End Sub

        Public Sub [Stop]() Implements HostControl.Stop
            Service.Stop(Me)
        End Sub

        Public Sub Restart() Implements HostControl.Restart
        End Sub
    End Class
End Module
