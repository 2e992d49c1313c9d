' Stand-in mailbox store shared by the EWS and Graph stand-ins: one folder per mailbox, one XML file per item.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Linq

Namespace LocalMailboxStore

    Friend Class StoreAttachment
        Public Id, Name, ContentType, ContentId As String
        Public IsInline As Boolean
        Public Data As Byte()
        Public Item As StoreItem
    End Class

    ''' <summary>An item file: &lt;p n=""&gt; properties, &lt;header n=""&gt; internet headers, &lt;ext set="" n=""&gt; named properties, attachments.</summary>
    Friend Class StoreItem
        Public Id, Mailbox, FolderPath As String
        Public ReadOnly Props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Headers As New List(Of KeyValuePair(Of String, String))
        Public ReadOnly Ext As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Attachments As New List(Of StoreAttachment)

        Default Public Property Value(name As String) As String
            Get
                Dim v As String = Nothing
                Props.TryGetValue(name, v)
                Return v
            End Get
            Set(v As String)
                If v Is Nothing Then Props.Remove(name) Else Props(name) = v
            End Set
        End Property

        Public Sub SetHeader(name As String, v As String)
            Dim i = Headers.FindIndex(Function(h) String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then Headers(i) = New KeyValuePair(Of String, String)(name, v) Else Headers.Add(New KeyValuePair(Of String, String)(name, v))
        End Sub

        Public Shared Function FromXml(e As XElement) As StoreItem
            Dim it As New StoreItem With {.Id = CStr(e.Attribute("id"))}
            For Each p In e.Elements("p") : it.Props(CStr(p.Attribute("n"))) = p.Value : Next
            For Each h In e.Elements("header") : it.Headers.Add(New KeyValuePair(Of String, String)(CStr(h.Attribute("n")), h.Value)) : Next
            For Each x In e.Elements("ext") : it.Ext(CStr(x.Attribute("set")) & "|" & CStr(x.Attribute("n"))) = x.Value : Next
            For Each a In e.Elements("attachment")
                Dim inner = a.Element("item")
                it.Attachments.Add(New StoreAttachment With {.Id = CStr(a.Attribute("id")), .Name = CStr(a.Attribute("name")),
                    .ContentType = CStr(a.Attribute("contentType")), .ContentId = CStr(a.Attribute("contentId")),
                    .IsInline = CBool(If(CStr(a.Attribute("inline")), "false")),
                    .Item = If(inner Is Nothing, Nothing, FromXml(inner)), .Data = If(inner Is Nothing, Convert.FromBase64String(a.Value), Nothing)})
            Next
            Return it
        End Function

        Public Function ToXml() As XElement
            Dim e As New XElement("item", New XAttribute("id", Id))
            For Each p In Props : e.Add(New XElement("p", New XAttribute("n", p.Key), p.Value)) : Next
            For Each h In Headers : e.Add(New XElement("header", New XAttribute("n", h.Key), h.Value)) : Next
            For Each x In Ext
                Dim k = x.Key.Split({"|"c}, 2)
                e.Add(New XElement("ext", New XAttribute("set", k(0)), New XAttribute("n", k(1)), x.Value))
            Next
            For Each a In Attachments
                Dim ae As New XElement("attachment", New XAttribute("id", a.Id), New XAttribute("name", If(a.Name, "")),
                                       New XAttribute("inline", a.IsInline.ToString().ToLowerInvariant()))
                If a.ContentType IsNot Nothing Then ae.Add(New XAttribute("contentType", a.ContentType))
                If a.ContentId IsNot Nothing Then ae.Add(New XAttribute("contentId", a.ContentId))
                If a.Item IsNot Nothing Then ae.Add(a.Item.ToXml()) Else ae.Add(Convert.ToBase64String(If(a.Data, {})))
                e.Add(ae)
            Next
            Return e
        End Function
    End Class

    ''' <summary>
    ''' The store root: store.xml (version, accounts, mailbox names, Graph apps) and one folder per mailbox address
    ''' holding a folder per mail folder (Inbox, SentItems, Contacts, DeletedItems, sub-folders) with &lt;id&gt;.xml items.
    ''' </summary>
    Friend Class MailStore
        Public ReadOnly Root As String
        Public ReadOnly Config As XElement

        Private Sub New(root As String)
            Me.Root = root.TrimEnd(Path.DirectorySeparatorChar)
            Dim f = Path.Combine(root, "store.xml")
            Config = If(File.Exists(f), XElement.Load(f), New XElement("store"))
        End Sub

        ''' <summary>appSettings MailboxStorePath, else MAILBOX_STORE, else "mailboxes" beside the program.</summary>
        Public Shared Function Open() As MailStore
            Dim p = ConfigurationManager.AppSettings("MailboxStorePath")
            If String.IsNullOrEmpty(p) Then p = Environment.GetEnvironmentVariable("MAILBOX_STORE")
            If String.IsNullOrEmpty(p) Then p = "mailboxes"
            p = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p))
            ' A missing store folder surfaces as a WebException with status ConnectFailure, the
            ' error a client meets when a server cannot be reached, so callers take the same path
            ' as for a host that is down.
            If Not Directory.Exists(p) Then Throw New WebException("Unable to connect to the remote server: mailbox store " & p & " not found.", WebExceptionStatus.ConnectFailure)
            Return New MailStore(p)
        End Function

        Public ReadOnly Property Version As Version
            Get
                ' When store.xml has no version attribute, this fixed build number is reported
                ' rather than one learned from a server.
                Return New Version(If(CStr(Config.Attribute("version")), "15.1.2507.6"))
            End Get
        End Property

        Public Function Authenticate(c As NetworkCredential) As XElement
            If c Is Nothing Then Return Nothing
            Dim user = c.UserName, domain = c.Domain
            If user.Contains("\") Then domain = user.Split("\"c)(0) : user = user.Split("\"c)(1)
            Return Config.Elements("account").FirstOrDefault(Function(a) String.Equals(CStr(a.Attribute("user")), user, StringComparison.OrdinalIgnoreCase) AndAlso
                (String.IsNullOrEmpty(domain) OrElse String.IsNullOrEmpty(CStr(a.Attribute("domain"))) OrElse String.Equals(CStr(a.Attribute("domain")), domain, StringComparison.OrdinalIgnoreCase)) AndAlso
                CStr(a.Attribute("password")) = c.Password)
        End Function

        Public Shared Function OwnMailbox(account As XElement) As String
            Dim m = CStr(account.Attribute("mailbox"))
            If String.IsNullOrEmpty(m) AndAlso CStr(account.Attribute("user")).Contains("@") Then m = CStr(account.Attribute("user"))
            Return m
        End Function

        Public Shared Function CanAccess(account As XElement, mailbox As String) As Boolean
            If String.Equals(OwnMailbox(account), mailbox, StringComparison.OrdinalIgnoreCase) Then Return True
            Return If(CStr(account.Attribute("access")), "").Split(";"c).Any(Function(a) a.Trim() = "*" OrElse String.Equals(a.Trim(), mailbox, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function MailboxEntry(address As String) As XElement
            Return Config.Elements("mailbox").FirstOrDefault(Function(m) String.Equals(CStr(m.Attribute("address")), address, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Mailboxes() As IEnumerable(Of String)
            Return Directory.GetDirectories(Root).Select(Function(d) Path.GetFileName(d))
        End Function

        Public Function DisplayName(address As String) As String
            Dim n = CStr(MailboxEntry(address)?.Attribute("name"))
            Return If(String.IsNullOrEmpty(n), address.Split("@"c)(0), n)
        End Function

        ''' <summary>The mailbox folder, matched without regard to case; Nothing when the store has no such mailbox.</summary>
        Public Function MailboxDir(address As String) As String
            If String.IsNullOrEmpty(address) Then Return Nothing
            Dim d = SubDir(Root, address)
            Return If(Directory.Exists(d), d, Nothing)
        End Function

        ''' <summary>Follows a relative folder path ("Inbox/Sub") segment by segment without regard to case.</summary>
        Public Shared Function SubDir(parent As String, relative As String) As String
            Dim d = parent
            For Each seg In relative.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
                If seg = "." OrElse seg = ".." Then Throw New ArgumentException("Invalid folder name: " & relative)
                Dim found = If(Directory.Exists(d), Directory.GetDirectories(d).FirstOrDefault(Function(x) String.Equals(Path.GetFileName(x), seg, StringComparison.OrdinalIgnoreCase)), Nothing)
                d = If(found, Path.Combine(d, seg))
            Next
            Return d
        End Function

        Public Function LoadItems(folderDir As String) As List(Of StoreItem)
            If Not Directory.Exists(folderDir) Then Return New List(Of StoreItem)
            Return Directory.GetFiles(folderDir, "*.xml").Select(Function(f) Load(f)).ToList()
        End Function

        Private Function Load(file As String) As StoreItem
            Using r = XmlReader.Create(file, New XmlReaderSettings With {.CheckCharacters = False})
                Dim it = StoreItem.FromXml(XElement.Load(r))
                it.FolderPath = Path.GetDirectoryName(file)
                it.Mailbox = file.Substring(Root.Length + 1).Split(Path.DirectorySeparatorChar)(0)
                Return it
            End Using
        End Function

        ''' <summary>Finds an item by id in any mailbox; Nothing when there is none.</summary>
        Public Function FindItem(id As String) As StoreItem
            ' Only ids made of letters, digits and hyphens are looked up, such as the 32 hex
            ' digits Save creates. An id of any other form, including base64 EWS ids with "+", "/"
            ' or "=", finds nothing here.
            If String.IsNullOrEmpty(id) OrElse Not id.All(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "-"c) Then Return Nothing
            For Each mb In Directory.GetDirectories(Root)
                Dim f = Directory.GetFiles(mb, id & ".xml", SearchOption.AllDirectories).FirstOrDefault()
                If f IsNot Nothing Then Return Load(f)
            Next
            Return Nothing
        End Function

        ''' <summary>Writes the item into its folder (new id when it has none); the store keeps the created/modified times.</summary>
        Public Sub Save(it As StoreItem)
            If it.Id Is Nothing Then it.Id = Guid.NewGuid().ToString("N")
            Dim now = DateTime.UtcNow.ToString("o")
            If it("DateTimeCreated") Is Nothing Then it("DateTimeCreated") = now
            it("LastModifiedTime") = now
            Directory.CreateDirectory(it.FolderPath)
            Dim target = Path.Combine(it.FolderPath, it.Id & ".xml"), tmp = target & ".tmp"
            Using w = XmlWriter.Create(tmp, New XmlWriterSettings With {.Indent = True, .CheckCharacters = False, .NewLineHandling = NewLineHandling.Entitize})
                it.ToXml().Save(w)
            End Using
            If File.Exists(target) Then File.Replace(tmp, target, Nothing) Else File.Move(tmp, target)
        End Sub

        Public Sub Delete(it As StoreItem)
            File.Delete(Path.Combine(it.FolderPath, it.Id & ".xml"))
        End Sub

        Public Sub Move(it As StoreItem, folderDir As String)
            Delete(it)
            it.FolderPath = folderDir
            Save(it)
        End Sub
    End Class

End Namespace
