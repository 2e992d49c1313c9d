' Configures the Exchange Web Services connection of the administration console and moves policy
' data between the local settings folder and a service mailbox. Load fills the fields from the
' shared INI_ values. Login builds a clsServiceMailbox client and keeps it in the shared
' cWServiceMailbox; upload, delete and download then work only while IsInitDone is set.
' CheckButtonState derives every button state, and through the ChangeInitState flag it drops the
' session when a field is edited after a state-keeping refresh. CompareSettings reads the
' SettingsVersion of the local and the mailbox settings.xml and colours the newer side; it runs
' after load, login, upload and download. Download fills a staging folder, reuses unchanged files
' from the previous staging copy, backs up and replaces the local settings, and then reloads them.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports GALVENO.MailPolicy.Core
Imports System.Xml
Imports System.ServiceProcess


Public Class frmConfigure_EWS

  ''' <summary>
  ''' Its ThrowLog event feeds AddMsg; btSubscribe_Click checks it for Nothing before subscribing.
  ''' </summary>
  Private WithEvents notifier As sNotifier
  ''' <summary>
  ''' Root folder chosen when cbIgnoreAllComplete is checked; DownloadEWS then stages into a
  ''' minute-stamped __EWS-Mode__ subfolder of it.
  ''' </summary>
  Dim alternateDownloadPath As String
  ''' <summary>
  ''' Dates shown in lblDate_EWS and lblDate_FS: the settings.xml entry of the mailbox file list,
  ''' and the UTC write time of the local settings.xml.
  ''' </summary>
  Dim ewsDate As Date
  Dim fsDate As Date
  ''' <summary>
  ''' SettingsVersion values that CompareSettings parses as dates and compares; each keeps its last
  ''' parsed value, or the Date default, when a later read gives N/A.
  ''' </summary>
  Dim settingsVersionEWS As Date
  Dim settingsVersionFS As Date
  ''' <summary>
  ''' Sign of DateTime.Compare(local, mailbox): above zero means the local version is newer.
  ''' </summary>
  Dim _indicator As Integer

  Public Sub New()

    ' Mit dieser Anweisung wird der Designer von Windows Form unterstützt.
    InitializeComponent()

    ' Anweisungen zur Initialisierung fügen Sie nach dem Aufruf InitializeComponent() hinzu.

  End Sub

  ''' <summary>
  ''' Runs when the dialog is torn down and restores the main form's normal layout: toolbar and
  ''' server panel shown, EWS state refreshed, embedded config panel hidden.
  ''' </summary>
  Private Sub frmConfigure_EWS_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
    My.Application.MainForm.MetroToolbar1.Visible = True
    My.Application.MainForm.pnlServerInfo.Visible = True
    My.Application.MainForm.UpdateEWSState()

    If My.Application.MainForm.pnlConfig.Visible Then
      My.Application.MainForm.pnlConfig.Visible = False
    End If

  End Sub

  Private Sub me_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    Try
      ' Lets other threads touch this form's controls without the WinForms cross-thread
      ' InvalidOperationException, so progress and log callbacks can write to them directly.
      Control.CheckForIllegalCrossThreadCalls = False

      ' Texts are localized first so that lblConfigInfo below copies the localized title.
      Setlanguage()

      ' All five inputs start with the needs-input colour; CheckButtonState later enables Login
      ' only when none of them is empty.
      tbEWSServer.BackColor = ColNeedInput
      tbEWSUser.BackColor = ColNeedInput
      tbEWSPassword.BackColor = ColNeedInput
      tbEWSDomain.BackColor = ColNeedInput
      tbEWSMailbox.BackColor = ColNeedInput

      lblConfigInfo.Text = Me.Text

      ' The INI_ values hold what ApplySettings stored through PassWordCrypt; PassWordEnCrypt
      ' turns them back into displayable text. StartupComplete is still False here, so these
      ' assignments do not mark the form as changed.
      tbEWSServer.Text = PassWordEnCrypt(INI_EWSServerUrl)
      cbEWSUseSSL.Checked = INI_EWSUseSSL
      tbEWSUser.Text = PassWordEnCrypt(INI_EWSuser)
      tbEWSPassword.Text = PassWordEnCrypt(INI_EWSpassword)
      tbEWSDomain.Text = PassWordEnCrypt(INI_EWSdomain)
      tbEWSMailbox.Text = PassWordEnCrypt(INI_EWSMail)

      Dim ControlDate As Date = DateSerial(INI_AD2ContactLastSyncDate.Substring(6, 4), INI_AD2ContactLastSyncDate.Substring(3, 2), INI_AD2ContactLastSyncDate.Substring(0, 2))

      ' Clearing ChangeInitState keeps the current session for this one CheckButtonState call,
      ' which sets the flag again so that the next edit resets the login.
      ChangeInitState = False
      CheckButtonState()
      ' From here on, text and checkbox changes count as user edits, including those
      ' CompareSettings makes when it fills the fields from the registry.
      If Not StartupComplete Then StartupComplete = True
      CompareSettings()
    Catch ex As Exception
      ' Load errors are only logged; the form still opens.
      AddMsg(Date.Now.ToString() & " Error while loading: " & ex.ToString())
    End Try

  End Sub

  Private Sub btLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLogin.Click
    Me.Cursor = Cursors.WaitCursor

    ' Because the field is cleared first, the Is Nothing branch always runs, and each click builds
    ' a fresh client from the current field values.
    cWServiceMailbox = Nothing
    Try
      If cWServiceMailbox Is Nothing Then
        cWServiceMailbox = New clsServiceMailbox(DebugMode, tbEWSServer.Text, cbEWSUseSSL.Checked, tbEWSMailbox.Text, tbEWSUser.Text, tbEWSPassword.Text, tbEWSDomain.Text, -1)
        ' IsInitDone records the result of this first initialisation and drives the button states;
        ' the success message is logged whatever that result is.
        IsInitDone = cWServiceMailbox.InitServiceMailbox()
        AddMsg(DateTime.Now & ": Login successful...")
      End If

      Dim sProtokoll As String = "http://"
      If cbEWSUseSSL.Checked Then sProtokoll = "https://"

      ' A second initialisation decides whether to go on. On False the handler returns early,
      ' before the values are saved to the registry and before the button refresh at the end.
      If Not cWServiceMailbox.InitServiceMailbox() Then
        Me.Cursor = Cursors.Default
        Exit Sub
      End If
      'Wenn alle Daten erfolgreich eingegeben wurden, so sollen diese gespeichert werden...
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSServer", tbEWSServer.Text)
      ' These values are stored under the assembly name in the VB registry settings; only the
      ' password passes through PassWordCrypt. CompareSettings reads these keys back when no local
      ' settings.xml exists.
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSMail", tbEWSMailbox.Text)
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSUser", tbEWSUser.Text)
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSPass", PassWordCrypt(tbEWSPassword.Text))
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSDomain", tbEWSDomain.Text)
      SaveSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSSsl", cbEWSUseSSL.Checked.ToString)

      ' Refreshes the local and mailbox version panels now that the mailbox may be readable.
      CompareSettings()
    Catch ex As Exception
      ' Any exception from building or initialising the client leaves no session and marks EWS as
      ' not configured; the message is shown as information.
      cWServiceMailbox = Nothing
      INI_EWSIsConfigured = False
      MessageBox.Show(ex.Message, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Try
    Me.Cursor = Cursors.Default


    ' Runs after both success and failure. ChangeInitState False lets CheckButtonState refresh
    ' without discarding the session just created.
    SomeChanged = False
    ChangeInitState = False
    CheckButtonState()
    SomeChanged = False

  End Sub

    ''' <summary>
    ''' Drops the client reference and the IsInitDone flag without contacting the mailbox; with no
    ''' client it does nothing.
    ''' </summary>
    Private Sub LogOff()
        Try

            If cWServiceMailbox IsNot Nothing Then
                cWServiceMailbox = Nothing
                IsInitDone = False
                AddMsg(DateTime.Now & ": Logout...")
            End If


        Catch ex As Exception
            Throw ex
        End Try
    End Sub

  Private Sub btLogoff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLogoff.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            LogOff()
            Me.Cursor = Cursors.Default


            ' Same state-keeping refresh as after login, now with IsInitDone False, so Login and
            ' the connection fields unlock.
            SomeChanged = False
            ChangeInitState = False
            CheckButtonState()
            SomeChanged = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Picks German texts when INI_StartUpLanguage starts with "de" in any case, and English
    ''' otherwise; the same test recurs for every message in this form.
    ''' </summary>
    Private Sub Setlanguage()
        If INI_StartUpLanguage.ToLower.StartsWith("de") Then
            Me.Text = "EWS-Konfiguration"
            cbEWSUseSSL.Text = "Verwende SSL (https)"
            bnProxy.Text = "Proxy..."
            lblEWSServer.Text = "Exchange URL:"
            lbUser.Text = "Benutzer:"
            lbPassword.Text = "Passwort:"
            lbDomain.Text = "Domäne (FQDN):"
            lblMailbox.Text = "Mailbox:"
            gbLog.Text = "Log"
            btLogin.Text = "Anmelden"
            btCheck.Text = "Ausführen"
            btLogoff.Text = "Abmelden"
            bnCheckPW.Text = "Prüfen"
            btDelete.Text = "Löschen"
            cbIgnoreAllComplete.Text = "Ignoriere AllComplete"
            lblFSSettingsDate.Text = "Datei Datum:"
            lblFSSettingsVersion.Text = "XML Version:"
            lblEWSSettingsDate.Text = "Web Datum:"
            lblEWSSettingsVersion.Text = "XML Version:"
            btFromWeb.Text = "Aus ServiceMailbox herunterladen"
            btFilesystem.Text = "In ServiceMailbox hochladen"
            bnCancel.Text = "Abbrechen"
            bnApply.Text = "Übernehmen"
        Else
            Me.Text = "EWS Configuration"
            cbEWSUseSSL.Text = "Use SSL (https)"
            bnProxy.Text = "Proxy..."
            lblEWSServer.Text = "Exchange URL:"
            lbUser.Text = "User:"
            lbPassword.Text = "Password:"
            lbDomain.Text = "Domain (FQDN):"
            lblMailbox.Text = "Mailbox:"
            gbLog.Text = "Log"

            btLogin.Text = "Login"
            btCheck.Text = "Run"
            btLogoff.Text = "Logout"
            bnCheckPW.Text = "Check"
            btDelete.Text = "Delete"
            cbIgnoreAllComplete.Text = "Ignore AllComplete"
            lblFSSettingsDate.Text = "File Date:"
            lblEWSSettingsDate.Text = "XML Date:"
            lblFSSettingsVersion.Text = "File Version:"
            lblEWSSettingsVersion.Text = "XML Version:"
            btFromWeb.Text = "Download from ServiceMailbox"
            btFilesystem.Text = "Upload to ServiceMailbox"
            bnCancel.Text = "Cancel"
            bnApply.Text = "Apply"
        End If

    End Sub

    ''' <summary>
    ''' ApplySettings runs first, so the current field values reach GALVENO-Sign.xml even when no
    ''' session exists and the function returns False.
    ''' </summary>
    Private Function UploadTemplates() As Boolean
        Try
            ApplySettings()
            If cWServiceMailbox IsNot Nothing AndAlso IsInitDone Then
                AddMsg("UploadTemplates: " & DateAndTime.Now & ": Upload Templates...")
                ' Uploads from the disclaimer path of the application options; the Boolean result
                ' of the client call is returned unchanged.
                Return cWServiceMailbox.Service_Template_Upload_All(My.Application.DisclaimerOptions.Path)
            Else
                Return False
            End If

        Catch ex As Exception
            ' Errors go both to the form log and to the Windows Application event log, and count
            ' as a failed upload.
            AddMsg(ex.Message())
            WriteToEventLog("ERROR: " & ex.Message, Application.ProductName, EventLogEntryType.Error, "Application")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one line to the log box and scrolls to it; it also handles the notifier's ThrowLog
    ''' event, so those messages land in the same box.
    ''' </summary>
    Private Sub AddMsg(ByVal sMsg As String) Handles notifier.ThrowLog
        tblog.Text = tblog.Text + sMsg + Environment.NewLine
        tblog.SelectionStart = tblog.Text.Length
        tblog.ScrollToCaret()
    End Sub

  Private Sub btCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCheck.Click
        UploadEWS()
    End Sub

    ''' <summary>
    ''' Needs a live client, because the BgwInfo progress handler is attached to cWServiceMailbox
    ''' before the upload starts; any exception goes to the log box and to the Application event
    ''' log.
    ''' </summary>
    Private Sub UploadEWS()
        Try

            Dim sLogPath As String = My.Application.LogPath

            ' Sets the shared log target for this run: the log folder plus a file name stamped to
            ' the second and tagged with the current account, written by WriteOutLog below.
            InternLogFile = Path.Combine(sLogPath, "GALVENO-Mail-Policy-EWS-UL_" & Format(DateAndTime.Now, "yyyyMMddHHmmss") & "_" & CurrentUser.sAMAccountName & ".log")
            ' The splash then shows the progress that myMethod receives through the BgwInfo event
            ' during the upload.
            ShowSplasher("EWS Test", "started")
            AddHandler cWServiceMailbox.BgwInfo, AddressOf myMethod

            Me.Cursor = Cursors.WaitCursor
            ' ChangeInitState False keeps the session through the CheckButtonState call at the
            ' end.
            SomeChanged = False
            ChangeInitState = False

            INI_EWSIsConfigured = True

            If UploadTemplates() Then
                INI_EWSIsConfigured = True
            End If

            If Not INI_EWSIsConfigured Then
                ApplySettings()
            End If

            AddMsg("UploadEWS: " & DateAndTime.Now & ": Upload Done")
            WriteOutLog()


            Me.Cursor = Cursors.Default
            ' Detached again so that repeated uploads do not stack progress handlers on the same
            ' client.
            RemoveHandler cWServiceMailbox.BgwInfo, AddressOf myMethod

            Splasher.Hide()
            CheckButtonState()


        Catch ex As Exception
            AddMsg(ex.Message())
            WriteToEventLog("ERROR: " & ex.Message, Application.ProductName, EventLogEntryType.Error, "Application")
        End Try
    End Sub

  ''' <summary>
  ''' Shows the splash and pumps messages until its form object exists, since Status cannot be set
  ''' before then. The first two status lines are set inside a Try that ignores errors, the third
  ''' outside it.
  ''' </summary>
  Public Sub ShowSplasher(ByVal sStateLine1 As String, ByVal sStateLine2 As String)
    Splasher.Show()
    Application.DoEvents()
    Do
      Application.DoEvents()
    Loop Until Splasher.MySplashForm IsNot Nothing
    Try
      Application.DoEvents()
      Splasher.Status(0) = "GALVENO-Sign - Version " & Application.ProductVersion
      Splasher.Status(1) = sStateLine1
    Catch ex As Exception
    End Try
    Splasher.Status(2) = sStateLine2
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Progress callback from the mailbox client while items are read page by page.
  ''' </summary>
  Private Sub myMethod(ByVal IndexedPagingOffset As Integer, ByVal TotalItemsInView As Integer)
    Try
      Dim dPercent As Integer

      ' The / operator divides as Double and the result is rounded into the Integer, so 1 of 3
      ' gives 33 and 2 of 3 gives 67. A TotalItemsInView of zero yields infinity or NaN, whose
      ' conversion throws and ends in the message box below.
      dPercent = (100 * IndexedPagingOffset) / TotalItemsInView

      If INI_StartUpLanguage.StartsWith("de", System.StringComparison.InvariantCultureIgnoreCase) Then
        Splasher.Status(1) = String.Format("Lese: {0} - von: {1}", IndexedPagingOffset, TotalItemsInView)
        Splasher.Status(2) = "Prozent: " & dPercent
      Else
        Splasher.Status(1) = String.Format("Read: {0} - of: {1}", IndexedPagingOffset, TotalItemsInView)
        Splasher.Status(2) = "Percent: " & dPercent
      End If

    Catch ex As Exception
      MessageBox.Show(ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the fields to the INI values and GALVENO-Sign.xml, then refreshes the buttons while
  ''' keeping the current session.
  ''' </summary>
  Private Sub bnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnApply.Click
    ApplySettings()
    ChangeInitState = False
    SomeChanged = False
    CheckButtonState()
  End Sub

  ''' <summary>
  ''' Copies all connection fields into the shared INI_ values, each text through PassWordCrypt. It
  ''' takes the use-EWS choice from the main form's cbUseEWS and writes GALVENO-Sign.xml in the
  ''' settings path.
  ''' </summary>
  Private Sub ApplySettings()
    INI_EWSServerUrl = PassWordCrypt(tbEWSServer.Text)
    INI_EWSUseSSL = cbEWSUseSSL.Checked
    INI_EWSuser = PassWordCrypt(tbEWSUser.Text)
    INI_EWSpassword = PassWordCrypt(tbEWSPassword.Text)
    INI_EWSdomain = PassWordCrypt(tbEWSDomain.Text)

    INI_EWSMail = PassWordCrypt(tbEWSMailbox.Text)
    INI_EWSWhileUserNotinAD = My.Application.MainForm.cbUseEWS.Checked
    cisXMLWriter(My.Application.SettingsPath & "\GALVENO-Sign.xml")
  End Sub

  Private Sub bnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ApplySettings()
    Me.Close()
  End Sub

  Private Sub bnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnCancel.Click
    Me.Close()
  End Sub

  ''' <summary>
  ''' Edits leave ChangeInitState as the last refresh set it, normally True, so CheckButtonState
  ''' drops the login and the configured state; a session therefore never outlives a change to the
  ''' fields it was built from.
  ''' </summary>
  Private Sub tb_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbEWSDomain.TextChanged, tbEWSMailbox.TextChanged, tbEWSUser.TextChanged, tbEWSServer.TextChanged, tbEWSPassword.TextChanged
    If Not StartupComplete Then Exit Sub
    SomeChanged = True
    CheckButtonState()
  End Sub

  ''' <summary>
  ''' Unlike the connection fields, this change clears ChangeInitState, so the following
  ''' CheckButtonState keeps the session.
  ''' </summary>
  Private Sub tbEWSSettingsPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If Not StartupComplete Then Exit Sub
    SomeChanged = True
    ChangeInitState = False
    CheckButtonState()
  End Sub

  Private Sub cbEWSUseSSL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbEWSUseSSL.CheckedChanged
    If Not StartupComplete Then Exit Sub
    SomeChanged = True
    CheckButtonState()
  End Sub

  ''' <summary>
  ''' Marks the form dirty without ending the session, as above.
  ''' </summary>
  Private Sub cbEWSSyncUsers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If Not StartupComplete Then Exit Sub
    SomeChanged = True
    ChangeInitState = False
    CheckButtonState()
  End Sub

  ''' <summary>
  ''' Enables or disables the bottom bar, sidebar, compare panel and info panel as a group while
  ''' long transfers run.
  ''' </summary>
  Private Sub PanelState(ByVal bVal As Boolean)
    pnlBtm.Enabled = bVal
    pnlSidebar.Enabled = bVal
    pnlCompareSettings.Enabled = bVal
    pnlConfigInfo.Enabled = bVal


  End Sub

    ''' <summary>
    ''' Derives all button and label states from the flags. If ChangeInitState is True it first ends
    ''' the session and clears the configured state; if False it only sets the flag, so exactly one
    ''' refresh after a state-keeping caller spares the session.
    ''' </summary>
    Private Sub CheckButtonState()
        Dim bEnableOKButton As Boolean = True

        If ChangeInitState Then
            INI_EWSIsConfigured = False
            IsInitDone = False
            If cWServiceMailbox IsNot Nothing Then
                cWServiceMailbox = Nothing
            End If
        Else
            ChangeInitState = True
        End If

        If Not SomeChanged Then
            bnApply.Enabled = False
        Else
            bnApply.Enabled = True
        End If

        If INI_EWSIsConfigured Then
            ppTestresult.Image = My.Resources.checks
        Else
            ppTestresult.Image = My.Resources.delete
        End If

        ' These follow the session: Run, Delete and Logout need a login, while the connection
        ' fields lock during one.
        btLogin.Enabled = Not IsInitDone
        btCheck.Enabled = IsInitDone
        btDelete.Enabled = IsInitDone
        btLogoff.Enabled = IsInitDone
        pnlEWSData.Enabled = Not IsInitDone
        pnlCompareSettings.Enabled = IsInitDone
        If INI_EWSIsConfigured Then
            If INI_StartUpLanguage.ToLower().StartsWith("de") Then
                lblIsEWSConfigured.Text = "Dieses Feature ist fertig Konfiguriert."
            Else
                lblIsEWSConfigured.Text = "This feature is already configured."
            End If
        Else
            If INI_StartUpLanguage.ToLower().StartsWith("de") Then
                lblIsEWSConfigured.Text = "Dieses Feature ist nicht Konfiguriert."
            Else
                lblIsEWSConfigured.Text = "This feature is not configured."
            End If
        End If

        ' Login is finally enabled only when all five fields hold text, which replaces the value
        ' derived from IsInitDone above.
        If String.IsNullOrEmpty(tbEWSServer.Text) Then bEnableOKButton = False
        If String.IsNullOrEmpty(tbEWSMailbox.Text) Then bEnableOKButton = False
        If String.IsNullOrEmpty(tbEWSUser.Text) Then bEnableOKButton = False
        If String.IsNullOrEmpty(tbEWSPassword.Text) Then bEnableOKButton = False
        If String.IsNullOrEmpty(tbEWSDomain.Text) Then bEnableOKButton = False


        btLogin.Enabled = bEnableOKButton
    End Sub


  ''' <summary>
  ''' Handles Delete. After a Yes, it has the client clean the mailbox of entries matching the three
  ''' policy folder markers that DownloadEWS also reads. It then marks EWS as not configured, even
  ''' when no session existed.
  ''' </summary>
  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDelete.Click
    Try
            If INI_StartUpLanguage.ToLower().StartsWith("de") Then
                If MessageBox.Show("Trennt die Verbindung zur Mailbox und löscht die darin enthaltenen Daten von GALVENO-Mail-Policy. Fortfahren?", "Frage", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            Else
                If MessageBox.Show("Deletes GALVENO-Mail-Policy data from mailbox and closes connection. Continue?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End If
            Me.Cursor = Cursors.WaitCursor

      If cWServiceMailbox IsNot Nothing AndAlso IsInitDone Then
        AddMsg(DateTime.Now & ": Upload Templates...")
        Dim DeleteStringMatches As List(Of String) = New List(Of String)
        DeleteStringMatches.Add("_ci-mail-policy-mastertemplate_")
        DeleteStringMatches.Add("_ci-mail-policy_masterimage_")
        DeleteStringMatches.Add("_ci-mail-policy-settingfile_")
        ' Cleaning runs only with a live session; errors from it are written to the log box.
        cWServiceMailbox.Service_CleanMailboxComplete(tbEWSMailbox.Text, DeleteStringMatches)
        AddMsg(DateTime.Now & ": Mailbox cleared...")
      End If

      INI_EWSIsConfigured = False
      Me.Cursor = Cursors.Default
      CheckButtonState()

    Catch ex As Exception
      AddMsg(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' When EWS is already configured, focus starts on Login.
  ''' </summary>
  Private Sub frmConfigure_EWS_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    If INI_EWSIsConfigured Then
      btLogin.Focus()
    End If
  End Sub

  Private Sub bnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnCheckPW.Click
    CheckADCredentials(True)
  End Sub

  ''' <summary>
  ''' Decides only by whether myADcontroller holds a configuration entry; the form fields are not
  ''' read. LastSucessFullADController is cleared first in every case.
  ''' </summary>
  Private Function CheckADCredentials(ByVal ShowMessageIfOK As Boolean) As Boolean
    LastSucessFullADController = String.Empty
    Try
      If myADcontroller.configurationADEntry Is Nothing Then
        If INI_StartUpLanguage.ToLower().StartsWith("de") Then
          MessageBox.Show("Falsche Benutzerdaten/Kennwort, bitte prüfen.", "Test gescheitert", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Else
          MessageBox.Show("Wrong crendentials, please check.", "Test failed", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If
        Return False
      Else
        If ShowMessageIfOK Then
          If INI_StartUpLanguage.ToLower().StartsWith("de") Then
            MessageBox.Show("Test erfolgreich.", "Test erfolgreich", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
          Else
            MessageBox.Show("Test successfully", "Test successfully", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
          End If
        End If
      End If
      Return True
    Catch ex As Exception
      If INI_StartUpLanguage.ToLower().StartsWith("de") Then
        MessageBox.Show(ex.Message(), "Test gescheitert", MessageBoxButtons.OK, MessageBoxIcon.Hand)
      Else
        MessageBox.Show(ex.Message(), "Test failed", MessageBoxButtons.OK, MessageBoxIcon.Hand)
      End If
    End Try
    Return False
  End Function

  Private Sub bnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnBack.Click
    BackButton()
  End Sub

  ''' <summary>
  ''' Asks to save only when the form is dirty; either answer closes the form, and No discards the
  ''' edits.
  ''' </summary>
  Public Sub BackButton()
    If SomeChanged Then
      Dim dlg As DialogResult

      If INI_StartUpLanguage.ToLower().StartsWith("de") Then
        dlg = MessageBox.Show("Sollen die Änderungen gespeichert werden?", "Frage", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
      Else
        dlg = MessageBox.Show("Save the changes you made?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
      End If
      If dlg = Windows.Forms.DialogResult.Yes Then
        ApplySettings()
      End If
    End If
    Me.Close()
  End Sub

  ''' <summary>
  ''' Returns 1 on every abort and on any exception. The normal path reaches End Function without a
  ''' Return and so yields the Integer default 0, which btFromWeb_Click treats as success.
  ''' </summary>
  Private Function DownloadEWS() As Integer
    AddMsg("Start Download...")
    Dim uploadcompleteText As String

    Try
      Dim objSettings As Settings = Settings.Instance
      Dim dmSettingsUrl As String = PassWordEnCrypt(INI_EWSSettingsUrl)
      ' The upload marker and server checks run only when EWSServiceInitComplete reports a ready
      ' client.
      If EWSServiceInitComplete() Then
                uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-settingfile_", "__uploadcomplete.txt")

                ' Without the override, a missing or empty __uploadcomplete.txt means no finished
                ' upload is in the mailbox, so nothing is downloaded.
                If Not cbIgnoreAllComplete.Checked AndAlso String.IsNullOrEmpty(uploadcompleteText) Then
                    WriteToEventLog("GALVENO-Sign EWS - UPLOADCOMPLETE NOT FOUND. Exit.", Application.ProductName, EventLogEntryType.Error, "Application")
                    AddMsg("GALVENO-Sign EWS - UPLOADCOMPLETE NOT FOUND. Exit.")
                    Splasher.Close()
                    WriteOutLog()
                    Return 1
                Else
                    Dim uploadCompleteAvailable = True
                    ' Each marker line is compared case-insensitively with this computer's name;
                    ' for a machine called SRV01, either upload:srv01 or ignore:srv01 clears the
                    ' flag.
                    For Each line In uploadcompleteText.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                        If line.ToLower() = "upload:" & Environment.MachineName.ToLower() Then
                            uploadCompleteAvailable = False
                            Exit For
                        End If

                        If line.ToLower() = "ignore:" & Environment.MachineName.ToLower() Then
                            uploadCompleteAvailable = False
                            Exit For
                        End If
                    Next

                    Dim MachineOnline As Boolean = False

                    ' This machine counts as the policy server when the server process runs or,
                    ' failing that, when a service named cimailpolicy is installed in any state.
                    Dim procList() As Process = Process.GetProcessesByName("GALVENO.MailPolicy.Server")

                    If procList.Length > 0 Then
                        AddMsg("GALVENO-Mail-Policy Process found.")
                        MachineOnline = True
                    Else
                        AddMsg("GALVENO-Mail-Policy Process not found... Check if Installed")

                        ' Request Services.
                        Dim services() As ServiceController = GetInstalledServices()
                        Dim service As ServiceController
                        Dim name As String
                        Dim dName As String
                        Dim type As String
                        Dim status As String

                        For Each service In services
                            name = service.ServiceName
                            dName = service.DisplayName
                            type = service.ServiceType.ToString()
                            status = service.Status.ToString()

                            If name.ToLower = "cimailpolicy" Then
                                AddMsg(name & "  " & dName & type & " " & status)
                                MachineOnline = True
                                Exit For
                            End If
                        Next service
                    End If

                    If MachineOnline Then
                        AddMsg("GALVENO-Mail-Policy Process found - Exit Function, same Server as Uploadserver -")
                    Else
                        AddMsg("GALVENO-Mail-Policy Process not found - Start Download... -")
                    End If


                    ' Download stops only when both hold: the machine is named in the marker file
                    ' and the server is present here. A listed machine without the server, or a
                    ' server that is not listed, continues.
                    If Not uploadCompleteAvailable And MachineOnline Then
                        WriteToEventLog("GALVENO-Sign EWS - Machine-Name is equal or ignored. Exit.", Application.ProductName, EventLogEntryType.Error, "Application")
                        AddMsg("GALVENO-Sign EWS - Machine-Name is equal or ignored. Exit.")
                        Return 1
                    End If
                End If

                'Checking for updates - compare File attributes
                uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-settingfile_", "__ewsfilelist.txt")

        ' A missing file list in the mailbox ends the download with 1.
        If String.IsNullOrEmpty(uploadcompleteText) Then
          WriteToEventLog("GALVENO-Sign EWS Filelist not exist - Upload Templates by EWS Interface. Exit.", Application.ProductName, EventLogEntryType.Error, "Application")
          Splasher.Close()
          WriteOutLog()
          Return 1
        End If

      End If

      'EWS Filelist for comparison


      Dim ewsInformation As List(Of String) = New List(Of String)
      Dim saveInformation As List(Of String) = New List(Of String)
      Dim sFileSystemTemp As String = String.Empty

      ' Unless DisclaimerPath already ends with EWSModePath, the comparison base is a
      ' minute-stamped folder (yyyyMMddHHmm) under the settings path, and new files are staged in
      ' the EWSModePath folder there; the checkbox below redirects staging to the alternate path.
      Dim filesystemPath As String = Settings.SettingsPath
      If Not Settings.DisclaimerPath.EndsWith(EWSModePath) Then
        filesystemPath = Path.Combine(filesystemPath, DateAndTime.Now.Year.ToString("0000") & DateAndTime.Now.Month.ToString("00") & DateAndTime.Now.Day.ToString("00") & DateAndTime.Now.Hour.ToString("00") & DateAndTime.Now.Minute.ToString("00")) & Path.DirectorySeparatorChar
        sFileSystemTemp = Path.Combine(Settings.SettingsPath, EWSModePath) & Path.DirectorySeparatorChar
      End If


      If cbIgnoreAllComplete.Checked Then
        sFileSystemTemp = Path.Combine(alternateDownloadPath, "__EWS-Mode__" & DateAndTime.Now.Year.ToString("0000") & DateAndTime.Now.Month.ToString("00") & DateAndTime.Now.Day.ToString("00") & DateAndTime.Now.Hour.ToString("00") & DateAndTime.Now.Minute.ToString("00") & Path.DirectorySeparatorChar)
      End If

      ' A staging folder left by the previous download is renamed to the comparison base,
      ' replacing any folder of that name, so its files can be reused for unchanged entries; a
      ' failure here is only logged.
      If Directory.Exists(sFileSystemTemp) Then
        Try
          If Directory.Exists(filesystemPath) AndAlso filesystemPath <> Settings.SettingsPath Then Directory.Delete(filesystemPath, True)
          Directory.Move(sFileSystemTemp, filesystemPath)
        Catch ex As Exception
        AddMsg("ERROR: " & ex.Message)
        End Try
      End If

      ' Up to six creation attempts; if the staging folder still cannot be made, the download ends
      ' with 1.
      If Not EnsureDirectroyExist(sFileSystemTemp) Then
        Splasher.Close()
        WriteOutLog()
        Return 1
      End If


      ' The file list is read again and saved into staging, so that the next download can compare
      ' against it.
      uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-settingfile_", "__ewsfilelist.txt")

      ewsInformation = New List(Of String)(uploadcompleteText.Split(Environment.NewLine))


      Dim enc As Encoding = Encoding.Default

      ' LoadSaveUnicode switches text written here from the system default code page to UTF-16.
      If LoadSaveUnicode Then
        enc = System.Text.Encoding.Unicode
      End If

      Dim swXMLFile As New StreamWriter(sFileSystemTemp & "__ewsfilelist.txt", False, enc)
      swXMLFile.Write(uploadcompleteText)
      swXMLFile.Close()


      ' Without a previous list the new list is cleared as well, and CheckForDownload then
      ' downloads every file.
      If File.Exists(filesystemPath & "__ewsfilelist.txt") Then
        Dim fsContent As String = File.ReadAllText(filesystemPath & "__ewsfilelist.txt")
        saveInformation = New List(Of String)(fsContent.Split(Environment.NewLine))
      Else
        ewsInformation.Clear()
      End If

      ' Setting files come first. The file list itself is skipped because it is already written,
      ' and rooted names or names that climb with .. are never written.
      Dim UploadStringMatches As List(Of String) = cWServiceMailbox.Service_Template_List_All("_ci-mail-policy-settingfile_")
      For Each line In UploadStringMatches
        If line.ToLower = "__ewsfilelist.txt" Then Continue For
        If Not IsRelativeFileName(line) Then
          AddMsg("Skip File: " & line)
          Continue For
        End If
        AddMsg("Handle File: " & line)

        ' False means an unchanged copy was taken from the comparison base, so only new or changed
        ' files are fetched.
        Dim bDownloadSettingFile As Boolean = CheckForDownload(saveInformation, ewsInformation, filesystemPath, sFileSystemTemp, line)

        If bDownloadSettingFile Then
          uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-settingfile_", line)

          enc = System.Text.Encoding.Default

          If LoadSaveUnicode Then
            enc = System.Text.Encoding.Unicode
          End If

          ' Any .xml file is written as UTF-16, overriding the choice above. The extension is
          ' taken from the last dot, so a name without one makes Substring throw, and the outer
          ' Catch returns 1.
          If line.ToLower.Substring(line.LastIndexOf(".")) = ".xml" Then
            enc = System.Text.Encoding.Unicode
          End If

          swXMLFile = New StreamWriter(sFileSystemTemp & line, False, enc)
          swXMLFile.Write(uploadcompleteText)
          swXMLFile.Close()
        End If
      Next

      ' Master templates follow the same pattern.
      UploadStringMatches = cWServiceMailbox.Service_Template_List_All("_ci-mail-policy-mastertemplate_")
      For Each line In UploadStringMatches
        If Not IsRelativeFileName(line) Then
          AddMsg("Skip File: " & line)
          Continue For
        End If
        Dim bDownloadTemplate As Boolean = CheckForDownload(saveInformation, ewsInformation, filesystemPath, sFileSystemTemp, line)

        If bDownloadTemplate Then
          uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-mastertemplate_", line)

          enc = System.Text.Encoding.Default

          If LoadSaveUnicode Then
            enc = System.Text.Encoding.Unicode
          End If

          If line.ToLower.Substring(line.LastIndexOf(".")) = ".xml" Then
            enc = System.Text.Encoding.Unicode
          End If

          ' settings.xml is not written as raw text; it is parsed through Settings.TryLoadFromXml
          ' and saved by Settings.Save.
          If line.ToLower = "settings.xml" Then
            Dim tempSettings As Settings = Settings.TryLoadFromXml(uploadcompleteText)
            Settings.Save(sFileSystemTemp & line, tempSettings, False)
          Else
            swXMLFile = New StreamWriter(sFileSystemTemp & line, False, enc)
            swXMLFile.Write(uploadcompleteText)
            swXMLFile.Close()
          End If
        End If
      Next

      ' Images arrive as Base64 text and are decoded before saving.
      UploadStringMatches = cWServiceMailbox.Service_Template_List_All("_ci-mail-policy_masterimage_")
      For Each line In UploadStringMatches
        If Not IsRelativeFileName(line) Then
          AddMsg("Skip File: " & line)
          Continue For
        End If
        Dim bMFU As Boolean = CheckForDownload(saveInformation, ewsInformation, filesystemPath, sFileSystemTemp, line)
        If bMFU Then
          uploadcompleteText = cWServiceMailbox.Service_Template_Read("_ci-mail-policy_masterimage_", line)

          ' Names use / as separator; for logos/a.png the folder logos is created under staging
          ' and a.png is saved there, while a name without / is saved at the staging root.
          Dim dirs() As String = line.Split("/")
          Dim sFileSubFolder As String = sFileSystemTemp
          For i = 0 To dirs.Length - 2
            sFileSubFolder = Path.Combine(sFileSystemTemp, dirs(i))
            If Not Directory.Exists(sFileSubFolder) Then
              Directory.CreateDirectory(sFileSubFolder)
            End If
          Next

          Dim img As Image
          img = Base64ToImage(uploadcompleteText)
          Dim iformat As Imaging.ImageFormat = Nothing
          ' Only .gif, .jpg, .png and .emf are saved, each in the matching format; other
          ' extensions are decoded but not written.
          Select Case line.ToLower.Substring(line.LastIndexOf("."))
            Case ".gif"
              iformat = Imaging.ImageFormat.Gif
            Case ".jpg"
              iformat = Imaging.ImageFormat.Jpeg
            Case ".png"
              iformat = Imaging.ImageFormat.Png
            Case ".emf"
              iformat = Imaging.ImageFormat.Emf
          End Select
          If iformat IsNot Nothing Then
            img.Save(Path.Combine(sFileSubFolder, dirs(dirs.Length - 1)), iformat)
          End If

          ' Keeps the UI responsive between images.
          Application.DoEvents()
        End If
      Next

      ' Only the download folder is kept; the comparison base is removed once all files are
      ' handled, unless it is the settings folder itself.
      If Directory.Exists(filesystemPath) AndAlso filesystemPath <> Settings.SettingsPath Then Directory.Delete(filesystemPath, True)

      ' From here the staged result is applied to the live folders.
      Dim filesystemTempSyncFolder As String = Settings.SettingsPath

      Dim ssettingsFileName As String = "settings.xml"
      Dim siniFileName As String = "GALVENO-Sign.xml"

      ' Backup folder named by today's date. It is created only when missing, so only the first
      ' download of a day backs up the disclaimer folder, settings.xml and GALVENO-Sign.xml.
      Dim sBackupPath As String = Path.Combine(Settings.SettingsPath, "AutoBackup-" & Today.Year.ToString("0000") & "-" & Today.Month.ToString("00") & "-" & Today.Day.ToString("00"))

      'Backup of current Settings File
      If Not Directory.Exists(sBackupPath) Then
        Directory.CreateDirectory(sBackupPath)
        CopyFolder(Settings.DisclaimerPath, sBackupPath, True)

        If File.Exists(Path.Combine(Settings.SettingsPath, ssettingsFileName)) Then
          File.Copy(Path.Combine(Settings.SettingsPath, ssettingsFileName), Path.Combine(sBackupPath, ssettingsFileName), True)
        End If

        If File.Exists(Path.Combine(Settings.SettingsPath, siniFileName)) Then
          File.Copy(Path.Combine(Settings.SettingsPath, siniFileName), Path.Combine(sBackupPath, siniFileName), True)
        End If
      End If


      'Copy from download folder to settings folder
      If File.Exists(Path.Combine(sFileSystemTemp, ssettingsFileName)) Then
        ' Both settings files go straight to the settings path, whether or not cbDownloadFiles is
        ' checked.
        File.Copy(Path.Combine(sFileSystemTemp, ssettingsFileName), Path.Combine(filesystemTempSyncFolder, ssettingsFileName), True)
      End If

      If File.Exists(Path.Combine(sFileSystemTemp, siniFileName)) Then
        File.Copy(Path.Combine(sFileSystemTemp, siniFileName), Path.Combine(filesystemTempSyncFolder, siniFileName), True)
      End If

      ' With cbDownloadFiles checked, the staged files are synchronised into the disclaimer path
      ' here and again after the reload, with different flags.
      If cbDownloadFiles.Checked Then
        CopyFolder_Sync(sFileSystemTemp, Settings.DisclaimerPath, True, True, False)
      End If


      Thread.Sleep(1000)

      'Cleanup

      If File.Exists(Path.Combine(Settings.DisclaimerPath, ssettingsFileName)) Then
        ' Removes the two settings files from the disclaimer path, where the sync above may have
        ' placed them; they belong only in the settings path.
        File.Delete(Path.Combine(Settings.DisclaimerPath, ssettingsFileName))
      End If

      If File.Exists(Path.Combine(Settings.DisclaimerPath, siniFileName)) Then
        File.Delete(Path.Combine(Settings.DisclaimerPath, siniFileName))
      End If

      ' Reload Settings
      Settings.ImportFromFileWithoutSave(Settings.Location)

      ' The reloaded singleton becomes the application's settings, and the main form's view and
      ' settings date are refreshed from it.
      My.Application.Settings = Settings.Instance

      If My.Application.MainForm IsNot Nothing Then
        My.Application.MainForm.FillView()
        My.Application.MainForm.ShowLastSettingsDateInGUI()
      End If

      If cbDownloadFiles.Checked Then
        CopyFolder_Sync(sFileSystemTemp, Settings.DisclaimerPath, False, False, True)
      End If

      Dim sQuestion As String = "Download complete - restart Administration Console"
      If INI_StartUpLanguage.ToLower().StartsWith("de") Then
        sQuestion = "Download komplett - Administrations-Konsole wird neu gestartet."
      End If
      MessageBox.Show(sQuestion, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)


      AddMsg("Download finished.")

    Catch ex As Exception
      ' Any exception aborts the whole download with 1 after logging and closing the splash; files
      ' already staged stay where they are.
      AddMsg("ERROR: " & ex.Message)
      Splasher.Close()
      WriteOutLog()
      Return 1
    End Try
  End Function

  ''' <summary>
  ''' Copies recursively and keeps each file and folder name. A subfolder equal to NewPath
  ''' is skipped, so a target inside the source is not copied into itself. With OverWrite False, an
  ''' existing target file makes File.Copy throw.
  ''' </summary>
  Private Sub CopyFolder(ByVal Path As String, ByVal NewPath As String, Optional ByVal OverWrite As Boolean = True)
    If Not Directory.Exists(NewPath) Then
      Directory.CreateDirectory(NewPath)
    End If

    Dim Files() As String
    Dim Directories() As String

    Files = Directory.GetFiles(Path)
    Directories = Directory.GetDirectories(Path)

    ' Delete existing file
    For i As Integer = 0 To Files.Length - 1
      ' File.Copy below is called without overwrite, so with OverWrite set the existing target is
      ' deleted first. Subfolders are always copied with OverWrite True, whatever the caller
      ' passed.
      If OverWrite Then
        If File.Exists(IO.Path.Combine(NewPath, IO.Path.GetFileName(Files(i)))) Then
          File.Delete(IO.Path.Combine(NewPath, IO.Path.GetFileName(Files(i))))
        End If
      End If
      File.Copy(Files(i).ToString, IO.Path.Combine(NewPath, IO.Path.GetFileName(Files(i))))
    Next


    For i As Integer = 0 To Directories.Length - 1
      If Directories(i) <> NewPath Then
        CopyFolder(Directories(i), IO.Path.Combine(NewPath, IO.Path.GetFileName(Directories(i))), True)
      End If
    Next

  End Sub

  ''' <summary>
  ''' Accepts only a non-empty, unrooted name in which no / or \ segment consists solely of dots and
  ''' spaces containing two dots. a/../b and ... are rejected, while a..b passes because letters
  ''' remain after trimming.
  ''' </summary>
  Private Function IsRelativeFileName(ByVal name As String) As Boolean
    If String.IsNullOrEmpty(name) OrElse Path.IsPathRooted(name) Then Return False
    For Each part As String In name.Split("/"c, "\"c)
      If part.Contains("..") AndAlso part.Trim(" "c, "."c).Length = 0 Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Makes up to six attempts and sleeps 500 ms after each failed check, so it gives up after about
  ''' three seconds; an invalid path makes CreateDirectory throw to the caller instead.
  ''' </summary>
  Private Function EnsureDirectroyExist(ByVal sDir As String) As Boolean
    Const _MAXRETRYS As Integer = 5
    Const _RETRYWAIT As Integer = 500
    Dim retry As Integer = 0

    Do
      Directory.CreateDirectory(sDir)
      If Directory.Exists(sDir) Then
        Return True
      Else
        System.Threading.Thread.Sleep(_RETRYWAIT)
      End If
      retry += 1
    Loop While retry <= _MAXRETRYS

    Return False
  End Function


  ''' <summary>
  ''' Decides per file whether to fetch it from the mailbox. sTempInformation is the previous list,
  ''' sInformation the new one, sPathForTemp the comparison folder and sPathforOpen the staging
  ''' folder.
  ''' </summary>
  Private Function CheckForDownload(ByVal sTempInformation As List(Of String), ByVal sInformation As List(Of String), ByVal sPathForTemp As String, ByVal sPathforOpen As String, ByVal sFile As String) As Boolean
    If sTempInformation.Count > 0 Then
      Dim valueToCheck As String
      ' Finds the new entry whose trimmed text starts with the file name and a semicolon. Only
      ' when that exact entry is also in the previous list is the old copy reused; a.htm;X in both
      ' lists copies a.htm into staging and returns False, while a changed value after the
      ' semicolon returns True.
      valueToCheck = sInformation.Find(Function(value As String)
                                         Return value.Trim.StartsWith(sFile & ";")
                                       End Function)

      ' A failed copy is ignored and falls through to True, so the file is downloaded instead.
      If Not String.IsNullOrEmpty(valueToCheck) AndAlso sTempInformation.Contains(valueToCheck) Then
        Try
          File.Copy(sPathForTemp & sFile, sPathforOpen & sFile, True)

          'Copy Original File from existing to Download...
          Return False
        Catch ex As Exception
        End Try
      End If
    End If
    Return True
  End Function


  ''' <summary>
  ''' Subscribes only when the notifier exists and is not already running; both other cases are just
  ''' logged.
  ''' </summary>
  Private Sub btSubscribe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSubscribe.Click
    If notifier IsNot Nothing Then
      If Not notifier.IsRunning Then
        notifier.SubscribeService()
      Else
        AddMsg("Notifier is running already")
      End If
    Else
      AddMsg("Error: Notifier not initialized...")
    End If
  End Sub

  ''' <summary>
  ''' Checking asks for the root of an alternate download folder. Cancelling the dialog unchecks the
  ''' box again, which re-enters this handler with Checked False and does nothing.
  ''' </summary>
  Private Sub cbIgnoreAllComplete_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles cbIgnoreAllComplete.CheckedChanged
    If cbIgnoreAllComplete.Checked Then
      Dim result As DialogResult
      Dim fbd As FolderBrowserDialog = New FolderBrowserDialog()
      fbd.SelectedPath = Settings.SettingsPath
      result = fbd.ShowDialog()
      If result = Windows.Forms.DialogResult.OK Then
        alternateDownloadPath = fbd.SelectedPath
      Else
        cbIgnoreAllComplete.Checked = False
      End If

    End If
  End Sub

  ''' <summary>
  ''' Returns the trimmed, non-empty lines of the mailbox file list, or an empty list when there is
  ''' no client or the list text is empty.
  ''' </summary>
  Private Function ReceiveEWS_FileList() As List(Of String)
    Try
      Dim ewsInformation As List(Of String) = New List(Of String)

      If cWServiceMailbox IsNot Nothing Then
        Dim uploadcompleteText As String = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-settingfile_", "__ewsfilelist.txt")
        ewsInformation = New List(Of String)(uploadcompleteText.Split(Environment.NewLine))
' After each removal the loop restarts from index 0, because RemoveAt shifts the later items and
' the For bound was fixed at entry; for a;x, empty, b;y the empty item goes and the pass repeats
' over two items. Errors in this cleanup are ignored.
NextLine:
        Try
          For i = 0 To ewsInformation.Count - 1
            ewsInformation(i) = ewsInformation(i).Trim
            Dim entry As String = ewsInformation(i)

            If String.IsNullOrEmpty(entry) Then
              ewsInformation.RemoveAt(i)
              GoTo NextLine
            End If
          Next
        Catch ex As Exception

        End Try

        If Not String.IsNullOrEmpty(uploadcompleteText) Then
          Return ewsInformation
        Else
          Return New List(Of String)
        End If
      Else
        Return ewsInformation
      End If
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Reads the SettingsVersion element under the Settings root of a local settings.xml, or returns
  ''' N/A when the file, element or text is missing. Default encoding is only the fallback, because
  ''' StreamReader still honours a byte order mark; load errors are rethrown.
  ''' </summary>
  Private Function GetSettingsVersion_FS(ByVal settingsFile As String) As String
    Try
      If File.Exists(settingsFile) Then

        Dim doc As XmlDocument = New XmlDocument()
        Using s As StreamReader = New StreamReader(settingsFile, System.Text.Encoding.Default)
          doc.Load(s)

          Dim ndLoad As XmlNode = doc.SelectSingleNode("Settings/SettingsVersion")

          If ndLoad IsNot Nothing AndAlso Not String.IsNullOrEmpty(ndLoad.InnerText) Then
            Return ndLoad.InnerText
          End If
        End Using
      End If

      Return "N/A"
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Same lookup on the settings.xml stored among the master templates in the mailbox; N/A without
  ''' a client or without content.
  ''' </summary>
  Private Function GetSettingsVersion_EWS() As String
    Try
      If cWServiceMailbox IsNot Nothing Then

        Dim settingsXml As String = cWServiceMailbox.Service_Template_Read("_ci-mail-policy-mastertemplate_", "settings.xml")

        If Not String.IsNullOrEmpty(settingsXml) Then
          Dim doc As XmlDocument = New XmlDocument()
          doc.LoadXml(settingsXml)


          Dim ndLoad As XmlNode = doc.SelectSingleNode("Settings/SettingsVersion")

          If ndLoad IsNot Nothing AndAlso Not String.IsNullOrEmpty(ndLoad.InnerText) Then
            Return ndLoad.InnerText
          End If
        End If
      End If

      Return "N/A"
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Fills the local and mailbox panels and colours the version labels; it always returns "false"
  ''' and reports errors only to the log.
  ''' </summary>
  Private Function CompareSettings() As String
    Try
      Dim folderInfoFS As New DirectoryInfo(Settings.SettingsPath)
      Dim ewsFileList As List(Of String) = ReceiveEWS_FileList()
      Dim settingsFile As String = String.Empty
      Dim settingsFiles As New List(Of System.IO.FileInfo)

      ' Read setting File
      For Each fileInfo In folderInfoFS.GetFiles("settings.xml")
        settingsFiles.Add(fileInfo)
        settingsFile = fileInfo.FullName
        Exit For
      Next fileInfo

      ' Fill labels

      If settingsFiles IsNot Nothing Then

        ' With no local settings.xml, the connection fields are filled from the registry keys
        ' saved at login and shown in dark red. StartupComplete is already set when load calls
        ' this, so those assignments mark the form as changed.
        If settingsFiles.Count = 0 Then
          If INI_StartUpLanguage.ToLower.StartsWith("de") Then
            lblInfoFS.Text = "Keine lokalen Daten gefunden"
          Else
            lblInfoFS.Text = "No local Data found"
          End If

          tbEWSServer.Text = GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSServer")
          tbEWSMailbox.Text = GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSMail")
          tbEWSUser.Text = GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSUser")

          Dim pw As String = GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSPass")
          If Not String.IsNullOrEmpty(pw) Then
            tbEWSPassword.Text = PassWordEnCrypt(pw)
          Else
            tbEWSPassword.Text = String.Empty
          End If



          tbEWSDomain.Text = GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSDomain")
          ' A missing SSL key defaults to True.
          cbEWSUseSSL.Checked = CBool(GetSetting(My.Application.Info.AssemblyName, "Optionen", "AdmEWSSsl", "True"))

          tbEWSServer.ForeColor = Color.DarkRed
          tbEWSMailbox.ForeColor = Color.DarkRed
          tbEWSUser.ForeColor = Color.DarkRed
          tbEWSPassword.ForeColor = Color.DarkRed
          tbEWSDomain.ForeColor = Color.DarkRed

          lblDate_FS.Text = "N/A"
          lblsVersion_FS.Text = "N/A"
          btFilesystem.Enabled = False

        Else
          ' The SettingsVersion text must parse as a date; a value that does not makes
          ' DateTime.Parse throw, and the Catch below logs it and skips the comparison.
          Dim settingsVersion As String = GetSettingsVersion_FS(settingsFile)
          If Not settingsVersion = "N/A" Then
            settingsVersionFS = DateTime.Parse(settingsVersion)
            lblInfoFS.Text = String.Empty
            lblsVersion_FS.Text = settingsVersionFS
            btFilesystem.Enabled = True
          Else
            If INI_StartUpLanguage.ToLower.StartsWith("de") Then
              lblInfoFS.Text = "Keine lokalen Daten gefunden"
            Else
              lblInfoFS.Text = "No local Data found"
            End If
            lblDate_FS.Text = "N/A"
            lblsVersion_FS.Text = "N/A"
            btFilesystem.Enabled = False
          End If

          DisplaySettingsDate_FS(settingsFiles)

        End If
      Else
        AddMsg(Date.Now.ToString() & " Error while retrieving local Data")
      End If

      If ewsFileList IsNot Nothing Then
        If ewsFileList.Count = 0 Then
          If INI_StartUpLanguage.ToLower.StartsWith("de") Then
            lblInfoEWS.Text = "Keine EWS Daten gefunden"
          Else
            lblInfoEWS.Text = "No EWS Data found"
          End If
          lblDate_EWS.Text = "N/A"
          lblsVersion_EWS.Text = "N/A"
          btFromWeb.Enabled = False
        Else
          DisplaySettingsDate_EWS(ewsFileList)
          Dim settingsVersion As String = GetSettingsVersion_EWS()

          If Not settingsVersion = "N/A" Then
            settingsVersionEWS = DateTime.Parse(settingsVersion)
            lblInfoEWS.Text = String.Empty
            lblsVersion_EWS.Text = settingsVersionEWS
            btFromWeb.Enabled = True
          Else
            If INI_StartUpLanguage.ToLower.StartsWith("de") Then
              lblInfoEWS.Text = "Keine EWS Daten gefunden"
            Else
              lblInfoEWS.Text = "No EWS Data found"
            End If
            lblDate_EWS.Text = "N/A"
            lblsVersion_EWS.Text = "N/A"
            btFromWeb.Enabled = False
          End If
        End If
      Else
        AddMsg(Date.Now.ToString() & " Error while retrieving Data from EWS")
      End If

      ' A side without a parsed version keeps its last value or the Date default, the earliest
      ' date, and so compares as older. Newer is green and older red; equal versions are both
      ' green.
      _indicator = DateTime.Compare(settingsVersionFS, settingsVersionEWS)

      Select Case _indicator
        Case Is > 0
          lblsVersion_FS.ForeColor = Color.Green
          lblsVersion_EWS.ForeColor = Color.Red
        Case 0
          lblsVersion_EWS.ForeColor = Color.Green
          lblsVersion_FS.ForeColor = Color.Green
        Case Is < 0
          lblsVersion_FS.ForeColor = Color.Red
          lblsVersion_EWS.ForeColor = Color.Green
      End Select

      Return "false"

    Catch ex As Exception
      AddMsg("Comparesettings: " & ex.Message)
    End Try

    Return "false"
  End Function

  ''' <summary>
  ''' Looks for the settings.xml entry of the list, expected as settings.xml;dd.MM.yyyy HH:mm:ss.
  ''' The date is cut by position (day 0-1, month 3-4, year 6-9) and the time likewise; the first
  ''' matching entry ends the method.
  ''' </summary>
  Private Sub DisplaySettingsDate_EWS(ByVal ewsFileList As List(Of String))
    Try

      For Each eFile In ewsFileList

        Try
          Dim vals() As String = eFile.Split(";")
          ' Entries without exactly one semicolon are skipped; a malformed date in the matching
          ' entry shows a message box and the loop goes on.
          If vals.Length = 2 Then
            Dim infoFS As String = vals(0).Trim
            Dim dateString As String = vals(1).Trim

            If infoFS = "settings.xml" Then
              Dim valsDate() As String = dateString.Split(" ")
              ewsDate = DateSerial(valsDate(0).Substring(6, 4), valsDate(0).Substring(3, 2), valsDate(0).Substring(0, 2))

              ewsDate = ewsDate.AddHours(CInt(valsDate(1).Substring(0, 2))).AddMinutes(CInt(valsDate(1).Substring(3, 2))).AddSeconds(CInt(valsDate(1).Substring(6, 2)))
              ' Rebuilt through a date-and-time string, which keeps whole seconds only.
              ewsDate = DateSerial(ewsDate.Year, ewsDate.Month, ewsDate.Day) & " " & TimeSerial(ewsDate.Hour, ewsDate.Minute, ewsDate.Second)

              lblDate_EWS.Text = ewsDate
              Exit Sub
            End If
          End If
        Catch ex As Exception
          MessageBox.Show(ex.Message, ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
      Next

    Catch ex As Exception
      Throw ex
    End Try
  End Sub


  ''' <summary>
  ''' Shows the UTC last write time of the local settings.xml, reduced to whole seconds the same
  ''' way.
  ''' </summary>
  Private Sub DisplaySettingsDate_FS(ByVal fileList As List(Of System.IO.FileInfo))
    Try

      For Each item In fileList


        Try
          If item.Name.ToLower = "settings.xml" Then
            fsDate = item.LastWriteTimeUtc
            fsDate = DateSerial(fsDate.Year, fsDate.Month, fsDate.Day) & " " & TimeSerial(fsDate.Hour, fsDate.Minute, fsDate.Second)
            lblDate_FS.Text = fsDate
          End If

        Catch ex As Exception
          MessageBox.Show(ex.Message, ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
      Next

    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' Locks the panels, names a download log file, runs DownloadEWS and always writes the log; only
  ''' a result of 0 continues.
  ''' </summary>
  Private Sub btFromWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFromWeb.Click
    Me.Cursor = Cursors.WaitCursor
    PanelState(False)
    Application.DoEvents()

    Try

      Dim sLogPath As String = My.Application.LogPath
      InternLogFile = Path.Combine(sLogPath, "GALVENO-Mail-Policy-EWS-DL_" & Format(DateAndTime.Now, "yyyyMMddHHmmss") & "_" & CurrentUser.sAMAccountName & ".log")
      Dim ExitRes As Integer = DownloadEWS()

      WriteOutLog()

      If ExitRes = 0 Then

        CompareSettings()
        ' PerformClick does nothing on a disabled button, so Apply is enabled first. The click
        ' writes the current fields through ApplySettings, and then the dialog closes with OK.
        bnApply.Enabled = True
        bnApply.PerformClick()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

      End If

    Catch ex As Exception
      AddMsg(Date.Now.ToString() & ": " & ex.Message)
    End Try

    PanelState(True)
    Me.Cursor = Cursors.Default
  End Sub

  ''' <summary>
  ''' Upload counterpart: runs UploadEWS with the panels locked, then refreshes the comparison.
  ''' </summary>
  Private Sub btFilesystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFilesystem.Click
    Me.Cursor = Cursors.WaitCursor
    PanelState(False)
    Application.DoEvents()

    Try
      UploadEWS()

      CompareSettings()

    Catch ex As Exception
      AddMsg(Date.Now.ToString() & ": " & ex.Message)
    End Try

    PanelState(True)
    Me.Cursor = Cursors.Default
  End Sub

  ''' <summary>
  ''' Offers to save pending edits, then ends the session before the proxy settings are shown.
  ''' </summary>
  Private Sub bnProxy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnProxy.Click
    Try

      'Check for save configuration
      If SomeChanged Then
        Dim dlg As DialogResult

        If INI_StartUpLanguage.ToLower().StartsWith("de") Then
          dlg = MessageBox.Show("Sollen die Änderungen gespeichert werden?", "Frage", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Else
          dlg = MessageBox.Show("Save the changes you made?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End If
        If dlg = Windows.Forms.DialogResult.Yes Then
          ApplySettings()
        End If
      End If

      LogOff()

      ShowProxySettings()

    Catch ex As Exception
      AddMsg(Date.Now.ToString() & "Error: " & ex.ToString)
    End Try

  End Sub

    ''' <summary>
    ''' A new frm_Proxy is always stored in pf_ProxySettings. When fConfigureEWS has a border, a
    ''' separate sizable frm_Proxy is shown modally over its location and size; otherwise the stored
    ''' instance is embedded in the main form's config panel.
    ''' </summary>
    Public Sub ShowProxySettings()
        pf_ProxySettings = New frm_Proxy
        If fConfigureEWS IsNot Nothing AndAlso fConfigureEWS.FormBorderStyle <> FormBorderStyle.None Then
            Dim frmProxy As New frm_Proxy()
            frmProxy.FormBorderStyle = FormBorderStyle.Sizable
            frmProxy.Location = fConfigureEWS.Location
            frmProxy.Size = fConfigureEWS.Size
            frmProxy.ShowDialog()
        Else
            My.Application.MainForm.ShowConfigFormInPanel(pf_ProxySettings)
        End If
    End Sub

  Public pf_ProxySettings As frm_Proxy

  ''' <summary>
  ''' Set once at the end of load; until then, field changes are not treated as edits.
  ''' </summary>
  Private StartupComplete As Boolean = False
  ''' <summary>
  ''' True while a logged-in client is available; it drives the session-dependent buttons.
  ''' </summary>
  Private IsInitDone As Boolean = False
  ''' <summary>
  ''' One-shot guard read by CheckButtonState: False spares the session for the next refresh, and
  ''' True makes that refresh discard it.
  ''' </summary>
  Private ChangeInitState As Boolean = True

    ''' <summary>
    ''' True once the fields hold edits not yet applied; it enables Apply and triggers the save
    ''' prompts.
    ''' </summary>
    Private SomeChanged As Boolean = False

End Class
