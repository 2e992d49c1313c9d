Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports Topshelf

''' <summary>
''' The message updater as its service runs it (the updater's MainService over the server's container), in
''' Exchange mode, against the AD stand-in and a mailbox store in a folder of its own. The .data
''' packages are written as the server's finalizer writes them.
''' </summary>
Public Class UpdaterTests
    Implements HostControl, IDisposable

    Private Const Account = "CN=svc-mailpolicy,CN=Users,DC=corp,DC=example", Password = "Passw0rd!MailPolicy"
    Private Shared ReadOnly Store As String = Prepare()

    Private Shared Function Prepare() As String
        Dim data = Path.Combine(Path.GetTempPath(), "mailpolicy-updater-" & Guid.NewGuid.ToString("N"))
        File.WriteAllText(Path.Combine(Settings.AppPath, "SettingsLocation.xml"), $"<Optionen><Option SettingsLocation=""{data}""/></Optionen>")
        Dim store = Path.Combine(data, "mailboxes")
        For Each mb In {"alice", "bob", "carol"}
            Directory.CreateDirectory(Path.Combine(store, mb & "@corp.example", "SentItems"))
        Next
        ' The service account may impersonate alice and bob, not carol: EWS can't serve carol's mailbox.
        Call New XElement("store", New XAttribute("version", "15.1.2507.6"),
            New XElement("account", New XAttribute("user", Account), New XAttribute("domain", "corp.example"), New XAttribute("password", Password), New XAttribute("access", "alice@corp.example;bob@corp.example")),
            New XElement("app", New XAttribute("clientId", "updater-app"), New XAttribute("tenant", "corp-tenant"), New XAttribute("secret", "app-secret"))).Save(Path.Combine(store, "store.xml"))
        Environment.SetEnvironmentVariable("MAILBOX_STORE", store)
        Environment.SetEnvironmentVariable("EXCHANGE_SHELL_STATE", Path.Combine(data, "exchange-state.xml"))
        Registry.LocalMachine.CreateSubKey("SOFTWARE\ci solution\MailPolicy").SetValue("ExchangeVersion", "15.1")
        With Settings.Instance
            .SchemaUser = Account : .SchemaUserPassword = Password : .SchemaUserDomain = "corp.example"
            .CloudTenantId = "corp-tenant" : .CloudClientId = "updater-app" : .CloudClientSecret = "app-secret"
        End With
        Program.ConfigureLog()
        ' The container takes Exchange mode from the registry value: built now, while it is set.
        Assert.NotNull(AutofacHostBuilderConfigurator.LifetimeScope)
        Return store
    End Function

    ''' <summary>A sent mail in the mailbox's Sent Items, as the store keeps it; returns its file.</summary>
    Private Shared Function SentItem(mailbox As String, messageId As String, subject As String) As String
        Dim file = Path.Combine(Store, mailbox, "SentItems", Guid.NewGuid.ToString("N") & ".xml")
        Dim p = Function(n As String, v As String) New XElement("p", New XAttribute("n", n), v)
        Call New XElement("item", New XAttribute("id", Path.GetFileNameWithoutExtension(file)), p("ItemClass", "IPM.Note"), p("Subject", subject),
            p("InternetMessageId", messageId), p("Body", "original text"), p("BodyType", "Text"),
            p("DateTimeCreated", Date.UtcNow.ToString("o")), p("LastModifiedTime", Date.UtcNow.ToString("o"))).Save(file)
        Return file
    End Function

    ''' <summary>
    ''' The package FinalizeMessageProc writes for a changed mail: AddDisclaimerAction's body and
    ''' inline image entries, a headers.eml, and updateInfo.xml through ServiceStack's XmlSerializer.
    ''' </summary>
    Private Shared Function DataFile(sender As String, messageId As String, subject As String, startTime As Date, ParamArray attempts As Date()) As String
        Dim info As New UpdateMessageInfo With {.Sender = New AddressItem(sender), .StartTime = startTime,
            .Headers = $"Message-ID: {messageId}{vbCrLf}Subject: {subject}{vbCrLf}From: {sender}{vbCrLf}To: dave@partner.example{vbCrLf}{vbCrLf}"}
        For Each a In attempts
            info.Attempts.Add(a, "Not found")
        Next
        Dim zip As New ZipWrapper
        Dim add = Sub(dir As String, name As String, content As String) zip.AddEntry(dir, name, New MemoryStream(Text.Encoding.UTF8.GetBytes(content)))
        add("", "body.html", "<html><body>original text<p>Disclaimer <img src=""cid:logo@mp""></p></body></html>")
        add("", "headers.eml", "X-GALVENO-Disclaimer:added")
        add("attachments", "6c1f", "PNG-BYTES")
        add("attachments", "6c1f.info", $"cid:logo@mp{vbCrLf}filename:logo.png{vbCrLf}md5:00ff")
        add("", "updateInfo.xml", ServiceStack.Text.XmlSerializer.SerializeToString(info))
        Dim target = Path.Combine(Settings.UpdaterPath, info.Id.ToString() & ".data")
        Using f = File.Create(target)
            zip.Init(f)
            zip.Dispose()
        End Using
        Return target
    End Function

    ''' <summary>Runs the updater service until done holds (at most 60 s) and for at least one 5 s scan cycle.</summary>
    Private Sub RunUpdater(done As Func(Of Boolean))
        Dim service As New MainService()
        Dim started = Date.Now
        service.Start(Me)
        Try
            While Not (done() AndAlso Date.Now > started.AddSeconds(6)) AndAlso Date.Now < started.AddSeconds(60)
                Thread.Sleep(200)
            End While
        Finally
            service.Stop(Me)
        End Try
    End Sub

    Private Shared Function Updated(item As String) As XElement
        Dim x = XElement.Load(item)
        Assert.Equal("<html><body>original text<p>Disclaimer <img src=""cid:logo@mp""></p></body></html>", x.Elements("p").Single(Function(p) p.@n = "Body").Value)
        Dim a = x.Element("attachment")
        Assert.Equal({"logo.png", "logo@mp", "true", "PNG-BYTES"}, {a.@name, a.@contentId, a.@inline, Text.Encoding.UTF8.GetString(Convert.FromBase64String(a.Value))})
        Return x
    End Function

    <Fact>
    Public Sub EwsRewritesSentItemOnPremises()
        Settings.Instance.AutoDiscoverUrl = "mail.corp.example"
        Dim item = SentItem("alice@corp.example", "<ews-1@corp.example>", "Offer")
        Dim data = DataFile("alice@corp.example", "<ews-1@corp.example>", "Offer", Date.Now.AddMinutes(-1))
        RunUpdater(Function() Not File.Exists(data))
        Assert.False(File.Exists(data))
        Assert.Equal("added", Updated(item).Elements("header").Single(Function(h) h.@n = "X-GALVENO-Disclaimer").Value)
    End Sub

    <Fact>
    Public Sub GraphRewritesGroupMembersSentItemInTheCloud()
        Settings.Instance.AutoDiscoverUrl = "outlook.office365.com"
        Dim item = SentItem("bob@corp.example", "<graph-1@corp.example>", "Quote")
        Dim data = DataFile("sales@corp.example", "<graph-1@corp.example>", "Quote", Date.Now.AddMinutes(-1))
        RunUpdater(Function() Not File.Exists(data))
        Assert.False(File.Exists(data))
        Updated(item)
    End Sub

    <Fact>
    Public Sub GraphServesWhatEwsCannot()
        Settings.Instance.AutoDiscoverUrl = "mail.corp.example"
        Dim item = SentItem("carol@corp.example", "<fallback-1@corp.example>", "Ticket")
        Dim data = DataFile("carol@corp.example", "<fallback-1@corp.example>", "Ticket", Date.Now.AddMinutes(-1))
        RunUpdater(Function() Not File.Exists(data))
        Updated(item)
    End Sub

    ''' <summary>After a restart the updater works on the AD cache the last run saved.</summary>
    <Fact>
    Public Sub RestartWorksOnTheSavedADCache()
        Settings.Instance.AutoDiscoverUrl = "mail.corp.example"
        SentItem("alice@corp.example", "<cache-1@corp.example>", "Saved")
        DataFile("alice@corp.example", "<cache-1@corp.example>", "Saved", Date.Now.AddMinutes(-1))
        RunUpdater(Function() Directory.Exists(Settings.AdCacheFileDirectory) AndAlso Directory.GetFiles(Settings.AdCacheFileDirectory, Settings.AdCacheFileSearchPattern).Any())
        ' A new process: an empty cache, loaded from the newest file.
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        GetType(ADControllerFactory).GetField("_adCache", flags).SetValue(Nothing, New ActiveDirectory.ADCache())
        GetType(ADControllerFactory).GetMethod("LoadAdControllerCache", flags).Invoke(Nothing, Nothing)
        Dim item = SentItem("alice@corp.example", "<cache-2@corp.example>", "Loaded")
        Dim data = DataFile("alice@corp.example", "<cache-2@corp.example>", "Loaded", Date.Now.AddMinutes(-1))
        RunUpdater(Function() Not File.Exists(data))
        Updated(item)
    End Sub

    ''' <summary>A package waits 30 s after the mail's start time and 15 s after its latest attempt.</summary>
    <Fact>
    Public Sub PackagesWaitForTheMailAndBetweenAttempts()
        Settings.Instance.AutoDiscoverUrl = "mail.corp.example"
        Dim items = {"wait-new", "wait-retry", "wait-ready"}.Select(Function(s) SentItem("alice@corp.example", $"<{s}@corp.example>", s)).ToArray()
        Dim fresh = DataFile("alice@corp.example", "<wait-new@corp.example>", "wait-new", Date.Now.AddSeconds(-15))
        Dim retried = DataFile("alice@corp.example", "<wait-retry@corp.example>", "wait-retry", Date.Now.AddMinutes(-1), Date.Now)
        Dim ready = DataFile("alice@corp.example", "<wait-ready@corp.example>", "wait-ready", Date.Now.AddSeconds(-31), Date.Now.AddSeconds(-16))
        RunUpdater(Function() Not File.Exists(ready))
        Assert.True(File.Exists(fresh) AndAlso File.Exists(retried))
        Assert.All(items.Take(2), Sub(i) Assert.DoesNotContain("Disclaimer", File.ReadAllText(i)))
        Updated(items(2))
    End Sub

    ''' <summary>An unknown sender ends the job; so does an 11th attempt that finds nothing, a 10th does not.</summary>
    <Fact>
    Public Sub PackagesAreDroppedForUnknownSendersAndAfterTenAttempts()
        Settings.Instance.AutoDiscoverUrl = "mail.corp.example"
        Dim past = Function(n As Integer) Enumerable.Range(1, n).Select(Function(i) Date.Now.AddMinutes(-i)).ToArray()
        Dim unknown = DataFile("nobody@corp.example", "<gone-1@corp.example>", "gone-1", Date.Now.AddHours(-1))
        Dim tenth = DataFile("alice@corp.example", "<gone-2@corp.example>", "gone-2", Date.Now.AddHours(-1), past(9))
        Dim eleventh = DataFile("alice@corp.example", "<gone-3@corp.example>", "gone-3", Date.Now.AddHours(-1), past(10))
        RunUpdater(Function() Not File.Exists(unknown) AndAlso Not File.Exists(eleventh))
        Assert.False(File.Exists(unknown) OrElse File.Exists(eleventh))
        Assert.True(File.Exists(tenth))
    End Sub

    ''' <summary>Packages a test leaves behind would be run by the next one.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Array.ForEach(Directory.GetFiles(Settings.UpdaterPath, "*.data"), AddressOf File.Delete)
    End Sub

    Public Sub RequestAdditionalTime(timeRemaining As TimeSpan) Implements HostControl.RequestAdditionalTime
    End Sub

    Public Sub [Stop]() Implements HostControl.Stop
    End Sub

    Public Sub Restart() Implements HostControl.Restart
    End Sub
End Class
