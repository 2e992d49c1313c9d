Partial Class MainForm
  Inherits DevComponents.DotNetBar.Metro.MetroAppForm

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponentPart8()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
    Me.SuperTabControlPanel26.Size = New System.Drawing.Size(940, 577)
    Me.SuperTabControlPanel26.TabIndex = 1
    Me.SuperTabControlPanel26.TabItem = Me.stiReportConfig 
    '
    'lblDebugReportInfo2
    '
    Me.lblDebugReportInfo2.AutoSize = true 
    Me.lblDebugReportInfo2.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblDebugReportInfo2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblDebugReportInfo2.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte)) 
    Me.lblDebugReportInfo2.ForeColor = System.Drawing.Color.Black 
    Me.lblDebugReportInfo2.Location = New System.Drawing.Point(15, 121) 
    Me.lblDebugReportInfo2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.lblDebugReportInfo2.Name = "lblDebugReportInfo2" 
    Me.lblDebugReportInfo2.Size = New System.Drawing.Size(648, 17) 
    Me.lblDebugReportInfo2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.lblDebugReportInfo2.TabIndex = 166 
    Me.lblDebugReportInfo2.Text = "Um dies auf bestimmte Absender einzugrenzen geben Sie diese unten mit an. Deakt"& _ 
    "ivieren Sie die Funktion durch Eintragung einer 0."
    '
    'lblDebugReportInfo
    '
    Me.lblDebugReportInfo.AutoSize = true 
    Me.lblDebugReportInfo.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblDebugReportInfo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblDebugReportInfo.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte)) 
    Me.lblDebugReportInfo.ForeColor = System.Drawing.Color.Black 
    Me.lblDebugReportInfo.Location = New System.Drawing.Point(15, 100) 
    Me.lblDebugReportInfo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.lblDebugReportInfo.Name = "lblDebugReportInfo" 
    Me.lblDebugReportInfo.Size = New System.Drawing.Size(397, 17) 
    Me.lblDebugReportInfo.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.lblDebugReportInfo.TabIndex = 165 
    Me.lblDebugReportInfo.Text = "Für Prüf- und Auswertungsprozesse können hier Berichte erzeuget werden. "
    '
    'cbSendReports
    '
    Me.cbSendReports.AutoSize = true 
    Me.cbSendReports.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer)) 
    '
    '
    '
    Me.cbSendReports.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.cbSendReports.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.cbSendReports.ForeColor = System.Drawing.Color.Black 
    Me.cbSendReports.Location = New System.Drawing.Point(15, 64) 
    Me.cbSendReports.Name = "cbSendReports" 
    Me.cbSendReports.Size = New System.Drawing.Size(85, 17) 
    Me.cbSendReports.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.cbSendReports.TabIndex = 5 
    Me.cbSendReports.Text = "Send reports"
    '
    'tbReportFromEmail
    '
    Me.tbReportFromEmail.BackColor = System.Drawing.Color.White 
    '
    '
    '
    Me.tbReportFromEmail.Border.Class = "TextBoxBorder"
    Me.tbReportFromEmail.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.tbReportFromEmail.DisabledBackColor = System.Drawing.Color.White 
    Me.tbReportFromEmail.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.tbReportFromEmail.ForeColor = System.Drawing.Color.Black 
    Me.tbReportFromEmail.Location = New System.Drawing.Point(166, 40) 
    Me.tbReportFromEmail.Name = "tbReportFromEmail" 
    Me.tbReportFromEmail.Size = New System.Drawing.Size(257, 22) 
    Me.tbReportFromEmail.TabIndex = 162 
    '
    'tbReportOnlySenders
    '
    Me.tbReportOnlySenders.BackColor = System.Drawing.Color.White 
    '
    '
    '
    Me.tbReportOnlySenders.Border.Class = "TextBoxBorder"
    Me.tbReportOnlySenders.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.tbReportOnlySenders.DisabledBackColor = System.Drawing.Color.White 
    Me.tbReportOnlySenders.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.tbReportOnlySenders.ForeColor = System.Drawing.Color.Black 
    Me.tbReportOnlySenders.Location = New System.Drawing.Point(166, 235) 
    Me.tbReportOnlySenders.Multiline = true 
    Me.tbReportOnlySenders.Name = "tbReportOnlySenders" 
    Me.tbReportOnlySenders.Size = New System.Drawing.Size(257, 58) 
    Me.tbReportOnlySenders.TabIndex = 10 
    '
    'cbReportOnlySenders
    '
    Me.cbReportOnlySenders.AutoSize = true 
    Me.cbReportOnlySenders.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer)) 
    '
    '
    '
    Me.cbReportOnlySenders.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.cbReportOnlySenders.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.cbReportOnlySenders.ForeColor = System.Drawing.Color.Black 
    Me.cbReportOnlySenders.Location = New System.Drawing.Point(15, 204) 
    Me.cbReportOnlySenders.Name = "cbReportOnlySenders" 
    Me.cbReportOnlySenders.Size = New System.Drawing.Size(165, 17) 
    Me.cbReportOnlySenders.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.cbReportOnlySenders.TabIndex = 9 
    Me.cbReportOnlySenders.Text = "Send reports only for senders"
    '
    'lblSendReportFrom
    '
    Me.lblSendReportFrom.AutoSize = true 
    Me.lblSendReportFrom.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblSendReportFrom.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblSendReportFrom.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.lblSendReportFrom.ForeColor = System.Drawing.Color.Black 
    Me.lblSendReportFrom.Location = New System.Drawing.Point(15, 40) 
    Me.lblSendReportFrom.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.lblSendReportFrom.Name = "lblSendReportFrom" 
    Me.lblSendReportFrom.Size = New System.Drawing.Size(88, 17) 
    Me.lblSendReportFrom.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.lblSendReportFrom.TabIndex = 163 
    Me.lblSendReportFrom.Text = "Send report from:"
    '
    'numReportPerMail
    '
    Me.numReportPerMail.BackColor = System.Drawing.Color.White 
    '
    '
    '
    Me.numReportPerMail.BackgroundStyle.Class = "DateTimeInputBackground"
    Me.numReportPerMail.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    '
    '
    Me.numReportPerMail.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
    Me.numReportPerMail.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.numReportPerMail.ForeColor = System.Drawing.Color.Black 
    Me.numReportPerMail.Location = New System.Drawing.Point(166, 151) 
    Me.numReportPerMail.MaxValue = 10000
    Me.numReportPerMail.MinValue = 0
    Me.numReportPerMail.Name = "numReportPerMail" 
    Me.numReportPerMail.ShowUpDown = true 
    Me.numReportPerMail.Size = New System.Drawing.Size(94, 22) 
    Me.numReportPerMail.TabIndex = 8 
    '
    'LabelX27
    '
    Me.LabelX27.AutoSize = true 
    Me.LabelX27.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.LabelX27.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.LabelX27.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.LabelX27.ForeColor = System.Drawing.Color.Black 
    Me.LabelX27.Location = New System.Drawing.Point(266, 154) 
    Me.LabelX27.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.LabelX27.Name = "LabelX27" 
    Me.LabelX27.Size = New System.Drawing.Size(112, 17) 
    Me.LabelX27.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.LabelX27.TabIndex = 145 
    Me.LabelX27.Text = "message (0 - disabled)"
    '
    'lblDebugReport
    '
    Me.lblDebugReport.AutoSize = true 
    Me.lblDebugReport.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblDebugReport.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblDebugReport.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.lblDebugReport.ForeColor = System.Drawing.Color.Black 
    Me.lblDebugReport.Location = New System.Drawing.Point(15, 154) 
    Me.lblDebugReport.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.lblDebugReport.Name = "lblDebugReport" 
    Me.lblDebugReport.Size = New System.Drawing.Size(83, 17) 
    Me.lblDebugReport.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.lblDebugReport.TabIndex = 144 
    Me.lblDebugReport.Text = "Report for every:"
    '
    'tbReportEmail
    '
    Me.tbReportEmail.BackColor = System.Drawing.Color.White 
    '
    '
    '
    Me.tbReportEmail.Border.Class = "TextBoxBorder"
    Me.tbReportEmail.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.tbReportEmail.DisabledBackColor = System.Drawing.Color.White 
    Me.tbReportEmail.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.tbReportEmail.ForeColor = System.Drawing.Color.Black 
    Me.tbReportEmail.Location = New System.Drawing.Point(166, 12) 
    Me.tbReportEmail.Name = "tbReportEmail" 
    Me.tbReportEmail.Size = New System.Drawing.Size(257, 22) 
    Me.tbReportEmail.TabIndex = 7 
    '
    'cbAttachOriginal
    '
    Me.cbAttachOriginal.AutoSize = true 
    Me.cbAttachOriginal.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer)) 
    '
    '
    '
    Me.cbAttachOriginal.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.cbAttachOriginal.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.cbAttachOriginal.ForeColor = System.Drawing.Color.Black 
    Me.cbAttachOriginal.Location = New System.Drawing.Point(15, 181) 
    Me.cbAttachOriginal.Name = "cbAttachOriginal" 
    Me.cbAttachOriginal.Size = New System.Drawing.Size(185, 17) 
    Me.cbAttachOriginal.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.cbAttachOriginal.TabIndex = 11 
    Me.cbAttachOriginal.Text = "Attach original message to report"
    '
    'lblSendReportTo
    '
    Me.lblSendReportTo.AutoSize = true 
    Me.lblSendReportTo.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblSendReportTo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblSendReportTo.Font = New System.Drawing.Font("Segoe UI", 8.25!) 
    Me.lblSendReportTo.ForeColor = System.Drawing.Color.Black 
    Me.lblSendReportTo.Location = New System.Drawing.Point(15, 12) 
    Me.lblSendReportTo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4) 
    Me.lblSendReportTo.Name = "lblSendReportTo" 
    Me.lblSendReportTo.Size = New System.Drawing.Size(75, 17) 
    Me.lblSendReportTo.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.lblSendReportTo.TabIndex = 142 
    Me.lblSendReportTo.Text = "Send report to:"
    '
    'PictureBox1
    '
    Me.PictureBox1.BackColor = System.Drawing.Color.Transparent 
    Me.PictureBox1.ForeColor = System.Drawing.Color.Black 
    Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"),System.Drawing.Image) 
    Me.PictureBox1.Location = New System.Drawing.Point(33, 302) 
    Me.PictureBox1.Name = "PictureBox1" 
    Me.PictureBox1.Size = New System.Drawing.Size(755, 552) 
    Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox1.TabIndex = 164 
    Me.PictureBox1.TabStop = false 
    '
    'stiReportConfig
    '
    Me.stiReportConfig.AttachedControl = Me.SuperTabControlPanel26
    Me.stiReportConfig.GlobalItem = false
    Me.stiReportConfig.Name = "stiReportConfig"
    Me.stiReportConfig.Text = "Report Configuration"
    '
    'SideNavMenu
    '
    Me.SideNavMenu.IsSystemMenu = true 
    Me.SideNavMenu.Name = "SideNavMenu"
    Me.SideNavMenu.Symbol = ChrW(&HF0C9)
    Me.SideNavMenu.Text = "Menu"
    '
    'Separator1
    '
    Me.Separator1.FixedSize = New System.Drawing.Size(3, 1) 
    Me.Separator1.Name = "Separator1"
    Me.Separator1.Padding.Bottom = 2 
    Me.Separator1.Padding.Left = 6 
    Me.Separator1.Padding.Right = 6 
    Me.Separator1.Padding.Top = 2 
    Me.Separator1.SeparatorOrientation = DevComponents.DotNetBar.eDesignMarkerOrientation.Vertical
    '
    'SideNavRules
    '
    Me.SideNavRules.Image = CType(resources.GetObject("SideNavRules.Image"),System.Drawing.Image) 
    Me.SideNavRules.Name = "SideNavRules"
    Me.SideNavRules.Panel = Me.SideNavPanel1 
    Me.SideNavRules.Text = "Rules && Actions"
    '
    'SideNavUserFilter
    '
    Me.SideNavUserFilter.Image = CType(resources.GetObject("SideNavUserFilter.Image"),System.Drawing.Image) 
    Me.SideNavUserFilter.Name = "SideNavUserFilter"
    Me.SideNavUserFilter.Panel = Me.SideNavPanel2 
    Me.SideNavUserFilter.Text = "Userfilters"
    '
    'SideNavSignatures
    '
    Me.SideNavSignatures.Image = CType(resources.GetObject("SideNavSignatures.Image"),System.Drawing.Image) 
    Me.SideNavSignatures.Name = "SideNavSignatures"
    Me.SideNavSignatures.Panel = Me.SideNavPanel3 
    Me.SideNavSignatures.Text = "Signatures && Marketing"
    '
    'SideNavReplacements
    '
    Me.SideNavReplacements.Image = CType(resources.GetObject("SideNavReplacements.Image"),System.Drawing.Image) 
    Me.SideNavReplacements.Name = "SideNavReplacements"
    Me.SideNavReplacements.Panel = Me.SideNavPanel4 
    Me.SideNavReplacements.Text = "Replacements"
    '
    'SideNavStatistic
    '
    Me.SideNavStatistic.Image = CType(resources.GetObject("SideNavStatistic.Image"),System.Drawing.Image) 
    Me.SideNavStatistic.Name = "SideNavStatistic"
    Me.SideNavStatistic.Panel = Me.SideNavPanel5 
    Me.SideNavStatistic.Text = "Statistic && Log"
    '
    'SideNavReport
    '
    Me.SideNavReport.Image = CType(resources.GetObject("SideNavReport.Image"),System.Drawing.Image) 
    Me.SideNavReport.Name = "SideNavReport"
    Me.SideNavReport.Panel = Me.SideNavPanel6 
    Me.SideNavReport.Text = "Report"
    '
    'SideNavItem1
    '
    Me.SideNavItem1.Image = CType(resources.GetObject("SideNavItem1.Image"),System.Drawing.Image) 
    Me.SideNavItem1.Name = "SideNavItem1"
    Me.SideNavItem1.Panel = Me.SideNavPanel9 
    Me.SideNavItem1.Text = "Download"
    '
    'SideNavRegistration
    '
    Me.SideNavRegistration.Image = CType(resources.GetObject("SideNavRegistration.Image"),System.Drawing.Image) 
    Me.SideNavRegistration.Name = "SideNavRegistration"
    Me.SideNavRegistration.Panel = Me.SideNavPanel7 
    Me.SideNavRegistration.Text = "Registration"
    '
    'SideNavSettings
    '
    Me.SideNavSettings.Checked = true
    Me.SideNavSettings.Image = CType(resources.GetObject("SideNavSettings.Image"),System.Drawing.Image) 
    Me.SideNavSettings.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
    Me.SideNavSettings.Name = "SideNavSettings"
    Me.SideNavSettings.Panel = Me.SideNavPanel8 
    Me.SideNavSettings.Text = "Settings"
    '
    'SuperTabControlPanel3
    '
    Me.SuperTabControlPanel3.Dock = System.Windows.Forms.DockStyle.Fill 
    Me.SuperTabControlPanel3.Location = New System.Drawing.Point(0, 0) 
    Me.SuperTabControlPanel3.Name = "SuperTabControlPanel3"
    Me.SuperTabControlPanel3.Size = New System.Drawing.Size(895, 10) 
    Me.SuperTabControlPanel3.TabIndex = 1 
    Me.SuperTabControlPanel3.TabItem = Me.SuperTabItem1 
    '
    'SuperTabItem1
    '
    Me.SuperTabItem1.GlobalItem = false
    Me.SuperTabItem1.Name = "SuperTabItem1"
    '
    'StyleManager1
    '
    Me.StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Metro 
    Me.StyleManager1.MetroColorParameters = New DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer)), System.Drawing.Color.FromArgb(CType(CType(1,Byte),Integer), CType(CType(115,Byte),Integer), CType(CType(199,Byte),Integer))) 
    '
    'StatTimer
    '
    Me.StatTimer.Interval = 5000 
    '
    'pnlDemo
    '
    Me.pnlDemo.CanvasColor = System.Drawing.SystemColors.Info 
    Me.pnlDemo.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.pnlDemo.Controls.Add(Me.lblDemo) 
    Me.pnlDemo.Controls.Add(Me.bnBuy) 
    Me.pnlDemo.DisabledBackColor = System.Drawing.Color.Empty 
    Me.pnlDemo.Dock = System.Windows.Forms.DockStyle.Top 
    Me.pnlDemo.Location = New System.Drawing.Point(1, 112) 
    Me.pnlDemo.Name = "pnlDemo"
    Me.pnlDemo.Size = New System.Drawing.Size(1137, 40) 
    '
    '
    '
    Me.pnlDemo.Style.Alignment = System.Drawing.StringAlignment.Center
    Me.pnlDemo.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
    Me.pnlDemo.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
    Me.pnlDemo.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
    Me.pnlDemo.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
    Me.pnlDemo.Style.GradientAngle = 90
    Me.pnlDemo.TabIndex = 0 
    '
    'lblDemo
    '
    Me.lblDemo.AutoSize = true 
    Me.lblDemo.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblDemo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblDemo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte)) 
    Me.lblDemo.ForeColor = System.Drawing.Color.Black 
    Me.lblDemo.Location = New System.Drawing.Point(12, 11) 
    Me.lblDemo.Name = "lblDemo"
    Me.lblDemo.Size = New System.Drawing.Size(443, 20) 
    Me.lblDemo.TabIndex = 16 
    Me.lblDemo.Text = "You currently work in a DEMO-Version. Not all Functions are supported."
    '
    'bnBuy
    '
    Me.bnBuy.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton 
    Me.bnBuy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles) 
    Me.bnBuy.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
    Me.bnBuy.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
    Me.bnBuy.Location = New System.Drawing.Point(867, 9) 
    Me.bnBuy.Name = "bnBuy"
    Me.bnBuy.Size = New System.Drawing.Size(185, 24) 
    Me.bnBuy.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.bnBuy.TabIndex = 15 
    Me.bnBuy.Text = "Buy now"
    '
    'ItemContainer1
    '
    '
    '
    '
    Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
    Me.ItemContainer1.Name = "ItemContainer1"
    '
    '
    '
    Me.ItemContainer1.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer2
    '
    '
    '
    '
    Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
    Me.ItemContainer2.Name = "ItemContainer2"
    '
    '
    '
    Me.ItemContainer2.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer3
    '
    '
    '
    '
    Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer3.Name = "ItemContainer3"
    '
    '
    '
    Me.ItemContainer3.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer4
    '
    '
    '
    '
    Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer4.Name = "ItemContainer4"
    '
    '
    '
    Me.ItemContainer4.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer5
    '
    '
    '
    '
    Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer5.Name = "ItemContainer5"
    '
    '
    '
    Me.ItemContainer5.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer6
    '
    '
    '
    '
    Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer6.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
    Me.ItemContainer6.Name = "ItemContainer6"
    '
    '
    '
    Me.ItemContainer6.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer7
    '
    '
    '
    '
    Me.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer7.Name = "ItemContainer7"
    '
    '
    '
    Me.ItemContainer7.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'GridCell1
    '
    Me.GridCell1.Value = "dwedwe"
    '
    'pnlConfig
    '
    Me.pnlConfig.AutoScroll = true 
    Me.pnlConfig.DisabledBackColor = System.Drawing.Color.Empty 
    Me.pnlConfig.Location = New System.Drawing.Point(2, 73) 
    Me.pnlConfig.Name = "pnlConfig"
    Me.pnlConfig.Size = New System.Drawing.Size(5, 5) 
    Me.pnlConfig.TabIndex = 14 
    Me.pnlConfig.Visible = false
    '
    'pnlServerInfo
    '
    Me.pnlServerInfo.CanvasColor = System.Drawing.SystemColors.Info 
    Me.pnlServerInfo.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled 
    Me.pnlServerInfo.Controls.Add(Me.PictureBox2) 
    Me.pnlServerInfo.Controls.Add(Me.lblSettingsLastSaveDate1) 
    Me.pnlServerInfo.Controls.Add(Me.lblSettingsLastSaveDate2) 
    Me.pnlServerInfo.Controls.Add(Me.lblInfo2) 
    Me.pnlServerInfo.Controls.Add(Me.pbService) 
    Me.pnlServerInfo.Controls.Add(Me.pbTransport) 
    Me.pnlServerInfo.Controls.Add(Me.lblInfo) 
    Me.pnlServerInfo.DisabledBackColor = System.Drawing.Color.Empty 
    Me.pnlServerInfo.Dock = System.Windows.Forms.DockStyle.Top 
    Me.pnlServerInfo.Location = New System.Drawing.Point(1, 72) 
    Me.pnlServerInfo.Name = "pnlServerInfo"
    Me.pnlServerInfo.Size = New System.Drawing.Size(1137, 40) 
    '
    '
    '
    Me.pnlServerInfo.Style.Alignment = System.Drawing.StringAlignment.Center
    Me.pnlServerInfo.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
    Me.pnlServerInfo.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
    Me.pnlServerInfo.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
    Me.pnlServerInfo.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
    Me.pnlServerInfo.Style.GradientAngle = 90
    Me.pnlServerInfo.TabIndex = 4 
    '
    'PictureBox2
    '
    Me.PictureBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles) 
    Me.PictureBox2.ForeColor = System.Drawing.Color.Black 
    Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"),System.Drawing.Image) 
    Me.PictureBox2.Location = New System.Drawing.Point(1102, 4) 
    Me.PictureBox2.Name = "PictureBox2"
    Me.PictureBox2.Size = New System.Drawing.Size(32, 32) 
    Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox2.TabIndex = 23 
    Me.PictureBox2.TabStop = false 
    '
    'lblSettingsLastSaveDate1
    '
    Me.lblSettingsLastSaveDate1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles) 
    '
    '
    '
    Me.lblSettingsLastSaveDate1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblSettingsLastSaveDate1.ForeColor = System.Drawing.Color.Black 
    Me.lblSettingsLastSaveDate1.Location = New System.Drawing.Point(883, 5) 
    Me.lblSettingsLastSaveDate1.Name = "lblSettingsLastSaveDate1"
    Me.lblSettingsLastSaveDate1.Size = New System.Drawing.Size(211, 15) 
    Me.lblSettingsLastSaveDate1.TabIndex = 22 
    Me.lblSettingsLastSaveDate1.Text = "Settings last saved date:"
    Me.lblSettingsLastSaveDate1.TextAlignment = System.Drawing.StringAlignment.Far
    '
    'lblSettingsLastSaveDate2
    '
    Me.lblSettingsLastSaveDate2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles) 
    '
    '
    '
    Me.lblSettingsLastSaveDate2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblSettingsLastSaveDate2.ForeColor = System.Drawing.Color.Black 
    Me.lblSettingsLastSaveDate2.Location = New System.Drawing.Point(883, 21) 
    Me.lblSettingsLastSaveDate2.Name = "lblSettingsLastSaveDate2"
    Me.lblSettingsLastSaveDate2.Size = New System.Drawing.Size(211, 15) 
    Me.lblSettingsLastSaveDate2.TabIndex = 21 
    Me.lblSettingsLastSaveDate2.Text = "00-00-0000 00:00"
    Me.lblSettingsLastSaveDate2.TextAlignment = System.Drawing.StringAlignment.Far
    '
    'lblInfo2
    '
    Me.lblInfo2.AutoSize = true 
    '
    '
    '
    Me.lblInfo2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblInfo2.ForeColor = System.Drawing.Color.Black 
    Me.lblInfo2.Location = New System.Drawing.Point(109, 24) 
    Me.lblInfo2.Name = "lblInfo2"
    Me.lblInfo2.Size = New System.Drawing.Size(423, 15) 
    Me.lblInfo2.TabIndex = 19 
    Me.lblInfo2.Text = "Es ist für das Ändern der Einstellungen nicht erforderlich mit dem Server zu verb"& _ 
    "inden."
    '
    'pbService
    '
    Me.pbService.ForeColor = System.Drawing.Color.Black 
    Me.pbService.Image = CType(resources.GetObject("pbService.Image"),System.Drawing.Image) 
    Me.pbService.Location = New System.Drawing.Point(54, 4) 
    Me.pbService.Name = "pbService"
    Me.pbService.Size = New System.Drawing.Size(32, 32) 
    Me.pbService.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.pbService.TabIndex = 18 
    Me.pbService.TabStop = false 
    '
    'pbTransport
    '
    Me.pbTransport.ForeColor = System.Drawing.Color.Black 
    Me.pbTransport.Image = CType(resources.GetObject("pbTransport.Image"),System.Drawing.Image) 
    Me.pbTransport.Location = New System.Drawing.Point(11, 4) 
    Me.pbTransport.Name = "pbTransport"
    Me.pbTransport.Size = New System.Drawing.Size(32, 32) 
    Me.pbTransport.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.pbTransport.TabIndex = 17 
    Me.pbTransport.TabStop = false 
    '
    'lblInfo
    '
    Me.lblInfo.AutoSize = true 
    Me.lblInfo.BackColor = System.Drawing.Color.Transparent 
    '
    '
    '
    Me.lblInfo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.lblInfo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte)) 
    Me.lblInfo.ForeColor = System.Drawing.Color.Black 
    Me.lblInfo.Location = New System.Drawing.Point(103, 5) 
    Me.lblInfo.Name = "lblInfo"
    Me.lblInfo.Size = New System.Drawing.Size(27, 20) 
    Me.lblInfo.TabIndex = 16 
    Me.lblInfo.Text = "Info"
    '
    'ItemContainer8
    '
    '
    '
    '
    Me.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer8.Name = "ItemContainer8"
    '
    '
    '
    Me.ItemContainer8.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer9
    '
    '
    '
    '
    Me.ItemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer9.Name = "ItemContainer9"
    '
    '
    '
    Me.ItemContainer9.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer10
    '
    '
    '
    '
    Me.ItemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer10.Name = "ItemContainer10"
    '
    '
    '
    Me.ItemContainer10.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer11
    '
    '
    '
    '
    Me.ItemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer11.Name = "ItemContainer11"
    '
    '
    '
    Me.ItemContainer11.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer12
    '
    '
    '
    '
    Me.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer12.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
    Me.ItemContainer12.Name = "ItemContainer12"
    '
    '
    '
    Me.ItemContainer12.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'ItemContainer13
    '
    '
    '
    '
    Me.ItemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer13.Name = "ItemContainer13"
    '
    '
    '
    Me.ItemContainer13.TitleMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.ItemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    '
    'timTimer
    '
    Me.timTimer.Interval = 5 
    '
    'settingsTimer
    '
    Me.settingsTimer.Enabled = true
    Me.settingsTimer.Interval = 5000 
    '
    'ZeroRulesTimer
    '
    Me.ZeroRulesTimer.Interval = 2000 
    '
    'LinkLabel1
    '
    Me.LinkLabel1.AutoSize = true 
    Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent 
    Me.LinkLabel1.ForeColor = System.Drawing.Color.Black 
    Me.LinkLabel1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.LinkLabel1.Location = New System.Drawing.Point(10, 55) 
    Me.LinkLabel1.Name = "LinkLabel1"
    Me.LinkLabel1.Size = New System.Drawing.Size(378, 13) 
    Me.LinkLabel1.TabIndex = 167 
    Me.LinkLabel1.TabStop = true
    Me.LinkLabel1.Text = "See: How to configure GALVENO-Mail-Policy Updater for M365 Exchange Online" 
    '
    'MainForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(1139, 831) 
    Me.Controls.Add(Me.pnlConfig) 
    Me.Controls.Add(Me.SideNav1) 
    Me.Controls.Add(Me.pnlDemo) 
    Me.Controls.Add(Me.pnlServerInfo) 
    Me.Controls.Add(Me.MetroStatusBar1) 
    Me.Controls.Add(Me.MetroToolbar1) 
    Me.Controls.Add(Me.MetroShell1) 
    Me.DoubleBuffered = true
    Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon) 
    Me.Name = "MainForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "GALVENO-Mail-Policy - Set Rules - Get Action © ci solution GmbH 2007-2021"
    Me.SideNav1.ResumeLayout(false)
    Me.SideNav1.PerformLayout
    Me.SideNavPanel5.ResumeLayout(false)
    CType(Me.SuperTabControl9,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl9.ResumeLayout(false)
    Me.SuperTabControlPanel25.ResumeLayout(false)
    Me.SuperTabControlPanel25.PerformLayout
    CType(Me.numLogsMaxSize,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.numKeepLogs,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.SuperTabControl8,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl8.ResumeLayout(false)
    Me.SuperTabControlPanel24.ResumeLayout(false)
    Me.Panel2.ResumeLayout(false)
    Me.Panel2.PerformLayout
    Me.Panel3.ResumeLayout(false)
    Me.Panel3.PerformLayout
    Me.Panel1.ResumeLayout(false)
    Me.Panel1.PerformLayout
    Me.SideNavPanel8.ResumeLayout(false)
    CType(Me.stiExtendSettings,System.ComponentModel.ISupportInitialize).EndInit
    Me.stiExtendSettings.ResumeLayout(false)
    Me.SuperTabControlPanel4.ResumeLayout(false)
    Me.SuperTabControlPanel4.PerformLayout
    CType(Me.tbMaxProcessTime,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.tbMaxQueue,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.tbMinQueue,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.numProcesses,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.stiAdminPassword,System.ComponentModel.ISupportInitialize).EndInit
    Me.stiAdminPassword.ResumeLayout(false)
    Me.SuperTabControlPanel29.ResumeLayout(false)
    Me.SuperTabControlPanel29.PerformLayout
    CType(Me.SuperTabControl6,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl6.ResumeLayout(false)
    Me.SuperTabControlPanel2.ResumeLayout(false)
    Me.SuperTabControlPanel2.PerformLayout
    CType(Me.stiGeneralSettings,System.ComponentModel.ISupportInitialize).EndInit
    Me.stiGeneralSettings.ResumeLayout(false)
    Me.SuperTabControlPanel28.ResumeLayout(false)
    Me.SuperTabControlPanel28.PerformLayout
    CType(Me.stiADCacheContainer,System.ComponentModel.ISupportInitialize).EndInit
    Me.stiADCacheContainer.ResumeLayout(false)
    Me.SuperTabControlPanel1.ResumeLayout(false)
    Me.SuperTabControlPanel1.PerformLayout
    CType(Me.SuperTabControl11,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl11.ResumeLayout(false)
    Me.SuperTabControlPanel27.ResumeLayout(false)
    Me.SuperTabControlPanel27.PerformLayout
    Me.SideNavPanel1.ResumeLayout(false)
    CType(Me.tabsRule,System.ComponentModel.ISupportInitialize).EndInit
    Me.tabsRule.ResumeLayout(false)
    Me.SuperTabControlPanel8.ResumeLayout(false)
    Me.SuperTabControlPanel8.PerformLayout
    Me.PanelEx4.ResumeLayout(false)
    CType(Me.TreeGX1,System.ComponentModel.ISupportInitialize).EndInit
    Me.PanelEx5.ResumeLayout(false)
    Me.PanelEx5.PerformLayout
    CType(Me.trackBar1,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.ruleSource,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControlPanel13.ResumeLayout(false)
    Me.SuperTabControlPanel13.PerformLayout
    CType(Me.PictureBox3,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControlPanel14.ResumeLayout(false)
    Me.SuperTabControlPanel14.PerformLayout
    Me.SuperTabControlPanel10.ResumeLayout(false)
    Me.pnlActionTop.ResumeLayout(false)
    Me.pnlActionTop.PerformLayout
    Me.pnlActionBottom.ResumeLayout(false)
    Me.pnlActionBottom.PerformLayout
    Me.SuperTabControlPanel9.ResumeLayout(false)
    Me.pnlConditionTop.ResumeLayout(false)
    Me.pnlConditionTop.PerformLayout
    Me.pnlConditionBottom.ResumeLayout(false)
    Me.pnlConditionBottom.PerformLayout
    CType(Me.SuperTabControl4,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl4.ResumeLayout(false)
    Me.SuperTabControlPanel20.ResumeLayout(false)
    Me.Panel4.ResumeLayout(false)
    Me.SideNavPanel3.ResumeLayout(false)
    CType(Me.SuperTabControl3,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl3.ResumeLayout(false)
    Me.SuperTabControlPanel19.ResumeLayout(false)
    Me.pnlVarDetails.ResumeLayout(false)
    Me.pnlVarDetails.PerformLayout
    CType(Me.SuperTabControl2,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl2.ResumeLayout(false)
    Me.SuperTabControlPanel16.ResumeLayout(false)
    Me.Panel6.ResumeLayout(false)
    Me.SuperTabControlPanel18.ResumeLayout(false)
    Me.PanelEx1.ResumeLayout(false)
    Me.PanelEx2.ResumeLayout(false)
    Me.Panel7.ResumeLayout(false)
    Me.Panel8.ResumeLayout(false)
    Me.SuperTabControlPanel17.ResumeLayout(false)
    Me.PanelEx3.ResumeLayout(false)
    Me.SideNavPanel2.ResumeLayout(false)
    CType(Me.tabsUserFilter,System.ComponentModel.ISupportInitialize).EndInit
    Me.tabsUserFilter.ResumeLayout(false)
    Me.SuperTabControlPanel22.ResumeLayout(false)
    Me.SuperTabControlPanel22.PerformLayout
    CType(Me.filterSource,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.SuperTabControl5,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl5.ResumeLayout(false)
    Me.SuperTabControlPanel21.ResumeLayout(false)
    Me.Panel5.ResumeLayout(false)
    Me.SideNavPanel7.ResumeLayout(false)
    CType(Me.SuperTabControl14,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl14.ResumeLayout(false)
    Me.SuperTabControlPanel30.ResumeLayout(false)
    Me.SuperTabControlPanel30.PerformLayout
    CType(Me.nudMaintenance,System.ComponentModel.ISupportInitialize).EndInit
    Me.SideNavPanel4.ResumeLayout(false)
    CType(Me.SuperTabControl7,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl7.ResumeLayout(false)
    Me.SuperTabControlPanel6.ResumeLayout(false)
    Me.gbReplaceByDate.ResumeLayout(false)
    Me.gbReplaceGroupsOU.ResumeLayout(false)
    Me.gbReplace.ResumeLayout(false)
    Me.SuperTabControlPanel32.ResumeLayout(false)
    Me.gbReplaceInsideVars.ResumeLayout(false)
    Me.gbAutoGroup.ResumeLayout(false)
    Me.SuperTabControlPanel23.ResumeLayout(false)
    Me.gbRbCFG.ResumeLayout(false)
    Me.gbRACFG.ResumeLayout(false)
    Me.SuperTabControlPanel31.ResumeLayout(false)
    Me.gbrbcFormat.ResumeLayout(false)
    Me.gbracFormat.ResumeLayout(false)
    Me.SideNavPanel9.ResumeLayout(false)
    Me.Panel12.ResumeLayout(false)
    Me.Panel12.PerformLayout
    Me.SideNavPanel6.ResumeLayout(false)
    CType(Me.SuperTabControl10,System.ComponentModel.ISupportInitialize).EndInit
    Me.SuperTabControl10.ResumeLayout(false)
    Me.SuperTabControlPanel26.ResumeLayout(false)
    Me.SuperTabControlPanel26.PerformLayout
    CType(Me.numReportPerMail,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.PictureBox1,System.ComponentModel.ISupportInitialize).EndInit
    Me.pnlDemo.ResumeLayout(false)
    Me.pnlDemo.PerformLayout
    Me.pnlServerInfo.ResumeLayout(false)
    Me.pnlServerInfo.PerformLayout
    CType(Me.PictureBox2,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.pbService,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.pbTransport,System.ComponentModel.ISupportInitialize).EndInit
    Me.ResumeLayout(false)

End Sub

End Class
