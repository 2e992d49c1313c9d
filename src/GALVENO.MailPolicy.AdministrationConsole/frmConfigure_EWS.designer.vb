<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigure_EWS
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigure_EWS))
    Me.cbEWSUseSSL = New System.Windows.Forms.CheckBox()
    Me.tbEWSMailbox = New System.Windows.Forms.TextBox()
    Me.tbEWSDomain = New System.Windows.Forms.TextBox()
    Me.tbEWSUser = New System.Windows.Forms.TextBox()
    Me.tbEWSServer = New System.Windows.Forms.TextBox()
    Me.gbLog = New System.Windows.Forms.GroupBox()
    Me.tblog = New System.Windows.Forms.TextBox()
    Me.lbDomain = New DevComponents.DotNetBar.LabelX()
    Me.lblMailbox = New DevComponents.DotNetBar.LabelX()
    Me.tbEWSPassword = New System.Windows.Forms.TextBox()
    Me.lbPassword = New DevComponents.DotNetBar.LabelX()
    Me.lbUser = New DevComponents.DotNetBar.LabelX()
    Me.lblEWSServer = New DevComponents.DotNetBar.LabelX()
    Me.Label1 = New DevComponents.DotNetBar.LabelX()
    Me.Label2 = New DevComponents.DotNetBar.LabelX()
    Me.pnlBtm = New System.Windows.Forms.Panel()
    Me.bnCancel = New System.Windows.Forms.Button()
    Me.bnApply = New System.Windows.Forms.Button()
    Me.ppTestresult = New System.Windows.Forms.PictureBox()
    Me.lblIsEWSConfigured = New DevComponents.DotNetBar.LabelX()
    Me.pnlEWSData = New System.Windows.Forms.Panel()
    Me.cbDownloadFiles = New System.Windows.Forms.CheckBox()
    Me.bnCheckPW = New System.Windows.Forms.Button()
    Me.cbIgnoreAllComplete = New System.Windows.Forms.CheckBox()
    Me.btSubscribe = New System.Windows.Forms.Button()
    Me.pnlConfigInfo = New System.Windows.Forms.Panel()
    Me.bnBack = New System.Windows.Forms.Button()
    Me.lblConfigInfo = New DevComponents.DotNetBar.LabelX()
    Me.PictureBox1 = New System.Windows.Forms.PictureBox()
    Me.btDelete = New System.Windows.Forms.Button()
    Me.btCheck = New System.Windows.Forms.Button()
    Me.btLogoff = New System.Windows.Forms.Button()
    Me.btLogin = New System.Windows.Forms.Button()
    Me.pnlSidebar = New DevComponents.DotNetBar.PanelEx()
    Me.bnProxy = New System.Windows.Forms.Button()
    Me.lblEWSSettingsVersion = New DevComponents.DotNetBar.LabelX()
    Me.lblFSSettingsVersion = New DevComponents.DotNetBar.LabelX()
    Me.btFromWeb = New System.Windows.Forms.Button()
    Me.btFilesystem = New System.Windows.Forms.Button()
    Me.lblEWSSettingsDate = New DevComponents.DotNetBar.LabelX()
    Me.lblDate_EWS = New DevComponents.DotNetBar.LabelX()
    Me.lblFSSettingsDate = New DevComponents.DotNetBar.LabelX()
    Me.lblDate_FS = New DevComponents.DotNetBar.LabelX()
    Me.lblInfoFS = New DevComponents.DotNetBar.LabelX()
    Me.pnlCompareSettings = New System.Windows.Forms.Panel()
    Me.lblInfoEWS = New DevComponents.DotNetBar.LabelX()
    Me.PictureBox4 = New System.Windows.Forms.PictureBox()
    Me.PictureBox3 = New System.Windows.Forms.PictureBox()
    Me.lblsVersion_EWS = New DevComponents.DotNetBar.LabelX()
    Me.lblsVersion_FS = New DevComponents.DotNetBar.LabelX()
    Me.PictureBox2 = New System.Windows.Forms.PictureBox()
    Me.Panel2 = New System.Windows.Forms.Panel()
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.Panel3 = New System.Windows.Forms.Panel()
    Me.gbLog.SuspendLayout()
    Me.pnlBtm.SuspendLayout()
    CType(Me.ppTestresult, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.pnlEWSData.SuspendLayout()
    Me.pnlConfigInfo.SuspendLayout()
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.pnlSidebar.SuspendLayout()
    Me.pnlCompareSettings.SuspendLayout()
    CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.Panel2.SuspendLayout()
    Me.Panel1.SuspendLayout()
    Me.Panel3.SuspendLayout()
    Me.SuspendLayout()
    '
    'cbEWSUseSSL
    '
    Me.cbEWSUseSSL.AutoSize = True
    Me.cbEWSUseSSL.BackColor = System.Drawing.Color.Transparent
    Me.cbEWSUseSSL.Checked = True
    Me.cbEWSUseSSL.CheckState = System.Windows.Forms.CheckState.Checked
    Me.cbEWSUseSSL.Location = New System.Drawing.Point(124, 59)
    Me.cbEWSUseSSL.Name = "cbEWSUseSSL"
    Me.cbEWSUseSSL.Size = New System.Drawing.Size(101, 17)
    Me.cbEWSUseSSL.TabIndex = 2
    Me.cbEWSUseSSL.Text = "Use SSL (https)"
    Me.cbEWSUseSSL.UseVisualStyleBackColor = False
    '
    'tbEWSMailbox
    '
    Me.tbEWSMailbox.BackColor = System.Drawing.Color.LightGreen
    Me.tbEWSMailbox.Location = New System.Drawing.Point(124, 31)
    Me.tbEWSMailbox.Name = "tbEWSMailbox"
    Me.tbEWSMailbox.Size = New System.Drawing.Size(252, 22)
    Me.tbEWSMailbox.TabIndex = 1
    '
    'tbEWSDomain
    '
    Me.tbEWSDomain.Location = New System.Drawing.Point(124, 135)
    Me.tbEWSDomain.Name = "tbEWSDomain"
    Me.tbEWSDomain.Size = New System.Drawing.Size(158, 22)
    Me.tbEWSDomain.TabIndex = 5
    '
    'tbEWSUser
    '
    Me.tbEWSUser.Location = New System.Drawing.Point(124, 83)
    Me.tbEWSUser.Name = "tbEWSUser"
    Me.tbEWSUser.Size = New System.Drawing.Size(252, 22)
    Me.tbEWSUser.TabIndex = 3
    '
    'tbEWSServer
    '
    Me.tbEWSServer.Location = New System.Drawing.Point(124, 3)
    Me.tbEWSServer.Name = "tbEWSServer"
    Me.tbEWSServer.Size = New System.Drawing.Size(252, 22)
    Me.tbEWSServer.TabIndex = 0
    '
    'gbLog
    '
    Me.gbLog.Controls.Add(Me.tblog)
    Me.gbLog.Dock = System.Windows.Forms.DockStyle.Fill
    Me.gbLog.Location = New System.Drawing.Point(0, 0)
    Me.gbLog.Name = "gbLog"
    Me.gbLog.Size = New System.Drawing.Size(932, 203)
    Me.gbLog.TabIndex = 33
    Me.gbLog.TabStop = False
    Me.gbLog.Text = "Options"
    '
    'tblog
    '
    Me.tblog.BackColor = System.Drawing.Color.White
    Me.tblog.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.tblog.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblog.Location = New System.Drawing.Point(3, 18)
    Me.tblog.Multiline = True
    Me.tblog.Name = "tblog"
    Me.tblog.ReadOnly = True
    Me.tblog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.tblog.Size = New System.Drawing.Size(926, 182)
    Me.tblog.TabIndex = 0
    '
    'lbDomain
    '
    Me.lbDomain.AutoSize = True
    Me.lbDomain.BackColor = System.Drawing.Color.Transparent
    Me.lbDomain.Location = New System.Drawing.Point(7, 138)
    Me.lbDomain.Name = "lbDomain"
    Me.lbDomain.Size = New System.Drawing.Size(89, 13)
    Me.lbDomain.TabIndex = 30
    Me.lbDomain.Text = "Domain (FQDN):"
    '
    'lblMailbox
    '
    Me.lblMailbox.AutoSize = True
    Me.lblMailbox.BackColor = System.Drawing.Color.Transparent
    Me.lblMailbox.Location = New System.Drawing.Point(7, 34)
    Me.lblMailbox.Name = "lblMailbox"
    Me.lblMailbox.Size = New System.Drawing.Size(51, 13)
    Me.lblMailbox.TabIndex = 34
    Me.lblMailbox.Text = "Mailbox:"
    '
    'tbEWSPassword
    '
    Me.tbEWSPassword.Location = New System.Drawing.Point(124, 109)
    Me.tbEWSPassword.Name = "tbEWSPassword"
    Me.tbEWSPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.tbEWSPassword.Size = New System.Drawing.Size(252, 22)
    Me.tbEWSPassword.TabIndex = 4
    '
    'lbPassword
    '
    Me.lbPassword.AutoSize = True
    Me.lbPassword.BackColor = System.Drawing.Color.Transparent
    Me.lbPassword.Location = New System.Drawing.Point(7, 112)
    Me.lbPassword.Name = "lbPassword"
    Me.lbPassword.Size = New System.Drawing.Size(59, 13)
    Me.lbPassword.TabIndex = 27
    Me.lbPassword.Text = "Password:"
    '
    'lbUser
    '
    Me.lbUser.AutoSize = True
    Me.lbUser.BackColor = System.Drawing.Color.Transparent
    Me.lbUser.Location = New System.Drawing.Point(7, 86)
    Me.lbUser.Name = "lbUser"
    Me.lbUser.Size = New System.Drawing.Size(33, 13)
    Me.lbUser.TabIndex = 24
    Me.lbUser.Text = "User:"
    '
    'lblEWSServer
    '
    Me.lblEWSServer.AutoSize = True
    Me.lblEWSServer.BackColor = System.Drawing.Color.Transparent
    Me.lblEWSServer.Location = New System.Drawing.Point(7, 6)
    Me.lblEWSServer.Name = "lblEWSServer"
    Me.lblEWSServer.Size = New System.Drawing.Size(82, 13)
    Me.lblEWSServer.TabIndex = 22
    Me.lblEWSServer.Text = "Exchange URL:"
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.BackColor = System.Drawing.Color.Transparent
    Me.Label1.Location = New System.Drawing.Point(382, 6)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(117, 13)
    Me.Label1.TabIndex = 128
    Me.Label1.Text = "mail.yourdomain.com"
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.BackColor = System.Drawing.Color.Transparent
    Me.Label2.Location = New System.Drawing.Point(382, 34)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(127, 13)
    Me.Label2.TabIndex = 129
    Me.Label2.Text = "ci-service@domain.com"
    '
    'pnlBtm
    '
    Me.pnlBtm.Controls.Add(Me.bnCancel)
    Me.pnlBtm.Controls.Add(Me.bnApply)
    Me.pnlBtm.Controls.Add(Me.ppTestresult)
    Me.pnlBtm.Controls.Add(Me.lblIsEWSConfigured)
    Me.pnlBtm.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlBtm.Location = New System.Drawing.Point(0, 664)
    Me.pnlBtm.Name = "pnlBtm"
    Me.pnlBtm.Size = New System.Drawing.Size(932, 67)
    Me.pnlBtm.TabIndex = 10
    '
    'bnCancel
    '
    Me.bnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bnCancel.BackColor = System.Drawing.Color.Transparent
    Me.bnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.bnCancel.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.bnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.bnCancel.Image = My.Resources.Resources.delete
    Me.bnCancel.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.bnCancel.Location = New System.Drawing.Point(659, 28)
    Me.bnCancel.Name = "bnCancel"
    Me.bnCancel.Size = New System.Drawing.Size(120, 30)
    Me.bnCancel.TabIndex = 1
    Me.bnCancel.Text = "Cancel"
    Me.bnCancel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.bnCancel.UseVisualStyleBackColor = False
    '
    'bnApply
    '
    Me.bnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bnApply.BackColor = System.Drawing.Color.Transparent
    Me.bnApply.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.bnApply.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.bnApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.bnApply.Image = My.Resources.Resources.checks
    Me.bnApply.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.bnApply.Location = New System.Drawing.Point(785, 28)
    Me.bnApply.Name = "bnApply"
    Me.bnApply.Size = New System.Drawing.Size(120, 30)
    Me.bnApply.TabIndex = 0
    Me.bnApply.Text = "Apply"
    Me.bnApply.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.bnApply.UseVisualStyleBackColor = False
    '
    'ppTestresult
    '
    Me.ppTestresult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.ppTestresult.Image = CType(resources.GetObject("ppTestresult.Image"), System.Drawing.Image)
    Me.ppTestresult.Location = New System.Drawing.Point(590, 6)
    Me.ppTestresult.Name = "ppTestresult"
    Me.ppTestresult.Size = New System.Drawing.Size(32, 32)
    Me.ppTestresult.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.ppTestresult.TabIndex = 140
    Me.ppTestresult.TabStop = False
    '
    'lblIsEWSConfigured
    '
    Me.lblIsEWSConfigured.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblIsEWSConfigured.AutoSize = True
    Me.lblIsEWSConfigured.Location = New System.Drawing.Point(612, 9)
    Me.lblIsEWSConfigured.Name = "lblIsEWSConfigured"
    Me.lblIsEWSConfigured.Size = New System.Drawing.Size(16, 13)
    Me.lblIsEWSConfigured.TabIndex = 138
    Me.lblIsEWSConfigured.Text = "..."
    '
    'pnlEWSData
    '
    Me.pnlEWSData.Controls.Add(Me.cbDownloadFiles)
    Me.pnlEWSData.Controls.Add(Me.lblEWSServer)
    Me.pnlEWSData.Controls.Add(Me.bnCheckPW)
    Me.pnlEWSData.Controls.Add(Me.lbUser)
    Me.pnlEWSData.Controls.Add(Me.lbPassword)
    Me.pnlEWSData.Controls.Add(Me.tbEWSPassword)
    Me.pnlEWSData.Controls.Add(Me.lblMailbox)
    Me.pnlEWSData.Controls.Add(Me.lbDomain)
    Me.pnlEWSData.Controls.Add(Me.tbEWSServer)
    Me.pnlEWSData.Controls.Add(Me.tbEWSUser)
    Me.pnlEWSData.Controls.Add(Me.tbEWSDomain)
    Me.pnlEWSData.Controls.Add(Me.tbEWSMailbox)
    Me.pnlEWSData.Controls.Add(Me.cbEWSUseSSL)
    Me.pnlEWSData.Controls.Add(Me.Label1)
    Me.pnlEWSData.Controls.Add(Me.Label2)
    Me.pnlEWSData.Controls.Add(Me.cbIgnoreAllComplete)
    Me.pnlEWSData.Location = New System.Drawing.Point(133, 3)
    Me.pnlEWSData.Name = "pnlEWSData"
    Me.pnlEWSData.Size = New System.Drawing.Size(624, 188)
    Me.pnlEWSData.TabIndex = 1
    '
    'cbDownloadFiles
    '
    Me.cbDownloadFiles.AutoSize = True
    Me.cbDownloadFiles.BackColor = System.Drawing.Color.Transparent
    Me.cbDownloadFiles.Checked = True
    Me.cbDownloadFiles.CheckState = System.Windows.Forms.CheckState.Checked
    Me.cbDownloadFiles.Location = New System.Drawing.Point(124, 166)
    Me.cbDownloadFiles.Name = "cbDownloadFiles"
    Me.cbDownloadFiles.Size = New System.Drawing.Size(422, 17)
    Me.cbDownloadFiles.TabIndex = 153
    Me.cbDownloadFiles.Text = "Downlaod Disclaimer Files. Uncheck, if Files are located on a Network-Share. "
    Me.cbDownloadFiles.UseVisualStyleBackColor = False
    '
    'bnCheckPW
    '
    Me.bnCheckPW.BackColor = System.Drawing.Color.Transparent
    Me.bnCheckPW.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.bnCheckPW.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.bnCheckPW.Image = My.Resources.Resources.question
    Me.bnCheckPW.Location = New System.Drawing.Point(288, 132)
    Me.bnCheckPW.Name = "bnCheckPW"
    Me.bnCheckPW.Size = New System.Drawing.Size(88, 30)
    Me.bnCheckPW.TabIndex = 6
    Me.bnCheckPW.Text = "Check"
    Me.bnCheckPW.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
    Me.bnCheckPW.UseVisualStyleBackColor = False
    Me.bnCheckPW.Visible = False
    '
    'cbIgnoreAllComplete
    '
    Me.cbIgnoreAllComplete.AutoSize = True
    Me.cbIgnoreAllComplete.BackColor = System.Drawing.Color.Transparent
    Me.cbIgnoreAllComplete.Location = New System.Drawing.Point(385, 59)
    Me.cbIgnoreAllComplete.Name = "cbIgnoreAllComplete"
    Me.cbIgnoreAllComplete.Size = New System.Drawing.Size(125, 17)
    Me.cbIgnoreAllComplete.TabIndex = 152
    Me.cbIgnoreAllComplete.Text = "Ignore AllComplete"
    Me.cbIgnoreAllComplete.UseVisualStyleBackColor = False
    Me.cbIgnoreAllComplete.Visible = False
    '
    'btSubscribe
    '
    Me.btSubscribe.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btSubscribe.BackColor = System.Drawing.Color.Transparent
    Me.btSubscribe.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btSubscribe.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btSubscribe.Image = My.Resources.Resources.log_out
    Me.btSubscribe.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btSubscribe.Location = New System.Drawing.Point(8, 160)
    Me.btSubscribe.Name = "btSubscribe"
    Me.btSubscribe.Size = New System.Drawing.Size(70, 70)
    Me.btSubscribe.TabIndex = 151
    Me.btSubscribe.Text = "Subscribe!"
    Me.btSubscribe.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btSubscribe.UseVisualStyleBackColor = False
    '
    'pnlConfigInfo
    '
    Me.pnlConfigInfo.BackColor = System.Drawing.Color.Black
    Me.pnlConfigInfo.Controls.Add(Me.bnBack)
    Me.pnlConfigInfo.Controls.Add(Me.lblConfigInfo)
    Me.pnlConfigInfo.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnlConfigInfo.Location = New System.Drawing.Point(0, 0)
    Me.pnlConfigInfo.Name = "pnlConfigInfo"
    Me.pnlConfigInfo.Size = New System.Drawing.Size(932, 40)
    Me.pnlConfigInfo.TabIndex = 0
    '
    'bnBack
    '
    Me.bnBack.BackColor = System.Drawing.Color.DimGray
    Me.bnBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.bnBack.Image = My.Resources.Resources.nav_left
    Me.bnBack.Location = New System.Drawing.Point(0, 0)
    Me.bnBack.Name = "bnBack"
    Me.bnBack.Size = New System.Drawing.Size(40, 40)
    Me.bnBack.TabIndex = 0
    Me.bnBack.UseVisualStyleBackColor = False
    '
    'lblConfigInfo
    '
    Me.lblConfigInfo.AutoSize = True
    Me.lblConfigInfo.Font = New System.Drawing.Font("Segoe UI", 12.0!)
    Me.lblConfigInfo.ForeColor = System.Drawing.Color.White
    Me.lblConfigInfo.Location = New System.Drawing.Point(51, 10)
    Me.lblConfigInfo.Name = "lblConfigInfo"
    Me.lblConfigInfo.Size = New System.Drawing.Size(19, 21)
    Me.lblConfigInfo.TabIndex = 1
    Me.lblConfigInfo.Text = "..."
    '
    'PictureBox1
    '
    Me.PictureBox1.Image = My.Resources.Resources.server_client_exchange
    Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(128, 128)
    Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox1.TabIndex = 149
    Me.PictureBox1.TabStop = False
    '
    'btDelete
    '
    Me.btDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btDelete.BackColor = System.Drawing.Color.Transparent
    Me.btDelete.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btDelete.Image = CType(resources.GetObject("btDelete.Image"), System.Drawing.Image)
    Me.btDelete.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btDelete.Location = New System.Drawing.Point(18, 340)
    Me.btDelete.Name = "btDelete"
    Me.btDelete.Size = New System.Drawing.Size(130, 70)
    Me.btDelete.TabIndex = 8
    Me.btDelete.Text = "Delete"
    Me.btDelete.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btDelete.UseVisualStyleBackColor = False
    '
    'btCheck
    '
    Me.btCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btCheck.BackColor = System.Drawing.Color.Transparent
    Me.btCheck.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btCheck.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btCheck.Image = My.Resources.Resources.gearwheels
    Me.btCheck.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btCheck.Location = New System.Drawing.Point(8, 8)
    Me.btCheck.Name = "btCheck"
    Me.btCheck.Size = New System.Drawing.Size(70, 70)
    Me.btCheck.TabIndex = 7
    Me.btCheck.Text = "Run"
    Me.btCheck.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btCheck.UseVisualStyleBackColor = False
    '
    'btLogoff
    '
    Me.btLogoff.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btLogoff.BackColor = System.Drawing.Color.Transparent
    Me.btLogoff.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btLogoff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btLogoff.Image = My.Resources.Resources.log_out
    Me.btLogoff.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btLogoff.Location = New System.Drawing.Point(18, 86)
    Me.btLogoff.Name = "btLogoff"
    Me.btLogoff.Size = New System.Drawing.Size(130, 70)
    Me.btLogoff.TabIndex = 9
    Me.btLogoff.Text = "Logout"
    Me.btLogoff.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btLogoff.UseVisualStyleBackColor = False
    '
    'btLogin
    '
    Me.btLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btLogin.BackColor = System.Drawing.Color.Transparent
    Me.btLogin.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btLogin.Image = My.Resources.Resources.log_in
    Me.btLogin.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btLogin.Location = New System.Drawing.Point(18, 11)
    Me.btLogin.Name = "btLogin"
    Me.btLogin.Size = New System.Drawing.Size(130, 70)
    Me.btLogin.TabIndex = 6
    Me.btLogin.Text = "Login"
    Me.btLogin.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btLogin.UseVisualStyleBackColor = False
    '
    'pnlSidebar
    '
    Me.pnlSidebar.CanvasColor = System.Drawing.SystemColors.Control
    Me.pnlSidebar.ColorSchemeStyle = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
    Me.pnlSidebar.Controls.Add(Me.bnProxy)
    Me.pnlSidebar.Controls.Add(Me.btLogin)
    Me.pnlSidebar.Controls.Add(Me.btLogoff)
    Me.pnlSidebar.Controls.Add(Me.btDelete)
    Me.pnlSidebar.DisabledBackColor = System.Drawing.Color.Empty
    Me.pnlSidebar.Dock = System.Windows.Forms.DockStyle.Right
    Me.pnlSidebar.Location = New System.Drawing.Point(763, 0)
    Me.pnlSidebar.Name = "pnlSidebar"
    Me.pnlSidebar.Size = New System.Drawing.Size(169, 421)
    Me.pnlSidebar.Style.Alignment = System.Drawing.StringAlignment.Center
    Me.pnlSidebar.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
    Me.pnlSidebar.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
    Me.pnlSidebar.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
    Me.pnlSidebar.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
    Me.pnlSidebar.Style.GradientAngle = 90
    Me.pnlSidebar.TabIndex = 154
    '
    'bnProxy
    '
    Me.bnProxy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bnProxy.BackColor = System.Drawing.Color.Transparent
    Me.bnProxy.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.bnProxy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.bnProxy.Image = My.Resources.Resources.earth_link
    Me.bnProxy.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.bnProxy.Location = New System.Drawing.Point(18, 264)
    Me.bnProxy.Name = "bnProxy"
    Me.bnProxy.Size = New System.Drawing.Size(130, 70)
    Me.bnProxy.TabIndex = 10
    Me.bnProxy.Text = "Proxy..."
    Me.bnProxy.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.bnProxy.UseVisualStyleBackColor = False
    '
    'lblEWSSettingsVersion
    '
    Me.lblEWSSettingsVersion.AutoSize = True
    Me.lblEWSSettingsVersion.BackColor = System.Drawing.Color.Transparent
    Me.lblEWSSettingsVersion.Location = New System.Drawing.Point(447, 41)
    Me.lblEWSSettingsVersion.Name = "lblEWSSettingsVersion"
    Me.lblEWSSettingsVersion.Size = New System.Drawing.Size(72, 13)
    Me.lblEWSSettingsVersion.TabIndex = 168
    Me.lblEWSSettingsVersion.Text = "XML Version:"
    '
    'lblFSSettingsVersion
    '
    Me.lblFSSettingsVersion.AutoSize = True
    Me.lblFSSettingsVersion.BackColor = System.Drawing.Color.Transparent
    Me.lblFSSettingsVersion.Location = New System.Drawing.Point(50, 41)
    Me.lblFSSettingsVersion.Name = "lblFSSettingsVersion"
    Me.lblFSSettingsVersion.Size = New System.Drawing.Size(72, 13)
    Me.lblFSSettingsVersion.TabIndex = 169
    Me.lblFSSettingsVersion.Text = "XML Version:"
    '
    'btFromWeb
    '
    Me.btFromWeb.BackColor = System.Drawing.Color.Transparent
    Me.btFromWeb.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btFromWeb.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btFromWeb.Image = CType(resources.GetObject("btFromWeb.Image"), System.Drawing.Image)
    Me.btFromWeb.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btFromWeb.Location = New System.Drawing.Point(450, 62)
    Me.btFromWeb.Name = "btFromWeb"
    Me.btFromWeb.Size = New System.Drawing.Size(200, 150)
    Me.btFromWeb.TabIndex = 167
    Me.btFromWeb.Text = "Aus ServiceMailbox herunterladen"
    Me.btFromWeb.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btFromWeb.UseVisualStyleBackColor = False
    '
    'btFilesystem
    '
    Me.btFilesystem.BackColor = System.Drawing.Color.Transparent
    Me.btFilesystem.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
    Me.btFilesystem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btFilesystem.Image = CType(resources.GetObject("btFilesystem.Image"), System.Drawing.Image)
    Me.btFilesystem.ImageAlign = System.Drawing.ContentAlignment.TopRight
    Me.btFilesystem.Location = New System.Drawing.Point(53, 62)
    Me.btFilesystem.Name = "btFilesystem"
    Me.btFilesystem.Size = New System.Drawing.Size(200, 150)
    Me.btFilesystem.TabIndex = 166
    Me.btFilesystem.Text = "In ServiceMailbox hochladen"
    Me.btFilesystem.TextAlign = System.Drawing.ContentAlignment.BottomLeft
    Me.btFilesystem.UseVisualStyleBackColor = False
    '
    'lblEWSSettingsDate
    '
    Me.lblEWSSettingsDate.AutoSize = True
    Me.lblEWSSettingsDate.BackColor = System.Drawing.Color.Transparent
    Me.lblEWSSettingsDate.Location = New System.Drawing.Point(447, 24)
    Me.lblEWSSettingsDate.Name = "lblEWSSettingsDate"
    Me.lblEWSSettingsDate.Size = New System.Drawing.Size(78, 13)
    Me.lblEWSSettingsDate.TabIndex = 159
    Me.lblEWSSettingsDate.Text = "Settings date:"
    '
    'lblDate_EWS
    '
    Me.lblDate_EWS.AutoSize = True
    Me.lblDate_EWS.BackColor = System.Drawing.Color.Transparent
    Me.lblDate_EWS.Location = New System.Drawing.Point(546, 24)
    Me.lblDate_EWS.Name = "lblDate_EWS"
    Me.lblDate_EWS.Size = New System.Drawing.Size(11, 13)
    Me.lblDate_EWS.TabIndex = 161
    Me.lblDate_EWS.Text = "-"
    '
    'lblFSSettingsDate
    '
    Me.lblFSSettingsDate.AutoSize = True
    Me.lblFSSettingsDate.BackColor = System.Drawing.Color.Transparent
    Me.lblFSSettingsDate.Location = New System.Drawing.Point(50, 24)
    Me.lblFSSettingsDate.Name = "lblFSSettingsDate"
    Me.lblFSSettingsDate.Size = New System.Drawing.Size(78, 13)
    Me.lblFSSettingsDate.TabIndex = 160
    Me.lblFSSettingsDate.Text = "Settings date:"
    '
    'lblDate_FS
    '
    Me.lblDate_FS.AutoSize = True
    Me.lblDate_FS.BackColor = System.Drawing.Color.Transparent
    Me.lblDate_FS.Location = New System.Drawing.Point(149, 24)
    Me.lblDate_FS.Name = "lblDate_FS"
    Me.lblDate_FS.Size = New System.Drawing.Size(11, 13)
    Me.lblDate_FS.TabIndex = 162
    Me.lblDate_FS.Text = "-"
    '
    'lblInfoFS
    '
    Me.lblInfoFS.AutoSize = True
    Me.lblInfoFS.Location = New System.Drawing.Point(50, 5)
    Me.lblInfoFS.Name = "lblInfoFS"
    Me.lblInfoFS.Size = New System.Drawing.Size(11, 13)
    Me.lblInfoFS.TabIndex = 165
    Me.lblInfoFS.Text = "-"
    '
    'pnlCompareSettings
    '
    Me.pnlCompareSettings.Controls.Add(Me.lblInfoEWS)
    Me.pnlCompareSettings.Controls.Add(Me.PictureBox4)
    Me.pnlCompareSettings.Controls.Add(Me.PictureBox3)
    Me.pnlCompareSettings.Controls.Add(Me.lblsVersion_EWS)
    Me.pnlCompareSettings.Controls.Add(Me.lblsVersion_FS)
    Me.pnlCompareSettings.Controls.Add(Me.lblEWSSettingsVersion)
    Me.pnlCompareSettings.Controls.Add(Me.btFilesystem)
    Me.pnlCompareSettings.Controls.Add(Me.lblFSSettingsVersion)
    Me.pnlCompareSettings.Controls.Add(Me.btFromWeb)
    Me.pnlCompareSettings.Controls.Add(Me.lblEWSSettingsDate)
    Me.pnlCompareSettings.Controls.Add(Me.lblDate_EWS)
    Me.pnlCompareSettings.Controls.Add(Me.lblFSSettingsDate)
    Me.pnlCompareSettings.Controls.Add(Me.lblDate_FS)
    Me.pnlCompareSettings.Controls.Add(Me.lblInfoFS)
    Me.pnlCompareSettings.Controls.Add(Me.PictureBox2)
    Me.pnlCompareSettings.Enabled = False
    Me.pnlCompareSettings.Location = New System.Drawing.Point(90, 196)
    Me.pnlCompareSettings.Name = "pnlCompareSettings"
    Me.pnlCompareSettings.Size = New System.Drawing.Size(667, 215)
    Me.pnlCompareSettings.TabIndex = 173
    '
    'lblInfoEWS
    '
    Me.lblInfoEWS.AutoSize = True
    Me.lblInfoEWS.Location = New System.Drawing.Point(447, 5)
    Me.lblInfoEWS.Name = "lblInfoEWS"
    Me.lblInfoEWS.Size = New System.Drawing.Size(11, 13)
    Me.lblInfoEWS.TabIndex = 183
    Me.lblInfoEWS.Text = "-"
    '
    'PictureBox4
    '
    Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
    Me.PictureBox4.Location = New System.Drawing.Point(380, 134)
    Me.PictureBox4.Name = "PictureBox4"
    Me.PictureBox4.Size = New System.Drawing.Size(64, 64)
    Me.PictureBox4.TabIndex = 182
    Me.PictureBox4.TabStop = False
    '
    'PictureBox3
    '
    Me.PictureBox3.Image = My.Resources.Resources.arrow_up_right
    Me.PictureBox3.Location = New System.Drawing.Point(259, 134)
    Me.PictureBox3.Name = "PictureBox3"
    Me.PictureBox3.Size = New System.Drawing.Size(64, 64)
    Me.PictureBox3.TabIndex = 181
    Me.PictureBox3.TabStop = False
    '
    'lblsVersion_EWS
    '
    Me.lblsVersion_EWS.AutoSize = True
    Me.lblsVersion_EWS.BackColor = System.Drawing.Color.Transparent
    Me.lblsVersion_EWS.Location = New System.Drawing.Point(546, 41)
    Me.lblsVersion_EWS.Name = "lblsVersion_EWS"
    Me.lblsVersion_EWS.Size = New System.Drawing.Size(11, 13)
    Me.lblsVersion_EWS.TabIndex = 179
    Me.lblsVersion_EWS.Text = "-"
    '
    'lblsVersion_FS
    '
    Me.lblsVersion_FS.AutoSize = True
    Me.lblsVersion_FS.BackColor = System.Drawing.Color.Transparent
    Me.lblsVersion_FS.Location = New System.Drawing.Point(149, 41)
    Me.lblsVersion_FS.Name = "lblsVersion_FS"
    Me.lblsVersion_FS.Size = New System.Drawing.Size(11, 13)
    Me.lblsVersion_FS.TabIndex = 170
    Me.lblsVersion_FS.Text = "-"
    '
    'PictureBox2
    '
    Me.PictureBox2.Image = My.Resources.Resources.mail_earth2
    Me.PictureBox2.Location = New System.Drawing.Point(291, 8)
    Me.PictureBox2.Name = "PictureBox2"
    Me.PictureBox2.Size = New System.Drawing.Size(128, 128)
    Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox2.TabIndex = 180
    Me.PictureBox2.TabStop = False
    '
    'Panel2
    '
    Me.Panel2.Controls.Add(Me.btCheck)
    Me.Panel2.Controls.Add(Me.btSubscribe)
    Me.Panel2.Location = New System.Drawing.Point(3, 135)
    Me.Panel2.Name = "Panel2"
    Me.Panel2.Size = New System.Drawing.Size(81, 275)
    Me.Panel2.TabIndex = 174
    Me.Panel2.Visible = False
    '
    'Panel1
    '
    Me.Panel1.Controls.Add(Me.PictureBox1)
    Me.Panel1.Controls.Add(Me.pnlSidebar)
    Me.Panel1.Controls.Add(Me.pnlCompareSettings)
    Me.Panel1.Controls.Add(Me.pnlEWSData)
    Me.Panel1.Controls.Add(Me.Panel2)
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel1.Location = New System.Drawing.Point(0, 40)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(932, 421)
    Me.Panel1.TabIndex = 178
    '
    'Panel3
    '
    Me.Panel3.Controls.Add(Me.gbLog)
    Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Panel3.Location = New System.Drawing.Point(0, 461)
    Me.Panel3.Name = "Panel3"
    Me.Panel3.Size = New System.Drawing.Size(932, 203)
    Me.Panel3.TabIndex = 179
    '
    'frmConfigure_EWS
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.AutoScroll = True
    Me.BackColor = System.Drawing.Color.Silver
    Me.ClientSize = New System.Drawing.Size(932, 731)
    Me.Controls.Add(Me.Panel3)
    Me.Controls.Add(Me.Panel1)
    Me.Controls.Add(Me.pnlConfigInfo)
    Me.Controls.Add(Me.pnlBtm)
    Me.DoubleBuffered = True
    Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MinimumSize = New System.Drawing.Size(930, 600)
    Me.Name = "frmConfigure_EWS"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "frmConfigurre_EWS"
    Me.gbLog.ResumeLayout(False)
    Me.gbLog.PerformLayout()
    Me.pnlBtm.ResumeLayout(False)
    Me.pnlBtm.PerformLayout()
    CType(Me.ppTestresult, System.ComponentModel.ISupportInitialize).EndInit()
    Me.pnlEWSData.ResumeLayout(False)
    Me.pnlEWSData.PerformLayout()
    Me.pnlConfigInfo.ResumeLayout(False)
    Me.pnlConfigInfo.PerformLayout()
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.pnlSidebar.ResumeLayout(False)
    Me.pnlCompareSettings.ResumeLayout(False)
    Me.pnlCompareSettings.PerformLayout()
    CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
    Me.Panel2.ResumeLayout(False)
    Me.Panel1.ResumeLayout(False)
    Me.Panel1.PerformLayout()
    Me.Panel3.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents btLogoff As System.Windows.Forms.Button
  Friend WithEvents cbEWSUseSSL As System.Windows.Forms.CheckBox
  Friend WithEvents tbEWSMailbox As System.Windows.Forms.TextBox
  Friend WithEvents tbEWSDomain As System.Windows.Forms.TextBox
  Friend WithEvents tbEWSUser As System.Windows.Forms.TextBox
  Friend WithEvents tbEWSServer As System.Windows.Forms.TextBox
  Friend WithEvents btLogin As System.Windows.Forms.Button
  Friend WithEvents gbLog As System.Windows.Forms.GroupBox
  Friend WithEvents lbDomain As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblMailbox As DevComponents.DotNetBar.LabelX
  Friend WithEvents tbEWSPassword As System.Windows.Forms.TextBox
  Friend WithEvents lbPassword As DevComponents.DotNetBar.LabelX
  Friend WithEvents lbUser As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblEWSServer As DevComponents.DotNetBar.LabelX
  Friend WithEvents tblog As System.Windows.Forms.TextBox
  Friend WithEvents Label1 As DevComponents.DotNetBar.LabelX
  Friend WithEvents Label2 As DevComponents.DotNetBar.LabelX
  Friend WithEvents pnlBtm As System.Windows.Forms.Panel
  Friend WithEvents bnCancel As System.Windows.Forms.Button
  Friend WithEvents bnApply As System.Windows.Forms.Button
  Friend WithEvents lblIsEWSConfigured As DevComponents.DotNetBar.LabelX
  Friend WithEvents btCheck As System.Windows.Forms.Button
  Friend WithEvents ppTestresult As System.Windows.Forms.PictureBox
  Friend WithEvents btDelete As System.Windows.Forms.Button
  Friend WithEvents bnCheckPW As System.Windows.Forms.Button
  Friend WithEvents pnlEWSData As System.Windows.Forms.Panel
  Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
  Friend WithEvents pnlConfigInfo As System.Windows.Forms.Panel
  Friend WithEvents bnBack As System.Windows.Forms.Button
  Friend WithEvents lblConfigInfo As DevComponents.DotNetBar.LabelX
  Friend WithEvents btSubscribe As System.Windows.Forms.Button
  Friend WithEvents cbIgnoreAllComplete As System.Windows.Forms.CheckBox
  Friend WithEvents pnlSidebar As DevComponents.DotNetBar.PanelEx
  Friend WithEvents lblEWSSettingsVersion As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblFSSettingsVersion As DevComponents.DotNetBar.LabelX
  Friend WithEvents btFromWeb As System.Windows.Forms.Button
  Friend WithEvents btFilesystem As System.Windows.Forms.Button
  Friend WithEvents lblEWSSettingsDate As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblDate_EWS As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblFSSettingsDate As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblDate_FS As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblInfoFS As DevComponents.DotNetBar.LabelX
  Friend WithEvents pnlCompareSettings As System.Windows.Forms.Panel
  Friend WithEvents Panel2 As System.Windows.Forms.Panel
  Friend WithEvents lblsVersion_FS As DevComponents.DotNetBar.LabelX
  Friend WithEvents lblsVersion_EWS As DevComponents.DotNetBar.LabelX
  Friend WithEvents bnProxy As System.Windows.Forms.Button
  Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
  Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
  Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
  Friend WithEvents lblInfoEWS As DevComponents.DotNetBar.LabelX
  Friend WithEvents Panel1 As System.Windows.Forms.Panel
  Friend WithEvents Panel3 As System.Windows.Forms.Panel
  Friend WithEvents cbDownloadFiles As System.Windows.Forms.CheckBox
End Class
