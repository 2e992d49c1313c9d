Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart4()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Dim ListViewItem7 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"All mails (Ipm.Note.*)"}, -1, System.Drawing.Color.Black, System.Drawing.Color.White, New System.Drawing.Font("Segoe UI", 8.25!))
        Dim ListViewItem8 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Mail (Ipm.Note)"}, -1, System.Drawing.Color.Black, System.Drawing.Color.White, New System.Drawing.Font("Segoe UI", 8.25!))
        CType(Me.SuperTabControl11.ControlBox, DevComponents.DotNetBar.BaseItem).Name = ""
        CType(Me.SuperTabControl11.ControlBox, DevComponents.DotNetBar.BaseItem).SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl11.ControlBox.MenuBox, Me.SuperTabControl11.ControlBox.CloseBox})
        Me.SuperTabControl11.ControlBox.Visible = False
        Me.SuperTabControl11.Controls.Add(Me.SuperTabControlPanel27)
        Me.SuperTabControl11.Dock = System.Windows.Forms.DockStyle.Top
        Me.SuperTabControl11.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl11.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl11.Name = "SuperTabControl11"
        Me.SuperTabControl11.ReorderTabsEnabled = True
        Me.SuperTabControl11.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl11.SelectedTabIndex = 0
        Me.SuperTabControl11.Size = New System.Drawing.Size(923, 367)
        Me.SuperTabControl11.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl11.TabIndex = 162
        Me.SuperTabControl11.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiGeneralInformation})
        Me.SuperTabControl11.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl11.Text = "SuperTabControl11"
        '
        'SuperTabControlPanel27
        '
        Me.SuperTabControlPanel27.Controls.Add(Me.lblSampleEMailList)
        Me.SuperTabControlPanel27.Controls.Add(Me.lblSampleInternal)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX13)
        Me.SuperTabControlPanel27.Controls.Add(Me.cbSearchADContacts)
        Me.SuperTabControlPanel27.Controls.Add(Me.llInfo)
        Me.SuperTabControlPanel27.Controls.Add(Me.lbAutodiscoverDescription)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbAutoDiscover)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX8)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX23)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbAdPass)
        Me.SuperTabControlPanel27.Controls.Add(Me.btSetFullAccess)
        Me.SuperTabControlPanel27.Controls.Add(Me.lblPassword)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX20)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbAdUser)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbAdDomain)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX3)
        Me.SuperTabControlPanel27.Controls.Add(Me.lblUsername)
        Me.SuperTabControlPanel27.Controls.Add(Me.btCheckCredentials)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbInternalDomains)
        Me.SuperTabControlPanel27.Controls.Add(Me.tbInternalEmails)
        Me.SuperTabControlPanel27.Controls.Add(Me.LabelX16)
        Me.SuperTabControlPanel27.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel27.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel27.Name = "SuperTabControlPanel27"
        Me.SuperTabControlPanel27.Size = New System.Drawing.Size(923, 339)
        Me.SuperTabControlPanel27.TabIndex = 1
        Me.SuperTabControlPanel27.TabItem = Me.stiGeneralInformation
        '
        'lblSampleEMailList
        '
        Me.lblSampleEMailList.AutoSize = True
        Me.lblSampleEMailList.BackColor = System.Drawing.Color.Transparent
        Me.lblSampleEMailList.ForeColor = System.Drawing.Color.Black
        Me.lblSampleEMailList.Location = New System.Drawing.Point(26, 223)
        Me.lblSampleEMailList.Name = "lblSampleEMailList"
        Me.lblSampleEMailList.Size = New System.Drawing.Size(105, 13)
        Me.lblSampleEMailList.TabIndex = 173
        Me.lblSampleEMailList.Text = "Sample: domain.de"
        '
        'lblSampleInternal
        '
        Me.lblSampleInternal.AutoSize = True
        Me.lblSampleInternal.BackColor = System.Drawing.Color.Transparent
        Me.lblSampleInternal.ForeColor = System.Drawing.Color.Black
        Me.lblSampleInternal.Location = New System.Drawing.Point(26, 145)
        Me.lblSampleInternal.Name = "lblSampleInternal"
        Me.lblSampleInternal.Size = New System.Drawing.Size(116, 13)
        Me.lblSampleInternal.TabIndex = 170
        Me.lblSampleInternal.Text = "Sample: domain.local"
        '
        'LabelX13
        '
        Me.LabelX13.AutoSize = True
        Me.LabelX13.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX13.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX13.ForeColor = System.Drawing.Color.Black
        Me.LabelX13.Location = New System.Drawing.Point(434, 283)
        Me.LabelX13.Name = "LabelX13"
        Me.LabelX13.Size = New System.Drawing.Size(180, 17)
        Me.LabelX13.TabIndex = 169
        Me.LabelX13.Text = "Office365: autodiscover.outlook.com"
        '
        'cbSearchADContacts
        '
        Me.cbSearchADContacts.AutoSize = True
        Me.cbSearchADContacts.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cbSearchADContacts.ForeColor = System.Drawing.Color.Black
        Me.cbSearchADContacts.Location = New System.Drawing.Point(185, 303)
        Me.cbSearchADContacts.Name = "cbSearchADContacts"
        Me.cbSearchADContacts.Size = New System.Drawing.Size(297, 17)
        Me.cbSearchADContacts.TabIndex = 167
        Me.cbSearchADContacts.Text = "Search Contacts inside Active Directory, too (internal)"
        Me.cbSearchADContacts.UseVisualStyleBackColor = False
        '
        'llInfo
        '
        Me.llInfo.AutoSize = True
        Me.llInfo.BackColor = System.Drawing.Color.Transparent
        Me.llInfo.ForeColor = System.Drawing.Color.Black
        Me.llInfo.Location = New System.Drawing.Point(441, 8)
        Me.llInfo.Name = "llInfo"
        Me.llInfo.Size = New System.Drawing.Size(124, 13)
        Me.llInfo.TabIndex = 166
        Me.llInfo.TabStop = True
        Me.llInfo.Text = "Website: GALVENO-Mail-Policy"
        '
        'lbAutodiscoverDescription
        '
        Me.lbAutodiscoverDescription.AutoSize = True
        Me.lbAutodiscoverDescription.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lbAutodiscoverDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbAutodiscoverDescription.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbAutodiscoverDescription.ForeColor = System.Drawing.Color.Black
        Me.lbAutodiscoverDescription.Location = New System.Drawing.Point(434, 268)
        Me.lbAutodiscoverDescription.Name = "lbAutodiscoverDescription"
        Me.lbAutodiscoverDescription.Size = New System.Drawing.Size(350, 17)
        Me.lbAutodiscoverDescription.TabIndex = 164
        Me.lbAutodiscoverDescription.Text = "Example:  mail.company.com  or  Server01  (restart service after change)"
        '
        'tbAutoDiscover
        '
        Me.tbAutoDiscover.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbAutoDiscover.Border.Class = "TextBoxBorder"
        Me.tbAutoDiscover.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbAutoDiscover.DisabledBackColor = System.Drawing.Color.White
        Me.tbAutoDiscover.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbAutoDiscover.ForeColor = System.Drawing.Color.Black
        Me.tbAutoDiscover.Location = New System.Drawing.Point(185, 268)
        Me.tbAutoDiscover.Name = "tbAutoDiscover"
        Me.tbAutoDiscover.Size = New System.Drawing.Size(243, 22)
        Me.tbAutoDiscover.TabIndex = 162
        '
        'LabelX8
        '
        Me.LabelX8.AutoSize = True
        Me.LabelX8.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX8.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX8.ForeColor = System.Drawing.Color.Black
        Me.LabelX8.Location = New System.Drawing.Point(16, 268)
        Me.LabelX8.Name = "LabelX8"
        Me.LabelX8.Size = New System.Drawing.Size(102, 17)
        Me.LabelX8.TabIndex = 163
        Me.LabelX8.Text = "Autodiscover Server:"
        '
        'LabelX23
        '
        Me.LabelX23.AutoSize = True
        Me.LabelX23.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX23.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX23.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.LabelX23.ForeColor = System.Drawing.Color.Black
        Me.LabelX23.Location = New System.Drawing.Point(24, 3)
        Me.LabelX23.Name = "LabelX23"
        Me.LabelX23.Size = New System.Drawing.Size(260, 20)
        Me.LabelX23.TabIndex = 87
        Me.LabelX23.Text = "User credentials to access Active Directory"
        '
        'tbAdPass
        '
        Me.tbAdPass.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbAdPass.Border.Class = "TextBoxBorder"
        Me.tbAdPass.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbAdPass.DisabledBackColor = System.Drawing.Color.White
        Me.tbAdPass.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbAdPass.ForeColor = System.Drawing.Color.Black
        Me.tbAdPass.Location = New System.Drawing.Point(185, 58)
        Me.tbAdPass.Name = "tbAdPass"
        Me.tbAdPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbAdPass.Size = New System.Drawing.Size(243, 22)
        Me.tbAdPass.TabIndex = 2
        '
        'btSetFullAccess
        '
        Me.btSetFullAccess.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btSetFullAccess.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btSetFullAccess.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btSetFullAccess.Image = CType(resources.GetObject("btSetFullAccess.Image"), System.Drawing.Image)
        Me.btSetFullAccess.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btSetFullAccess.Location = New System.Drawing.Point(438, 93)
        Me.btSetFullAccess.Name = "btSetFullAccess"
        Me.btSetFullAccess.Size = New System.Drawing.Size(219, 54)
        Me.btSetFullAccess.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btSetFullAccess.TabIndex = 5
        Me.btSetFullAccess.Text = "Set Mailbox Full Access to user"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblPassword.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblPassword.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblPassword.ForeColor = System.Drawing.Color.Black
        Me.lblPassword.Location = New System.Drawing.Point(16, 58)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(48, 17)
        Me.lblPassword.TabIndex = 90
        Me.lblPassword.Text = "Password"
        '
        'LabelX20
        '
        Me.LabelX20.AutoSize = True
        Me.LabelX20.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX20.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX20.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX20.ForeColor = System.Drawing.Color.Black
        Me.LabelX20.Location = New System.Drawing.Point(16, 82)
        Me.LabelX20.Name = "LabelX20"
        Me.LabelX20.Size = New System.Drawing.Size(41, 17)
        Me.LabelX20.TabIndex = 92
        Me.LabelX20.Text = "Domain"
        '
        'tbAdUser
        '
        Me.tbAdUser.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbAdUser.Border.Class = "TextBoxBorder"
        Me.tbAdUser.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbAdUser.DisabledBackColor = System.Drawing.Color.White
        Me.tbAdUser.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbAdUser.ForeColor = System.Drawing.Color.Black
        Me.tbAdUser.Location = New System.Drawing.Point(185, 33)
        Me.tbAdUser.Name = "tbAdUser"
        Me.tbAdUser.Size = New System.Drawing.Size(243, 22)
        Me.tbAdUser.TabIndex = 1
        '
        'tbAdDomain
        '
        Me.tbAdDomain.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbAdDomain.Border.Class = "TextBoxBorder"
        Me.tbAdDomain.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbAdDomain.DisabledBackColor = System.Drawing.Color.White
        Me.tbAdDomain.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbAdDomain.ForeColor = System.Drawing.Color.Black
        Me.tbAdDomain.Location = New System.Drawing.Point(185, 82)
        Me.tbAdDomain.Name = "tbAdDomain"
        Me.tbAdDomain.Size = New System.Drawing.Size(243, 22)
        Me.tbAdDomain.TabIndex = 3
        '
        'LabelX3
        '
        Me.LabelX3.AutoSize = True
        Me.LabelX3.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX3.ForeColor = System.Drawing.Color.Black
        Me.LabelX3.Location = New System.Drawing.Point(16, 111)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(107, 17)
        Me.LabelX3.TabIndex = 142
        Me.LabelX3.Text = "Internal Domains List:"
        Me.LabelX3.TextLineAlignment = System.Drawing.StringAlignment.Near
        Me.LabelX3.WordWrap = True
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblUsername.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblUsername.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblUsername.ForeColor = System.Drawing.Color.Black
        Me.lblUsername.Location = New System.Drawing.Point(16, 33)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(51, 17)
        Me.lblUsername.TabIndex = 88
        Me.lblUsername.Text = "Username"
        '
        'btCheckCredentials
        '
        Me.btCheckCredentials.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btCheckCredentials.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btCheckCredentials.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.btCheckCredentials.Image = My.Resources.Resources.check
        Me.btCheckCredentials.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btCheckCredentials.Location = New System.Drawing.Point(438, 33)
        Me.btCheckCredentials.Name = "btCheckCredentials"
        Me.btCheckCredentials.Size = New System.Drawing.Size(219, 54)
        Me.btCheckCredentials.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btCheckCredentials.TabIndex = 4
        Me.btCheckCredentials.Text = "Check user credentials"
        '
        'tbInternalDomains
        '
        Me.tbInternalDomains.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbInternalDomains.Border.Class = "TextBoxBorder"
        Me.tbInternalDomains.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbInternalDomains.DisabledBackColor = System.Drawing.Color.White
        Me.tbInternalDomains.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbInternalDomains.ForeColor = System.Drawing.Color.Black
        Me.tbInternalDomains.Location = New System.Drawing.Point(185, 110)
        Me.tbInternalDomains.Multiline = True
        Me.tbInternalDomains.Name = "tbInternalDomains"
        Me.tbInternalDomains.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbInternalDomains.Size = New System.Drawing.Size(243, 73)
        Me.tbInternalDomains.TabIndex = 6
        '
        'tbInternalEmails
        '
        Me.tbInternalEmails.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbInternalEmails.Border.Class = "TextBoxBorder"
        Me.tbInternalEmails.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbInternalEmails.DisabledBackColor = System.Drawing.Color.White
        Me.tbInternalEmails.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbInternalEmails.ForeColor = System.Drawing.Color.Black
        Me.tbInternalEmails.Location = New System.Drawing.Point(185, 189)
        Me.tbInternalEmails.Multiline = True
        Me.tbInternalEmails.Name = "tbInternalEmails"
        Me.tbInternalEmails.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbInternalEmails.Size = New System.Drawing.Size(243, 73)
        Me.tbInternalEmails.TabIndex = 7
        '
        'LabelX16
        '
        Me.LabelX16.AutoSize = True
        Me.LabelX16.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX16.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX16.ForeColor = System.Drawing.Color.Black
        Me.LabelX16.Location = New System.Drawing.Point(16, 189)
        Me.LabelX16.Name = "LabelX16"
        Me.LabelX16.Size = New System.Drawing.Size(92, 17)
        Me.LabelX16.TabIndex = 79
        Me.LabelX16.Text = "Internal Emails list:"
        Me.LabelX16.WordWrap = True
        '
        'stiGeneralInformation
        '
        Me.stiGeneralInformation.AttachedControl = Me.SuperTabControlPanel27
        Me.stiGeneralInformation.GlobalItem = False
        Me.stiGeneralInformation.Name = "stiGeneralInformation"
        Me.stiGeneralInformation.Text = "General Information"
        '
        'SideNavPanel1
        '
        Me.SideNavPanel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel1.Controls.Add(Me.tabsRule)
        Me.SideNavPanel1.Controls.Add(Me.sPnl1)
        Me.SideNavPanel1.Controls.Add(Me.SuperTabControl4)
        Me.SideNavPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel1.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel1.Location = New System.Drawing.Point(205, 35)
        Me.SideNavPanel1.Name = "SideNavPanel1"
        Me.SideNavPanel1.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel1.Size = New System.Drawing.Size(931, 618)
        Me.SideNavPanel1.TabIndex = 2
        Me.SideNavPanel1.Visible = False
        '
        'tabsRule
        '
        Me.tabsRule.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        CType(Me.tabsRule.ControlBox.CloseBox, DevComponents.DotNetBar.BaseItem).Name = ""
        CType(Me.tabsRule.ControlBox.MenuBox, DevComponents.DotNetBar.BaseItem).Name = ""
        CType(Me.tabsRule.ControlBox, DevComponents.DotNetBar.BaseItem).Name = ""
        CType(Me.tabsRule.ControlBox, DevComponents.DotNetBar.BaseItem).SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tabsRule.ControlBox.MenuBox, Me.tabsRule.ControlBox.CloseBox})
        Me.tabsRule.Controls.Add(Me.SuperTabControlPanel8)
        Me.tabsRule.Controls.Add(Me.SuperTabControlPanel13)
        Me.tabsRule.Controls.Add(Me.SuperTabControlPanel14)
        Me.tabsRule.Controls.Add(Me.SuperTabControlPanel10)
        Me.tabsRule.Controls.Add(Me.SuperTabControlPanel9)
        Me.tabsRule.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsRule.ForeColor = System.Drawing.Color.Black
        Me.tabsRule.Location = New System.Drawing.Point(297, 10)
        Me.tabsRule.Name = "tabsRule"
        Me.tabsRule.ReorderTabsEnabled = True
        Me.tabsRule.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.tabsRule.SelectedTabIndex = 0
        Me.tabsRule.Size = New System.Drawing.Size(624, 598)
        Me.tabsRule.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.tabsRule.TabIndex = 162
        Me.tabsRule.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiRuleDetails, Me.stiRuleDirection, Me.stiRuleCondition, Me.stiRuleAction, Me.stiRuleClasses})
        Me.tabsRule.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.tabsRule.Text = "SuperTabControl2"
        '
        'SuperTabControlPanel8
        '
        Me.SuperTabControlPanel8.Controls.Add(Me.PanelEx4)
        Me.SuperTabControlPanel8.Controls.Add(Me.TextBoxX2)
        Me.SuperTabControlPanel8.Controls.Add(Me.Label7)
        Me.SuperTabControlPanel8.Controls.Add(Me.TextBoxX3)
        Me.SuperTabControlPanel8.Controls.Add(Me.Label8)
        Me.SuperTabControlPanel8.Controls.Add(Me.Label10)
        Me.SuperTabControlPanel8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel8.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel8.Name = "SuperTabControlPanel8"
        Me.SuperTabControlPanel8.Size = New System.Drawing.Size(624, 573)
        Me.SuperTabControlPanel8.TabIndex = 1
        Me.SuperTabControlPanel8.TabItem = Me.stiRuleDetails
        '
        'PanelEx4
        '
        Me.PanelEx4.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx4.Controls.Add(Me.TreeGX1)
        Me.PanelEx4.Controls.Add(Me.tbRuleDescription)
        Me.PanelEx4.Controls.Add(Me.PanelEx5)
        Me.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx4.Location = New System.Drawing.Point(94, 142)
        Me.PanelEx4.Name = "PanelEx4"
        Me.PanelEx4.Size = New System.Drawing.Size(516, 428)
        Me.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx4.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx4.Style.GradientAngle = 90
        Me.PanelEx4.TabIndex = 159
        '
        'TreeGX1
        '
        Me.TreeGX1.AllowDrop = True
        '
        '
        '
        Me.TreeGX1.AutoScrollMinSize = New System.Drawing.Size(41, 23)
        Me.TreeGX1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TreeGX1.CommandBackColorGradientAngle = 90
        Me.TreeGX1.CommandMouseOverBackColor2SchemePart = DevComponents.Tree.eColorSchemePart.ItemHotBackground2
        Me.TreeGX1.CommandMouseOverBackColorGradientAngle = 90
        Me.TreeGX1.DiagramLayoutFlow = DevComponents.Tree.eDiagramFlow.TopToBottom
        Me.TreeGX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeGX1.ExpandLineColorSchemePart = DevComponents.Tree.eColorSchemePart.BarDockedBorder
        Me.TreeGX1.ForeColor = System.Drawing.Color.Black
        Me.TreeGX1.LayoutType = DevComponents.Tree.eNodeLayout.Diagram
        Me.TreeGX1.LicenseKey = "EB364C34-3CE3-4cd6-BB1B-13513ABE0D62"
        Me.TreeGX1.Location = New System.Drawing.Point(0, 136)
        Me.TreeGX1.Name = "TreeGX1"
        Me.TreeGX1.Nodes.AddRange(New DevComponents.Tree.Node() {Me.Node1})
        Me.TreeGX1.NodesConnector = Me.NodeConnector2
        Me.TreeGX1.NodeStyle = Me.ElementStyle1
        Me.TreeGX1.PathSeparator = ";"
        Me.TreeGX1.RootConnector = Me.NodeConnector1
        Me.TreeGX1.Size = New System.Drawing.Size(516, 292)
        Me.TreeGX1.Styles.Add(Me.ElementStyle1)
        Me.TreeGX1.SuspendPaint = False
        Me.TreeGX1.TabIndex = 154
        Me.TreeGX1.Text = "TreeGX1"
        '
        'Node1
        '
        Me.Node1.Expanded = True
        Me.Node1.Name = "Node1"
        Me.Node1.Text = "Node1"
        '
        'NodeConnector2
        '
        Me.NodeConnector2.LineWidth = 5
        '
        'ElementStyle1
        '
        Me.ElementStyle1.BackColor2SchemePart = DevComponents.Tree.eColorSchemePart.BarBackground2
        Me.ElementStyle1.BackColorGradientAngle = 90
        Me.ElementStyle1.BackColorSchemePart = DevComponents.Tree.eColorSchemePart.BarBackground
        Me.ElementStyle1.BorderBottom = DevComponents.Tree.eStyleBorderType.Solid
        Me.ElementStyle1.BorderBottomWidth = 1
        Me.ElementStyle1.BorderColorSchemePart = DevComponents.Tree.eColorSchemePart.BarDockedBorder
        Me.ElementStyle1.BorderLeft = DevComponents.Tree.eStyleBorderType.Solid
        Me.ElementStyle1.BorderLeftWidth = 1
        Me.ElementStyle1.BorderRight = DevComponents.Tree.eStyleBorderType.Solid
        Me.ElementStyle1.BorderRightWidth = 1
        Me.ElementStyle1.BorderTop = DevComponents.Tree.eStyleBorderType.Solid
        Me.ElementStyle1.BorderTopWidth = 1
        Me.ElementStyle1.CornerDiameter = 4
        Me.ElementStyle1.CornerType = DevComponents.Tree.eCornerType.Rounded
        Me.ElementStyle1.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.PaddingBottom = 3
        Me.ElementStyle1.PaddingLeft = 3
        Me.ElementStyle1.PaddingRight = 3
        Me.ElementStyle1.PaddingTop = 3
        Me.ElementStyle1.TextColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineWidth = 5
        '
        'tbRuleDescription
        '
        Me.tbRuleDescription.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbRuleDescription.Border.Class = "TextBoxBorder"
        Me.tbRuleDescription.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbRuleDescription.DisabledBackColor = System.Drawing.Color.White
        Me.tbRuleDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.tbRuleDescription.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.tbRuleDescription.ForeColor = System.Drawing.Color.Black
        Me.tbRuleDescription.Location = New System.Drawing.Point(0, 34)
        Me.tbRuleDescription.Multiline = True
        Me.tbRuleDescription.Name = "tbRuleDescription"
        Me.tbRuleDescription.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbRuleDescription.Size = New System.Drawing.Size(516, 102)
        Me.tbRuleDescription.TabIndex = 18
        Me.tbRuleDescription.Visible = False
        '
        'PanelEx5
        '
        Me.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx5.Controls.Add(Me.trackBar1)
        Me.PanelEx5.Controls.Add(Me.lblZoom)
        Me.PanelEx5.Controls.Add(Me.ButtonX1)
        Me.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx5.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelEx5.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx5.Name = "PanelEx5"
        Me.PanelEx5.Size = New System.Drawing.Size(516, 34)
        Me.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx5.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx5.Style.GradientAngle = 90
        Me.PanelEx5.TabIndex = 155
        '
        'trackBar1
        '
        Me.trackBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trackBar1.AutoSize = False
        Me.trackBar1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.trackBar1.LargeChange = 50
        Me.trackBar1.Location = New System.Drawing.Point(102, 5)
        Me.trackBar1.Maximum = 400
        Me.trackBar1.Minimum = 20
        Me.trackBar1.Name = "trackBar1"
        Me.trackBar1.Size = New System.Drawing.Size(362, 24)
        Me.trackBar1.SmallChange = 10
        Me.trackBar1.TabIndex = 155
        Me.trackBar1.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trackBar1.Value = 100
        '
        'lblZoom
        '
        Me.lblZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblZoom.AutoSize = True
        Me.lblZoom.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.lblZoom.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblZoom.ForeColor = System.Drawing.Color.Black
        Me.lblZoom.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblZoom.Location = New System.Drawing.Point(470, 6)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(29, 17)
        Me.lblZoom.TabIndex = 154
        Me.lblZoom.Text = "100%"
        '
        'ButtonX1
        '
        Me.ButtonX1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX1.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX1.Location = New System.Drawing.Point(3, 5)
        Me.ButtonX1.Name = "ButtonX1"
        Me.ButtonX1.Size = New System.Drawing.Size(93, 23)
        Me.ButtonX1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX1.TabIndex = 55
        Me.ButtonX1.Text = "Details"
        '
        'TextBoxX2
        '
        Me.TextBoxX2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxX2.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.TextBoxX2.Border.Class = "TextBoxBorder"
        Me.TextBoxX2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TextBoxX2.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ruleSource, "Name", True))
        Me.TextBoxX2.DisabledBackColor = System.Drawing.Color.White
        Me.TextBoxX2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TextBoxX2.ForeColor = System.Drawing.Color.Black
        Me.TextBoxX2.Location = New System.Drawing.Point(94, 16)
        Me.TextBoxX2.Name = "TextBoxX2"
        Me.TextBoxX2.Size = New System.Drawing.Size(516, 23)
        Me.TextBoxX2.TabIndex = 147
        '
        'ruleSource
        '
        Me.ruleSource.DataSource = GetType(GALVENO.MailPolicy.Core.Rule)
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label7.Location = New System.Drawing.Point(14, 18)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(34, 17)
        Me.Label7.TabIndex = 148
        Me.Label7.Text = "Name:"
        '
        'TextBoxX3
        '
        Me.TextBoxX3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxX3.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.TextBoxX3.Border.Class = "TextBoxBorder"
        Me.TextBoxX3.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TextBoxX3.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ruleSource, "Notes", True))
        Me.TextBoxX3.DisabledBackColor = System.Drawing.Color.White
        Me.TextBoxX3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TextBoxX3.ForeColor = System.Drawing.Color.Black
        Me.TextBoxX3.Location = New System.Drawing.Point(94, 47)
        Me.TextBoxX3.Multiline = True
        Me.TextBoxX3.Name = "TextBoxX3"
        Me.TextBoxX3.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxX3.Size = New System.Drawing.Size(516, 87)
        Me.TextBoxX3.TabIndex = 149
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label8.Location = New System.Drawing.Point(13, 50)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 17)
        Me.Label8.TabIndex = 150
        Me.Label8.Text = "Note:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label10.Location = New System.Drawing.Point(13, 148)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(51, 17)
        Me.Label10.TabIndex = 153
        Me.Label10.Text = "Summary:"
        '
        'stiRuleDetails
        '
        Me.stiRuleDetails.AttachedControl = Me.SuperTabControlPanel8
        Me.stiRuleDetails.GlobalItem = False
        Me.stiRuleDetails.Name = "stiRuleDetails"
        Me.stiRuleDetails.Text = "Details"
        '
        'SuperTabControlPanel13
        '
        Me.SuperTabControlPanel13.Controls.Add(Me.StepIndicator1)
        Me.SuperTabControlPanel13.Controls.Add(Me.Label15)
        Me.SuperTabControlPanel13.Controls.Add(Me.PictureBox3)
        Me.SuperTabControlPanel13.Controls.Add(Me.RuleDirectionControl1)
        Me.SuperTabControlPanel13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel13.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel13.Name = "SuperTabControlPanel13"
        Me.SuperTabControlPanel13.Size = New System.Drawing.Size(653, 574)
        Me.SuperTabControlPanel13.TabIndex = 0
        Me.SuperTabControlPanel13.TabItem = Me.stiRuleDirection
        Me.SuperTabControlPanel13.Visible = False
        '
        'StepIndicator1
        '
        Me.StepIndicator1.Dock = System.Windows.Forms.DockStyle.Top
        Me.StepIndicator1.Location = New System.Drawing.Point(0, 0)
        Me.StepIndicator1.Name = "StepIndicator1"
        Me.StepIndicator1.Size = New System.Drawing.Size(653, 4)
        Me.StepIndicator1.StepCount = 4
        Me.StepIndicator1.TabIndex = 17
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.Label15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label15.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label15.Location = New System.Drawing.Point(12, 43)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(237, 24)
        Me.Label15.TabIndex = 15
        Me.Label15.Text = "Rule works on messages that are:"
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PictureBox3.ForeColor = System.Drawing.Color.Black
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.PictureBox3.Location = New System.Drawing.Point(261, 81)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(330, 311)
        Me.PictureBox3.TabIndex = 16
        Me.PictureBox3.TabStop = False
        '
        'RuleDirectionControl1
        '
        Me.RuleDirectionControl1.BackColor = System.Drawing.Color.Transparent
        Me.RuleDirectionControl1.DataBindings.Add(New System.Windows.Forms.Binding("RuleDirection", Me.ruleSource, "RuleDirection", True))
        Me.RuleDirectionControl1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.RuleDirectionControl1.ForeColor = System.Drawing.Color.Black
        Me.RuleDirectionControl1.Location = New System.Drawing.Point(31, 96)
        Me.RuleDirectionControl1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RuleDirectionControl1.Name = "RuleDirectionControl1"
        Me.RuleDirectionControl1.RuleDirection = GALVENO.MailPolicy.Core.MessageDirection.Inbound
        Me.RuleDirectionControl1.Size = New System.Drawing.Size(162, 113)
        Me.RuleDirectionControl1.TabIndex = 14
        '
        'stiRuleDirection
        '
        Me.stiRuleDirection.AttachedControl = Me.SuperTabControlPanel13
        Me.stiRuleDirection.GlobalItem = False
        Me.stiRuleDirection.Name = "stiRuleDirection"
        Me.stiRuleDirection.Text = "Direction"
        '
        'SuperTabControlPanel14
        '
        Me.SuperTabControlPanel14.Controls.Add(Me.Label9)
        Me.SuperTabControlPanel14.Controls.Add(Me.StepIndicator4)
        Me.SuperTabControlPanel14.Controls.Add(Me.cbUseClasses)
        Me.SuperTabControlPanel14.Controls.Add(Me.btClearAllClass)
        Me.SuperTabControlPanel14.Controls.Add(Me.btAddCustomClass)
        Me.SuperTabControlPanel14.Controls.Add(Me.Label16)
        Me.SuperTabControlPanel14.Controls.Add(Me.tbCustomClass)
        Me.SuperTabControlPanel14.Controls.Add(Me.lvSourceClasses)
        Me.SuperTabControlPanel14.Controls.Add(Me.lbSelectedClasses)
        Me.SuperTabControlPanel14.Controls.Add(Me.lvSelectedClasses)
        Me.SuperTabControlPanel14.Controls.Add(Me.btRemoveClass)
        Me.SuperTabControlPanel14.Controls.Add(Me.btAddClass)
        Me.SuperTabControlPanel14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel14.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel14.Name = "SuperTabControlPanel14"
        Me.SuperTabControlPanel14.Size = New System.Drawing.Size(653, 574)
        Me.SuperTabControlPanel14.TabIndex = 0
        Me.SuperTabControlPanel14.TabItem = Me.stiRuleClasses
        Me.SuperTabControlPanel14.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(13, 7)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(347, 13)
        Me.Label9.TabIndex = 61
        Me.Label9.Text = "default all processed except reports, calendars, schedule meetings"
        '
        'StepIndicator4
        '
        Me.StepIndicator4.CurrentStep = 4
        Me.StepIndicator4.Dock = System.Windows.Forms.DockStyle.Top
        Me.StepIndicator4.Location = New System.Drawing.Point(0, 0)
        Me.StepIndicator4.Name = "StepIndicator4"
        Me.StepIndicator4.Size = New System.Drawing.Size(653, 4)
        Me.StepIndicator4.StepCount = 4
        Me.StepIndicator4.TabIndex = 60
        '
        'cbUseClasses
        '
        Me.cbUseClasses.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.cbUseClasses.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.cbUseClasses.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.cbUseClasses.ForeColor = System.Drawing.Color.Black
        Me.cbUseClasses.Location = New System.Drawing.Point(16, 42)
        Me.cbUseClasses.Name = "cbUseClasses"
        Me.cbUseClasses.Size = New System.Drawing.Size(161, 17)
        Me.cbUseClasses.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cbUseClasses.TabIndex = 49
        Me.cbUseClasses.Text = "Use custom message classes"
        '
        'btClearAllClass
        '
        Me.btClearAllClass.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btClearAllClass.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClearAllClass.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btClearAllClass.Location = New System.Drawing.Point(278, 149)
        Me.btClearAllClass.Name = "btClearAllClass"
        Me.btClearAllClass.Size = New System.Drawing.Size(113, 23)
        Me.btClearAllClass.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btClearAllClass.TabIndex = 59
        Me.btClearAllClass.Text = "Clear all"
        '
        'btAddCustomClass
        '
        Me.btAddCustomClass.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btAddCustomClass.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btAddCustomClass.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btAddCustomClass.Location = New System.Drawing.Point(168, 546)
        Me.btAddCustomClass.Name = "btAddCustomClass"
        Me.btAddCustomClass.Size = New System.Drawing.Size(113, 23)
        Me.btAddCustomClass.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btAddCustomClass.TabIndex = 58
        Me.btAddCustomClass.Text = "Add custom ->"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.Label16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label16.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label16.Location = New System.Drawing.Point(16, 65)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(100, 20)
        Me.Label16.TabIndex = 16
        Me.Label16.Text = "Available classes:"
        '
        'tbCustomClass
        '
        Me.tbCustomClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCustomClass.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbCustomClass.Border.Class = "TextBoxBorder"
        Me.tbCustomClass.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbCustomClass.DisabledBackColor = System.Drawing.Color.White
        Me.tbCustomClass.ForeColor = System.Drawing.Color.Black
        Me.tbCustomClass.Location = New System.Drawing.Point(16, 546)
        Me.tbCustomClass.Name = "tbCustomClass"
        Me.tbCustomClass.Size = New System.Drawing.Size(144, 22)
        Me.tbCustomClass.TabIndex = 57
        '
        'lvSourceClasses
        '
        Me.lvSourceClasses.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSourceClasses.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.lvSourceClasses.Border.Class = "ListViewBorder"
        Me.lvSourceClasses.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lvSourceClasses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvSourceClasses.DisabledBackColor = System.Drawing.Color.Empty
        Me.lvSourceClasses.ForeColor = System.Drawing.Color.Black
        Me.lvSourceClasses.FullRowSelect = True
        Me.lvSourceClasses.HideSelection = False
        Me.lvSourceClasses.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem7, ListViewItem8})
        Me.lvSourceClasses.Location = New System.Drawing.Point(16, 91)
        Me.lvSourceClasses.Name = "lvSourceClasses"
        Me.lvSourceClasses.Size = New System.Drawing.Size(256, 449)
        Me.lvSourceClasses.TabIndex = 52
        Me.lvSourceClasses.UseCompatibleStateImageBehavior = False
        Me.lvSourceClasses.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Class"
        Me.ColumnHeader1.Width = 130
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Description"
        Me.ColumnHeader2.Width = 300
        '
        'lbSelectedClasses
        '
        Me.lbSelectedClasses.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbSelectedClasses.AutoSize = True
        Me.lbSelectedClasses.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lbSelectedClasses.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbSelectedClasses.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lbSelectedClasses.ForeColor = System.Drawing.Color.Black
        Me.lbSelectedClasses.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lbSelectedClasses.Location = New System.Drawing.Point(397, 66)
        Me.lbSelectedClasses.Name = "lbSelectedClasses"
        Me.lbSelectedClasses.Size = New System.Drawing.Size(97, 20)
        Me.lbSelectedClasses.TabIndex = 56
        Me.lbSelectedClasses.Text = "Selected classes:"
        '
        'lvSelectedClasses
        '
        Me.lvSelectedClasses.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSelectedClasses.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.lvSelectedClasses.Border.Class = "ListViewBorder"
        Me.lvSelectedClasses.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lvSelectedClasses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3})
        Me.lvSelectedClasses.DisabledBackColor = System.Drawing.Color.Empty
        Me.lvSelectedClasses.ForeColor = System.Drawing.Color.Black
        Me.lvSelectedClasses.HideSelection = False
        Me.lvSelectedClasses.Location = New System.Drawing.Point(397, 92)
        Me.lvSelectedClasses.Name = "lvSelectedClasses"
    End Sub
End Class
