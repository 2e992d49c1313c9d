Imports System.IO

''' <summary>
''' The console's main window: the toolbar, the side navigation with the rule, filter, signature,
''' replacement, statistic, report, download, registration and settings screens, and the panel that
''' hosts an embedded configuration form.
''' </summary>
Partial Class MainForm

    ' Whether the EWS updater may add contacts for users not found in AD; the EWS form reads it on Apply.
    Friend WithEvents cbUseEWS As CheckBox

    Public Sub New()
        InitializeComponent()
        cbUseEWS = New CheckBox With {.Name = "cbUseEWS", .Text = "Use EWS while user not in AD", .AutoSize = True, .Visible = False}
        Controls.Add(cbUseEWS)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        LabelItem2.Text = "Version " & Application.ProductVersion
        Dim screenArea = Screen.FromControl(Me).WorkingArea
        Size = New Size(Math.Min(Width, screenArea.Width), Math.Min(Height, screenArea.Height))
        FillView()
        ShowLastSettingsDateInGUI()
        UpdateEWSState()
    End Sub

    ''' <summary>
    ''' Puts the settings in use (My.Application.Settings) into the grids and fields that show them.
    ''' </summary>
    Public Sub FillView()
        Dim s = My.Application.Settings
        ruleSource.DataSource = s.Rules
        filterSource.DataSource = s.UserFilters
        rulesGrid.PrimaryGrid.DataSource = ruleSource
        userFilterGrid.PrimaryGrid.DataSource = filterSource

        numKeepLogs.Value = s.LogMaxDays
        numLogsMaxSize.Value = s.LogMaxSize
        tbMaxProcessTime.Value = s.MaxProcessTime
        numProcesses.Value = s.QueueCount
        cbSkipMessages.Checked = s.CheckMaxMinQueue
        tbMaxQueue.Value = s.MaxQueue
        tbMinQueue.Value = s.MinQueue
        tbSubmissionQueues.Text = String.Join(";", s.SubmissionQueues)
        tbSettingsPath.Text = Settings.SettingsPath
        tbDisclaimerPath.Text = s.DisclaimerOptions.Path
        cbLanguage.Text = s.Language
        tbCacheRefresh.Text = s.CacheUpdaterTimeMinutes.ToString()
        cbUseAdCacheOnly.Checked = s.UseADCacheOnly
        cbSearchADContacts.Checked = s.SearchContactsInAD
        tbAutoDiscover.Text = s.AutoDiscoverUrl
        tbInternalEmails.Text = String.Join(Environment.NewLine, s.InternalEmails)
        tbTenantID.Text = s.CloudTenantId
        tbClientID.Text = s.CloudClientId
        tbClientSecret.Text = s.CloudClientSecret
        tbAdUser.Text = s.SchemaUser
        tbAdPass.Text = s.SchemaUserPassword
        tbAdDomain.Text = s.SchemaUserDomain
        tbADController.Text = String.Join(Environment.NewLine, s.ADRoots)

        cbSendReports.Checked = s.SendReports
        tbReportEmail.Text = s.ReportEmail
        tbReportFromEmail.Text = s.ReportFromEmail
        numReportPerMail.Value = s.ReportPerMessage
        cbReportOnlySenders.Checked = s.ReportOnlySendersEnabled
        tbReportOnlySenders.Text = String.Join(Environment.NewLine, s.ReportOnlySenders)
        cbAttachOriginal.Checked = s.ReportsAttachOriginal

        tbUser.Text = s.LicensedUser
        tbSerial.Text = s.LicensedSerial
        tbUserQuantity.Text = s.LicensedQuantity.ToString()
        If s.LicensedMaintenanceDate >= dtDate.MinDate Then dtDate.Value = s.LicensedMaintenanceDate
        nudMaintenance.Value = Math.Max(nudMaintenance.Minimum, Math.Min(nudMaintenance.Maximum, s.LicensedMaintenanceDuration))
        cbProductType.SelectedIndex = CInt(s.LicensedProductType)

        sgDisclaimer.PrimaryGrid.Rows.Clear()
        If Directory.Exists(s.DisclaimerOptions.Path) Then
            For Each file In Directory.GetFiles(s.DisclaimerOptions.Path, "*.htm*")
                sgDisclaimer.PrimaryGrid.Rows.Add(New DevComponents.DotNetBar.SuperGrid.GridRow(Path.GetFileName(file)))
            Next
        End If
    End Sub

    Public Sub ShowLastSettingsDateInGUI()
        lblSettingsLastSaveDate2.Text = My.Application.Settings.SettingsVersion.ToString("dd-MM-yyyy HH:mm")
    End Sub

    ''' <summary>
    ''' Shows the EWS switch as stored in the GALVENO-Sign settings; it can be set once EWS is configured.
    ''' </summary>
    Public Sub UpdateEWSState()
        cbUseEWS.Checked = INI_EWSWhileUserNotinAD
        cbUseEWS.Enabled = INI_EWSIsConfigured
    End Sub

    ''' <summary>
    ''' Embeds a borderless configuration form in pnlConfig over the screens, hiding the toolbar and the
    ''' server panel; the form's Disposed handler shows them again and hides pnlConfig.
    ''' </summary>
    Public Sub ShowConfigFormInPanel(frm As Form)
        MetroToolbar1.Visible = False
        pnlServerInfo.Visible = False
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.Dock = DockStyle.Fill
        pnlConfig.Controls.Add(frm)
        pnlConfig.Dock = DockStyle.Fill
        pnlConfig.Visible = True
        pnlConfig.BringToFront()
        frm.Show()
    End Sub
End Class
