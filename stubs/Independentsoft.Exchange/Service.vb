' Stand-in for the Independentsoft EWS client: Service answers each call from the local mailbox store (see MailboxStore.vb).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Xml.Linq
Imports LocalMailboxStore

Namespace Independentsoft.Exchange

    ''' <summary>
    ''' Each call opens the store, checks the credentials against its accounts, the URL path (/ews/exchange.asmx) and the
    ''' request version against the store's version, and acts as the impersonated mailbox or else the account's own.
    ''' </summary>
    Public Class Service
        Public Property Url As String
        ''' <summary>
        ''' Timeout, KeepAlive, Proxy and Headers are stored but never read in this stub, which
        ''' makes no network call; the real client applies such settings to the HTTP requests it
        ''' sends to the Exchange Web Services URL.
        ''' </summary>
        Public Property Timeout As Integer = 100000
        Public Property KeepAlive As Boolean = True
        Public Property Proxy As IWebProxy
        Public ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property ExchangeImpersonation As Identity
        Public Property RequestServerVersion As RequestServerVersion = RequestServerVersion.Exchange2007_SP1
        Private ReadOnly _credential As NetworkCredential

        Public Sub New(url As String, credential As NetworkCredential)
            Me.Url = url
            _credential = credential
        End Sub

        Private Class Session
            Public Store As MailStore, Account As XElement, Mailbox As String
        End Class

        Private Shared ReadOnly MinimumVersions As New Dictionary(Of RequestServerVersion, Version) From {
            {RequestServerVersion.Exchange2007_SP1, New Version(8, 1)}, {RequestServerVersion.Exchange2010, New Version(14, 0)},
            {RequestServerVersion.Exchange2010_SP1, New Version(14, 1)}, {RequestServerVersion.Exchange2010_SP2, New Version(14, 2)},
            {RequestServerVersion.Exchange2013, New Version(15, 0)}, {RequestServerVersion.Exchange2013_SP1, New Version(15, 0, 847)},
            {RequestServerVersion.Exchange2016, New Version(15, 1)}}

        ''' <summary>
        ''' Each public call opens the local store afresh and checks the URL path, the credentials,
        ''' the version and the impersonation right here. The real client posts a SOAP request to
        ''' Url instead and leaves these checks to the server's reply.
        ''' </summary>
        Private Function Connect() As Session
            If Not New Uri(Url).AbsolutePath.TrimEnd("/"c).Equals("/ews/exchange.asmx", StringComparison.OrdinalIgnoreCase) Then
                Throw New WebException("The remote server returned an error: (404) Not Found.", WebExceptionStatus.ProtocolError)
            End If
            Dim s As New Session With {.Store = MailStore.Open()}
            s.Account = s.Store.Authenticate(_credential)
            If s.Account Is Nothing Then Throw New ServiceRequestException("The request failed. The remote server returned an error: (401) Unauthorized.")
            If s.Store.Version < MinimumVersions(RequestServerVersion) Then Throw New ServiceRequestException("The specified server version is invalid.")
            If ExchangeImpersonation Is Nothing Then
                s.Mailbox = MailStore.OwnMailbox(s.Account)
            Else
                s.Mailbox = ExchangeImpersonation.SmtpAddress
                If Not MailStore.CanAccess(s.Account, s.Mailbox) Then Throw New ServiceRequestException("The account does not have permission to impersonate the requested user.")
            End If
            Return s
        End Function

        Private Shared Function MailboxDir(s As Session, mailbox As String) As String
            If String.IsNullOrEmpty(mailbox) Then mailbox = s.Mailbox
            Dim d = s.Store.MailboxDir(mailbox)
            If d Is Nothing Then Throw New ServiceRequestException("The SMTP address has no mailbox associated with it.")
            If Not MailStore.CanAccess(s.Account, mailbox) Then Throw New ServiceRequestException("The specified folder could not be found in the store.")
            Return d
        End Function

        Private Shared Function FolderDir(s As Session, folder As FolderId) As String
            Dim parts = folder.Id.Split({"|"c}, 2)
            Return MailStore.SubDir(MailboxDir(s, parts(0)), parts(1))
        End Function

        Private Shared Function FindStoreItem(s As Session, id As String) As StoreItem
            Dim it = s.Store.FindItem(id)
            If it Is Nothing Then Throw New ServiceRequestException("The specified object was not found in the store.")
            MailboxDir(s, it.Mailbox)
            Return it
        End Function

