' Stand-in for the Microsoft Graph service: answers the SDK stand-in's requests from the local mailbox store shared with the EWS stand-in.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports LocalMailboxStore
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Graph

    ''' <summary>
    ''' Answers Graph mail requests from a local mailbox store. HandleAsync checks the bearer token
    ''' with CheckToken, splits the path into segments and routes three cases: listing a folder's
    ''' messages, with $filter compiled by ParseFilter and $select applied in ToJson; patching a
    ''' message; and adding a file attachment. Changes are written back through the store's Save,
    ''' and errors are thrown as ServiceException carrying Graph-style codes.
    ''' </summary>
    Friend Module GraphServer
        ''' <summary>Graph message property names and the store properties they read.</summary>
        Private ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"subject", "Subject"}, {"internetMessageId", "InternetMessageId"}, {"sentDateTime", "SentTime"}, {"receivedDateTime", "ReceivedTime"},
            {"lastModifiedDateTime", "LastModifiedTime"}, {"createdDateTime", "DateTimeCreated"}, {"importance", "Importance"}, {"conversationTopic", "ConversationTopic"}}

        Private ReadOnly WellKnownFolders As String() = {"Inbox", "Drafts", "SentItems", "DeletedItems", "Outbox"}

        Private Function Fail(status As HttpStatusCode, code As String, message As String) As ServiceException
            Return New ServiceException(status, code, message)
        End Function

        ''' <summary>Routes: GET users/{mb}/mailFolders/{folder}/messages, PATCH users/{mb}/messages/{id}, POST users/{mb}/messages/{id}/attachments.</summary>
        Public Async Function HandleAsync(request As HttpRequestMessage) As Task(Of JToken)
            Dim auth = request.Headers.Authorization
            If auth Is Nothing OrElse auth.Scheme <> "Bearer" OrElse String.IsNullOrEmpty(auth.Parameter) Then Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "Access token is empty.")
            Dim store = MailStore.Open()
            CheckToken(store, auth.Parameter)
            Dim body = If(request.Content Is Nothing, Nothing, JObject.Parse(Await request.Content.ReadAsStringAsync()))
            Dim seg = request.RequestUri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
            ' The first segment is never checked, and only users/{mb} paths are routed, whereas
            ' Graph rejects unknown API versions and also serves me/ paths.
            If seg.Length < 4 OrElse seg(1) <> "users" Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Unsupported request: " & request.RequestUri.AbsolutePath)
            Dim mbDir = store.MailboxDir(seg(2))
            If mbDir Is Nothing Then Throw Fail(HttpStatusCode.NotFound, "ErrorInvalidUser", "The requested user '" & seg(2) & "' is invalid.")
            Dim method = request.Method.Method
            If method = "GET" AndAlso seg.Length = 6 AndAlso seg(3) = "mailFolders" AndAlso seg(5) = "messages" Then
                ' Only these five well-known names are accepted, while Graph also takes folder ids
                ' and other well-known names such as JunkEmail or Archive.
                Dim folder = WellKnownFolders.FirstOrDefault(Function(f) f.Equals(seg(4), StringComparison.OrdinalIgnoreCase))
                If folder Is Nothing Then Throw Fail(HttpStatusCode.NotFound, "ErrorInvalidIdMalformed", "Id is malformed.")
                Dim query = Query0(request.RequestUri.Query)
                Dim test = If(query.ContainsKey("$filter"), ParseFilter(query("$filter")), Function(i As StoreItem) True)
                Dim selected = If(query.ContainsKey("$select"), query("$select").Split(","c).Select(Function(s) s.Trim()).ToList(), Nothing)
                Dim items = store.LoadItems(MailStore.SubDir(mbDir, folder)).Where(test).OrderByDescending(Function(i) i("DateTimeCreated"), StringComparer.Ordinal)
                ' Every matching message comes back in one value array with no @odata.nextLink,
                ' whereas Graph pages this list, ten messages per page by default.
                Return New JObject(New JProperty("value", New JArray(items.Select(Function(i) ToJson(i, selected)))))
            End If
            If seg.Length < 5 OrElse seg(3) <> "messages" Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Unsupported request: " & request.RequestUri.AbsolutePath)
            Dim it = store.FindItem(seg(4))
            If it Is Nothing OrElse Not it.Mailbox.Equals(IO.Path.GetFileName(mbDir), StringComparison.OrdinalIgnoreCase) Then
                Throw Fail(HttpStatusCode.NotFound, "ErrorItemNotFound", "The specified object was not found in the store.")
            End If
            If method = "PATCH" AndAlso seg.Length = 5 Then
                If body("subject") IsNot Nothing Then it("Subject") = CStr(body("subject"))
                If body("importance") IsNot Nothing Then it("Importance") = CultureInfo.InvariantCulture.TextInfo.ToTitleCase(CStr(body("importance")))
                If body("body") IsNot Nothing Then
                    it("Body") = CStr(body("body")("content"))
                    it("BodyType") = If(String.Equals(CStr(body("body")("contentType")), "html", StringComparison.OrdinalIgnoreCase), "Html", "Text")
                End If
                store.Save(it)
                Return ToJson(it, Nothing)
            End If
            If method = "POST" AndAlso seg.Length = 6 AndAlso seg(5) = "attachments" Then
                ' Only file attachments are accepted, while Graph also takes item and reference
                ' attachments; no size limit is enforced here, whereas Graph refuses attachments
                ' of 3 MB or more on this call.
                If CStr(body("@odata.type")) <> "#microsoft.graph.fileAttachment" Then Throw Fail(HttpStatusCode.BadRequest, "ErrorInvalidAttachmentType", "Only file attachments are supported here.")
                Dim a As New StoreAttachment With {.Id = Guid.NewGuid().ToString("N"), .Name = CStr(body("name")), .ContentType = CStr(body("contentType")),
                    .ContentId = CStr(body("contentId")), .IsInline = If(CType(body("isInline"), Boolean?), False), .Data = Convert.FromBase64String(If(CStr(body("contentBytes")), ""))}
                it.Attachments.Add(a)
                store.Save(it)
                Return New JObject(New JProperty("@odata.type", "#microsoft.graph.fileAttachment"), New JProperty("id", it.Id & "." & a.Id), New JProperty("name", a.Name),
                    New JProperty("contentType", a.ContentType), New JProperty("contentId", a.ContentId), New JProperty("isInline", a.IsInline), New JProperty("size", a.Data.Length))
            End If
            Throw Fail(HttpStatusCode.MethodNotAllowed, "BadRequest", "Unsupported request: " & method & " " & request.RequestUri.AbsolutePath)
        End Function

        Private Function Query0(q As String) As Dictionary(Of String, String)
            Return q.TrimStart("?"c).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="c}, 2)).
                ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) If(p.Length > 1, Uri.UnescapeDataString(p(1).Replace("+", " ")), ""))
        End Function

        Private Function ToJson(it As StoreItem, selected As List(Of String)) As JObject
            Dim o As New JObject(New JProperty("id", it.Id))
            For Each f In Fields
                If it(f.Value) Is Nothing Then Continue For
                o(f.Key) = If(f.Key.EndsWith("DateTime"), CType(DateTimeOffset.Parse(it(f.Value), CultureInfo.InvariantCulture).ToUniversalTime(), JToken), it(f.Value))
            Next
            If it("Importance") IsNot Nothing Then o("importance") = it("Importance").ToLowerInvariant()
            If it("Body") IsNot Nothing Then o("body") = New JObject(New JProperty("contentType", If(it("BodyType") = "Html", "html", "text")), New JProperty("content", it("Body")))
            o("toRecipients") = New JArray(Regex.Matches(If(it("To"), ""), "(?:""?([^""<;,]*)""?\s*<)?([^<>;,\s]+@[^<>;,\s]+)>?").Cast(Of Match)().
                Select(Function(m) New JObject(New JProperty("emailAddress", New JObject(New JProperty("name", If(m.Groups(1).Value.Trim() = "", m.Groups(2).Value, m.Groups(1).Value.Trim())), New JProperty("address", m.Groups(2).Value))))))
            o("hasAttachments") = it.Attachments.Count > 0
            If selected IsNot Nothing Then
                For Each p In o.Properties().ToList()
                    If p.Name <> "id" AndAlso Not selected.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then p.Remove()
                Next
            End If
            Return o
        End Function

        ''' <summary>
        ''' The token must be a JWT for graph.microsoft.com that has not expired; when store.xml lists &lt;app clientId tenant secret&gt;
        ''' entries, its appid (and tenant) must be listed and its HS256 signature must verify with that app's secret.
        ''' </summary>
        Private Sub CheckToken(store As MailStore, token As String)
            Dim parts = token.Split("."c)
            Dim claims As JObject = Nothing
            Try
                claims = JObject.Parse(Encoding.UTF8.GetString(FromB64(parts(1))))
            Catch ex As Exception
                Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "CompactToken parsing failed.")
            End Try
            If parts.Length <> 3 Then Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "CompactToken parsing failed.")
            If Not CStr(claims("aud")).StartsWith("https://graph.microsoft.com") Then Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "Invalid audience.")
            ' Only exp is checked, so a token whose nbf lies in the future still passes, unlike
            ' Graph.
            If CLng(claims("exp")) < DateTimeOffset.UtcNow.ToUnixTimeSeconds() Then Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "Lifetime validation failed, the token is expired.")
            Dim apps = store.Config.Elements("app").ToList()
            ' With no app entries configured, any unexpired token with a Graph audience is
            ' accepted without checking its signature, whereas Graph always verifies tokens
            ' against the Microsoft identity platform's signing keys.
            If apps.Count = 0 Then Return
            Dim app = apps.FirstOrDefault(Function(a) CStr(a.Attribute("clientId")) = CStr(claims("appid")) AndAlso
                (String.IsNullOrEmpty(CStr(a.Attribute("tenant"))) OrElse String.Equals(CStr(a.Attribute("tenant")), CStr(claims("tid")), StringComparison.OrdinalIgnoreCase)))
            If app Is Nothing Then Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "The application is not registered in this tenant.")
            ' The signature is checked as HS256 with the app's shared secret, whereas Graph access
            ' tokens are RS256-signed by Microsoft and verified with its published public keys.
            Using h As New HMACSHA256(Encoding.UTF8.GetBytes(CStr(app.Attribute("secret"))))
                If Not h.ComputeHash(Encoding.ASCII.GetBytes(parts(0) & "." & parts(1))).SequenceEqual(FromB64(parts(2))) Then
                    Throw Fail(HttpStatusCode.Unauthorized, "InvalidAuthenticationToken", "Access token validation failure: invalid signature.")
                End If
            End Using
        End Sub

        Private Function FromB64(s As String) As Byte()
            s = s.Replace("-"c, "+"c).Replace("_"c, "/"c)
            Return Convert.FromBase64String(s & New String("="c, (4 - s.Length Mod 4) Mod 4))
        End Function

#Region "$filter"
        ''' <summary>OData filter: comparisons (eq ne gt ge lt le), contains/startswith/endswith, not, and, or, parentheses.</summary>
        Private Function ParseFilter(text As String) As Func(Of StoreItem, Boolean)
            Dim tokens = Regex.Matches(text, "'(?:[^']|'')*'|\(|\)|,|[^\s(),']+").Cast(Of Match)().Select(Function(m) m.Value).ToList()
            Dim pos = 0
            Dim peek = Function() If(pos < tokens.Count, tokens(pos), "")
            Dim take = Function()
                           If pos >= tokens.Count Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Invalid filter clause: " & text)
                           pos += 1
                           Return tokens(pos - 1)
                       End Function
            Dim orExpr As Func(Of Func(Of StoreItem, Boolean)) = Nothing
            Dim field = Function(name As String) As String
                            If name.Equals("id", StringComparison.OrdinalIgnoreCase) Then Return "Id"
                            If Not Fields.ContainsKey(name) Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Could not find a property named '" & name & "' on type 'microsoft.graph.message'.")
                            Return Fields(name)
                        End Function
            Dim valueOf = Function(it As StoreItem, f As String) If(f = "Id", it.Id, it(f))
            Dim literal = Function(t As String) If(t.StartsWith("'"), t.Substring(1, t.Length - 2).Replace("''", "'"), t)
            Dim primary As Func(Of Func(Of StoreItem, Boolean)) = Nothing
            primary = Function() As Func(Of StoreItem, Boolean)
                              Dim t = take()
                              If t = "(" Then
                                  Dim inner = orExpr()
                                  If take() <> ")" Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Invalid filter clause: " & text)
                                  Return inner
                              End If
                              If t.Equals("not", StringComparison.OrdinalIgnoreCase) Then
                                  Dim inner = primary()
                                  Return Function(i) Not inner(i)
                              End If
                              If peek() = "(" Then
                                  take()
                                  Dim f = field(take()) : take()
                                  Dim v = literal(take())
                                  If take() <> ")" Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Invalid filter clause: " & text)
                                  Select Case t.ToLowerInvariant()
                                      Case "contains" : Return Function(i) If(valueOf(i, f), "").IndexOf(v, StringComparison.OrdinalIgnoreCase) >= 0
                                      Case "startswith" : Return Function(i) If(valueOf(i, f), "").StartsWith(v, StringComparison.OrdinalIgnoreCase)
                                      Case "endswith" : Return Function(i) If(valueOf(i, f), "").EndsWith(v, StringComparison.OrdinalIgnoreCase)
                                  End Select
                                  Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Unknown function '" & t & "'.")
                              End If
                              Dim fld = field(t), op = take().ToLowerInvariant(), raw = take()
                              Dim lit = literal(raw), isDate = Not raw.StartsWith("'") AndAlso Regex.IsMatch(raw, "^\d{4}-\d\d-\d\dT")
                              Return Function(i)
                                         Dim s = valueOf(i, fld)
                                         If s Is Nothing Then Return op = "ne"
                                         Dim c = If(isDate, DateTimeOffset.Parse(s, CultureInfo.InvariantCulture).CompareTo(DateTimeOffset.Parse(lit, CultureInfo.InvariantCulture)),
                                                    String.Compare(s, lit, StringComparison.OrdinalIgnoreCase))
                                         Select Case op
                                             Case "eq" : Return c = 0
                                             Case "ne" : Return c <> 0
                                             Case "gt" : Return c > 0
                                             Case "ge" : Return c >= 0
                                             Case "lt" : Return c < 0
                                             Case "le" : Return c <= 0
                                         End Select
                                         Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Unknown operator '" & op & "'.")
                                     End Function
                          End Function
            Dim andExpr = Function() As Func(Of StoreItem, Boolean)
                              Dim left = primary()
                              While peek().Equals("and", StringComparison.OrdinalIgnoreCase)
                                  take()
                                  Dim l = left, r = primary()
                                  left = Function(i) l(i) AndAlso r(i)
                              End While
                              Return left
                          End Function
            orExpr = Function()
                         Dim left = andExpr()
                         While peek().Equals("or", StringComparison.OrdinalIgnoreCase)
                             take()
                             Dim l = left, r = andExpr()
                             left = Function(i) l(i) OrElse r(i)
                         End While
                         Return left
                     End Function
            Dim result = orExpr()
            If pos < tokens.Count Then Throw Fail(HttpStatusCode.BadRequest, "BadRequest", "Invalid filter clause: " & text)
            Return result
        End Function
#End Region
    End Module
End Namespace
