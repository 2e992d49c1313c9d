' clsServiceMailbox as frmConfigure_EWS uses it, against the mailbox store stand-in in a temp folder.
Imports System.IO
Imports System.Xml.Linq
Imports GALVENO.MailPolicy.AdministrationConsole
Imports Xunit

Public Class MailboxTests
    ''' <summary>
    ''' These accounts match the ones Prepare writes into store.xml: the first owns the templates
    ''' mailbox, the second is used for the AD sync test.
    ''' </summary>
    Friend Const User = "svc-sign", Password = "Passw0rd!Sign", Mail = "sign@corp.example"
    Friend Const AdMail = "adsync@corp.example", AdUser = "CN=svc-mailpolicy,CN=Users,DC=corp,DC=example", AdPassword = "Passw0rd!MailPolicy"
    ''' <summary>
    ''' Set once, on first use of the class; other test classes read it only to make sure this setup
    ''' has run.
    ''' </summary>
    Friend Shared ReadOnly Data As String = Prepare()

    Private Shared Function Prepare() As String
        Dim d = Path.Combine(Path.GetTempPath(), "admindialogs-" & Guid.NewGuid.ToString("N"))
        Dim appPath = Path.GetDirectoryName(GetType(Server.Settings).Assembly.Location)
        ' SettingsLocation.xml is written beside the Server.Settings assembly and names a settings
        ' folder inside the temp folder, so the settings files of every test go there.
        File.WriteAllText(Path.Combine(appPath, "SettingsLocation.xml"), $"<Optionen><Option SettingsLocation=""{Path.Combine(d, "settings")}""/></Optionen>")
        Dim store = Path.Combine(d, "mailboxes")
        ' Each account's mailbox gets a Contacts folder; the tests count the files there to see
        ' what the store holds.
        Directory.CreateDirectory(Path.Combine(store, Mail, "Contacts"))
        Directory.CreateDirectory(Path.Combine(store, AdMail, "Contacts"))
        ' store.xml lists each account with user, domain, password and mailbox, and MAILBOX_STORE
        ' is set to the store folder for the whole process.
        Call New XElement("store", New XAttribute("version", "15.1.2507.6"),
            New XElement("account", New XAttribute("user", User), New XAttribute("domain", "corp.example"), New XAttribute("password", Password), New XAttribute("mailbox", Mail)),
            New XElement("account", New XAttribute("user", AdUser), New XAttribute("domain", "corp.example"), New XAttribute("password", AdPassword), New XAttribute("mailbox", AdMail))).Save(Path.Combine(store, "store.xml"))
        Environment.SetEnvironmentVariable("MAILBOX_STORE", store)
        Return d
    End Function

    Friend Shared Function Box(Optional pw As String = Password, Optional usr As String = User, Optional mailbox As String = Mail) As clsServiceMailbox
        ' The defaults give the templates account on localhost.
        Return New clsServiceMailbox(False, "localhost", False, mailbox, usr, pw, "corp.example", -1)
    End Function

    <Fact>
    Public Sub LoginChecksTheCredentials()
        Assert.True(Box().InitServiceMailbox())
        ' A bad password makes InitServiceMailbox throw rather than return False, with 401 in the
        ' message.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Box("wrong").InitServiceMailbox())
        Assert.Contains("401", ex.Message)
    End Sub

    <Fact>
    Public Sub TemplatesAreCreatedListedReadAndDeleted()
        Dim b = Box()
        ' Create, list, read and single delete all work on the mastertemplate folder, and the
        ' deleted name drops out of the listing.
        Assert.True(b.Service_Template_Create("_ci-mail-policy-mastertemplate_", "crud.htm", "<p>hello</p>"))
        Assert.Contains("crud.htm", b.Service_Template_List_All("_ci-mail-policy-mastertemplate_"))
        Assert.Equal("<p>hello</p>", b.Service_Template_Read("_ci-mail-policy-mastertemplate_", "crud.htm"))
        Assert.True(b.Service_Template_Delete_Single("_ci-mail-policy-mastertemplate_", "crud.htm"))
        Assert.DoesNotContain("crud.htm", b.Service_Template_List_All("_ci-mail-policy-mastertemplate_"))
    End Sub

    <Fact>
    Public Sub UploadThenDownloadBringsTheFilesBackAndCleanEmptiesTheStore()
        Dim settingsDir = Server.Settings.SettingsPath
        ' Minimal settings files sit in the settings folder during the upload.
        File.WriteAllText(Path.Combine(settingsDir, "settings.xml"), "<settings/>")
        File.WriteAllText(Path.Combine(settingsDir, "GALVENO-Sign.xml"), "<sign/>")
        Dim src = Directory.CreateDirectory(Path.Combine(Data, "upload")).FullName
        File.WriteAllText(Path.Combine(src, "footer.htm"), "<b>Footer</b>")
        File.WriteAllText(Path.Combine(src, "footer.txt"), "Footer text")
        Dim b = Box()
        Assert.True(b.Service_Template_Upload_All(src))
        Dim dest = Directory.CreateDirectory(Path.Combine(Data, "download")).FullName
        ' Files come back by listing the mastertemplate folder and reading each name; matching
        ' contents and count show the upload sent exactly the two source files as templates, and
        ' __uploadcomplete.txt marks the upload in the settingfile folder.
        For Each name In b.Service_Template_List_All("_ci-mail-policy-mastertemplate_")
            File.WriteAllText(Path.Combine(dest, name), b.Service_Template_Read("_ci-mail-policy-mastertemplate_", name))
        Next
        For Each f In Directory.GetFiles(src)
            Assert.Equal(File.ReadAllText(f), File.ReadAllText(Path.Combine(dest, Path.GetFileName(f))))
        Next
        Assert.Equal(Directory.GetFiles(src).Length, Directory.GetFiles(dest).Length)
        Assert.Contains("__uploadcomplete.txt", b.Service_Template_List_All("_ci-mail-policy-settingfile_"))
        ' Cleaning with the bare prefix empties the Contacts folder, and a listing by that prefix
        ' then returns nothing.
        b.Service_CleanMailboxComplete(Mail, New List(Of String) From {"_ci-mail-policy"})
        Assert.Empty(Directory.GetFiles(Path.Combine(Data, "mailboxes", Mail, "Contacts")))
        Assert.Empty(b.Service_Template_List_All("_ci-mail-policy"))
    End Sub

    <Fact>
    Public Sub CleanEmptiesAStoreOfMoreThanOnePage()
        Dim b = Box()
        ' 101 templates, every one of which the clean must remove.
        For i = 1 To 101
            Assert.True(b.Service_Template_Create("_ci-mail-policy-mastertemplate_", $"page{i}.htm", "<p>page</p>"))
        Next
        b.Service_CleanMailboxComplete(Mail, New List(Of String) From {"_ci-mail-policy"})
        Assert.Empty(Directory.GetFiles(Path.Combine(Data, "mailboxes", Mail, "Contacts")))
    End Sub

    <Fact>
    Public Sub AdUsersAreWrittenAsContacts()
        ' The AD controller setting points at localhost before the sync account runs
        ' SyncAD2ContactFromSpecDate, which must write three contacts; one of them is read back by
        ' its mail address.
        ModXML.INI_AdController = "localhost"
        Dim b = Box(AdPassword, AdUser, AdMail)
        Assert.True(b.SyncAD2ContactFromSpecDate("localhost", #1/1/2024#, ""))
        Dim alice = b.Service_Contact_Read("alice@corp.example")
        Assert.NotNull(alice)
        Assert.Equal("alice@corp.example", alice.Mail)
        Assert.Equal(3, Directory.GetFiles(Path.Combine(Data, "mailboxes", AdMail, "Contacts")).Length)
    End Sub
End Class
