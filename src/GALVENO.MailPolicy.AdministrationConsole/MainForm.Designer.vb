Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.MetroShell1 = New DevComponents.DotNetBar.Metro.MetroShell()
        Me.MetroToolbar1 = New DevComponents.DotNetBar.Metro.MetroToolbar()
        Me.menuSaveCloseSettings = New DevComponents.DotNetBar.ButtonItem()
        Me.btConnectToServer = New DevComponents.DotNetBar.ButtonItem()
        Me.sbStatus = New DevComponents.DotNetBar.SwitchButtonItem()
        Me.chartActivity = New DevComponents.DotNetBar.MicroChartItem()
        Me.btRefreshState = New DevComponents.DotNetBar.ButtonItem()
        Me.ddButton = New DevComponents.DotNetBar.ButtonItem()
        Me.bnItemExport = New DevComponents.DotNetBar.ButtonItem()
        Me.bnItemImport = New DevComponents.DotNetBar.ButtonItem()
        Me.bnItemImportCISign = New DevComponents.DotNetBar.ButtonItem()
        Me.menuHomePage = New DevComponents.DotNetBar.ButtonItem()
        Me.biExit = New DevComponents.DotNetBar.ButtonItem()
        Me.lbOnlineStatus = New DevComponents.DotNetBar.LabelItem()
        Me.MetroStatusBar1 = New DevComponents.DotNetBar.Metro.MetroStatusBar()
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItemRegister = New DevComponents.DotNetBar.LabelItem()
        Me.SideNav1 = New DevComponents.DotNetBar.Controls.SideNav()
        Me.SideNavPanel5 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.SuperTabControl9 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel25 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.LabelX22 = New DevComponents.DotNetBar.LabelX()
        Me.numLogsMaxSize = New DevComponents.Editors.IntegerInput()
        Me.LabelX19 = New DevComponents.DotNetBar.LabelX()
        Me.numKeepLogs = New DevComponents.Editors.IntegerInput()
        Me.LabelX14 = New DevComponents.DotNetBar.LabelX()
        Me.btOpenLogPath = New DevComponents.DotNetBar.ButtonX()
        Me.btClearLog = New DevComponents.DotNetBar.ButtonX()
        Me.btRefreshLog = New DevComponents.DotNetBar.ButtonX()
        Me.logGrid = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn2 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn3 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.btCopyLog = New DevComponents.DotNetBar.ButtonX()
        Me.stiApplicationLog = New DevComponents.DotNetBar.SuperTabItem()
        Me.Panel9 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl8 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel24 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.Panel2 = New DevComponents.DotNetBar.PanelEx()
        Me.lbSkippedHour = New DevComponents.DotNetBar.LabelX()
        Me.lbFailedHour = New DevComponents.DotNetBar.LabelX()
        Me.lbProcessedHour = New DevComponents.DotNetBar.LabelX()
        Me.LabelX15 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX18 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX24 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX28 = New DevComponents.DotNetBar.LabelX()
        Me.btResetCounters = New DevComponents.DotNetBar.ButtonX()
        Me.Panel3 = New DevComponents.DotNetBar.PanelEx()
        Me.lbSkipped24hour = New DevComponents.DotNetBar.LabelX()
        Me.lbFailed24hour = New DevComponents.DotNetBar.LabelX()
        Me.lbProcessed24hour = New DevComponents.DotNetBar.LabelX()
        Me.LabelX33 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX34 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX35 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX36 = New DevComponents.DotNetBar.LabelX()
        Me.Panel1 = New DevComponents.DotNetBar.PanelEx()
        Me.lbSkippedAll = New DevComponents.DotNetBar.LabelX()
        Me.lbFailedAll = New DevComponents.DotNetBar.LabelX()
        Me.lbProcessedAll = New DevComponents.DotNetBar.LabelX()
        Me.LabelX12 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX11 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX10 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX9 = New DevComponents.DotNetBar.LabelX()
        Me.stiStatisticInfo = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel8 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.stiExtendSettings = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel4 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.LabelX31 = New DevComponents.DotNetBar.LabelX()
        Me.tbMaxProcessTime = New DevComponents.Editors.IntegerInput()
        Me.lblMaxPTime = New DevComponents.DotNetBar.LabelX()
        Me.cbUseCISignXMLfromDisclaimerPath = New System.Windows.Forms.CheckBox()
        Me.LabelX7 = New DevComponents.DotNetBar.LabelX()
        Me.bnChangeSettingsPath = New DevComponents.DotNetBar.ButtonX()
        Me.bnChangeDisclaimerPath = New DevComponents.DotNetBar.ButtonX()
        Me.lbInfoSettingsPath = New DevComponents.DotNetBar.LabelX()
        Me.lbInfoDisclaimerPath = New DevComponents.DotNetBar.LabelX()
        Me.lblextendSettingsInfo = New DevComponents.DotNetBar.LabelX()
        Me.tbSubmissionQueues = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblSettingsPath = New DevComponents.DotNetBar.LabelX()
        Me.lblSubmissionQueues = New DevComponents.DotNetBar.LabelX()
        Me.tbDisclaimerPath = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbMaxQueue = New DevComponents.Editors.IntegerInput()
        Me.lblDisclaimerPath = New DevComponents.DotNetBar.LabelX()
        Me.tbMinQueue = New DevComponents.Editors.IntegerInput()
        Me.tbSettingsPath = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX21 = New DevComponents.DotNetBar.LabelX()
        Me.lblParallelProcesses = New DevComponents.DotNetBar.LabelX()
        Me.lblMinTCount = New DevComponents.DotNetBar.LabelX()
        Me.numProcesses = New DevComponents.Editors.IntegerInput()
        Me.LabelX17 = New DevComponents.DotNetBar.LabelX()
        Me.cbSkipMessages = New System.Windows.Forms.CheckBox()
        Me.lblMaxTCount = New DevComponents.DotNetBar.LabelX()
        Me.stiExtendSet = New DevComponents.DotNetBar.SuperTabItem()
        Me.Panel10 = New DevComponents.DotNetBar.PanelEx()
        Me.stiAdminPassword = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel29 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.btAddADAdmin = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX26 = New DevComponents.DotNetBar.LabelX()
        Me.tbADAdministrators = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX25 = New DevComponents.DotNetBar.LabelX()
        Me.tbOldPassword = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX6 = New DevComponents.DotNetBar.LabelX()
        Me.tbNewPassword = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbNewPasswordConfirm = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.stiAdminPass = New DevComponents.DotNetBar.SuperTabItem()
        Me.sHPnl4 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl6 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel2 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.tbClientSecret = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblClientSecret = New DevComponents.DotNetBar.LabelX()
        Me.tbTenantID = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbClientID = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblTenantID = New DevComponents.DotNetBar.LabelX()
        Me.lblClientID = New DevComponents.DotNetBar.LabelX()
        Me.stiUpdate365 = New DevComponents.DotNetBar.SuperTabItem()
        Me.Panel11 = New DevComponents.DotNetBar.PanelEx()
        Me.stiGeneralSettings = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel28 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.cbLanguage = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.cbColorScheme = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.stiGenSettings = New DevComponents.DotNetBar.SuperTabItem()
        Me.sHPnl2 = New DevComponents.DotNetBar.PanelEx()
        Me.stiADCacheContainer = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel1 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lblCacheRefreshAdditional = New DevComponents.DotNetBar.LabelX()
        Me.tbCacheRefresh = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblSampleACDontroller = New System.Windows.Forms.Label()
        Me.lblCacheRefresh = New DevComponents.DotNetBar.LabelX()
        Me.btRefreshCache = New DevComponents.DotNetBar.ButtonX()
        Me.tbADController = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cbUseAdCacheOnly = New System.Windows.Forms.CheckBox()
        Me.LabelX29 = New DevComponents.DotNetBar.LabelX()
        Me.stiADCache = New DevComponents.DotNetBar.SuperTabItem()
        Me.sHPnl1 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl11 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel27 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lblSampleEMailList = New System.Windows.Forms.Label()
        Me.lblSampleInternal = New System.Windows.Forms.Label()
        Me.LabelX13 = New DevComponents.DotNetBar.LabelX()
        Me.cbSearchADContacts = New System.Windows.Forms.CheckBox()
        Me.llInfo = New System.Windows.Forms.LinkLabel()
        Me.lbAutodiscoverDescription = New DevComponents.DotNetBar.LabelX()
        Me.tbAutoDiscover = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX8 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX23 = New DevComponents.DotNetBar.LabelX()
        Me.tbAdPass = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btSetFullAccess = New DevComponents.DotNetBar.ButtonX()
        Me.lblPassword = New DevComponents.DotNetBar.LabelX()
        Me.LabelX20 = New DevComponents.DotNetBar.LabelX()
        Me.tbAdUser = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbAdDomain = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.lblUsername = New DevComponents.DotNetBar.LabelX()
        Me.btCheckCredentials = New DevComponents.DotNetBar.ButtonX()
        Me.tbInternalDomains = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbInternalEmails = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX16 = New DevComponents.DotNetBar.LabelX()
        Me.stiGeneralInformation = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel1 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.tabsRule = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel8 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.PanelEx4 = New DevComponents.DotNetBar.PanelEx()
        Me.TreeGX1 = New DevComponents.Tree.TreeGX()
        Me.Node1 = New DevComponents.Tree.Node()
        Me.NodeConnector2 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector1 = New DevComponents.Tree.NodeConnector()
        Me.tbRuleDescription = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.PanelEx5 = New DevComponents.DotNetBar.PanelEx()
        Me.trackBar1 = New System.Windows.Forms.TrackBar()
        Me.lblZoom = New DevComponents.DotNetBar.LabelX()
        Me.ButtonX1 = New DevComponents.DotNetBar.ButtonX()
        Me.TextBoxX2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.ruleSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label7 = New DevComponents.DotNetBar.LabelX()
        Me.TextBoxX3 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.Label8 = New DevComponents.DotNetBar.LabelX()
        Me.Label10 = New DevComponents.DotNetBar.LabelX()
        Me.stiRuleDetails = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel13 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.StepIndicator1 = New DevComponents.DotNetBar.Controls.StepIndicator()
        Me.Label15 = New DevComponents.DotNetBar.LabelX()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.RuleDirectionControl1 = New GALVENO.MailPolicy.AdministrationConsole.RuleDirectionControl()
        Me.stiRuleDirection = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel14 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.StepIndicator4 = New DevComponents.DotNetBar.Controls.StepIndicator()
        Me.cbUseClasses = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btClearAllClass = New DevComponents.DotNetBar.ButtonX()
        Me.btAddCustomClass = New DevComponents.DotNetBar.ButtonX()
        Me.Label16 = New DevComponents.DotNetBar.LabelX()
        Me.tbCustomClass = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lvSourceClasses = New DevComponents.DotNetBar.Controls.ListViewEx()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.lbSelectedClasses = New DevComponents.DotNetBar.LabelX()
        Me.lvSelectedClasses = New DevComponents.DotNetBar.Controls.ListViewEx()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.btRemoveClass = New DevComponents.DotNetBar.ButtonX()
        Me.btAddClass = New DevComponents.DotNetBar.ButtonX()
        Me.stiRuleClasses = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel10 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.pnlActionTop = New DevComponents.DotNetBar.PanelEx()
        Me.Label17 = New DevComponents.DotNetBar.LabelX()
        Me.ruleActionsList = New GALVENO.MailPolicy.AdministrationConsole.Controls.RuleCheckedListBox()
        Me.btActionDown = New DevComponents.DotNetBar.ButtonX()
        Me.btActionUp = New DevComponents.DotNetBar.ButtonX()
        Me.btAddAction = New DevComponents.DotNetBar.ButtonX()
        Me.btClearAction = New DevComponents.DotNetBar.ButtonX()
        Me.pnlActionBottom = New DevComponents.DotNetBar.PanelEx()
        Me.Label19 = New DevComponents.DotNetBar.LabelX()
        Me.ruleElseActionsList = New GALVENO.MailPolicy.AdministrationConsole.Controls.RuleCheckedListBox()
        Me.btAddElseAction = New DevComponents.DotNetBar.ButtonX()
        Me.btElseActionUp = New DevComponents.DotNetBar.ButtonX()
        Me.btClearElseAction = New DevComponents.DotNetBar.ButtonX()
        Me.btElseActionDown = New DevComponents.DotNetBar.ButtonX()
        Me.StepIndicator3 = New DevComponents.DotNetBar.Controls.StepIndicator()
        Me.stiRuleAction = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel9 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.pnlConditionTop = New DevComponents.DotNetBar.PanelEx()
        Me.cbMoreOptions = New System.Windows.Forms.CheckBox()
        Me.Label20 = New DevComponents.DotNetBar.LabelX()
        Me.btAddCondition = New DevComponents.DotNetBar.ButtonX()
        Me.ruleConditionsList = New GALVENO.MailPolicy.AdministrationConsole.Controls.RuleCheckedListBox()
        Me.btClearCondition = New DevComponents.DotNetBar.ButtonX()
        Me.pnlConditionBottom = New DevComponents.DotNetBar.PanelEx()
        Me.ruleExceptionsList = New GALVENO.MailPolicy.AdministrationConsole.Controls.RuleCheckedListBox()
        Me.btClearException = New DevComponents.DotNetBar.ButtonX()
        Me.Label21 = New DevComponents.DotNetBar.LabelX()
        Me.btAddException = New DevComponents.DotNetBar.ButtonX()
        Me.StepIndicator2 = New DevComponents.DotNetBar.Controls.StepIndicator()
        Me.stiRuleCondition = New DevComponents.DotNetBar.SuperTabItem()
        Me.sPnl1 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl4 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel20 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.rulesGrid = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn4 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn5 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn6 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.Panel4 = New DevComponents.DotNetBar.PanelEx()
        Me.bnFunnel = New DevComponents.DotNetBar.ButtonX()
        Me.btCopyRule = New DevComponents.DotNetBar.ButtonX()
        Me.btRuleDelete = New DevComponents.DotNetBar.ButtonX()
        Me.btRuleDown = New DevComponents.DotNetBar.ButtonX()
        Me.btRuleEdit = New DevComponents.DotNetBar.ButtonX()
        Me.btRuleUp = New DevComponents.DotNetBar.ButtonX()
        Me.btRuleAdd = New DevComponents.DotNetBar.ButtonX()
        Me.btNewRule = New DevComponents.DotNetBar.ButtonItem()
        Me.btAddRuleWizard = New DevComponents.DotNetBar.ButtonItem()
        Me.stiRulesLeft = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel3 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.SuperTabControl3 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel19 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.wbPreview = New System.Windows.Forms.WebBrowser()
        Me.pnlVarDetails = New DevComponents.DotNetBar.PanelEx()
        Me.lblFileName = New DevComponents.DotNetBar.LabelX()
        Me.bnSpecialVarSave = New DevComponents.DotNetBar.ButtonX()
        Me.Label11 = New DevComponents.DotNetBar.LabelX()
        Me.TextBox1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblVarDesc = New DevComponents.DotNetBar.LabelX()
        Me.Label14 = New DevComponents.DotNetBar.LabelX()
        Me.DateTimePicker2 = New System.Windows.Forms.DateTimePicker()
        Me.Label18 = New DevComponents.DotNetBar.LabelX()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.stiPreview = New DevComponents.DotNetBar.SuperTabItem()
        Me.sPnl3 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl2 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel16 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.sgDisclaimer = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn14 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.Panel6 = New DevComponents.DotNetBar.PanelEx()
        Me.bnCopyDisclaimer = New DevComponents.DotNetBar.ButtonX()
        Me.bnrefresh = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX5 = New DevComponents.DotNetBar.ButtonX()
        Me.bnDisclaimerEdit = New DevComponents.DotNetBar.ButtonX()
        Me.bnDisclaimerDelete = New DevComponents.DotNetBar.ButtonX()
        Me.bnDisclaimerNew = New DevComponents.DotNetBar.ButtonX()
        Me.stiDisclaimerLeft = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel18 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.sgSpecialVarList = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn7 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn8 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn9 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn10 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.GridColumn11 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.PanelEx2 = New DevComponents.DotNetBar.PanelEx()
        Me.bnCopySvar = New DevComponents.DotNetBar.ButtonX()
        Me.bnSpecialVarNew = New DevComponents.DotNetBar.ButtonX()
        Me.bnSpecialVarEdit = New DevComponents.DotNetBar.ButtonX()
        Me.bnSpecialVarDelete = New DevComponents.DotNetBar.ButtonX()
        Me.Panel7 = New DevComponents.DotNetBar.PanelEx()
        Me.sgSVar = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn12 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.Panel8 = New DevComponents.DotNetBar.PanelEx()
        Me.bnRefresh1 = New DevComponents.DotNetBar.ButtonX()
        Me.btTemplateAdd = New DevComponents.DotNetBar.ButtonX()
        Me.btTemplateDel = New DevComponents.DotNetBar.ButtonX()
        Me.stiMarketingLeft = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel17 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.sgTemplates = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn13 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.PanelEx3 = New DevComponents.DotNetBar.PanelEx()
        Me.bnRefresh2 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX12 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX10 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX11 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX9 = New DevComponents.DotNetBar.ButtonX()
        Me.stiTemplatesLeft = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel2 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.tabsUserFilter = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel22 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.TextBoxX6 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.filterSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label13 = New DevComponents.DotNetBar.LabelX()
        Me.TextBoxX5 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.Label12 = New DevComponents.DotNetBar.LabelX()
        Me.stiUserFilterDetails = New DevComponents.DotNetBar.SuperTabItem()
        Me.sPnl2 = New DevComponents.DotNetBar.PanelEx()
        Me.SuperTabControl5 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel21 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.userFilterGrid = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        Me.GridColumn1 = New DevComponents.DotNetBar.SuperGrid.GridColumn()
        Me.Panel5 = New DevComponents.DotNetBar.PanelEx()
        Me.btEditUserFilter = New DevComponents.DotNetBar.ButtonX()
        Me.btAddUserFilter = New DevComponents.DotNetBar.ButtonX()
        Me.btDeleteUserFilter = New DevComponents.DotNetBar.ButtonX()
        Me.stiUserFilterLeft = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel7 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.SuperTabControl14 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel30 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lblSerialInfo = New System.Windows.Forms.Label()
        Me.Label1 = New DevComponents.DotNetBar.LabelX()
        Me.lbRegisterStatus = New DevComponents.DotNetBar.LabelX()
        Me.lbMode = New DevComponents.DotNetBar.LabelX()
        Me.cbProductType = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.tbSerial = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.Label2 = New DevComponents.DotNetBar.LabelX()
        Me.Label6 = New DevComponents.DotNetBar.LabelX()
        Me.nudMaintenance = New System.Windows.Forms.NumericUpDown()
        Me.btApply = New DevComponents.DotNetBar.ButtonX()
        Me.Label3 = New DevComponents.DotNetBar.LabelX()
        Me.tbUserQuantity = New System.Windows.Forms.MaskedTextBox()
        Me.dtDate = New System.Windows.Forms.DateTimePicker()
        Me.Label4 = New DevComponents.DotNetBar.LabelX()
        Me.Label5 = New DevComponents.DotNetBar.LabelX()
        Me.tbUser = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.stiRegistration = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel4 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.SuperTabControl7 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel6 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.gbReplaceByDate = New System.Windows.Forms.GroupBox()
        Me.cmdAddGroup = New DevComponents.DotNetBar.ButtonX()
        Me.gvReplaceByDay = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.gbReplaceGroupsOU = New System.Windows.Forms.GroupBox()
        Me.gvReplace = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.gbReplace = New System.Windows.Forms.GroupBox()
        Me.gvDeleteIfEmpty = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.stiEmptyVars = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel32 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.gbReplaceInsideVars = New System.Windows.Forms.GroupBox()
        Me.bnTestRegex = New DevComponents.DotNetBar.ButtonX()
        Me.gvReplaceInVarAtRuntime = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.gbAutoGroup = New System.Windows.Forms.GroupBox()
        Me.gvAutoGroup = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.stiReplaceAutoGroupandVars = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel23 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.gbRbCFG = New System.Windows.Forms.GroupBox()
        Me.gvRbCfG = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.gbRACFG = New System.Windows.Forms.GroupBox()
        Me.gvRACfG = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.stiGOUinsideFile = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel31 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.gbrbcFormat = New System.Windows.Forms.GroupBox()
        Me.gvRbcFormat = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.gbracFormat = New System.Windows.Forms.GroupBox()
        Me.gvRacFormat = New GALVENO.MailPolicy.AdministrationConsole.myGrid()
        Me.stiReplaceFormat = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavPanel9 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.brwWebBrowser = New System.Windows.Forms.WebBrowser()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.BrowserAdress = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.bnBrowserGoToAdress = New DevComponents.DotNetBar.ButtonX()
        Me.lblBrowserAdress = New System.Windows.Forms.Label()
        Me.SideNavPanel6 = New DevComponents.DotNetBar.Controls.SideNavPanel()
        Me.SuperTabControl10 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel26 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lblDebugReportInfo2 = New DevComponents.DotNetBar.LabelX()
        Me.lblDebugReportInfo = New DevComponents.DotNetBar.LabelX()
        Me.cbSendReports = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.tbReportFromEmail = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tbReportOnlySenders = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cbReportOnlySenders = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblSendReportFrom = New DevComponents.DotNetBar.LabelX()
        Me.numReportPerMail = New DevComponents.Editors.IntegerInput()
        Me.LabelX27 = New DevComponents.DotNetBar.LabelX()
        Me.lblDebugReport = New DevComponents.DotNetBar.LabelX()
        Me.tbReportEmail = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cbAttachOriginal = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblSendReportTo = New DevComponents.DotNetBar.LabelX()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.stiReportConfig = New DevComponents.DotNetBar.SuperTabItem()
        Me.SideNavMenu = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.Separator1 = New DevComponents.DotNetBar.Separator()
        Me.SideNavRules = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavUserFilter = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavSignatures = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavReplacements = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavStatistic = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavReport = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavItem1 = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavRegistration = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SideNavSettings = New DevComponents.DotNetBar.Controls.SideNavItem()
        Me.SuperTabControlPanel3 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.SuperTabItem1 = New DevComponents.DotNetBar.SuperTabItem()
        Me.StyleManager1 = New DevComponents.DotNetBar.StyleManager(Me.components)
        Me.StatTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pnlDemo = New DevComponents.DotNetBar.PanelEx()
        Me.lblDemo = New DevComponents.DotNetBar.LabelX()
        Me.bnBuy = New DevComponents.DotNetBar.ButtonX()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer7 = New DevComponents.DotNetBar.ItemContainer()
        Me.GridCell1 = New DevComponents.DotNetBar.SuperGrid.GridCell()
        Me.pnlConfig = New DevComponents.DotNetBar.PanelEx()
        Me.pnlServerInfo = New DevComponents.DotNetBar.PanelEx()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.lblSettingsLastSaveDate1 = New DevComponents.DotNetBar.LabelX()
        Me.lblSettingsLastSaveDate2 = New DevComponents.DotNetBar.LabelX()
        Me.lblInfo2 = New DevComponents.DotNetBar.LabelX()
        Me.pbService = New System.Windows.Forms.PictureBox()
        Me.pbTransport = New System.Windows.Forms.PictureBox()
        Me.lblInfo = New DevComponents.DotNetBar.LabelX()
        Me.ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer9 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer10 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer11 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer12 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer13 = New DevComponents.DotNetBar.ItemContainer()
        Me.timTimer = New System.Windows.Forms.Timer(Me.components)
        Me.settingsTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ZeroRulesTimer = New System.Windows.Forms.Timer(Me.components)
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.SideNav1.SuspendLayout()
        Me.SideNavPanel5.SuspendLayout()
        CType(Me.SuperTabControl9, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl9.SuspendLayout()
        Me.SuperTabControlPanel25.SuspendLayout()
        CType(Me.numLogsMaxSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numKeepLogs, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SuperTabControl8, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl8.SuspendLayout()
        Me.SuperTabControlPanel24.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SideNavPanel8.SuspendLayout()
        CType(Me.stiExtendSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stiExtendSettings.SuspendLayout()
        Me.SuperTabControlPanel4.SuspendLayout()
        CType(Me.tbMaxProcessTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbMaxQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbMinQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numProcesses, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stiAdminPassword, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stiAdminPassword.SuspendLayout()
        Me.SuperTabControlPanel29.SuspendLayout()
        CType(Me.SuperTabControl6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl6.SuspendLayout()
        Me.SuperTabControlPanel2.SuspendLayout()
        CType(Me.stiGeneralSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stiGeneralSettings.SuspendLayout()
        Me.SuperTabControlPanel28.SuspendLayout()
        CType(Me.stiADCacheContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stiADCacheContainer.SuspendLayout()
        Me.SuperTabControlPanel1.SuspendLayout()
        CType(Me.SuperTabControl11, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl11.SuspendLayout()
        Me.SuperTabControlPanel27.SuspendLayout()
        Me.SideNavPanel1.SuspendLayout()
        CType(Me.tabsRule, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabsRule.SuspendLayout()
        Me.SuperTabControlPanel8.SuspendLayout()
        Me.PanelEx4.SuspendLayout()
        CType(Me.TreeGX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx5.SuspendLayout()
        CType(Me.trackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ruleSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControlPanel13.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControlPanel14.SuspendLayout()
        Me.SuperTabControlPanel10.SuspendLayout()
        Me.pnlActionTop.SuspendLayout()
        Me.pnlActionBottom.SuspendLayout()
        Me.SuperTabControlPanel9.SuspendLayout()
        Me.pnlConditionTop.SuspendLayout()
        Me.pnlConditionBottom.SuspendLayout()
        CType(Me.SuperTabControl4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl4.SuspendLayout()
        Me.SuperTabControlPanel20.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.SideNavPanel3.SuspendLayout()
        CType(Me.SuperTabControl3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl3.SuspendLayout()
        Me.SuperTabControlPanel19.SuspendLayout()
        Me.pnlVarDetails.SuspendLayout()
        CType(Me.SuperTabControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl2.SuspendLayout()
        Me.SuperTabControlPanel16.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.SuperTabControlPanel18.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        Me.PanelEx2.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.SuperTabControlPanel17.SuspendLayout()
        Me.PanelEx3.SuspendLayout()
        Me.SideNavPanel2.SuspendLayout()
        CType(Me.tabsUserFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabsUserFilter.SuspendLayout()
        Me.SuperTabControlPanel22.SuspendLayout()
        CType(Me.filterSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SuperTabControl5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl5.SuspendLayout()
        Me.SuperTabControlPanel21.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.SideNavPanel7.SuspendLayout()
        CType(Me.SuperTabControl14, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl14.SuspendLayout()
        Me.SuperTabControlPanel30.SuspendLayout()
        CType(Me.nudMaintenance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SideNavPanel4.SuspendLayout()
        CType(Me.SuperTabControl7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl7.SuspendLayout()
        Me.SuperTabControlPanel6.SuspendLayout()
        Me.gbReplaceByDate.SuspendLayout()
        Me.gbReplaceGroupsOU.SuspendLayout()
        Me.gbReplace.SuspendLayout()
        Me.SuperTabControlPanel32.SuspendLayout()
        Me.gbReplaceInsideVars.SuspendLayout()
        Me.gbAutoGroup.SuspendLayout()
        Me.SuperTabControlPanel23.SuspendLayout()
        Me.gbRbCFG.SuspendLayout()
        Me.gbRACFG.SuspendLayout()
        Me.SuperTabControlPanel31.SuspendLayout()
        Me.gbrbcFormat.SuspendLayout()
        Me.gbracFormat.SuspendLayout()
        Me.SideNavPanel9.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.SideNavPanel6.SuspendLayout()
        CType(Me.SuperTabControl10, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl10.SuspendLayout()
        Me.SuperTabControlPanel26.SuspendLayout()
        CType(Me.numReportPerMail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDemo.SuspendLayout()
        Me.pnlServerInfo.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbService, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTransport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MetroShell1
        '
        Me.MetroShell1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.MetroShell1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.MetroShell1.CaptionVisible = True
        Me.MetroShell1.Dock = System.Windows.Forms.DockStyle.Top
        Me.MetroShell1.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.MetroShell1.ForeColor = System.Drawing.Color.Black
        Me.MetroShell1.HelpButtonText = Nothing
        Me.MetroShell1.KeyTipsFont = New System.Drawing.Font("Segoe UI", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MetroShell1.Location = New System.Drawing.Point(1, 1)
        Me.MetroShell1.Name = "MetroShell1"
        Me.MetroShell1.SettingsButtonVisible = False
        Me.MetroShell1.Size = New System.Drawing.Size(1137, 31)
        Me.MetroShell1.SystemText.MaximizeRibbonText = "&Maximize the Ribbon"
        Me.MetroShell1.SystemText.MinimizeRibbonText = "Mi&nimize the Ribbon"
        Me.MetroShell1.SystemText.QatAddItemText = "&Add to Quick Access Toolbar"
        Me.MetroShell1.SystemText.QatCustomizeMenuLabel = "<b>Customize Quick Access Toolbar</b>"
        Me.MetroShell1.SystemText.QatCustomizeText = "&Customize Quick Access Toolbar..."
        Me.MetroShell1.SystemText.QatDialogAddButton = "&Add >>"
        Me.MetroShell1.SystemText.QatDialogCancelButton = "Cancel"
        Me.MetroShell1.SystemText.QatDialogCaption = "Customize Quick Access Toolbar"
        Me.MetroShell1.SystemText.QatDialogCategoriesLabel = "&Choose commands from:"
        Me.MetroShell1.SystemText.QatDialogOkButton = "OK"
        Me.MetroShell1.SystemText.QatDialogPlacementCheckbox = "&Place Quick Access Toolbar below the Ribbon"
        Me.MetroShell1.SystemText.QatDialogRemoveButton = "&Remove"
        Me.MetroShell1.SystemText.QatPlaceAboveRibbonText = "&Place Quick Access Toolbar above the Ribbon"
        Me.MetroShell1.SystemText.QatPlaceBelowRibbonText = "&Place Quick Access Toolbar below the Ribbon"
        Me.MetroShell1.SystemText.QatRemoveItemText = "&Remove from Quick Access Toolbar"
        Me.MetroShell1.TabIndex = 7
        Me.MetroShell1.TabStripFont = New System.Drawing.Font("Segoe UI", 10.25!, System.Drawing.FontStyle.Bold)
        Me.MetroShell1.Text = "MetroShell1"
        '
        'MetroToolbar1
        '
        Me.MetroToolbar1.AutoScroll = True
        Me.MetroToolbar1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.MetroToolbar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.MetroToolbar1.ContainerControlProcessDialogKey = True
        Me.MetroToolbar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.MetroToolbar1.DragDropSupport = True
        Me.MetroToolbar1.ExpandButtonVisible = False
        Me.MetroToolbar1.Font = New System.Drawing.Font("Segoe UI", 10.25!)
        Me.MetroToolbar1.ForeColor = System.Drawing.Color.Black
        Me.MetroToolbar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.menuSaveCloseSettings, Me.btConnectToServer, Me.sbStatus, Me.chartActivity, Me.btRefreshState, Me.ddButton, Me.menuHomePage, Me.biExit, Me.lbOnlineStatus})
        Me.MetroToolbar1.ItemSpacing = 15
        Me.MetroToolbar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.MetroToolbar1.Location = New System.Drawing.Point(1, 32)
        Me.MetroToolbar1.Name = "MetroToolbar1"
        Me.MetroToolbar1.Size = New System.Drawing.Size(1137, 40)
        Me.MetroToolbar1.TabIndex = 8
        Me.MetroToolbar1.Text = "MetroToolbar1"
        '
        'menuSaveCloseSettings
        '
        Me.menuSaveCloseSettings.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.menuSaveCloseSettings.Enabled = False
        Me.menuSaveCloseSettings.Image = CType(resources.GetObject("menuSaveCloseSettings.Image"), System.Drawing.Image)
        Me.menuSaveCloseSettings.Name = "menuSaveCloseSettings"
        Me.menuSaveCloseSettings.Text = "Apply Settings"
        '
        'btConnectToServer
        '
        Me.btConnectToServer.BeginGroup = True
        Me.btConnectToServer.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btConnectToServer.Image = CType(resources.GetObject("btConnectToServer.Image"), System.Drawing.Image)
        Me.btConnectToServer.Name = "btConnectToServer"
        Me.btConnectToServer.Text = "Connect to Server"
        '
        'sbStatus
        '
        Me.sbStatus.BeginGroup = True
        Me.sbStatus.ButtonWidth = 100
        Me.sbStatus.Name = "sbStatus"
        Me.sbStatus.OffText = "Disabled"
        Me.sbStatus.OnText = "Enabled"
        Me.sbStatus.Text = "State:"
        Me.sbStatus.TextPadding.Left = 20
        Me.sbStatus.TextPadding.Right = 20
        Me.sbStatus.Value = True
        '
        'chartActivity
        '
        Me.chartActivity.Name = "chartActivity"
        '
        'btRefreshState
        '
        Me.btRefreshState.Image = CType(resources.GetObject("btRefreshState.Image"), System.Drawing.Image)
        Me.btRefreshState.Name = "btRefreshState"
        Me.btRefreshState.Text = "Refresh"
        '
        'ddButton
        '
        Me.ddButton.BeginGroup = True
        Me.ddButton.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.ddButton.Image = CType(resources.GetObject("ddButton.Image"), System.Drawing.Image)
        Me.ddButton.Name = "ddButton"
        Me.ddButton.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.bnItemExport, Me.bnItemImport, Me.bnItemImportCISign})
        Me.ddButton.Text = "Export/Import"
        '
        'bnItemExport
        '
        Me.bnItemExport.Image = CType(resources.GetObject("bnItemExport.Image"), System.Drawing.Image)
        Me.bnItemExport.Name = "bnItemExport"
        Me.bnItemExport.Text = "Export"
        '
        'bnItemImport
        '
        Me.bnItemImport.Image = CType(resources.GetObject("bnItemImport.Image"), System.Drawing.Image)
        Me.bnItemImport.Name = "bnItemImport"
        Me.bnItemImport.Text = "Import"
        '
        'bnItemImportCISign
        '
        Me.bnItemImportCISign.BeginGroup = True
        Me.bnItemImportCISign.Image = CType(resources.GetObject("bnItemImportCISign.Image"), System.Drawing.Image)
        Me.bnItemImportCISign.Name = "bnItemImportCISign"
        Me.bnItemImportCISign.Text = "Import GALVENO-Sign Settings"
        '
        'menuHomePage
        '
        Me.menuHomePage.BeginGroup = True
        Me.menuHomePage.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.menuHomePage.Image = CType(resources.GetObject("menuHomePage.Image"), System.Drawing.Image)
        Me.menuHomePage.Name = "menuHomePage"
        Me.menuHomePage.Text = "Website"
        '
        'biExit
        '
        Me.biExit.BeginGroup = True
        Me.biExit.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.biExit.Image = CType(resources.GetObject("biExit.Image"), System.Drawing.Image)
        Me.biExit.Name = "biExit"
        Me.biExit.Text = "Exit"
        '
        'lbOnlineStatus
        '
        Me.lbOnlineStatus.Name = "lbOnlineStatus"
        Me.lbOnlineStatus.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'MetroStatusBar1
        '
        Me.MetroStatusBar1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.MetroStatusBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.MetroStatusBar1.ContainerControlProcessDialogKey = True
        Me.MetroStatusBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.MetroStatusBar1.DragDropSupport = True
        Me.MetroStatusBar1.Font = New System.Drawing.Font("Segoe UI", 10.25!, System.Drawing.FontStyle.Bold)
        Me.MetroStatusBar1.ForeColor = System.Drawing.Color.Black
        Me.MetroStatusBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.LabelItem2, Me.LabelItemRegister})
        Me.MetroStatusBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.MetroStatusBar1.Location = New System.Drawing.Point(1, 806)
        Me.MetroStatusBar1.Name = "MetroStatusBar1"
        Me.MetroStatusBar1.Size = New System.Drawing.Size(1137, 24)
        Me.MetroStatusBar1.TabIndex = 9
        Me.MetroStatusBar1.Text = "MetroStatusBar1"
        Me.MetroStatusBar1.ThemeAware = True
        '
        'LabelItem1
        '
        Me.LabelItem1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "© 2007-2021 Example Software Ltd. - GALVENO-Mail-Policy"
        Me.LabelItem1.ThemeAware = True
        '
        'LabelItem2
        '
        Me.LabelItem2.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "version"
        Me.LabelItem2.ThemeAware = True
        '
        'LabelItemRegister
        '
        Me.LabelItemRegister.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelItemRegister.Name = "LabelItemRegister"
        Me.LabelItemRegister.Text = "LabelItem3"
        Me.LabelItemRegister.ThemeAware = True
        '
        'SideNav1
        '
        Me.SideNav1.Controls.Add(Me.SideNavPanel8)
        Me.SideNav1.Controls.Add(Me.SideNavPanel5)
        Me.SideNav1.Controls.Add(Me.SideNavPanel1)
        Me.SideNav1.Controls.Add(Me.SideNavPanel3)
        Me.SideNav1.Controls.Add(Me.SideNavPanel2)
        Me.SideNav1.Controls.Add(Me.SideNavPanel7)
        Me.SideNav1.Controls.Add(Me.SideNavPanel4)
        Me.SideNav1.Controls.Add(Me.SideNavPanel9)
        Me.SideNav1.Controls.Add(Me.SideNavPanel6)
        Me.SideNav1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNav1.EnableClose = False
        Me.SideNav1.EnableMaximize = False
        Me.SideNav1.EnableSplitter = False
        Me.SideNav1.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.SideNav1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SideNavMenu, Me.Separator1, Me.SideNavRules, Me.SideNavUserFilter, Me.SideNavSignatures, Me.SideNavReplacements, Me.SideNavStatistic, Me.SideNavReport, Me.SideNavItem1, Me.SideNavRegistration, Me.SideNavSettings})
        Me.SideNav1.Location = New System.Drawing.Point(1, 152)
        Me.SideNav1.Name = "SideNav1"
        Me.SideNav1.Padding = New System.Windows.Forms.Padding(1)
        Me.SideNav1.Size = New System.Drawing.Size(1137, 654)
        Me.SideNav1.TabIndex = 10
        Me.SideNav1.Text = "SideNav1"
        '
        'SideNavPanel5
        '
        Me.SideNavPanel5.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel5.Controls.Add(Me.SuperTabControl9)
        Me.SideNavPanel5.Controls.Add(Me.Panel9)
        Me.SideNavPanel5.Controls.Add(Me.SuperTabControl8)
        Me.SideNavPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel5.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel5.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel5.Name = "SideNavPanel5"
        Me.SideNavPanel5.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel5.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel5.TabIndex = 18
        Me.SideNavPanel5.Visible = False
        '
        'SuperTabControl9
        '
        Me.SuperTabControl9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl9.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl9.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl9.ControlBox.Name = ""
        Me.SuperTabControl9.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl9.ControlBox.MenuBox, Me.SuperTabControl9.ControlBox.CloseBox})
        Me.SuperTabControl9.ControlBox.Visible = False
        Me.SuperTabControl9.Controls.Add(Me.SuperTabControlPanel25)
        Me.SuperTabControl9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControl9.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl9.Location = New System.Drawing.Point(10, 189)
        Me.SuperTabControl9.Name = "SuperTabControl9"
        Me.SuperTabControl9.ReorderTabsEnabled = True
        Me.SuperTabControl9.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl9.SelectedTabIndex = 0
        Me.SuperTabControl9.Size = New System.Drawing.Size(940, 423)
        Me.SuperTabControl9.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl9.TabIndex = 142
        Me.SuperTabControl9.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiApplicationLog})
        Me.SuperTabControl9.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl9.Text = "SuperTabControl9"
        '
        'SuperTabControlPanel25
        '
        Me.SuperTabControlPanel25.Controls.Add(Me.LabelX22)
        Me.SuperTabControlPanel25.Controls.Add(Me.numLogsMaxSize)
        Me.SuperTabControlPanel25.Controls.Add(Me.LabelX19)
        Me.SuperTabControlPanel25.Controls.Add(Me.numKeepLogs)
        Me.SuperTabControlPanel25.Controls.Add(Me.LabelX14)
        Me.SuperTabControlPanel25.Controls.Add(Me.btOpenLogPath)
        Me.SuperTabControlPanel25.Controls.Add(Me.btClearLog)
        Me.SuperTabControlPanel25.Controls.Add(Me.btRefreshLog)
        Me.SuperTabControlPanel25.Controls.Add(Me.logGrid)
        Me.SuperTabControlPanel25.Controls.Add(Me.btCopyLog)
        Me.SuperTabControlPanel25.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel25.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel25.Name = "SuperTabControlPanel25"
        Me.SuperTabControlPanel25.Size = New System.Drawing.Size(940, 395)
        Me.SuperTabControlPanel25.TabIndex = 1
        Me.SuperTabControlPanel25.TabItem = Me.stiApplicationLog
        '
        'LabelX22
        '
        Me.LabelX22.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX22.AutoSize = True
        Me.LabelX22.BackColor = System.Drawing.Color.Transparent
        Me.LabelX22.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX22.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX22.ForeColor = System.Drawing.Color.Black
        Me.LabelX22.Location = New System.Drawing.Point(795, 361)
        Me.LabelX22.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX22.Name = "LabelX22"
        Me.LabelX22.Size = New System.Drawing.Size(87, 17)
        Me.LabelX22.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.LabelX22.TabIndex = 175
        Me.LabelX22.Text = "Mb (0-unlimited)."
        '
        'numLogsMaxSize
        '
        Me.numLogsMaxSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.numLogsMaxSize.BackColor = System.Drawing.Color.White
        Me.numLogsMaxSize.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.InitializeComponentPart2()
        Me.InitializeComponentPart3()
        Me.InitializeComponentPart4()
        Me.InitializeComponentPart5()
        Me.InitializeComponentPart6()
        Me.InitializeComponentPart7()
        Me.InitializeComponentPart8()
    End Sub
End Class