#Region "store item <-> typed item"
        Private Shared Function IsSimple(t As Type) As Boolean
            Return t Is GetType(String) OrElse t Is GetType(DateTime) OrElse t Is GetType(Integer) OrElse t Is GetType(Boolean) OrElse t.IsEnum
        End Function

        Friend Shared Function ToItem(s As StoreItem) As Item
            Dim cls = If(s("ItemClass"), "IPM.Note")
            ' Items whose class starts with IPM.Appointment or IPM.Task come back as a bare Item
            ' in this stub, whereas the real library returns them as its own appointment and task
            ' types.
            Dim it As Item = If(cls.StartsWith("IPM.Contact", StringComparison.OrdinalIgnoreCase), New Contact(),
                If(cls.StartsWith("IPM.Appointment", StringComparison.OrdinalIgnoreCase) OrElse cls.StartsWith("IPM.Task", StringComparison.OrdinalIgnoreCase), New Item(), CType(New Message(), Item)))
            For Each pi In it.GetType().GetProperties().Where(Function(p) p.CanWrite AndAlso IsSimple(p.PropertyType))
                Dim v = s(pi.Name)
                If v Is Nothing Then Continue For
                Dim t = pi.PropertyType
                Dim o As Object = If(t Is GetType(DateTime), DateTime.Parse(v, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind),
                    If(t.IsEnum, [Enum].Parse(t, v, True), Convert.ChangeType(v, t, CultureInfo.InvariantCulture)))
                pi.SetValue(it, o)
            Next
            it.ItemId = New ItemId(s.Id)
            If s("Body") IsNot Nothing Then it.Body = New Body(s("Body"), CType([Enum].Parse(GetType(BodyType), If(s("BodyType"), "Text"), True), BodyType))
            Dim m = TryCast(it, Message)
            If m IsNot Nothing Then
                m.Attachments.AddRange(s.Attachments.Select(Function(a) New AttachmentInfo With {.Id = s.Id & "." & a.Id, .Name = a.Name, .ContentType = a.ContentType}))
                m.InternetMessageHeaders.AddRange(s.Headers.Select(Function(h) New InternetMessageHeader(h.Key, h.Value)))
            End If
            Return it
        End Function

        Private Shared Function FromItem(it As Item) As StoreItem
            Dim s As New StoreItem
            For Each pi In it.GetType().GetProperties().Where(Function(p) p.CanWrite AndAlso IsSimple(p.PropertyType))
                Dim v = pi.GetValue(it)
                If v Is Nothing OrElse (TypeOf v Is DateTime AndAlso CDate(v) = DateTime.MinValue) Then Continue For
                s(pi.Name) = If(TypeOf v Is DateTime, CDate(v).ToUniversalTime().ToString("o"), Convert.ToString(v, CultureInfo.InvariantCulture))
            Next
            If it.Body IsNot Nothing Then s("Body") = it.Body.Text : s("BodyType") = it.Body.Type.ToString()
            Return s
        End Function
