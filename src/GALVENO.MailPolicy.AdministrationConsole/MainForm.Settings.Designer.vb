Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart3()
        '
        'tbSubmissionQueues
        '
        Me.tbSubmissionQueues.Location = New System.Drawing.Point(458, 238)
        Me.tbSubmissionQueues.Multiline = True
        Me.tbSubmissionQueues.Name = "tbSubmissionQueues"
        Me.tbSubmissionQueues.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbSubmissionQueues.Size = New System.Drawing.Size(243, 73)
        Me.tbSubmissionQueues.TabIndex = 171
        '
        'lblSettingsPath
        '
        Me.lblSettingsPath.AutoSize = True
        Me.lblSettingsPath.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblSettingsPath.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSettingsPath.ForeColor = System.Drawing.Color.Black
        Me.lblSettingsPath.Location = New System.Drawing.Point(16, 125)
        Me.lblSettingsPath.Name = "lblSettingsPath"
        Me.lblSettingsPath.Size = New System.Drawing.Size(69, 17)
        Me.lblSettingsPath.TabIndex = 147
        Me.lblSettingsPath.Text = "Settings Path:"
        '
        'lblSubmissionQueues
        '
        Me.lblSubmissionQueues.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSubmissionQueues.AutoSize = True
        Me.lblSubmissionQueues.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblSubmissionQueues.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSubmissionQueues.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblSubmissionQueues.ForeColor = System.Drawing.Color.Black
        Me.lblSubmissionQueues.Location = New System.Drawing.Point(458, 215)
        Me.lblSubmissionQueues.Name = "lblSubmissionQueues"
        Me.lblSubmissionQueues.Size = New System.Drawing.Size(177, 17)
        Me.lblSubmissionQueues.TabIndex = 172
        Me.lblSubmissionQueues.Text = "Submission-Queue names (*name*):"
        Me.lblSubmissionQueues.WordWrap = True
        '
        'tbDisclaimerPath
        '
        Me.tbDisclaimerPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDisclaimerPath.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbDisclaimerPath.Border.Class = "TextBoxBorder"
        Me.tbDisclaimerPath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbDisclaimerPath.ButtonCustom.Visible = True
        Me.tbDisclaimerPath.DisabledBackColor = System.Drawing.Color.White
        Me.tbDisclaimerPath.ForeColor = System.Drawing.Color.Black
        Me.tbDisclaimerPath.Location = New System.Drawing.Point(185, 67)
        Me.tbDisclaimerPath.Name = "tbDisclaimerPath"
        Me.tbDisclaimerPath.Size = New System.Drawing.Size(242, 22)
        Me.tbDisclaimerPath.TabIndex = 137
        '
        'tbMaxQueue
        '
        Me.tbMaxQueue.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbMaxQueue.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.tbMaxQueue.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tbMaxQueue.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.tbMaxQueue.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbMaxQueue.ForeColor = System.Drawing.Color.Black
        Me.tbMaxQueue.Location = New System.Drawing.Point(185, 241)
        Me.tbMaxQueue.MaxValue = 20000
        Me.tbMaxQueue.MinValue = 10
        Me.tbMaxQueue.Name = "tbMaxQueue"
        Me.tbMaxQueue.ShowUpDown = True
        Me.tbMaxQueue.Size = New System.Drawing.Size(76, 22)
        Me.tbMaxQueue.TabIndex = 170
        Me.tbMaxQueue.Value = 3000
        '
        'lblDisclaimerPath
        '
        Me.lblDisclaimerPath.AutoSize = True
        Me.lblDisclaimerPath.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblDisclaimerPath.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDisclaimerPath.ForeColor = System.Drawing.Color.Black
        Me.lblDisclaimerPath.Location = New System.Drawing.Point(16, 43)
        Me.lblDisclaimerPath.Name = "lblDisclaimerPath"
        Me.lblDisclaimerPath.Size = New System.Drawing.Size(80, 17)
        Me.lblDisclaimerPath.TabIndex = 136
        Me.lblDisclaimerPath.Text = "Disclaimer Path:"
        '
        'tbMinQueue
        '
        Me.tbMinQueue.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbMinQueue.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.tbMinQueue.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tbMinQueue.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.tbMinQueue.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbMinQueue.ForeColor = System.Drawing.Color.Black
        Me.tbMinQueue.Location = New System.Drawing.Point(185, 266)
        Me.tbMinQueue.MaxValue = 20000
        Me.tbMinQueue.MinValue = 1
        Me.tbMinQueue.Name = "tbMinQueue"
        Me.tbMinQueue.ShowUpDown = True
        Me.tbMinQueue.Size = New System.Drawing.Size(76, 22)
        Me.tbMinQueue.TabIndex = 169
        Me.tbMinQueue.Value = 100
        '
        'tbSettingsPath
        '
        Me.tbSettingsPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSettingsPath.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbSettingsPath.Border.Class = "TextBoxBorder"
        Me.tbSettingsPath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbSettingsPath.ButtonCustom.Visible = True
        Me.tbSettingsPath.DisabledBackColor = System.Drawing.Color.White
        Me.tbSettingsPath.ForeColor = System.Drawing.Color.Black
        Me.tbSettingsPath.Location = New System.Drawing.Point(185, 149)
        Me.tbSettingsPath.Name = "tbSettingsPath"
        Me.tbSettingsPath.Size = New System.Drawing.Size(242, 22)
        Me.tbSettingsPath.TabIndex = 148
        '
        'LabelX21
        '
        Me.LabelX21.AutoSize = True
        Me.LabelX21.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX21.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX21.ForeColor = System.Drawing.Color.Black
        Me.LabelX21.Location = New System.Drawing.Point(267, 266)
        Me.LabelX21.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX21.Name = "LabelX21"
        Me.LabelX21.Size = New System.Drawing.Size(27, 17)
        Me.LabelX21.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX21.TabIndex = 168
        Me.LabelX21.Text = "(100)"
        '
        'lblParallelProcesses
        '
        Me.lblParallelProcesses.AutoSize = True
        Me.lblParallelProcesses.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblParallelProcesses.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblParallelProcesses.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblParallelProcesses.ForeColor = System.Drawing.Color.Black
        Me.lblParallelProcesses.Location = New System.Drawing.Point(16, 180)
        Me.lblParallelProcesses.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblParallelProcesses.Name = "lblParallelProcesses"
        Me.lblParallelProcesses.Size = New System.Drawing.Size(90, 17)
        Me.lblParallelProcesses.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.lblParallelProcesses.TabIndex = 146
        Me.lblParallelProcesses.Text = "Parallel processes:"
        '
        'lblMinTCount
        '
        Me.lblMinTCount.AutoSize = True
        Me.lblMinTCount.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblMinTCount.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblMinTCount.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblMinTCount.ForeColor = System.Drawing.Color.Black
        Me.lblMinTCount.Location = New System.Drawing.Point(16, 267)
        Me.lblMinTCount.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblMinTCount.Name = "lblMinTCount"
        Me.lblMinTCount.Size = New System.Drawing.Size(113, 17)
        Me.lblMinTCount.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.lblMinTCount.TabIndex = 167
        Me.lblMinTCount.Text = "Continue at min count:"
        '
        'numProcesses
        '
        Me.numProcesses.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.numProcesses.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.numProcesses.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.numProcesses.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.numProcesses.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.numProcesses.ForeColor = System.Drawing.Color.Black
        Me.numProcesses.Location = New System.Drawing.Point(185, 177)
        Me.numProcesses.MaxValue = 20
        Me.numProcesses.MinValue = 1
        Me.numProcesses.Name = "numProcesses"
        Me.numProcesses.ShowUpDown = True
        Me.numProcesses.Size = New System.Drawing.Size(76, 22)
        Me.numProcesses.TabIndex = 145
        Me.numProcesses.Value = 1
        '
        'LabelX17
        '
        Me.LabelX17.AutoSize = True
        Me.LabelX17.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX17.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX17.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX17.ForeColor = System.Drawing.Color.Black
        Me.LabelX17.Location = New System.Drawing.Point(267, 241)
        Me.LabelX17.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX17.Name = "LabelX17"
        Me.LabelX17.Size = New System.Drawing.Size(33, 17)
        Me.LabelX17.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX17.TabIndex = 165
        Me.LabelX17.Text = "(3000)"
        '
        'cbSkipMessages
        '
        Me.cbSkipMessages.AutoSize = True
        Me.cbSkipMessages.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cbSkipMessages.ForeColor = System.Drawing.Color.Black
        Me.cbSkipMessages.Location = New System.Drawing.Point(16, 216)
        Me.cbSkipMessages.Name = "cbSkipMessages"
        Me.cbSkipMessages.Size = New System.Drawing.Size(286, 17)
        Me.cbSkipMessages.TabIndex = 164
        Me.cbSkipMessages.Text = "Skip Messages in Transport if queue if higher then"
        Me.cbSkipMessages.UseVisualStyleBackColor = False
        '
        'lblMaxTCount
        '
        Me.lblMaxTCount.AutoSize = True
        Me.lblMaxTCount.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblMaxTCount.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblMaxTCount.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblMaxTCount.ForeColor = System.Drawing.Color.Black
        Me.lblMaxTCount.Location = New System.Drawing.Point(16, 242)
        Me.lblMaxTCount.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblMaxTCount.Name = "lblMaxTCount"
        Me.lblMaxTCount.Size = New System.Drawing.Size(56, 17)
        Me.lblMaxTCount.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.lblMaxTCount.TabIndex = 163
        Me.lblMaxTCount.Text = "Max count:"
        '
        'stiExtendSet
        '
        Me.stiExtendSet.AttachedControl = Me.SuperTabControlPanel4
        Me.stiExtendSet.GlobalItem = False
        Me.stiExtendSet.Name = "stiExtendSet"
        Me.stiExtendSet.Text = "Extend Settings"
        '
        'Panel10
        '
        Me.Panel10.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel10.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel10.Location = New System.Drawing.Point(10, 984)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(923, 10)
        Me.Panel10.TabIndex = 173
        '
        'stiAdminPassword
        '
        Me.stiAdminPassword.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.stiAdminPassword.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.stiAdminPassword.ControlBox.MenuBox.Name = ""
        Me.stiAdminPassword.ControlBox.Name = ""
        Me.stiAdminPassword.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiAdminPassword.ControlBox.MenuBox, Me.stiAdminPassword.ControlBox.CloseBox})
        Me.stiAdminPassword.ControlBox.Visible = False
        Me.stiAdminPassword.Controls.Add(Me.SuperTabControlPanel29)
        Me.stiAdminPassword.Dock = System.Windows.Forms.DockStyle.Top
        Me.stiAdminPassword.ForeColor = System.Drawing.Color.Black
        Me.stiAdminPassword.Location = New System.Drawing.Point(10, 849)
        Me.stiAdminPassword.Name = "stiAdminPassword"
        Me.stiAdminPassword.ReorderTabsEnabled = True
        Me.stiAdminPassword.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.stiAdminPassword.SelectedTabIndex = 0
        Me.stiAdminPassword.Size = New System.Drawing.Size(923, 135)
        Me.stiAdminPassword.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.stiAdminPassword.TabIndex = 164
        Me.stiAdminPassword.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiAdminPass})
        Me.stiAdminPassword.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.stiAdminPassword.Text = "SuperTabControl13"
        '
        'SuperTabControlPanel29
        '
        Me.SuperTabControlPanel29.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.SuperTabControlPanel29.Controls.Add(Me.btAddADAdmin)
        Me.SuperTabControlPanel29.Controls.Add(Me.LabelX26)
        Me.SuperTabControlPanel29.Controls.Add(Me.tbADAdministrators)
        Me.SuperTabControlPanel29.Controls.Add(Me.LabelX25)
        Me.SuperTabControlPanel29.Controls.Add(Me.tbOldPassword)
        Me.SuperTabControlPanel29.Controls.Add(Me.LabelX5)
        Me.SuperTabControlPanel29.Controls.Add(Me.LabelX4)
        Me.SuperTabControlPanel29.Controls.Add(Me.LabelX6)
        Me.SuperTabControlPanel29.Controls.Add(Me.tbNewPassword)
        Me.SuperTabControlPanel29.Controls.Add(Me.tbNewPasswordConfirm)
        Me.SuperTabControlPanel29.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel29.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel29.Name = "SuperTabControlPanel29"
        Me.SuperTabControlPanel29.Size = New System.Drawing.Size(923, 107)
        Me.SuperTabControlPanel29.TabIndex = 1
        Me.SuperTabControlPanel29.TabItem = Me.stiAdminPass
        '
        'btAddADAdmin
        '
        Me.btAddADAdmin.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btAddADAdmin.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btAddADAdmin.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btAddADAdmin.Image = My.Resources.Resources.user1
        Me.btAddADAdmin.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btAddADAdmin.Location = New System.Drawing.Point(749, 29)
        Me.btAddADAdmin.Name = "btAddADAdmin"
        Me.btAddADAdmin.Size = New System.Drawing.Size(133, 52)
        Me.btAddADAdmin.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.btAddADAdmin.TabIndex = 165
        Me.btAddADAdmin.Text = "Add..."
        '
        'LabelX26
        '
        Me.LabelX26.AutoSize = True
        Me.LabelX26.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX26.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX26.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX26.ForeColor = System.Drawing.Color.Black
        Me.LabelX26.Location = New System.Drawing.Point(16, 7)
        Me.LabelX26.Name = "LabelX26"
        Me.LabelX26.Size = New System.Drawing.Size(99, 17)
        Me.LabelX26.TabIndex = 164
        Me.LabelX26.Text = """Admin"" - Password"
        Me.LabelX26.WordWrap = True
        '
        'tbADAdministrators
        '
        Me.tbADAdministrators.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbADAdministrators.Border.Class = "TextBoxBorder"
        Me.tbADAdministrators.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbADAdministrators.DisabledBackColor = System.Drawing.Color.White
        Me.tbADAdministrators.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbADAdministrators.ForeColor = System.Drawing.Color.Black
        Me.tbADAdministrators.Location = New System.Drawing.Point(458, 27)
        Me.tbADAdministrators.Multiline = True
        Me.tbADAdministrators.Name = "tbADAdministrators"
        Me.tbADAdministrators.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbADAdministrators.Size = New System.Drawing.Size(243, 74)
        Me.tbADAdministrators.TabIndex = 162
        '
        'LabelX25
        '
        Me.LabelX25.AutoSize = True
        Me.LabelX25.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX25.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX25.ForeColor = System.Drawing.Color.Black
        Me.LabelX25.Location = New System.Drawing.Point(459, 7)
        Me.LabelX25.Name = "LabelX25"
        Me.LabelX25.Size = New System.Drawing.Size(152, 17)
        Me.LabelX25.TabIndex = 163
        Me.LabelX25.Text = "Administrative Login Accounts:"
        Me.LabelX25.WordWrap = True
        '
        'tbOldPassword
        '
        Me.tbOldPassword.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbOldPassword.Border.Class = "TextBoxBorder"
        Me.tbOldPassword.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbOldPassword.DisabledBackColor = System.Drawing.Color.White
        Me.tbOldPassword.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbOldPassword.ForeColor = System.Drawing.Color.Black
        Me.tbOldPassword.Location = New System.Drawing.Point(185, 29)
        Me.tbOldPassword.Name = "tbOldPassword"
        Me.tbOldPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbOldPassword.Size = New System.Drawing.Size(243, 22)
        Me.tbOldPassword.TabIndex = 3
        '
        'LabelX5
        '
        Me.LabelX5.AutoSize = True
        Me.LabelX5.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX5.ForeColor = System.Drawing.Color.Black
        Me.LabelX5.Location = New System.Drawing.Point(16, 54)
        Me.LabelX5.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(74, 17)
        Me.LabelX5.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX5.TabIndex = 21
        Me.LabelX5.Text = "New password"
        '
        'LabelX4
        '
        Me.LabelX4.AutoSize = True
        Me.LabelX4.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX4.ForeColor = System.Drawing.Color.Black
        Me.LabelX4.Location = New System.Drawing.Point(16, 29)
        Me.LabelX4.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(69, 17)
        Me.LabelX4.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX4.TabIndex = 20
        Me.LabelX4.Text = "Old password"
        '
        'LabelX6
        '
        Me.LabelX6.AutoSize = True
        Me.LabelX6.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX6.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX6.ForeColor = System.Drawing.Color.Black
        Me.LabelX6.Location = New System.Drawing.Point(16, 79)
        Me.LabelX6.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX6.Name = "LabelX6"
        Me.LabelX6.Size = New System.Drawing.Size(113, 17)
        Me.LabelX6.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX6.TabIndex = 161
        Me.LabelX6.Text = "Confirm new password"
        '
        'tbNewPassword
        '
        Me.tbNewPassword.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbNewPassword.Border.Class = "TextBoxBorder"
        Me.tbNewPassword.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbNewPassword.DisabledBackColor = System.Drawing.Color.White
        Me.tbNewPassword.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbNewPassword.ForeColor = System.Drawing.Color.Black
        Me.tbNewPassword.Location = New System.Drawing.Point(185, 54)
        Me.tbNewPassword.Name = "tbNewPassword"
        Me.tbNewPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbNewPassword.Size = New System.Drawing.Size(243, 22)
        Me.tbNewPassword.TabIndex = 4
        '
        'tbNewPasswordConfirm
        '
        Me.tbNewPasswordConfirm.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbNewPasswordConfirm.Border.Class = "TextBoxBorder"
        Me.tbNewPasswordConfirm.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbNewPasswordConfirm.DisabledBackColor = System.Drawing.Color.White
        Me.tbNewPasswordConfirm.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbNewPasswordConfirm.ForeColor = System.Drawing.Color.Black
        Me.tbNewPasswordConfirm.Location = New System.Drawing.Point(185, 79)
        Me.tbNewPasswordConfirm.Name = "tbNewPasswordConfirm"
        Me.tbNewPasswordConfirm.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbNewPasswordConfirm.Size = New System.Drawing.Size(243, 22)
        Me.tbNewPasswordConfirm.TabIndex = 160
        '
        'stiAdminPass
        '
        Me.stiAdminPass.AttachedControl = Me.SuperTabControlPanel29
        Me.stiAdminPass.GlobalItem = False
        Me.stiAdminPass.Name = "stiAdminPass"
        Me.stiAdminPass.Text = "Administrator Password"
        '
        'sHPnl4
        '
        Me.sHPnl4.DisabledBackColor = System.Drawing.Color.Empty
        Me.sHPnl4.Dock = System.Windows.Forms.DockStyle.Top
        Me.sHPnl4.Location = New System.Drawing.Point(10, 839)
        Me.sHPnl4.Name = "sHPnl4"
        Me.sHPnl4.Size = New System.Drawing.Size(923, 10)
        Me.sHPnl4.TabIndex = 171
        '
        'SuperTabControl6
        '
        Me.SuperTabControl6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl6.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.SuperTabControl6.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl6.ControlBox.Name = ""
        Me.SuperTabControl6.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl6.ControlBox.MenuBox, Me.SuperTabControl6.ControlBox.CloseBox})
        Me.SuperTabControl6.ControlBox.Visible = False
        Me.SuperTabControl6.Controls.Add(Me.SuperTabControlPanel2)
        Me.SuperTabControl6.Dock = System.Windows.Forms.DockStyle.Top
        Me.SuperTabControl6.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl6.Location = New System.Drawing.Point(10, 694)
        Me.SuperTabControl6.Name = "SuperTabControl6"
        Me.SuperTabControl6.ReorderTabsEnabled = True
        Me.SuperTabControl6.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl6.SelectedTabIndex = 0
        Me.SuperTabControl6.Size = New System.Drawing.Size(923, 145)
        Me.SuperTabControl6.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl6.TabIndex = 166
        Me.SuperTabControl6.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiUpdate365})
        Me.SuperTabControl6.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl6.Text = "SuperTabControl12"
        '
        'SuperTabControlPanel2
        '
        Me.SuperTabControlPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.SuperTabControlPanel2.Controls.Add(Me.LinkLabel1)
        Me.SuperTabControlPanel2.Controls.Add(Me.tbClientSecret)
        Me.SuperTabControlPanel2.Controls.Add(Me.lblClientSecret)
        Me.SuperTabControlPanel2.Controls.Add(Me.tbTenantID)
        Me.SuperTabControlPanel2.Controls.Add(Me.tbClientID)
        Me.SuperTabControlPanel2.Controls.Add(Me.lblTenantID)
        Me.SuperTabControlPanel2.Controls.Add(Me.lblClientID)
        Me.SuperTabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel2.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel2.Name = "SuperTabControlPanel2"
        Me.SuperTabControlPanel2.Size = New System.Drawing.Size(923, 117)
        Me.SuperTabControlPanel2.TabIndex = 1
        Me.SuperTabControlPanel2.TabItem = Me.stiUpdate365
        '
        'tbClientSecret
        '
        Me.tbClientSecret.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbClientSecret.Border.Class = "TextBoxBorder"
        Me.tbClientSecret.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbClientSecret.DisabledBackColor = System.Drawing.Color.White
        Me.tbClientSecret.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbClientSecret.ForeColor = System.Drawing.Color.Black
        Me.tbClientSecret.Location = New System.Drawing.Point(623, 46)
        Me.tbClientSecret.Name = "tbClientSecret"
        Me.tbClientSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbClientSecret.Size = New System.Drawing.Size(243, 22)
        Me.tbClientSecret.TabIndex = 14
        '
        'lblClientSecret
        '
        Me.lblClientSecret.AutoSize = True
        Me.lblClientSecret.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.lblClientSecret.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblClientSecret.ForeColor = System.Drawing.Color.Black
        Me.lblClientSecret.Location = New System.Drawing.Point(459, 46)
        Me.lblClientSecret.Name = "lblClientSecret"
        Me.lblClientSecret.Size = New System.Drawing.Size(67, 17)
        Me.lblClientSecret.TabIndex = 13
        Me.lblClientSecret.Text = "Client-Secret:"
        '
        'tbTenantID
        '
        Me.tbTenantID.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbTenantID.Border.Class = "TextBoxBorder"
        Me.tbTenantID.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbTenantID.DisabledBackColor = System.Drawing.Color.White
        Me.tbTenantID.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbTenantID.ForeColor = System.Drawing.Color.Black
        Me.tbTenantID.Location = New System.Drawing.Point(185, 16)
        Me.tbTenantID.Name = "tbTenantID"
        Me.tbTenantID.Size = New System.Drawing.Size(243, 22)
        Me.tbTenantID.TabIndex = 11
        '
        'tbClientID
        '
        Me.tbClientID.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbClientID.Border.Class = "TextBoxBorder"
        Me.tbClientID.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbClientID.DisabledBackColor = System.Drawing.Color.White
        Me.tbClientID.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbClientID.ForeColor = System.Drawing.Color.Black
        Me.tbClientID.Location = New System.Drawing.Point(623, 18)
        Me.tbClientID.Name = "tbClientID"
        Me.tbClientID.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbClientID.Size = New System.Drawing.Size(243, 22)
        Me.tbClientID.TabIndex = 12
        '
        'lblTenantID
        '
        Me.lblTenantID.AutoSize = True
        Me.lblTenantID.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.lblTenantID.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblTenantID.ForeColor = System.Drawing.Color.Black
        Me.lblTenantID.Location = New System.Drawing.Point(13, 18)
        Me.lblTenantID.Name = "lblTenantID"
        Me.lblTenantID.Size = New System.Drawing.Size(53, 17)
        Me.lblTenantID.TabIndex = 9
        Me.lblTenantID.Text = "Tenant-ID:"
        '
        'lblClientID
        '
        Me.lblClientID.AutoSize = True
        Me.lblClientID.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.lblClientID.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblClientID.ForeColor = System.Drawing.Color.Black
        Me.lblClientID.Location = New System.Drawing.Point(459, 18)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.Size = New System.Drawing.Size(48, 17)
        Me.lblClientID.TabIndex = 10
        Me.lblClientID.Text = "Client-ID:"
        '
        'stiUpdate365
        '
        Me.stiUpdate365.AttachedControl = Me.SuperTabControlPanel2
        Me.stiUpdate365.GlobalItem = False
        Me.stiUpdate365.Name = "stiUpdate365"
        Me.stiUpdate365.Text = "Update Disclaimer in combination with Office 365"
        '
        'Panel11
        '
        Me.Panel11.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel11.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel11.Location = New System.Drawing.Point(10, 684)
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Size = New System.Drawing.Size(923, 10)
        Me.Panel11.TabIndex = 174
        '
        'stiGeneralSettings
        '
        Me.stiGeneralSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.stiGeneralSettings.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.stiGeneralSettings.ControlBox.MenuBox.Name = ""
        Me.stiGeneralSettings.ControlBox.Name = ""
        Me.stiGeneralSettings.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiGeneralSettings.ControlBox.MenuBox, Me.stiGeneralSettings.ControlBox.CloseBox})
        Me.stiGeneralSettings.ControlBox.Visible = False
        Me.stiGeneralSettings.Controls.Add(Me.SuperTabControlPanel28)
        Me.stiGeneralSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.stiGeneralSettings.ForeColor = System.Drawing.Color.Black
        Me.stiGeneralSettings.Location = New System.Drawing.Point(10, 579)
        Me.stiGeneralSettings.Name = "stiGeneralSettings"
        Me.stiGeneralSettings.ReorderTabsEnabled = True
        Me.stiGeneralSettings.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.stiGeneralSettings.SelectedTabIndex = 0
        Me.stiGeneralSettings.Size = New System.Drawing.Size(923, 105)
        Me.stiGeneralSettings.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.stiGeneralSettings.TabIndex = 163
        Me.stiGeneralSettings.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiGenSettings})
        Me.stiGeneralSettings.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.stiGeneralSettings.Text = "SuperTabControl12"
        '
        'SuperTabControlPanel28
        '
        Me.SuperTabControlPanel28.Controls.Add(Me.cbLanguage)
        Me.SuperTabControlPanel28.Controls.Add(Me.LabelX2)
        Me.SuperTabControlPanel28.Controls.Add(Me.LabelX1)
        Me.SuperTabControlPanel28.Controls.Add(Me.cbColorScheme)
        Me.SuperTabControlPanel28.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel28.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel28.Name = "SuperTabControlPanel28"
        Me.SuperTabControlPanel28.Size = New System.Drawing.Size(923, 77)
        Me.SuperTabControlPanel28.TabIndex = 1
        Me.SuperTabControlPanel28.TabItem = Me.stiGenSettings
        '
        'cbLanguage
        '
        Me.cbLanguage.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLanguage.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.cbLanguage.ForeColor = System.Drawing.Color.Black
        Me.cbLanguage.FormattingEnabled = True
        Me.cbLanguage.ItemHeight = 16
        Me.cbLanguage.Location = New System.Drawing.Point(185, 13)
        Me.cbLanguage.Name = "cbLanguage"
        Me.cbLanguage.Size = New System.Drawing.Size(243, 22)
        Me.cbLanguage.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cbLanguage.TabIndex = 0
        '
        'LabelX2
        '
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX2.ForeColor = System.Drawing.Color.Black
        Me.LabelX2.Location = New System.Drawing.Point(15, 13)
        Me.LabelX2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(50, 17)
        Me.LabelX2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.LabelX2.TabIndex = 17
        Me.LabelX2.Text = "Language"
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX1.ForeColor = System.Drawing.Color.Black
        Me.LabelX1.Location = New System.Drawing.Point(15, 41)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(70, 17)
        Me.LabelX1.TabIndex = 135
        Me.LabelX1.Text = "Color Scheme"
        Me.LabelX1.Visible = False
        '
        'cbColorScheme
        '
        Me.cbColorScheme.DisplayMember = "Text"
        Me.cbColorScheme.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbColorScheme.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbColorScheme.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.cbColorScheme.ForeColor = System.Drawing.Color.Black
        Me.cbColorScheme.FormattingEnabled = True
        Me.cbColorScheme.ItemHeight = 16
        Me.cbColorScheme.Location = New System.Drawing.Point(185, 40)
        Me.cbColorScheme.Name = "cbColorScheme"
        Me.cbColorScheme.Size = New System.Drawing.Size(243, 22)
        Me.cbColorScheme.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cbColorScheme.TabIndex = 1
        Me.cbColorScheme.Visible = False
        '
        'stiGenSettings
        '
        Me.stiGenSettings.AttachedControl = Me.SuperTabControlPanel28
        Me.stiGenSettings.GlobalItem = False
        Me.stiGenSettings.Name = "stiGenSettings"
        Me.stiGenSettings.Text = "General Settings"
        '
        'sHPnl2
        '
        Me.sHPnl2.DisabledBackColor = System.Drawing.Color.Empty
        Me.sHPnl2.Dock = System.Windows.Forms.DockStyle.Top
        Me.sHPnl2.Location = New System.Drawing.Point(10, 569)
        Me.sHPnl2.Name = "sHPnl2"
        Me.sHPnl2.Size = New System.Drawing.Size(923, 10)
        Me.sHPnl2.TabIndex = 169
        '
        'stiADCacheContainer
        '
        Me.stiADCacheContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.stiADCacheContainer.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.stiADCacheContainer.ControlBox.MenuBox.Name = ""
        Me.stiADCacheContainer.ControlBox.Name = ""
        Me.stiADCacheContainer.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiADCacheContainer.ControlBox.MenuBox, Me.stiADCacheContainer.ControlBox.CloseBox})
        Me.stiADCacheContainer.ControlBox.Visible = False
        Me.stiADCacheContainer.Controls.Add(Me.SuperTabControlPanel1)
        Me.stiADCacheContainer.Dock = System.Windows.Forms.DockStyle.Top
        Me.stiADCacheContainer.ForeColor = System.Drawing.Color.Black
        Me.stiADCacheContainer.Location = New System.Drawing.Point(10, 387)
        Me.stiADCacheContainer.Name = "stiADCacheContainer"
        Me.stiADCacheContainer.ReorderTabsEnabled = True
        Me.stiADCacheContainer.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.stiADCacheContainer.SelectedTabIndex = 0
        Me.stiADCacheContainer.Size = New System.Drawing.Size(923, 182)
        Me.stiADCacheContainer.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.stiADCacheContainer.TabIndex = 190
        Me.stiADCacheContainer.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiADCache})
        Me.stiADCacheContainer.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.stiADCacheContainer.Text = "SuperTabControl12"
        '
        'SuperTabControlPanel1
        '
        Me.SuperTabControlPanel1.Controls.Add(Me.lblCacheRefreshAdditional)
        Me.SuperTabControlPanel1.Controls.Add(Me.tbCacheRefresh)
        Me.SuperTabControlPanel1.Controls.Add(Me.lblSampleACDontroller)
        Me.SuperTabControlPanel1.Controls.Add(Me.lblCacheRefresh)
        Me.SuperTabControlPanel1.Controls.Add(Me.btRefreshCache)
        Me.SuperTabControlPanel1.Controls.Add(Me.tbADController)
        Me.SuperTabControlPanel1.Controls.Add(Me.cbUseAdCacheOnly)
        Me.SuperTabControlPanel1.Controls.Add(Me.LabelX29)
        Me.SuperTabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel1.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel1.Name = "SuperTabControlPanel1"
        Me.SuperTabControlPanel1.Size = New System.Drawing.Size(923, 154)
        Me.SuperTabControlPanel1.TabIndex = 1
        Me.SuperTabControlPanel1.TabItem = Me.stiADCache
        '
        'lblCacheRefreshAdditional
        '
        Me.lblCacheRefreshAdditional.AutoSize = True
        Me.lblCacheRefreshAdditional.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblCacheRefreshAdditional.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblCacheRefreshAdditional.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblCacheRefreshAdditional.ForeColor = System.Drawing.Color.Black
        Me.lblCacheRefreshAdditional.Location = New System.Drawing.Point(239, 98)
        Me.lblCacheRefreshAdditional.Name = "lblCacheRefreshAdditional"
        Me.lblCacheRefreshAdditional.Size = New System.Drawing.Size(159, 17)
        Me.lblCacheRefreshAdditional.TabIndex = 179
        Me.lblCacheRefreshAdditional.Text = "Cache Refresh Minutes (min 30):"
        '
        'tbCacheRefresh
        '
        Me.tbCacheRefresh.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbCacheRefresh.Border.Class = "TextBoxBorder"
        Me.tbCacheRefresh.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbCacheRefresh.DisabledBackColor = System.Drawing.Color.White
        Me.tbCacheRefresh.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbCacheRefresh.ForeColor = System.Drawing.Color.Black
        Me.tbCacheRefresh.Location = New System.Drawing.Point(185, 96)
        Me.tbCacheRefresh.Name = "tbCacheRefresh"
        Me.tbCacheRefresh.Size = New System.Drawing.Size(38, 22)
        Me.tbCacheRefresh.TabIndex = 174
        '
        'lblSampleACDontroller
        '
        Me.lblSampleACDontroller.AutoSize = True
        Me.lblSampleACDontroller.BackColor = System.Drawing.Color.Transparent
        Me.lblSampleACDontroller.ForeColor = System.Drawing.Color.Black
        Me.lblSampleACDontroller.Location = New System.Drawing.Point(26, 49)
        Me.lblSampleACDontroller.Name = "lblSampleACDontroller"
        Me.lblSampleACDontroller.Size = New System.Drawing.Size(144, 13)
        Me.lblSampleACDontroller.TabIndex = 178
        Me.lblSampleACDontroller.Text = "Sample: ADSrv01* or FQDN"
        '
        'lblCacheRefresh
        '
        Me.lblCacheRefresh.AutoSize = True
        Me.lblCacheRefresh.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblCacheRefresh.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblCacheRefresh.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblCacheRefresh.ForeColor = System.Drawing.Color.Black
        Me.lblCacheRefresh.Location = New System.Drawing.Point(16, 98)
        Me.lblCacheRefresh.Name = "lblCacheRefresh"
        Me.lblCacheRefresh.Size = New System.Drawing.Size(159, 17)
        Me.lblCacheRefresh.TabIndex = 175
        Me.lblCacheRefresh.Text = "Cache Refresh Minutes (min 30):"
        '
        'btRefreshCache
        '
        Me.btRefreshCache.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btRefreshCache.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btRefreshCache.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.btRefreshCache.Image = My.Resources.Resources.nav_refresh1
        Me.btRefreshCache.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btRefreshCache.Location = New System.Drawing.Point(438, 17)
        Me.btRefreshCache.Name = "btRefreshCache"
        Me.btRefreshCache.Size = New System.Drawing.Size(219, 54)
        Me.btRefreshCache.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.btRefreshCache.TabIndex = 171
        Me.btRefreshCache.Text = "Refresh Ad Cache"
        '
        'tbADController
        '
        Me.tbADController.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tbADController.Border.Class = "TextBoxBorder"
        Me.tbADController.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbADController.DisabledBackColor = System.Drawing.Color.White
        Me.tbADController.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbADController.ForeColor = System.Drawing.Color.Black
        Me.tbADController.Location = New System.Drawing.Point(185, 17)
        Me.tbADController.Multiline = True
        Me.tbADController.Name = "tbADController"
        Me.tbADController.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbADController.Size = New System.Drawing.Size(243, 73)
        Me.tbADController.TabIndex = 176
        '
        'cbUseAdCacheOnly
        '
        Me.cbUseAdCacheOnly.AutoSize = True
        Me.cbUseAdCacheOnly.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cbUseAdCacheOnly.ForeColor = System.Drawing.Color.Black
        Me.cbUseAdCacheOnly.Location = New System.Drawing.Point(185, 124)
        Me.cbUseAdCacheOnly.Name = "cbUseAdCacheOnly"
        Me.cbUseAdCacheOnly.Size = New System.Drawing.Size(119, 17)
        Me.cbUseAdCacheOnly.TabIndex = 172
        Me.cbUseAdCacheOnly.Text = "Use only ADCache"
        Me.cbUseAdCacheOnly.UseVisualStyleBackColor = False
        '
        'LabelX29
        '
        Me.LabelX29.AutoSize = True
        Me.LabelX29.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX29.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX29.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX29.ForeColor = System.Drawing.Color.Black
        Me.LabelX29.Location = New System.Drawing.Point(16, 17)
        Me.LabelX29.Name = "LabelX29"
        Me.LabelX29.Size = New System.Drawing.Size(133, 17)
        Me.LabelX29.TabIndex = 177
        Me.LabelX29.Text = "Active Directory Controller:"
        Me.LabelX29.WordWrap = True
        '
        'stiADCache
        '
        Me.stiADCache.AttachedControl = Me.SuperTabControlPanel1
        Me.stiADCache.GlobalItem = False
        Me.stiADCache.Name = "stiADCache"
        Me.stiADCache.Text = "Active Directory Cache"
        '
        'sHPnl1
        '
        Me.sHPnl1.DisabledBackColor = System.Drawing.Color.Empty
        Me.sHPnl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.sHPnl1.Location = New System.Drawing.Point(10, 377)
        Me.sHPnl1.Name = "sHPnl1"
        Me.sHPnl1.Size = New System.Drawing.Size(923, 10)
        Me.sHPnl1.TabIndex = 168
        '
        'SuperTabControl11
        '
        Me.SuperTabControl11.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl11.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.SuperTabControl11.ControlBox.MenuBox.Name = ""
    End Sub

End Class
