' Composes a new mail message from a template file or an inline body, expands macros in its
' sender, recipients, subject and body, and queues it for submission as a post-action.
' PerformAction either builds the message at once and passes it, with its resolved recipients, to
' PostActionProc, or, when SendAfterProcess is set, passes the action itself so BuildMessage runs
' later inside the post-action. BuildMessage fills the caller's recipient list as a side effect,
' and that list decides whether anything is submitted. An optional header marks the new message as
' allowed for rule processing, and PerformAction declines to send when an already generated and
' already marked message would be marked again.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()>
<DataContract()>
Public Class SendMessageAction
    Inherits Action

    Private Shared Log As Logging.ILogger = Logging.LogManager.GetLogger("SendMessageAction")

    ''' <summary>
    ''' Set by CheckRelated once any recipient, subject or body string holds a recipient-related
    ''' macro; nothing shown here sets it back to False.
    ''' </summary>
    Private _recipientRelated As Boolean = False

    ''' <summary>
    ''' With these defaults IsEmpty reports True, because Recipients has no entries; UseTxtTemplate
    ''' starts as True, so the template path is the body source unless it is switched off.
    ''' </summary>
    Public Sub New()
        Sender = String.Empty
        Recipients = New List(Of String)
        Subject = String.Empty
        TxtTemplate = String.Empty
        UseTxtTemplate = True
        TextBody = String.Empty
        AttachOriginal = False
        SendAfterProcess = False
        AllowProcessRules = False
    End Sub

    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return _recipientRelated
        End Get
    End Property

    ''' <summary>
    ''' Scans every recipient entry, then Subject, then TextBody, and stops at the first match;
    ''' Sender and TxtTemplate are not scanned. Any exception during the scan is swallowed and
    ''' leaves the flag as it was.
    ''' </summary>
    Public Overrides Sub CheckRelated()
        Try
            For Each s In Recipients.Concat({Subject, TextBody})
                If MacroStringBuilder.ContainsRecipientRelatedMacro(s) Then
                    _recipientRelated = True
                    Return
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    <DataMember()>
    Public Property Sender As String

    ''' <summary>
    ''' An entry may hold several addresses separated by ";" or ","; BuildMessage splits them after
    ''' macro expansion.
    ''' </summary>
    <DataMember()>
    Public Property Recipients As List(Of String)

    <DataMember()>
    Public Property Subject As String

    ''' <summary>
    ''' Path of a template file on disk, read only when UseTxtTemplate is True; its folder is also
    ''' used to resolve images in an HTML body.
    ''' </summary>
    <DataMember()>
    Public Property TxtTemplate As String

    <DataMember()>
    Public Property UseTxtTemplate As Boolean

    <DataMember()>
    Public Property TextBody As String

    <DataMember()> _
    Public Property AttachOriginal As Boolean

    ''' <summary>
    ''' When True, the message is built inside the post-action instead of in PerformAction.
    ''' </summary>
    <DataMember()>
    Public Property SendAfterProcess As Boolean

    ''' <summary>
    ''' Adds the allow-process header to the generated message; PerformAction checks this header on
    ''' incoming mail to avoid loops.
    ''' </summary>
    <DataMember()>
    Public Property AllowProcessRules As Boolean

    ''' <summary>
    ''' Returns Nothing after reporting an error when the template file is missing, and callers
    ''' treat Nothing as nothing to send. The recips list is cleared and refilled with the addresses
    ''' parsed from the final To header.
    ''' </summary>
    Public Shared Function BuildMessage(action As SendMessageAction, macroBuilder As MacroStringBuilder, origMessage As IMessage, report As MessageReport, recips As List(Of IAddressItem)) As SimpleMessage
        ' Stays empty for an inline body, so image replacement below is skipped.
        Dim imageSourcePath = ""

        Dim templateText As String = String.Empty

        If action.UseTxtTemplate Then
            If Not IO.File.Exists(action.TxtTemplate) Then
                report.Error(String.Format("Message template {0} is not exist. Message will not send. Check your settings.", action.TxtTemplate))
                Return Nothing
            End If

            templateText = IO.File.ReadAllText(action.TxtTemplate)
            imageSourcePath = IO.Path.GetDirectoryName(action.TxtTemplate)
        Else
            templateText = action.TextBody
        End If

        Dim body As String = String.Empty
        macroBuilder.BuildTextString(templateText, body)

        Dim message = New SimpleMessage()
        ' HTML bodies go to HtmlBody, and only for template files are their image sources turned
        ' into attachments relative to the template folder; any other body is plain text.
        If HtmlHelper.IsHtml(body) Then
            message.HtmlBody = body
            If Not String.IsNullOrEmpty(imageSourcePath) Then
                HtmlHelper.ReplaceImageSourcesWithAttachments(message, imageSourcePath)
            End If
        Else
            message.TxtBody = body
        End If

        message.SetHeaderValue("Subject", macroBuilder.GetResultString(action.Subject))

        message.SetHeaderValue("From", macroBuilder.GetResultString(action.Sender))
        message.SetHeaderValue("To", macroBuilder.GetResultString(String.Join("; ", String.Join("; ", action.Recipients.Select(Function(f) macroBuilder.GetResultString(f)).ToArray()).Split(New String() {";", ","}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) f.Trim()).Where(Function(f) Not String.IsNullOrEmpty(f)).ToArray())))

        recips.Clear()
        ' Splits on "; " exactly, matching the separator used to build To. Each part is expanded
        ' again, and only addresses that AddressItem.Parse accepts are kept, so unparseable
        ' entries are dropped without a report.
        For Each toAdr As String In message.GetHeaderValue("To").Split(New String() {"; "}, StringSplitOptions.RemoveEmptyEntries)
            Dim recip = macroBuilder.GetResultString(toAdr)
            If Not String.IsNullOrEmpty(recip) AndAlso AddressItem.Parse(recip) IsNot Nothing Then
                recips.Add(AddressItem.Parse(recip))
            End If
        Next

        If action.AllowProcessRules Then
            report.Debug("Allow message to process by rules")
            message.SetHeaderValue("X-GALVENO-MailPolicy-AllowProcess", "1")
        End If

        ' The original is serialized, reloaded by ParseEmail1 and saved as a temporary .eml file
        ' that becomes the attachment. The file is deleted afterwards, and a failed delete is
        ' ignored.
        If action.AttachOriginal Then
            Try
                Dim originFileName As String = String.Empty
                Using stream = New System.IO.MemoryStream()
                    origMessage.WriteTo(stream)
                    originFileName = ParseEmail1(stream.ToArray())
                End Using
                Dim att = Attachment.Create(originFileName, False)
                message.Attachments.Add(att)

                Try
                    System.IO.File.Delete(originFileName)
                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' On any failure in that path, the error is reported and the raw serialized bytes
                ' of the original are attached directly as OriginalMessage.eml with a generic MIME
                ' type.
                report.[Error](String.Format("BuildMessage SendMessageAction Error - Using old way: {0}.", ex.ToString()))
                Dim att = New GALVENO.MailPolicy.Core.Attachment()
                att.DisplayName = "OriginalMessage"
                att.Filename = "OriginalMessage.eml"
                att.LongFilename = "OriginalMessage.eml"
                Using msMessageData = New IO.MemoryStream()
                    origMessage.WriteTo(msMessageData)
                    att.AttachData = msMessageData.ToArray()
                    att.MimeTag = "application/octet-stream"
                End Using
                message.Attachments.Add(att)
            End Try
        End If

        Return message
    End Function

    ''' <summary>
    ''' Loads the raw bytes with EAGetMail, tries decryption and signature checks, decodes TNEF
    ''' content and prints summary details to the console. It then saves the message to a temporary
    ''' file and returns that path. Decryption and verification failures are only printed, so
    ''' processing goes on with the message as loaded.
    ''' </summary>
    Private Shared Function ParseEmail1(stream As Byte()) As String
        Dim oMail As New EAGetMail.Mail("EAGETMAIL-LICENSE-KEY-PLACEHOLDER")

        oMail.Load(stream)

        If oMail.IsEncrypted Then
            Try
                oMail = oMail.Decrypt(Nothing)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End If

        If oMail.IsSigned Then
            Try
                oMail.VerifySignature()
                Console.WriteLine("This email contains a valid digital signature.")
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End If

        ' Decode Winmail.dat for Outlook 2003 if any
        oMail.DecodeTNEF()

        ' Print basic email information
        Dim mailFrom As String = oMail.From.ToString()
        Console.WriteLine("From: {0}", mailFrom)

        Dim receivers As EAGetMail.MailAddress() = oMail.To
        For i As Integer = 0 To receivers.Length - 1
            Console.WriteLine("To: {0}", receivers(i).ToString())
        Next

        receivers = oMail.Cc
        For i As Integer = 0 To receivers.Length - 1
            Console.WriteLine("To: {0}", receivers(i).ToString())
        Next

        Console.WriteLine("Subject: {0}", oMail.Subject)
        Console.WriteLine("TextBody: {0}", oMail.TextBody)
        Console.WriteLine("HtmlBody: {0}", oMail.HtmlBody)

        Dim atts As EAGetMail.Attachment() = oMail.Attachments
        For i As Integer = 0 To atts.Length - 1
            Console.WriteLine("Attachment: {0}", atts(i).Name)
        Next

        ' Save to path and overwrite existing file with new email
        Dim mailPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Original_" + Format(Now(), "yyyyMMddHHmmss") + "_" + Guid.NewGuid().ToString("N") + ".eml")
        ' The file name is built from the current time and a unique id, and an existing file at
        ' that path is overwritten.
        oMail.SaveAs(mailPath, True)
        Return mailPath
    End Function

    Public Overrides ReadOnly Property UseInReadonly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function PerformAction(context As IRuleContext) As ActionResult
        ' The sender must expand to a parseable address, or nothing is queued.
        If AddressItem.Parse(context.MacroStringBuilder.GetResultString(Sender)) Is Nothing Then
            context.MessageReport.Debug("Sender is not recognised {0}", Sender)
            Return ActionResult.Nothing
        End If

        Dim gsowner = context.OriginalMessage.GetHeaderValue("X-GALVENO-MailPolicy-Key")
        Dim allowProcessHeader = context.OriginalMessage.GetHeaderValue("X-GALVENO-MailPolicy-AllowProcess")

        ' Stops when the original carries the key header, is recognised by
        ' Functions.IsGeneratedMessage as generated, already has the allow-process header, and
        ' this action would set that header again.
        If Not String.IsNullOrEmpty(gsowner) AndAlso Functions.IsGeneratedMessage(context.OriginalMessage.MessageId, gsowner) AndAlso Not String.IsNullOrEmpty(allowProcessHeader) AndAlso AllowProcessRules Then
            context.MessageReport.Warn("Attempt to allow process rules for mail that already is has allow process mark. To avoid message loop, allow process will be disabled")
            Return ActionResult.Nothing
        End If

        ' Immediate path: the message is built now. The key is an MD5 hash of From, To, Subject
        ' and both bodies, so two actions producing the same message get the same key. The args
        ' are the flag, the message, the recipients and the sender.
        If SendAfterProcess = False Then
            Dim realRecipients As New List(Of IAddressItem)
            Dim message = BuildMessage(Me, context.MacroStringBuilder, context.OriginalMessage, context.MessageReport, realRecipients)
            If message Is Nothing Then
                Return ActionResult.Nothing
            End If

            Dim desc = String.Format(My.Resources.Action_SendMessage_Description, message.GetHeaderValue("From"), message.GetHeaderValue("To"), message.GetHeaderValue("Subject"))
            Dim mdKey = MessageHelper.GetMd5Hash(String.Format("{0}{1}{2}{3}{4}", message.GetHeaderValue("From"), message.GetHeaderValue("To"), message.GetHeaderValue("Subject"), message.HtmlBody, message.TxtBody))
            context.AddPostAction(mdKey, AddressOf PostActionProc, New Object() {SendAfterProcess, message, realRecipients, New AddressItem(context.MacroStringBuilder.GetResultString(Sender))}, False, False, desc)
        Else
            ' Deferred path: the key is the action Id and the args carry only the flag and the
            ' action; the description uses unexpanded values.
            Dim desc = String.Format(My.Resources.Action_SendMessage_Description, Sender, String.Join("; ", Recipients.ToArray), Subject)
            context.AddPostAction(Id, AddressOf PostActionProc, New Object() {SendAfterProcess, Me}, False, False, desc)
        End If
        Return ActionResult.PostAction
    End Function

    ''' <summary>
    ''' The value of args(0) chooses the argument layout. Both branches mark the message with the
    ''' original message id, clear Thread-Index and assign a new message id. They then add one
    ''' MailFlowItem per recipient with lower-cased addresses, and submit only when at least one
    ''' recipient remains.
    ''' </summary>
    Private Shared Sub PostActionProc(context As IPostActionContext, args As Object())
        If Not CBool(args(0)) Then
            Dim msg = DirectCast(args(1), IMessage)
            Dim recips = DirectCast(args(2), List(Of IAddressItem))
            Dim fromAddress = DirectCast(args(3), IAddressItem)

            msg.SetHeaderValue("X-MP-Original-Message-ID", context.OriginalMessage.MessageId)

            msg.SetHeaderValue("Thread-Index", String.Empty)
            ' Example: if two messages were already sent, the ordinal passed is 3.
            msg.MessageId = MessageHelper.GenerateMessageID(context.OriginalMessage.MessageId, context.MessagesSentCount + 1)

            For Each r In recips
                context.ProcessProperties.GetPropertyAs(Of List(Of MailFlowItem))("MailFlowItems", False).Add(New MailFlowItem() With {
                 .DateTime = DateTime.Now,
                 .Sender = fromAddress.Email.ToLower(),
                 .Recipient = r.Email.ToLower()
             })
            Next

            If recips.Any() Then
                context.SubmitMessage(msg, fromAddress, recips)
            End If
        Else
            ' Macros are expanded now, using the post-action context's builder and original
            ' message.
            Dim sendAction = DirectCast(args(1), SendMessageAction)

            Dim recipientList = New List(Of IAddressItem)()
            Dim fromAddress = New AddressItem(context.MacroStringBuilder.GetResultString(sendAction.Sender))

            Dim msg As IMessage = BuildMessage(sendAction, context.MacroStringBuilder, context.OriginalMessage, context.MessageReport, recipientList)
            If msg Is Nothing Then
                Return
            End If
            msg.SetHeaderValue("X-MP-Original-Message-ID", context.OriginalMessage.MessageId)

            msg.SetHeaderValue("Thread-Index", String.Empty)
            msg.MessageId = MessageHelper.GenerateMessageID(context.OriginalMessage.MessageId, context.MessagesSentCount + 1)

            For Each r In recipientList
                context.ProcessProperties.GetPropertyAs(Of List(Of MailFlowItem))("MailFlowItems", False).Add(New MailFlowItem() With {
                 .DateTime = DateTime.Now,
                 .Sender = fromAddress.Email.ToLower(),
                 .Recipient = r.Email.ToLower()
             })
            Next

            If recipientList.Any() Then
                context.SubmitMessage(msg, fromAddress, recipientList)
            End If
        End If

    End Sub

    ''' <summary>
    ''' An action is empty when it has no recipient entries, no sender or no subject, or when its
    ''' chosen body source is blank; the unused source is not checked. Example: UseTxtTemplate False
    ''' with TextBody set and TxtTemplate empty is not empty.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            If Recipients.Count = 0 Then Return True

            If String.IsNullOrEmpty(Sender) Then Return True

            If String.IsNullOrEmpty(Subject) Then Return True

            If UseTxtTemplate Then
                If String.IsNullOrEmpty(TxtTemplate) Then
                    Return True
                End If
            Else
                If String.IsNullOrEmpty(TextBody) Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        ' Uses the raw, unexpanded sender, recipients and subject.
        Return String.Format(My.Resources.Action_SendMessage_Description, Sender, String.Join("; ", Recipients.ToArray), Subject)
    End Function
End Class