#End Region

        Public Function FindFolder(parentFolder As StandardFolder) As FindFolderResponse
            Return FindFolder(parentFolder, Nothing)
        End Function

        ''' <summary>The direct sub-folders of the acting mailbox's standard folder that match the restriction.</summary>
        Public Function FindFolder(parentFolder As StandardFolder, restriction As Restriction) As FindFolderResponse
            Dim s = Connect()
            Dim parent As New StandardFolderId(parentFolder, Nothing)
            Dim dir = FolderDir(s, parent)
            Dim folders = If(Directory.Exists(dir), Directory.GetDirectories(dir), {}).Select(Function(d) MakeFolder(s, d)).
                Where(Function(f) restriction Is Nothing OrElse restriction.IsMatch(Function(n) If(n = "FolderClass", f.FolderClass, If(n = "DisplayName", f.DisplayName, Nothing)))).ToList()
            Dim v = s.Store.Version
            Dim info As New ServerVersionInfo With {.MajorVersion = v.Major, .MinorVersion = v.Minor, .MajorBuildNumber = Math.Max(0, v.Build), .MinorBuildNumber = Math.Max(0, v.Revision)}
            Dim xml As New XElement("FindFolderResponse", New XElement("ServerVersionInfo", New XAttribute("MajorVersion", info.MajorVersion),
                New XAttribute("MinorVersion", info.MinorVersion), New XAttribute("MajorBuildNumber", info.MajorBuildNumber), New XAttribute("MinorBuildNumber", info.MinorBuildNumber)),
                New XElement("Folders", folders.Select(Function(f) New XElement("Folder", New XAttribute("DisplayName", f.DisplayName), New XAttribute("FolderClass", f.FolderClass)))))
            Return New FindFolderResponse With {.Folders = folders, .ServerVersionInfo = info, .XmlMessage = xml.ToString()}
        End Function

        Private Shared Function MakeFolder(s As Session, dir As String) As Folder
            Dim rel = dir.Substring(s.Store.Root.Length + 1).Split(Path.DirectorySeparatorChar)
            Dim name = Path.GetFileName(dir)
            Return New Folder With {.DisplayName = name, .FolderId = New FolderId(rel(0) & "|" & String.Join("/", rel.Skip(1))),
                .FolderClass = If(rel.Length > 1 AndAlso rel(1).Equals("Contacts", StringComparison.OrdinalIgnoreCase), "IPF.Contact", "IPF.Note"),
                .TotalCount = If(Directory.Exists(dir), Directory.GetFiles(dir, "*.xml").Length, 0)}
        End Function

        Public Function GetFolder(folderId As FolderId) As Folder
            Dim s = Connect()
            Return MakeFolder(s, FolderDir(s, folderId))
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), restriction As Restriction, view As IndexedPageView) As FindItemResponse
            Return FindItem(New StandardFolderId(folder, Nothing), propertyPaths, restriction, view)
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), restriction As Restriction) As FindItemResponse
            Return FindItem(New StandardFolderId(folder, Nothing), propertyPaths, restriction, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), restriction As Restriction) As FindItemResponse
            Return FindItem(folderId, propertyPaths, restriction, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), view As IndexedPageView) As FindItemResponse
            Return FindItem(folderId, propertyPaths, Nothing, view)
        End Function

        ''' <summary>Matching items, newest first; a page view returns its slice and the offset after it.</summary>
        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), restriction As Restriction, view As IndexedPageView) As FindItemResponse
            ' propertyPaths is ignored here, so every simple property found in the store is filled
            ' in for each item. A real EWS FindItem returns only the properties that were
            ' requested.
            Dim s = Connect()
            Dim all = s.Store.LoadItems(FolderDir(s, folderId)).Where(Function(i) restriction Is Nothing OrElse restriction.IsMatch(Function(n) i(n))).
                OrderByDescending(Function(i) i("DateTimeCreated"), StringComparer.Ordinal).ThenBy(Function(i) i.Id).ToList()
            Dim start = 0, count = all.Count
            If view IsNot Nothing Then
                start = If(view.BasePoint = IndexBasePoint.Beginning, view.Offset, Math.Max(0, all.Count - view.Offset - view.MaxEntriesReturned))
                count = Math.Max(0, Math.Min(view.MaxEntriesReturned, all.Count - start))
            End If
            Dim page = all.Skip(start).Take(count).Select(Function(i) ToItem(i)).ToList()
            Return New FindItemResponse With {.Items = page, .IndexedPagingOffset = start + page.Count, .TotalItemsInView = all.Count}
        End Function

        Public Function GetMessage(itemId As ItemId) As Message
            Dim m = TryCast(ToItem(FindStoreItem(Connect(), itemId.Id)), Message)
            If m Is Nothing Then Throw New ServiceRequestException("The item is not a message.")
            Return m
        End Function

        Public Function GetContact(itemId As ItemId) As Contact
            Dim c = TryCast(ToItem(FindStoreItem(Connect(), itemId.Id)), Contact)
            If c Is Nothing Then Throw New ServiceRequestException("The item is not a contact.")
            Return c
        End Function

        ''' <summary>Attachment ids are "item id.attachment id".</summary>
        Public Function GetAttachment(attachmentId As String) As Attachment
            Dim parts = If(attachmentId, "").Split("."c)
            Dim a = If(parts.Length = 2, FindStoreItem(Connect(), parts(0)).Attachments.FirstOrDefault(Function(x) x.Id = parts(1)), Nothing)
            If a Is Nothing Then Throw New ServiceRequestException("The specified attachment was not found.")
            Dim result As Attachment = If(a.Item IsNot Nothing, New ItemAttachment With {.Item = ToItem(a.Item)}, CType(New FileAttachment With {.Content = a.Data}, Attachment))
            result.Name = a.Name : result.ContentType = a.ContentType : result.ContentId = a.ContentId : result.IsInline = a.IsInline
            Return result
        End Function

        Public Function CreateItem(item As Item, parentFolderId As FolderId) As ItemId
            Dim s = Connect()
            Dim si = FromItem(item)
            si.FolderPath = FolderDir(s, parentFolderId)
            If TypeOf item Is Message AndAlso si("ReceivedTime") Is Nothing Then si("ReceivedTime") = DateTime.UtcNow.ToString("o")
            s.Store.Save(si)
            Return New ItemId(si.Id)
        End Function

        Public Function UpdateItem(itemId As ItemId, [property] As [Property]) As ItemId
            Return UpdateItem(itemId, New List(Of [Property]) From {[property]})
        End Function

        ''' <summary>Named properties of the InternetHeaders set become internet headers; bodies are kept as one body and its type plus the RTF body.</summary>
        Public Function UpdateItem(itemId As ItemId, properties As IList(Of [Property])) As ItemId
            Dim s = Connect()
            Dim it = FindStoreItem(s, itemId.Id)
            For Each p In properties
                Dim pn = TryCast(p.Path, PropertyName)
                Dim text = If(TypeOf p.Value Is Byte(), System.Text.Encoding.UTF8.GetString(DirectCast(p.Value, Byte())), Convert.ToString(p.Value, CultureInfo.InvariantCulture))
                If pn IsNot Nothing AndAlso pn.PropertySet = StandardPropertySet.InternetHeaders Then
                    it.SetHeader(pn.Name, text)
                ElseIf pn IsNot Nothing Then
                    it.Ext(pn.PropertySet.ToString() & "|" & pn.Name) = text
                Else
                    Select Case p.Path.Name
                        Case "Body"
                            Dim b = DirectCast(p.Value, Body)
                            it("Body") = b.Text : it("BodyType") = b.Type.ToString()
                        Case "BodyPlainText" : it("Body") = text : it("BodyType") = "Text"
                        Case "BodyHtmlText" : it("Body") = text : it("BodyType") = "Html"
                        Case "BodyRtf" : it("BodyRtf") = Convert.ToBase64String(DirectCast(p.Value, Byte()))
                        Case "ItemId", "LastModifiedTime", "DateTimeCreated" : Throw New ServiceRequestException("The property " & p.Path.Name & " is read-only.")
                        Case Else
                            it(p.Path.Name) = If(TypeOf p.Value Is DateTime, CDate(p.Value).ToUniversalTime().ToString("o"), text)
                    End Select
                End If
            Next
            s.Store.Save(it)
            Return New ItemId(it.Id)
        End Function

        Public Function CreateAttachment(attachment As FileAttachment, parentItemId As ItemId) As AttachmentInfo
            Dim s = Connect()
            Dim it = FindStoreItem(s, parentItemId.Id)
            Dim a As New StoreAttachment With {.Id = Guid.NewGuid().ToString("N"), .Name = attachment.Name, .ContentType = attachment.ContentType,
                .ContentId = attachment.ContentId, .IsInline = attachment.IsInline, .Data = If(attachment.Content, {})}
            it.Attachments.Add(a)
            s.Store.Save(it)
            Return New AttachmentInfo With {.Id = it.Id & "." & a.Id, .Name = a.Name, .ContentType = a.ContentType}
        End Function

        Public Function DeleteItem(itemId As ItemId, deleteType As DeleteType) As Response
            Dim s = Connect()
            Dim it = FindStoreItem(s, itemId.Id)
            Dim deleted = MailStore.SubDir(s.Store.MailboxDir(it.Mailbox), "DeletedItems")
            ' A SoftDelete removes the item outright in this stub, the same as HardDelete.
            ' Exchange instead keeps a soft-deleted item recoverable and only purges it for a
            ' HardDelete.
            If deleteType = DeleteType.MoveToDeletedItems AndAlso Not String.Equals(it.FolderPath, deleted, StringComparison.OrdinalIgnoreCase) Then
                s.Store.Move(it, deleted)
            Else
                s.Store.Delete(it)
            End If
            Return New Response()
        End Function

        ''' <summary>Mailboxes whose address or display name contain the text (or the acting mailbox's contacts).</summary>
        Public Function ResolveNames(unresolvedEntry As String, searchScope As ResolveNamesSearchScope) As ResolveNamesResponse
            Dim s = Connect()
            Dim key = If(unresolvedEntry, "").Trim()
            If key.StartsWith("smtp:", StringComparison.OrdinalIgnoreCase) Then key = key.Substring(5)
            Dim found As New List(Of Resolution)
            If searchScope = ResolveNamesSearchScope.DirectoryOnly Then
                For Each mb In s.Store.Mailboxes()
                    Dim name = s.Store.DisplayName(mb)
                    If mb.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 OrElse name.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        found.Add(New Resolution With {.Mailbox = New Mailbox(mb) With {.Name = name}})
                    End If
                Next
            Else
                For Each c In s.Store.LoadItems(FolderDir(s, New StandardFolderId(StandardFolder.Contacts, Nothing))).Select(Function(i) TryCast(ToItem(i), Contact))
                    If c IsNot Nothing AndAlso {c.DisplayName, c.Email1Address}.Any(Function(v) v IsNot Nothing AndAlso v.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0) Then
                        found.Add(New Resolution With {.Contact = c})
                    End If
                Next
            End If
            If found.Count = 0 OrElse key = "" Then Throw New ServiceRequestException("No results were found.")
            Return New ResolveNamesResponse With {.Resolutions = found}
        End Function
    End Class
End Namespace
