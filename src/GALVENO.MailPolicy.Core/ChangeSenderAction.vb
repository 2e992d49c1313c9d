' Replaces the message sender with an address and a display name built from macro templates.
' PerformAction expands both templates and rewrites the From, Reply-To and Sender headers. Unless
' the address matches the current sender, it then fills a missing display name from Active
' Directory, records the change in a custom header and a message property, and replaces
' context.Sender. BuildFromHeader formats the same pair for reports and the description.
Imports System.Net.Mail
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging
Imports Microsoft.Exchange.Data
Imports Microsoft.Exchange.Data.Mime

<Serializable()> <DataContract()>
Public Class ChangeSenderAction
    Inherits Action

    Private Shared Log As ILogger = LogManager.GetLogger("ChangeSenderAction")
    Public Sub New()

    End Sub

    Private _senderDisplayName As String = "@@FromName"
    <DataMember()>
    Public Property SenderDisplayName() As String
        Get
            Return _senderDisplayName
        End Get
        Set(ByVal value As String)
            _senderDisplayName = value
        End Set
    End Property


    Private _sender As String = "@@mail"
    <DataMember()>
    Public Property Sender() As String
        Get
            Return _sender
        End Get
        Set(ByVal value As String)
            _sender = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property

    Private Function BuildMimeRecipient(ByVal headerValue As String) As MimeRecipient
        ' Expects a value like "Name" <address>. The address is the text between the last '<' and
        ' '>', and the name is everything before the character that precedes '<', trimmed and
        ' unquoted. Without both brackets, or with '<' at index 0, Substring throws.
        Dim c As Integer = headerValue.LastIndexOf("<")
        Dim d As Integer = headerValue.LastIndexOf(">")
        Dim mail As String = headerValue.Substring(c + 1, d - c - 1)
        Dim name As String = headerValue.Substring(0, c - 1).Trim()
        If name.StartsWith("""") AndAlso name.EndsWith("""") Then name = name.Substring(1, name.Length - 2)
        Dim att As System.Net.Mail.Attachment = System.Net.Mail.Attachment.CreateAttachmentFromString("", name)
        Return New Mime.MimeRecipient(att.Name, mail)
    End Function
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        If context.ReadOnly Then Return ActionResult.Nothing
        Dim newSender = context.MacroStringBuilder.GetResultString(Sender)
        Dim displayName = context.MacroStringBuilder.GetResultString(SenderDisplayName)
        ' An empty expanded address leaves the message untouched, while an empty display name
        ' alone is allowed.
        If String.IsNullOrEmpty(newSender) Then Return ActionResult.Nothing

        Dim fromHeaderValue As String = String.Format("<{0}>", newSender)
        ' With a display name, the Exchange AddressHeader produces the raw From value, so quoting
        ' and encoding of the name come from that library. Without one, the value is just the
        ' bracketed address.
        If Not String.IsNullOrEmpty(displayName) Then
            Dim ah As New AddressHeader("From")
            ah.AppendChild(New MimeRecipient(displayName, newSender))
            fromHeaderValue = ah.GetRawValue()
            If context.Message.ContainsHtmlBody Then
                context.Message.HtmlBody = context.Message.HtmlBody
            ElseIf context.Message.ContainsTxtBody Then
                context.Message.TxtBody = context.Message.TxtBody
            End If
        End If

        context.MessageReport.Info("Message sender changed to {0}", BuildFromHeader(displayName, newSender))
        context.Message.SetHeaderValue("Reply-To", fromHeaderValue)
        context.Message.SetHeaderValue("From", fromHeaderValue)
        context.Message.SetHeaderValue("Sender", fromHeaderValue.ToString())

        Dim ai As AddressItem = New AddressItem(newSender)
        ai.DisplayName = displayName

        ' The comparison ignores case. The three headers above are already rewritten at this
        ' point, so a matching address leaves them set but the action returns Nothing.
        If String.Compare(ai.Email, context.Sender.Email, True) = 0 Then
            context.MessageReport.Debug("Change sender skipped - new sender is same.({0}-{1})", context.Sender.Email, ai.Email)
            Return ActionResult.Nothing
        End If

        ' Only when no display name was configured is the address looked up through the
        ' ADController service; a match supplies the display name and becomes the context's
        ' SenderAdObject.
        If String.IsNullOrEmpty(ai.DisplayName) Then
            Dim adObj As ADObject = CType(context.GetService(GetType(ADController)), ADController).GetObjectByEmail(ai.Email)
            If adObj IsNot Nothing Then
                ai.DisplayName = adObj.DisplayName
                context.SenderAdObject = adObj
            End If
        End If
        context.Message.SetHeaderValue("X-GALVENO-MailPolicy-Sender", fromHeaderValue)
        context.Message.Properties.SetProperty("ChangedSender", ai)
        ' Replacing context.Sender makes the new address the sender for everything that reads the
        ' context afterwards.
        context.Sender = ai
        Return ActionResult.MessageChanged
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(Sender)
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return String.Format(My.Resources.Resources.Action_ChangeSender_Description,
                             BuildFromHeader(SenderDisplayName, Sender))
    End Function

    ''' <summary>
    ''' "Sales" and an address A give "Sales &lt;A&gt;"; an empty display name returns the address
    ''' alone.
    ''' </summary>
    Public Shared Function BuildFromHeader(ByVal displayName As String, ByVal email As String)
        If Not String.IsNullOrEmpty(displayName) Then
            Return String.Format("{0} <{1}>", displayName, email)
        Else
            Return email
        End If
    End Function
End Class
