' Conditions and actions run the way the server's RuleProcessor runs them: Check(message, context) and PerformAction(context).
Imports System.IO
Imports GALVENO.MailPolicy.Core.Conditions
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Reccurrence
Imports Xunit

''' <summary>
''' Each test builds a fresh RuleContext, so settings, macros and message state never carry over
''' between cases, and every condition is evaluated against ctx.Message and ctx.
''' </summary>
Public Class ConditionTests

    ''' <summary>
    ''' The words are "invoice" and "urgent". Subject and body hold only the first, and the subject
    ''' spells it "Invoice", so matching ignores case. Any-mode (all False) gives True, and all-mode
    ''' gives False because "urgent" is missing. IsInverse flips each result, which yields the four
    ''' rows.
    ''' </summary>
    <Theory>
    <InlineData(False, False, True)>
    <InlineData(False, True, False)>
    <InlineData(True, False, False)>
    <InlineData(True, True, True)>
    Public Sub SubjectAndBodyTextMatchAnyOrAll(inverse As Boolean, all As Boolean, expected As Boolean)
        Dim ctx As New RuleContext()
        ctx.Message.SetHeaderValue("Subject", "Your Invoice 42")
        ' The word sits inside HTML tags and no text body is set, so the body condition must find
        ' it in the HTML body.
        ctx.Message.HtmlBody = "<html><body><p>Please pay the <b>invoice</b></p></body></html>"
        Dim words = New List(Of String) From {"invoice", "urgent"}
        Assert.Equal(expected, New SubjectTextCondition With {.SearchList = words, .SearchAll = all, .IsInverse = inverse}.Check(ctx.Message, ctx))
        Assert.Equal(expected, New BodyTextCondition With {.SearchList = words, .SearchAll = all, .IsInverse = inverse}.Check(ctx.Message, ctx))
    End Sub

    ''' <summary>
    ''' The header is stored as "x-spam" and looked up as "X-Spam", so header names match ignoring
    ''' case. The wildcard "yes*" matches "YES, score 7" ignoring case, while "no" does not. The
    ''' last row shows that a missing header counts as no match, which IsInverse turns into True.
    ''' </summary>
    <Theory>
    <InlineData("X-Spam", "yes*", False, True)>
    <InlineData("X-Spam", "no", False, False)>
    <InlineData("X-Spam", "no", True, True)>
    <InlineData("X-Missing", "", True, True)>
    Public Sub HeaderContainsPattern(header As String, pattern As String, inverse As Boolean, expected As Boolean)
        Dim ctx As New RuleContext()
        ctx.Message.SetHeaderValue("x-spam", "YES, score 7")
        Dim condition As New HeaderTextCondition With {.IsInverse = inverse}
        condition.Params.Header = header
        condition.Params.HeaderValue = pattern
        Assert.Equal(expected, condition.Check(ctx.Message, ctx))
    End Sub

    ''' <summary>
    ''' With flagged True the message has an out-of-office template class, a whitespace-only
    ''' subject, a read receipt request, a signature and an HTML body, and with flagged False none
    ''' of these. Every condition must return flagged Xor inverse; for example, flagged True with
    ''' inverse True gives False.
    ''' </summary>
    <Theory>
    <InlineData(True, False)>
    <InlineData(True, True)>
    <InlineData(False, False)>
    Public Sub MessageFlagConditions(flagged As Boolean, inverse As Boolean)
        Dim ctx As New RuleContext()
        Dim m As New FlagMessage With {.Receipt = flagged, .Signed = flagged}
        m.SetMessageClass(If(flagged, "IPM.Note.Rules.OofTemplate.Microsoft", "IPM.Note"))
        ' Two spaces rather than an empty string, so the empty-subject condition must treat a
        ' whitespace-only subject as empty.
        m.SetHeaderValue("Subject", If(flagged, "  ", "Hi"))
        If flagged Then m.HtmlBody = "<html></html>"
        ' The message class condition takes its list from the OofMessage preset, so the template
        ' class set above must be one of that preset's classes.
        Dim conditions As Condition() = {
            New MessageClassCondition With {.SearchList = MessageClassCondition.CommonMessageClasses.OofMessage.ToList()},
            New EmptySubjectCondition, New MessageHasReadNotifyCondition, New DigitalSignatureCondition}
        For Each c In conditions
            c.IsInverse = inverse
            Assert.Equal(flagged Xor inverse, c.Check(m, ctx))
        Next
        ' This one flips on IsException rather than IsInverse.
        Assert.Equal(flagged Xor inverse, New MessageHasHtmlBodyCondition With {.IsException = inverse}.Check(m, ctx))
    End Sub

    ''' <summary>
    ''' The schedule runs all day from yesterday, with its weekday set to tomorrow's. Daily occurs
    ''' every day, so today matches (False when inverted). Weekly occurs only on tomorrow's weekday,
    ''' so today does not match. The condition is evaluated against the current date, so the rows
    ''' hold on whatever day the test runs.
    ''' </summary>
    <Theory>
    <InlineData(RecurrenceType.Daily, False, True)>
    <InlineData(RecurrenceType.Daily, True, False)>
    <InlineData(RecurrenceType.Weekly, False, False)>
    Public Sub ProcessTimeFollowsRecurrence(type As RecurrenceType, inverse As Boolean, expected As Boolean)
        Dim ctx As New RuleContext()
        Dim schedule As New Recurrence With {.RecurrenceType = type, .AllDayEvent = True, .PatternStartDate = Date.Today.AddDays(-1),
            .DayOfWeek = Recurrence.GetDayOfWeek(Date.Today.AddDays(1))}
        Assert.Equal(expected, New MessageProcessTimeCondition With {.Recurrence = schedule, .IsInverse = inverse}.Check(ctx.Message, ctx))
    End Sub

    ''' <summary>
    ''' The pattern starts on a Monday, and with Interval 2 it runs one week and skips the next. The
    ''' Sunday six days later must count as the end of that first Monday-started week and occur. The
    ''' Sunday a week after that falls in the skipped week. If weeks began on Sunday, the two
    ''' results would swap.
    ''' </summary>
    <Fact>
    Public Sub EveryOtherWeekCountsSundayInItsOwnWeek()
        Dim schedule As New Recurrence With {.RecurrenceType = RecurrenceType.Weekly, .Interval = 2, .AllDayEvent = True,
            .PatternStartDate = #2024-01-01#, .DayOfWeek = ScheduleDayOfWeek.Sunday}
        Assert.True(schedule.IsOccursAt(#2024-01-07#))
        Assert.False(schedule.IsOccursAt(#2024-01-14#))
    End Sub

    <Theory>
    <InlineData("*@example.com", False, True)>
    <InlineData("BOSS@example.com", False, True)>
    <InlineData("*@other.org", False, False)>
    <InlineData("*@other.org", True, True)>
    <InlineData("*@example.co", False, False)>
    Public Sub SenderAndRecipientInUserFilterByEmailMask(mask As String, inverse As Boolean, expected As Boolean)
        Dim ctx As New RuleContext()
        ctx.Settings.UserFilter = New UserFilter With {.UseEmailMasks = True}
        ctx.Settings.UserFilter.EmailMasks.Add(mask)
        ctx.Sender = New AddressItem("boss@example.com")
        ' The current recipient is built from the sender, so the sender and recipient conditions
        ' see the same address and must agree.
        ctx.CurrentRecipient = New MessageRecipient(ctx.Sender, AddressLocation.Local, MessageDirection.InternallySent, Nothing)
        Dim id = ctx.Settings.UserFilter.Id
        Assert.Equal(expected, New SenderInUserFilterCondition With {.UserFilterId = id, .IsInverse = inverse}.Check(ctx.Message, ctx))
        Assert.Equal(expected, New RecipientInUserFilterCondition With {.UserFilterId = id, .IsInverse = inverse}.Check(ctx.Message, ctx))
    End Sub

    ''' <summary>
    ''' The item "FREE" scores 5 and the threshold is 10. "free money, free" holds the word twice,
    ''' with case ignored, so it scores 2 × 5 = 10, and reaching the threshold exactly counts. "free
    ''' money" scores 5 and stays below.
    ''' </summary>
    <Theory>
    <InlineData("free money, free", True)>
    <InlineData("free money", False)>
    Public Sub BodyReachesWordFilterScore(body As String, expected As Boolean)
        Dim ctx As New RuleContext()
        ctx.Settings.WordFilter = New WordFilter With {.WordScoreEnabled = True, .WordScore = 10}
        ctx.Settings.WordFilter.Items.Add(New WordFilterItem With {.Word = "FREE", .Score = 5})
        ctx.Message.TxtBody = body
        Assert.Equal(expected, New BodyMatchWordFilterCondition With {.WordFilterId = ctx.Settings.WordFilter.Id}.Check(ctx.Message, ctx))
    End Sub
