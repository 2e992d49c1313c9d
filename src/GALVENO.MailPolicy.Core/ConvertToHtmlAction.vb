' Creates an HTML body from the plain-text or RTF body when the message has no HTML body yet. The
' source text is HTML-encoded, a <br /> is placed after each CRLF, and the result is wrapped in a
' fixed Arial size 2 template. Only the plain-text path sets the HtmlConvert message property.
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class ConvertToHtmlAction : Inherits Action
    Private Shared Log As ILogger = LogManager.GetLogger("ConvertToHtmlAction")
    Public Sub New()

    End Sub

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
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        If context.ReadOnly Then Return ActionResult.Nothing
        ' An existing HTML body is kept as it is, and no change is reported.
        If context.Message.ContainsHtmlBody Then
            context.MessageReport.Info("Message already contains html body")
            Return ActionResult.Nothing
        End If
        Dim changed As Boolean = False
        Dim tmplSTr As String = "<html><body><font face=""Arial"" size=""2"">{0}</font></body></html>"
        If context.Message.ContainsTxtBody Then
            context.Message.Properties.SetProperty("HtmlConvert", True)
            Dim content = context.Message.TxtBody
            content = System.Net.WebUtility.HtmlEncode(content)
            ' Encoding comes first so that only the inserted tags are markup: "a<b" + CRLF + "c"
            ' becomes "a&lt;b" + CRLF + "<br />c".
            content = content.Replace(vbCrLf, vbCrLf & "<br />")
            context.Message.HtmlBody = String.Format(tmplSTr, content)
            changed = True
        ElseIf context.Message.ContainsRtfBody Then
            context.Message.HtmlBody = String.Format(tmplSTr, System.Net.WebUtility.HtmlEncode(context.Message.RtfBodyText).Replace(vbCrLf, vbCrLf & "<br />"))
            changed = True
        End If

        ' A message with neither a text body nor an RTF body reaches here unchanged and returns
        ' Nothing.
        Return IIf(changed, ActionResult.MessageChanged, ActionResult.Nothing)
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return String.Format(My.Resources.Resources.Action_ConvertToHtml_Description)
    End Function
End Class
