' Defines a shared event through which an UpdateMessageInfo snapshot of a message can be passed to
' subscribers, and a helper that pulls one header's value out of a block of raw header text. The
' header lookup works line by line and returns plain strings. An empty string stands for a missing
' header.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq

Partial Public Class Action : Inherits ActionBase

    ''' <summary>
    ''' Handlers receive the whole update as one UpdateMessageInfo object rather than as separate
    ''' arguments.
    ''' </summary>
    Public Delegate Sub UpdateMessageProperties(ByVal updateInfo As UpdateMessageInfo)
    ''' <summary>
    ''' The event is Shared, so handlers attach to the class itself: one handler list serves every
    ''' Action, and a raise from any instance reaches all of them. A subscriber stays referenced
    ''' until it is removed with RemoveHandler.
    ''' </summary>
    Public Shared Event OnUpdateMessage As UpdateMessageProperties

#If False Then
    ' Another version's helpers: they use a message model (MessageInfo, ActionExtractProperties,
    ' ActionMatch, Util, an own SmtpClient) that this program does not have, and nothing calls them.
    Private Sub SetMessageProperties(ByVal config As ActionExtractProperties, ByVal text As String, ByVal replaceToken As String, ByVal key As String, ByVal regexPattern As String)
        SetMessageProperties(config, text, replaceToken, key, regexPattern, "", "")
    End Sub

    Private Sub SetMessageProperties(ByVal config As ActionExtractProperties, ByVal text As String, ByVal replaceToken As String, ByVal key As String, ByVal regexPattern As String, ByVal ifContains As String, ByVal ifNotContains As String)

        If (String.IsNullOrEmpty(ifContains) OrElse text.IndexOf(ifContains, StringComparison.OrdinalIgnoreCase) >= 0) _
            AndAlso (String.IsNullOrEmpty(ifNotContains) OrElse text.IndexOf(ifNotContains, StringComparison.OrdinalIgnoreCase) < 0) Then

            If Not String.IsNullOrEmpty(replaceToken) AndAlso replaceToken.IndexOf("$1") >= 0 Then

                Dim match As Match = Regex.Match(text, regexPattern, If(config.CaseSensitive, RegexOptions.None, RegexOptions.IgnoreCase))
                If match.Success Then
                    Util.AddObjectToDictionary(config.ExtractedProperties, key, Regex.Replace(match.Value, regexPattern, replaceToken, If(config.CaseSensitive, RegexOptions.None, RegexOptions.IgnoreCase)), config.OverwriteExistingProperties)
                End If

            Else
                Match(config, New ActionMatch With {.Regex = regexPattern, .Context = MessageContext.All}, text, ObjectType.String)
                Util.AddObjectToDictionary(config.ExtractedProperties, key, config.RegexMatchString, config.OverwriteExistingProperties)
            End If
        End If

    End Sub

    Private Function SubstituteMessageProperties(ByVal config As ActionExtractProperties, ByVal text As String) As String

        Dim input2 As String = ""
        Dim passes As Integer = 0

        ' Passes repeat until nothing changes, so values holding other $keys expand too. A
        ' value that leads back to its own key stops after one pass per property, plus one.
        While text <> input2 AndAlso passes <= config.ExtractedProperties.Count
            passes += 1
            input2 = text
            For Each element As KeyValuePair(Of String, String) In config.ExtractedProperties
                text = text.Replace("$" + element.Key, element.Value)
            Next
        End While

        Return text

    End Function

    Private Sub UpdateMessageProperty(ByVal propertyName As String, ByVal propertyValue As String)

        RaiseEvent OnUpdateMessage(New UpdateMessageInfo With
                                            {
                                            .Attempts = MailStore.Current.GetMessageAttempts(MessageInfo.Id),
                                            .Headers = If(propertyName = "headers", propertyValue, MessageInfo.Headers.ToString),
                                            .Id = MessageInfo.Id,
                                            .Properties = MessageInfo.Properties,
                                            .StartTime = MessageInfo.StartTime,
                                            .Sender = MessageInfo.FromAddressList(0)
                                            })

    End Sub

    Private Sub SendWithCustomSmtp(ByVal addressList As List(Of String), ByVal newMsgHeaders As String, ByVal originalMsgHeadersLength As Integer, ByVal smtpHost As String)

        Dim message As String = newMsgHeaders & MessageInfo.Raw.Substring(originalMsgHeadersLength)

        If MessageInfo.Folder Is Nothing Then

            Dim client As SmtpClient = If(String.IsNullOrEmpty(smtpHost), CreateSmtpClient(), CreateSmtpClient(smtpHost))

            client.Send(MessageInfo.FromAddressList(0).Address, addressList.ToArray, message, True)

        Else
            MailStore.Current.SaveForSending(MessageInfo.Id, MessageInfo.FromAddressList(0).Address, addressList, message)
        End If

    End Sub

#End If

    ''' <summary>
    ''' Returns the trimmed value of the first header line whose name equals key, ignoring case, or
    ''' an empty string when no line starts with key followed directly by a colon.
    ''' </summary>
    Private Function GetHeader(ByVal headersString As String, ByVal key As String) As String
        ' Multiline lets ^ and $ match at each line's start and end, and .* stops at a newline, so
        ' only the header's first physical line is taken and folded continuation lines are left
        ' out. Key goes into the pattern unescaped, so any regex characters in it act as pattern
        ' syntax.
        Dim headerMatch As Match = Regex.Match(headersString, "^" & key & ":.*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If headerMatch.Success Then
            ' Skips the name and its colon, then trims. For "Subject: Hi\r\n" and key "Subject",
            ' the match is "Subject: Hi\r" because $ matches before \n; Substring(8) gives " Hi\r"
            ' and Trim leaves "Hi".
            Return headerMatch.Value.Substring(key.Length + 1).Trim
        Else
            ' A missing header and a header with an empty value both come back as "".
            Return ""
        End If

    End Function

End Class