End Class

''' <summary>
''' Actions run through PerformAction(ctx) and report an ActionResult. Their effects land on
''' ctx.Message, ctx.PostActions, ctx.Submitted or flags such as ctx.Block.
''' </summary>
Public Class ActionTests

    <Theory>
    <InlineData(DisclaimerPosition.Bottom)>
    <InlineData(DisclaimerPosition.Top)>
    Public Sub DisclaimerIsAddedToTextHtmlAndRtf(position As DisclaimerPosition)
        ' A new GUID-named folder per run keeps these files apart from those of other runs.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "d.txt"), "-- @@displayName")
        ' The image path is relative, so it resolves next to the HTML disclaimer file, where
        ' logo.png is written.
        File.WriteAllText(Path.Combine(dir, "d.htm"), "<html><body><p>Regards @@displayName</p><img src=""logo.png""></body></html>")
        File.WriteAllText(Path.Combine(dir, "d.rtf"), "{\rtf1\ansi Regards @@displayName\par}")
        File.WriteAllBytes(Path.Combine(dir, "logo.png"), {1, 2, 3})
        Dim ctx As New RuleContext()
        ' The @@displayName in the disclaimer files expands through ctx.MacroStringBuilder to this
        ' value.
        ctx.MacroStringBuilder.SetMacro("displayName", "Ann Lee")
        ctx.Message.TxtBody = "Hello"
        ctx.Message.HtmlBody = "<html><body>Hello</body></html>"
        ctx.Message.RtfBody = "{\rtf1\ansi Hello\par}"
        Dim action As New AddDisclaimerAction With {.Disclaimer = New Disclaimer With {.Position = position,
            .TextDisclaimer = Path.Combine(dir, "d.txt"), .HtmlDisclaimer = Path.Combine(dir, "d.htm"), .RtfDisclaimer = Path.Combine(dir, "d.rtf")}}

        Assert.Equal(ActionResult.MessageChanged, action.PerformAction(ctx))
        Dim bottom = position = DisclaimerPosition.Bottom
        ' In the text body the two parts are joined by Environment.NewLine, not by a fixed CR LF.
        Assert.Equal(If(bottom, "Hello" & Environment.NewLine & "-- Ann Lee", "-- Ann Lee" & Environment.NewLine & "Hello"), ctx.Message.TxtBody)
        ' The referenced image becomes the message's only attachment, and the HTML img tag is
        ' rewritten to point at it through cid: and its ContentId.
        Dim image = Assert.Single(ctx.Message.Attachments)
        Assert.Equal("image/png", image.MimeTag)
        Dim html = ctx.Message.HtmlBody
        Assert.Contains("<img src=""cid:" & image.ContentId & """>", html)
        Assert.Equal(bottom, html.IndexOf("Hello") < html.IndexOf("Regards Ann Lee"))
        Dim rtfText = ctx.Message.RtfBodyText
        Assert.Contains("Regards Ann Lee", rtfText)
        Assert.Equal(bottom, rtfText.IndexOf("Hello") < rtfText.IndexOf("Regards"))
    End Sub

    ''' <summary>
    ''' The file bytes are code page 1252 and the meta tag names windows-1252, so the umlaut and
    ''' sharp s survive only if the action decodes with the charset the file names. Setting just the
    ''' HTML disclaimer is enough for MessageChanged.
    ''' </summary>
    <Fact>
    Public Sub HtmlDisclaimerIsReadInTheCharsetItsMetaTagNames()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".htm")
        IO.File.WriteAllBytes(file, Text.Encoding.GetEncoding(1252).GetBytes("<html><head><meta charset=""windows-1252""></head><body><p>Grüße</p></body></html>"))
        Dim ctx As New RuleContext()
        ctx.Message.HtmlBody = "<html><body>Hello</body></html>"
        Assert.Equal(ActionResult.MessageChanged, New AddDisclaimerAction With {.Disclaimer = New Disclaimer With {.HtmlDisclaimer = file}}.PerformAction(ctx))
        Assert.Contains("Grüße", ctx.Message.HtmlBody)
    End Sub

    ''' <summary>
    ''' The text disclaimer path carries "|Sales_AB" after a bar. The file's macro must end the body
    ''' as "-- Sa", the first two characters of that suffix. The INI_3_DefRacfG line turns "Regards"
    ''' into "Kind regards" in the RTF body.
    ''' </summary>
    <Fact>
    Public Sub ForAnADSenderTheNamePartStaysAndRtfGetsTheLateReplacements()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "d.txt"), "-- @@l2cOfFile")
        File.WriteAllText(Path.Combine(dir, "d.rtf"), "{\rtf1\ansi Regards\par}")
        Dim alice = ActiveDirectory.ADUser.GetUser(New DirectoryServices.DirectoryEntry("LDAP://127.0.0.1/CN=Alice Smith,OU=Staff,DC=corp,DC=example"), New ActiveDirectory.ADCache(), Guid.NewGuid())
        Dim action As New AddDisclaimerAction With {.Disclaimer = New Disclaimer With {.TextDisclaimer = Path.Combine(dir, "d.txt") & "|Sales_AB", .RtfDisclaimer = Path.Combine(dir, "d.rtf")}}
        ' The same action instance runs twice on fresh contexts, so anything it keeps from the
        ' first call must give the same text and RTF on the second.
        For run = 1 To 2
            Dim ctx As New RuleContext With {.SenderAdObject = alice, .CISignSettings = New clsCISignSettings()}
            ctx.CISignSettings.INI_3_DefRacfG.Add("*;Regards;Kind regards;*")
            ctx.Message.TxtBody = "Hello"
            ctx.Message.RtfBody = "{\rtf1\ansi Hello\par}"
            Assert.Equal(ActionResult.MessageChanged, action.PerformAction(ctx))
            Assert.EndsWith("-- Sa", ctx.Message.TxtBody)
            Assert.Contains("Kind regards", ctx.Message.RtfBodyText)
        Next
    End Sub

    ''' <summary>
    ''' With ReadOnly set, each action must return ActionResult.Nothing and leave the message alone;
    ''' otherwise each returns MessageChanged. The macros supply the subject, a department for the
    ''' header, and the new sender's address and display name.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SubjectSenderAndHeaderActionsExpandMacros(isReadOnly As Boolean)
        Dim ctx As New RuleContext With {.ReadOnly = isReadOnly, .Sender = New AddressItem("old@example.com")}
        ctx.Message.SetHeaderValue("Subject", "Hello")
        For Each macro In {"subject=Hello", "department=Sales", "mail=new@example.com", "FromName=New Name"}
            ' Each pair holds exactly one "=", so Split yields the name and then the value.
            ctx.MacroStringBuilder.SetMacro(macro.Split("="c)(0), macro.Split("="c)(1))
        Next
        ' @@date("yyyy") expands to the current year, which is checked below against
        ' Date.Now.Year.
        Dim actions As Action() = {New ChangeSubjectAction With {.NewSubject = "[ext] @@subject @@date(""yyyy"")"},
            New AddXHeaderAction With {.HeaderName = "X-Dept", .HeaderValue = "@@department"}, New ChangeSenderAction}

        For Each a In actions
            Assert.Equal(If(isReadOnly, ActionResult.Nothing, ActionResult.MessageChanged), a.PerformAction(ctx))
        Next
        Dim m = ctx.Message
        If isReadOnly Then
            Assert.Equal("Hello", m.GetHeaderValue("Subject"))
            ' GetHeaderValue gives an empty string for absent headers, so concatenating From and
            ' X-Dept checks that both stayed unset.
            Assert.Equal("", m.GetHeaderValue("From") & m.GetHeaderValue("X-Dept"))
            Return
        End If
        Assert.Equal("[ext] Hello " & Date.Now.Year, m.GetHeaderValue("Subject"))
        ' Changing the subject also sets Thread-Topic to the same value.
        Assert.Equal(m.GetHeaderValue("Subject"), m.GetHeaderValue("Thread-Topic"))
        Assert.Equal("Sales", m.GetHeaderValue("X-Dept"))
        Assert.Contains("New Name", m.GetHeaderValue("From"))
        Assert.Contains("new@example.com", m.GetHeaderValue("From"))
        ' ChangeSenderAction puts the macro name and address into From, copies From into Reply-To,
        ' and updates ctx.Sender to the new address.
        Assert.Equal(m.GetHeaderValue("From"), m.GetHeaderValue("Reply-To"))
        Assert.Equal("new@example.com", ctx.Sender.Email)
    End Sub

    ''' <summary>
    ''' The attachment takes its display name from Displayname rather than from the file name, and
    ''' its data is the file's bytes.
    ''' </summary>
    <Fact>
    Public Sub AddAttachmentsAttachesFilesUnderTheirDisplayNames()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        Dim data As Byte() = {37, 80, 68, 70}
        IO.File.WriteAllBytes(file, data)
        Dim ctx As New RuleContext()
        Dim action As New AddAttachmentsAction()
        action.Attachments.Add(New AddAttachmentsAction.AttachmentInfo With {.Filename = file, .Displayname = "Terms"})
        Assert.Equal(ActionResult.MessageChanged, action.PerformAction(ctx))
        Dim att = Assert.Single(ctx.Message.Attachments)
        Assert.Equal("Terms", att.DisplayName)
        Assert.Equal("application/pdf", att.MimeTag)
        Assert.Equal(data, att.AttachData)
        ' Pointing the entry at a path that does not exist makes PerformAction throw
        ' FileNotFoundException instead of skipping the file.
        action.Attachments(0).Filename &= ".missing"
        Assert.Throws(Of FileNotFoundException)(Function() action.PerformAction(ctx))
    End Sub

    ''' <summary>
    ''' Markers are removed together with the text between them, in all three bodies.
    ''' </summary>
    <Fact>
    Public Sub DeleteRangeCutsMarkedTextFromEveryBody()
        Dim ctx As New RuleContext()
        ctx.Message.TxtBody = "A" & vbCrLf & "[S]secret[E]" & vbCrLf & "B"
        ctx.Message.HtmlBody = "<html><body>Hi [S]x[E] there</body></html>"
        ctx.Message.RtfBody = "{\rtf1\ansi Keep [S]drop[E] tail\par}"
        Dim range As New TextRange("[S]", "[E]")
        Assert.Equal(ActionResult.MessageChanged, New DeleteRangeAction With {.TextRange = range, .HtmlRange = range, .RtfRange = range}.PerformAction(ctx))
        ' One of the line breaks around the cut goes too, so "A" and "B" end up on adjacent lines
        ' with no empty line between them.
        Assert.Equal("A" & vbCrLf & "B", ctx.Message.TxtBody)
        ' In HTML only the markers and their content are cut; the spaces on both sides stay, which
        ' leaves two.
        Assert.Equal("<html><body>Hi  there</body></html>", ctx.Message.HtmlBody)
        ' RTF text is compared with runs of whitespace collapsed, since the extracted text may
        ' space paragraphs differently.
        Assert.Equal("Keep tail", Text.RegularExpressions.Regex.Replace(ctx.Message.RtfBodyText, "\s+", " ").Trim())
    End Sub

    ''' <summary>
    ''' With identical start and end markers, the cut runs from the first "--" to the next one and
    ''' removes "old" with both markers. The HTML body is empty here, yet the action still reports
    ''' MessageChanged from the other bodies.
    ''' </summary>
    <Fact>
    Public Sub DeleteRangeWithEqualMarkersCutsBetweenThem()
        Dim ctx As New RuleContext()
        ctx.Message.TxtBody = "A" & vbCrLf & "--" & vbCrLf & "old" & vbCrLf & "--" & vbCrLf & "B"
        ctx.Message.RtfBody = "{\rtf1\ansi Keep -- drop -- tail\par}"
        Dim range As New TextRange("--", "--")
        Assert.Equal(ActionResult.MessageChanged, New DeleteRangeAction With {.TextRange = range, .HtmlRange = range, .RtfRange = range}.PerformAction(ctx))
        Assert.Equal("A" & vbCrLf & "B", ctx.Message.TxtBody)
        Assert.Equal("Keep tail", Text.RegularExpressions.Regex.Replace(ctx.Message.RtfBodyText, "\s+", " ").Trim())
    End Sub

    <Fact>
    Public Sub ConvertToHtmlDeleteReadNotifyAndBlock()
        ' The read receipt set here is what the first DeleteReadNotifyAction removes.
        Dim ctx As New RuleContext With {.Message = New FlagMessage With {.Receipt = True, .TxtBody = "a < b" & vbCrLf & "c"}}
        Assert.Equal(ActionResult.MessageChanged, New ConvertToHtmlAction().PerformAction(ctx))
        ' The converted HTML wraps the text in an Arial size 2 font tag, escapes "<" as &lt;, and
        ' keeps each line break followed by <br />.
        Assert.Equal("<html><body><font face=""Arial"" size=""2"">a &lt; b" & vbCrLf & "<br />c</font></body></html>", ctx.Message.HtmlBody)
        ' A second conversion finds an HTML body already present and changes nothing; likewise, a
        ' second removal finds no read receipt left.
        Assert.Equal(ActionResult.Nothing, New ConvertToHtmlAction().PerformAction(ctx))
        Assert.Equal(ActionResult.MessageChanged, New DeleteReadNotifyAction().PerformAction(ctx))
        Assert.False(ctx.Message.ReadReceiptRequested)
        Assert.Equal(ActionResult.Nothing, New DeleteReadNotifyAction().PerformAction(ctx))
        ' Blocking does not count as a message change; it only sets ctx.Block.
        Assert.Equal(ActionResult.Nothing, New BlockMessageAction().PerformAction(ctx))
        Assert.True(ctx.Block)
    End Sub

    ''' <summary>
    ''' Send actions return PostAction and queue work in ctx.PostActions. The test runs that queue
    ''' as the processor would, and each submission lands in ctx.Submitted as message, sender and
    ''' recipients. When looped, the original carries this machine's policy key for the same message
    ''' ID plus AllowProcess "1", so the send action returns Nothing and submits nothing, while the
    ''' copy still goes out.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SendActionsRegisterPostActionsThatSubmitMessages(looped As Boolean)
        Dim ctx As New RuleContext With {.Sender = New AddressItem("boss@example.com")}
        ctx.OriginalMessage.MessageId = "<abc123@example.com>"
        ctx.MacroStringBuilder.SetMacro("mail", "boss@example.com")
        If looped Then
            ctx.OriginalMessage.SetHeaderValue("X-GALVENO-MailPolicy-Key", Functions.GenerateMailPolicyHeader("<abc123@example.com>", "t", Environment.MachineName))
            ctx.OriginalMessage.SetHeaderValue("X-GALVENO-MailPolicy-AllowProcess", "1")
        End If
        Dim send As New SendMessageAction With {.Sender = "noreply@example.com", .Subject = "Copy for @@mail",
            .UseTxtTemplate = False, .TextBody = "Sent by @@mail", .AllowProcessRules = True}
        ' One entry holding two comma-separated recipients, one of them a macro, becomes two
        ' recipients after expansion.
        send.Recipients.Add("audit@example.com, @@mail")
        Dim copy As New SendCopyOfOriginalMessageAction()
        copy.Recipients.Add("archive@example.com")

        Assert.Equal(If(looped, ActionResult.Nothing, ActionResult.PostAction), send.PerformAction(ctx))
        Assert.Equal(ActionResult.PostAction, copy.PerformAction(ctx))
        For Each p In ctx.PostActions
            ' Item1 is the queued delegate and Item2 the argument it is called with.
            p.Item1.Invoke(ctx, p.Item2)
        Next

        Dim sent = ctx.Submitted.Select(Function(s) s.Item1).ToList()
        Assert.Equal(If(looped, 1, 2), sent.Count)
        ' Generated messages get IDs that IsGeneratedMessage recognises, while the original's ID
        ' is not, and each generated message carries the original ID in X-MP-Original-Message-ID.
        Assert.False(MessageHelper.IsGeneratedMessage(ctx.OriginalMessage.MessageId))
        Assert.All(sent, Sub(m) Assert.True(MessageHelper.IsGeneratedMessage(m.MessageId)))
        Assert.All(sent, Sub(m) Assert.Equal("<abc123@example.com>", m.GetHeaderValue("X-MP-Original-Message-ID")))
        Dim last = ctx.Submitted.Last()
        ' The copy keeps the original sender and goes only to the archive recipient.
        Assert.Equal("boss@example.com", last.Item2.Email)
        Assert.Equal("archive@example.com", Assert.Single(last.Item3).Email)
        If looped Then Return
        Dim first = ctx.Submitted(0)
        Assert.Equal("Copy for boss@example.com", first.Item1.GetHeaderValue("Subject"))
        Assert.Equal("Sent by boss@example.com", first.Item1.TxtBody)
        ' AllowProcessRules = True shows up as AllowProcess "1" on the sent message.
        Assert.Equal("1", first.Item1.GetHeaderValue("X-GALVENO-MailPolicy-AllowProcess"))
        Assert.Equal("noreply@example.com", first.Item2.Email)
        Assert.Equal({"audit@example.com", "boss@example.com"}, first.Item3.Select(Function(r) r.Email))
        ' Three mail flow items are expected, as many as the recipients across both submissions
        ' (two plus one).
        Assert.Equal(3, ctx.ProcessProperties.GetPropertyAs(Of List(Of MailFlowItem))("MailFlowItems").Count)
    End Sub
End Class
