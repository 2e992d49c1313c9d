' Delivers messages through an Exchange 2007 server's pickup directory. Submit(SendMessageItem)
' parses the To and Cc headers with the Exchange MIME library and moves every envelope TO
' recipient that neither header names into a Bcc header on the message. It then serializes the
' message and passes the bytes and the remaining TO list to the byte-array Submit. That Submit
' reuses WriteMessageToTempPath without dot-stuffing and moves the file into the server's pickup
' directory.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core
Imports System.IO
Imports GALVENO.MailPolicy.Core.Logging
Imports Mime = Microsoft.Exchange.Data.Mime

Friend Class Exchange2007PickupMessageSender
    Implements IMessageSender

    Public Shared Log As ILogger = LogManager.GetLogger("Exchange2007PickupMessageSender")

    Private _controller As ADController
    Private _server As ADExchangeServer2007

    Public Event MessageSent As EventHandler

    Public Sub New(ByVal controller As ADController, ByVal server As ADExchangeServer2007)
        _controller = controller
        _server = server
    End Sub

    Protected Sub OnMessageSent(ByVal e As EventArgs)
        RaiseEvent MessageSent(Me, e)
    End Sub

    Public Sub Submit(ByVal message() As Byte, ByVal sender As IAddressItem, ByVal [TO] As System.Collections.Generic.IEnumerable(Of IAddressItem), ByVal CC As System.Collections.Generic.IEnumerable(Of IAddressItem), ByVal BCC As System.Collections.Generic.IEnumerable(Of IAddressItem))
        Log.Debug("Sending message")

        Dim filePath As String = Exchange2003PickupMessageSender.WriteMessageToTempPath(message, [TO], CC, BCC, False)
        Dim fileName As String = New System.IO.FileInfo(filePath).Name

        Log.Debug($"Move generated message from ""{filePath}"" to pickup directory ""{_server.PickupDirectory}""")

        File.Move(filePath, _server.PickupDirectory & "\" & fileName)

        ServerDb.IncrementSentMessagesCounter()
    End Sub

    ''' <summary>
    ''' A missing or empty header yields an empty list. The parser accepts square-bracketed
    ''' addresses, and it skips items that are not a MimeRecipient as well as recipients with no
    ''' email.
    ''' </summary>
    Private Function GetRecipients(ByVal headerName As String, ByVal headerValue As String) As List(Of AddressItem)
        Dim result As New List(Of AddressItem)
        If String.IsNullOrEmpty(headerValue) Then Return result
        Dim header As Mime.AddressHeader = Mime.AddressHeader.Parse(headerName, headerValue, Mime.AddressParserFlags.AllowSquareBrackets)
        For Each hItem As Mime.AddressItem In header
            Dim hRcp As Mime.MimeRecipient = TryCast(hItem, Mime.MimeRecipient)
            If hRcp IsNot Nothing AndAlso Not String.IsNullOrEmpty(hRcp.Email) Then
                Dim rcp As New AddressItem(hRcp.Email)
                rcp.DisplayName = hRcp.DisplayName
                result.Add(rcp)
            End If
        Next
        Return result
    End Function

    Public Sub Submit(sendItem As SendMessageItem) Implements IMessageSender.Submit
        If TypeOf sendItem.Message IsNot MimeMessage AndAlso TypeOf sendItem.Message IsNot TnefMessage Then
            sendItem.Message = MimeMessage.Create(sendItem.Message)
        End If

        Dim headerTOVal As List(Of AddressItem) = GetRecipients("TO", sendItem.Message.GetHeaderValue("TO"))
        Dim headerCCVal As List(Of AddressItem) = GetRecipients("CC", sendItem.Message.GetHeaderValue("CC"))

        Dim bccheaders As New List(Of IAddressItem)
        Dim resultTOItems As New List(Of IAddressItem)(sendItem.TO)
        For Each rcp In sendItem.TO.ToList
            ' Emails are compared ignoring case. Example: envelope TO a@x and b@x with header "To:
            ' A@X" keeps a@x in resultTOItems and moves b@x to bccheaders.
            If Not headerTOVal.Any(Function(f) String.Compare(f.Email, rcp.Email, True) = 0) AndAlso
                Not headerCCVal.Any(Function(f) String.Compare(f.Email, rcp.Email, True) = 0) Then

                resultTOItems.Remove(rcp)
                bccheaders.Add(rcp)
            End If
        Next

        ' A Bcc header is written only when some envelope TO recipient is missing from both To and
        ' Cc.
        If bccheaders.Count > 0 Then
            Dim hdr As New Mime.AddressHeader("Bcc")
            For Each rcpt In bccheaders
                hdr.AppendChild(New Mime.MimeRecipient(rcpt.DisplayName, rcpt.Email))
            Next

            Using msheader As New MemoryStream
                hdr.WriteTo(msheader)
                msheader.Flush()

                Dim val As String = System.Text.Encoding.ASCII.GetString(msheader.ToArray())
                ' WriteTo emits "Bcc: value"; adding 1 to the index of ": " keeps everything from
                ' the space onward, and that text becomes the message's Bcc value.
                val = val.Substring(val.IndexOf(": ") + 1)
                sendItem.Message.SetHeaderValue("Bcc", val)
            End Using
        End If

        Using ms As New MemoryStream
            sendItem.Message.WriteTo(ms)

            ' Only TO recipients named in the To or Cc header stay as TO X-Receiver lines; the CC
            ' and BCC envelope lists pass through unchanged.
            Submit(ms.ToArray(),
                   sendItem.Sender,
                   resultTOItems,
                   sendItem.CC,
                   sendItem.BCC)
        End Using
    End Sub

    Public Sub TestConnection() Implements IMessageSender.TestConnection
        Using hubEntry = _controller.GetDirectoryEntry(_server.DistinguishedName)
            ' CType throws if the reloaded directory object is not an ADExchangeServer2007.
            _server = CType(ADExchangeServer.GetExchangeServer(hubEntry, _controller.ADCache, hubEntry.GetObjectGuid()), ADExchangeServer2007)
        End Using
    End Sub
End Class
