' frmConfigure_EWS under Xvfb, inside the console's application (My.Application.MainForm set): login, upload, download, delete, Apply.
Imports System.IO
Imports System.Windows.Forms
Imports GALVENO.MailPolicy.AdministrationConsole
Imports Microsoft.VisualBasic.ApplicationServices
Imports Xunit

Public Class EwsFormTests
    ''' <summary>
    ''' Set by Prepare once for the class; LoggedIn reads it so the console's application and main
    ''' form exist before any EWS form is built.
    ''' </summary>
    Private Shared ReadOnly App As WindowsFormsApplicationBase = Prepare()

    Private Shared Function Prepare() As WindowsFormsApplicationBase
        ' Reading MailboxTests.Data first runs its setup, which places the settings folder and the
        ' mailbox store in a temporary folder.
        Dim unused = MailboxTests.Data
        ' The console's My.Application object is read through its non-public shared Application
        ' property, and a new MainForm, created with non-public constructors allowed, becomes its
        ' MainForm so form code that looks up the main form finds one.
        Dim app = CType(GetType(IUpdate).Assembly.GetType("GALVENO.MailPolicy.AdministrationConsole.My.MyProject").GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), WindowsFormsApplicationBase)
        GetType(WindowsFormsApplicationBase).GetProperty("MainForm", Flags).SetValue(app, Activator.CreateInstance(GetType(IUpdate).Assembly.GetType("GALVENO.MailPolicy.AdministrationConsole.MainForm"), True))
        Return app
    End Function

    Private Shared Function LoggedIn(password As String, ByRef shown As List(Of String)) As frmConfigure_EWS
        Dim unused = App
        ' The form is shown and pumped before its fields are filled; login runs through the button
        ' handler while message boxes are recorded and handed back through shown, and the still
        ' open form is returned for the caller to dispose.
        Dim form As New frmConfigure_EWS()
        form.Show()
        Application.DoEvents()
        Field(Of TextBox)(form, "tbEWSServer").Text = "localhost"
        Field(Of CheckBox)(form, "cbEWSUseSSL").Checked = False
        Field(Of TextBox)(form, "tbEWSUser").Text = MailboxTests.User
        Field(Of TextBox)(form, "tbEWSPassword").Text = password
        Field(Of TextBox)(form, "tbEWSDomain").Text = "corp.example"
        Field(Of TextBox)(form, "tbEWSMailbox").Text = MailboxTests.Mail
        shown = WithMessageBoxes(Sub() Invoke(form, "btLogin_Click", form, EventArgs.Empty))
        Return form
    End Function

    Private Shared Function Folder(name As String, ParamArray files As String()) As String
        ' A GUID suffix makes each call's folder new, and each file holds text naming it so copies
        ' can be compared by content.
        Dim d = Path.Combine(MailboxTests.Data, name & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        For Each f In files : File.WriteAllText(Path.Combine(d, f), "content of " & f) : Next
        Return d
    End Function

    <Fact>
    Public Sub LoginRefusesAWrongPassword()
        Dim shown As List(Of String) = Nothing
        Using form = LoggedIn("wrong", shown)
            ' A wrong password yields a message mentioning 401 and leaves modVar.cWServiceMailbox
            ' unset; the correct one shows no message, sets it and logs success.
            Assert.Contains(shown, Function(s) s.Contains("401"))
            Assert.Null(modVar.cWServiceMailbox)
        End Using
        Using form = LoggedIn(MailboxTests.Password, shown)
            Assert.Empty(shown)
            Assert.NotNull(modVar.cWServiceMailbox)
            Assert.Contains("Login successful", Field(Of TextBox)(form, "tblog").Text)
        End Using
    End Sub

    Private Shared Sub Png(file As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' A 3 by 2 image; its width is checked after the download to show the binary file arrived
        ' intact.
        Using image As New Drawing.Bitmap(3, 2) : image.Save(file, Drawing.Imaging.ImageFormat.Png) : End Using
    End Sub

    <Fact>
    Public Sub DownloadBacksUpTheLocalFilesAndRestoresSettingsTemplatesAndImages()
        Dim settings = Server.Settings.Instance, settingsFile = Path.Combine(Server.Settings.SettingsPath, "settings.xml")
        Dim source = Folder("disclaimer", "a.htm", "a.txt", "b.rtf"), target = Folder("local", "old.htm")
        Png(Path.Combine(source, "logo.png")) : Png(Path.Combine(source, "img", "sub.png")) : Png(Path.Combine(target, "img", "old.png"))
        settings.DisclaimerOptions.Path = target
        ' The settings file is saved with the disclaimer path on target; the DisclaimerPath check
        ' at the end expects the download to bring this target path back.
        Server.Settings.Save(settingsFile, settings, False)
        ' With the path on source, btCheck_Click uploads source's files, which the listing
        ' confirms for a.htm.
        settings.DisclaimerOptions.Path = source
        Dim shown As List(Of String) = Nothing
        Using form = LoggedIn(MailboxTests.Password, shown)
            Invoke(form, "btCheck_Click", form, EventArgs.Empty)
            Assert.Contains("a.htm", modVar.cWServiceMailbox.Service_Template_List_All("_ci-mail-policy-mastertemplate_"))
            ' Saving again after the upload leaves the local settings file holding source, so the
            ' backup later contains source while the restored path is target.
            Server.Settings.Save(settingsFile, settings, False)
            settings.DisclaimerOptions.Path = target
            Field(Of CheckBox)(form, "cbDownloadFiles").Checked = True
            Dim result As Object = Nothing
            shown = WithMessageBoxes(Sub() result = Invoke(form, "DownloadEWS"))
            ' DownloadEWS returns 0 on success; otherwise the log text becomes the assertion
            ' message.
            Assert.True(0 = CInt(result), Field(Of TextBox)(form, "tblog").Text)
            Assert.Contains("Download complete - restart Administration Console", shown)
        End Using
        ' The backup folder sits under the settings folder, named AutoBackup- plus today's date as
        ' yyyy-MM-dd, and holds the prior settings file and the old disclaimer files, subfolders
        ' included.
        Dim backup = Path.Combine(Server.Settings.SettingsPath, "AutoBackup-" & Today.ToString("yyyy-MM-dd"))
        Assert.Contains(source, File.ReadAllText(Path.Combine(backup, "settings.xml")))
        Assert.True(File.Exists(Path.Combine(backup, "old.htm")) AndAlso File.Exists(Path.Combine(backup, "img", "old.png")))
        Assert.Equal(target, Server.Settings.DisclaimerPath)
        For Each f In {"a.htm", "a.txt", "b.rtf"}
            Assert.Equal(File.ReadAllText(Path.Combine(source, f)), File.ReadAllText(Path.Combine(target, f)))
        Next
        For Each f In {"logo.png", Path.Combine("img", "sub.png")}
            ' Loading each image and reading width 3 proves the PNG bytes, in the root and in img,
            ' came through unchanged.
            Using image = Drawing.Image.FromFile(Path.Combine(target, f)) : Assert.Equal(3, image.Width) : End Using
        Next
    End Sub

    <Fact>
    Public Sub DownloadIntoAnAlternateFolderKeepsTheSettingsFolder()
        Dim settings = Server.Settings.Instance, keep = Path.Combine(Server.Settings.SettingsPath, "keep-" & Guid.NewGuid.ToString("N"))
        ' A marker file in the settings folder; it must survive a download into another folder.
        File.WriteAllText(keep, "local")
        settings.DisclaimerOptions.Path = Folder("disclaimer", "a.htm")
        Dim shown As List(Of String) = Nothing
        Using form = LoggedIn(MailboxTests.Password, shown)
            Invoke(form, "btCheck_Click", form, EventArgs.Empty)
            ' Before the download the disclaimer path is moved under the settings folder at
            ' EWSModePath.
            settings.DisclaimerOptions.Path = Path.Combine(Server.Settings.SettingsPath, modVar.EWSModePath)
            Dim box = Field(Of CheckBox)(form, "cbIgnoreAllComplete")
            ' The form's CheckedChanged handler is detached so checking the box only sets its
            ' state without running that handler.
            GetType(CheckBox).GetEvent("CheckedChanged").RemoveEventHandler(box, [Delegate].CreateDelegate(GetType(EventHandler), form, "cbIgnoreAllComplete_CheckedChanged"))
            box.Checked = True
            ' alternateDownloadPath is a non-public field, set here to a fresh empty folder.
            form.GetType().GetField("alternateDownloadPath", Flags).SetValue(form, Folder("alternate"))
            Field(Of CheckBox)(form, "cbDownloadFiles").Checked = True
            shown = WithMessageBoxes(Sub() Invoke(form, "DownloadEWS"))
        End Using
        Assert.True(File.Exists(keep))
    End Sub

    <Fact>
    Public Sub DeleteEmptiesTheStoreAndTheDownloadIsThenRefused()
        Dim shown As List(Of String) = Nothing
        Using form = LoggedIn(MailboxTests.Password, shown)
            ' An __uploadcomplete.txt is placed first so the store holds something for the delete
            ' to remove.
            modVar.cWServiceMailbox.Service_Template_Create("_ci-mail-policy-settingfile_", "__uploadcomplete.txt", "upload:elsewhere")
            ' Button1_Click asks for confirmation; WithMessageBoxes records and closes that box,
            ' and the mailbox's Contacts folder is then empty.
            shown = WithMessageBoxes(Sub() Invoke(form, "Button1_Click", form, EventArgs.Empty))
            Assert.Contains("Deletes GALVENO-Mail-Policy data from mailbox and closes connection. Continue?", shown)
            Assert.Empty(Directory.GetFiles(Path.Combine(MailboxTests.Data, "mailboxes", MailboxTests.Mail, "Contacts")))
            ' With the upload marker gone, DownloadEWS returns 1 and logs UPLOADCOMPLETE NOT
            ' FOUND.
            Assert.Equal(1, CInt(Invoke(form, "DownloadEWS")))
            Assert.Contains("UPLOADCOMPLETE NOT FOUND", Field(Of TextBox)(form, "tblog").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyWritesTheCryptedLoginIntoTheSettingsFile()
        Dim shown As List(Of String) = Nothing
        Using form = LoggedIn(MailboxTests.Password, shown)
            Invoke(form, "bnApply_Click", form, EventArgs.Empty)
        End Using
        ' Clearing both values first proves cisXMLReader loads them from the file Apply wrote; the
        ' stored password differs from the clear text, and both values decrypt back with
        ' PassWordEnCrypt.
        ModXML.INI_EWSuser = "" : ModXML.INI_EWSpassword = ""
        ModXML.cisXMLReader(Path.Combine(Server.Settings.SettingsPath, "GALVENO-Sign.xml"))
        Assert.NotEqual(MailboxTests.Password, ModXML.INI_EWSpassword)
        Assert.Equal(MailboxTests.Password, CStr(CryptTests.CallModule("modForEWS", "PassWordEnCrypt", ModXML.INI_EWSpassword)))
        Assert.Equal(MailboxTests.User, CStr(CryptTests.CallModule("modForEWS", "PassWordEnCrypt", ModXML.INI_EWSuser)))
    End Sub
End Class
