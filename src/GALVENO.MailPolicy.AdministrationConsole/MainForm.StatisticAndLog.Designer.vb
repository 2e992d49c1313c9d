Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart2()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        'numLogsMaxSize
        Me.numLogsMaxSize.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.numLogsMaxSize.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.numLogsMaxSize.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.numLogsMaxSize.ForeColor = System.Drawing.Color.Black
        Me.numLogsMaxSize.Increment = 100
        Me.numLogsMaxSize.Location = New System.Drawing.Point(739, 358)
        Me.numLogsMaxSize.MaxValue = 40000
        Me.numLogsMaxSize.MinValue = 0
        Me.numLogsMaxSize.Name = "numLogsMaxSize"
        Me.numLogsMaxSize.ShowUpDown = True
        Me.numLogsMaxSize.Size = New System.Drawing.Size(50, 22)
        Me.numLogsMaxSize.TabIndex = 174
        Me.numLogsMaxSize.Value = 3000
        'LabelX19
        Me.LabelX19.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX19.AutoSize = True
        Me.LabelX19.BackColor = System.Drawing.Color.Transparent
        Me.LabelX19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX19.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX19.ForeColor = System.Drawing.Color.Black
        Me.LabelX19.Location = New System.Drawing.Point(637, 361)
        Me.LabelX19.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX19.Name = "LabelX19"
        Me.LabelX19.Size = New System.Drawing.Size(96, 17)
        Me.LabelX19.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.LabelX19.TabIndex = 173
        Me.LabelX19.Text = "days.   Max log size"
        'numKeepLogs
        Me.numKeepLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.numKeepLogs.BackColor = System.Drawing.Color.White
        Me.numKeepLogs.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.numKeepLogs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.numKeepLogs.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.numKeepLogs.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.numKeepLogs.ForeColor = System.Drawing.Color.Black
        Me.numKeepLogs.Location = New System.Drawing.Point(581, 358)
        Me.numKeepLogs.MaxValue = 20000
        Me.numKeepLogs.MinValue = 1
        Me.numKeepLogs.Name = "numKeepLogs"
        Me.numKeepLogs.ShowUpDown = True
        Me.numKeepLogs.Size = New System.Drawing.Size(50, 22)
        Me.numKeepLogs.TabIndex = 172
        Me.numKeepLogs.Value = 3000
        'LabelX14
        Me.LabelX14.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX14.AutoSize = True
        Me.LabelX14.BackColor = System.Drawing.Color.Transparent
        Me.LabelX14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX14.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX14.ForeColor = System.Drawing.Color.Black
        Me.LabelX14.Location = New System.Drawing.Point(522, 361)
        Me.LabelX14.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX14.Name = "LabelX14"
        Me.LabelX14.Size = New System.Drawing.Size(53, 17)
        Me.LabelX14.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.LabelX14.TabIndex = 171
        Me.LabelX14.Text = "Keep logs:"
        'btOpenLogPath
        Me.btOpenLogPath.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btOpenLogPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btOpenLogPath.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btOpenLogPath.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btOpenLogPath.Image = CType(resources.GetObject("btOpenLogPath.Image"), System.Drawing.Image)
        Me.btOpenLogPath.Location = New System.Drawing.Point(393, 354)
        Me.btOpenLogPath.Name = "btOpenLogPath"
        Me.btOpenLogPath.Size = New System.Drawing.Size(123, 32)
        Me.btOpenLogPath.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btOpenLogPath.TabIndex = 23
        Me.btOpenLogPath.Text = "Logs..."
        'btClearLog
        Me.btClearLog.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btClearLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btClearLog.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btClearLog.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btClearLog.Image = CType(resources.GetObject("btClearLog.Image"), System.Drawing.Image)
        Me.btClearLog.Location = New System.Drawing.Point(135, 354)
        Me.btClearLog.Name = "btClearLog"
        Me.btClearLog.Size = New System.Drawing.Size(123, 32)
        Me.btClearLog.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btClearLog.TabIndex = 20
        Me.btClearLog.Text = "Clear Log"
        'btRefreshLog
        Me.btRefreshLog.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btRefreshLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btRefreshLog.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btRefreshLog.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btRefreshLog.Image = CType(resources.GetObject("btRefreshLog.Image"), System.Drawing.Image)
        Me.btRefreshLog.Location = New System.Drawing.Point(264, 354)
        Me.btRefreshLog.Name = "btRefreshLog"
        Me.btRefreshLog.Size = New System.Drawing.Size(123, 32)
        Me.btRefreshLog.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btRefreshLog.TabIndex = 21
        Me.btRefreshLog.Text = "Refresh"
        'logGrid
        Me.logGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.logGrid.BackColor = System.Drawing.Color.Transparent
        Me.logGrid.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.logGrid.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.logGrid.ForeColor = System.Drawing.Color.Black
        Me.logGrid.LicenseKey = "YOUR-SUPERGRID-LICENSE-KEY"
        Me.logGrid.Location = New System.Drawing.Point(0, 0)
        Me.logGrid.Name = "logGrid"
        Me.logGrid.PrimaryGrid.Caption.Text = "Application Log "
        Me.logGrid.PrimaryGrid.Caption.Visible = False
        Me.logGrid.PrimaryGrid.ColumnHeader.RowHeight = 20
        Me.logGrid.PrimaryGrid.ColumnHeader.Visible = False
        Me.logGrid.PrimaryGrid.Columns.Add(Me.GridColumn2)
        Me.logGrid.PrimaryGrid.Columns.Add(Me.GridColumn3)
        Me.logGrid.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.logGrid.PrimaryGrid.ShowColumnHeader = False
        Me.logGrid.PrimaryGrid.ShowRowHeaders = False
        Me.logGrid.Size = New System.Drawing.Size(940, 342)
        Me.logGrid.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.[Default]
        Me.logGrid.TabIndex = 22
        Me.logGrid.Text = "SuperGridControl1"
        'GridColumn2
        Me.GridColumn2.AllowEdit = False
        Me.GridColumn2.DataPropertyName = "Time"
        Me.GridColumn2.Width = 130
        'GridColumn3
        Me.GridColumn3.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.AllCells
        Me.GridColumn3.DataPropertyName = "Message"
        'btCopyLog
        Me.btCopyLog.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btCopyLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btCopyLog.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btCopyLog.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btCopyLog.Image = CType(resources.GetObject("btCopyLog.Image"), System.Drawing.Image)
        Me.btCopyLog.Location = New System.Drawing.Point(6, 354)
        Me.btCopyLog.Name = "btCopyLog"
        Me.btCopyLog.Size = New System.Drawing.Size(123, 32)
        Me.btCopyLog.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btCopyLog.TabIndex = 19
        Me.btCopyLog.Text = "Copy"
        'stiApplicationLog
        Me.stiApplicationLog.AttachedControl = Me.SuperTabControlPanel25
        Me.stiApplicationLog.GlobalItem = False
        Me.stiApplicationLog.Name = "stiApplicationLog"
        Me.stiApplicationLog.Text = "Application Log"
        'Panel9
        Me.Panel9.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel9.Location = New System.Drawing.Point(10, 179)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(940, 10)
        Me.Panel9.TabIndex = 143
        'SuperTabControl8
        Me.SuperTabControl8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl8.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl8.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl8.ControlBox.Name = ""
        Me.SuperTabControl8.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl8.ControlBox.MenuBox, Me.SuperTabControl8.ControlBox.CloseBox})
        Me.SuperTabControl8.ControlBox.Visible = False
        Me.SuperTabControl8.Controls.Add(Me.SuperTabControlPanel24)
        Me.SuperTabControl8.Dock = System.Windows.Forms.DockStyle.Top
        Me.SuperTabControl8.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl8.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl8.Name = "SuperTabControl8"
        Me.SuperTabControl8.ReorderTabsEnabled = True
        Me.SuperTabControl8.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl8.SelectedTabIndex = 0
        Me.SuperTabControl8.Size = New System.Drawing.Size(940, 169)
        Me.SuperTabControl8.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl8.TabIndex = 141
        Me.SuperTabControl8.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiStatisticInfo})
        Me.SuperTabControl8.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl8.Text = "SuperTabControl8"
        'SuperTabControlPanel24
        Me.SuperTabControlPanel24.Controls.Add(Me.Panel2)
        Me.SuperTabControlPanel24.Controls.Add(Me.btResetCounters)
        Me.SuperTabControlPanel24.Controls.Add(Me.Panel3)
        Me.SuperTabControlPanel24.Controls.Add(Me.Panel1)
        Me.SuperTabControlPanel24.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel24.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel24.Name = "SuperTabControlPanel24"
        Me.SuperTabControlPanel24.Size = New System.Drawing.Size(940, 141)
        Me.SuperTabControlPanel24.TabIndex = 1
        Me.SuperTabControlPanel24.TabItem = Me.stiStatisticInfo
        'Panel2
        Me.Panel2.Controls.Add(Me.lbSkippedHour)
        Me.Panel2.Controls.Add(Me.lbFailedHour)
        Me.Panel2.Controls.Add(Me.lbProcessedHour)
        Me.Panel2.Controls.Add(Me.LabelX15)
        Me.Panel2.Controls.Add(Me.LabelX18)
        Me.Panel2.Controls.Add(Me.LabelX24)
        Me.Panel2.Controls.Add(Me.LabelX28)
        Me.Panel2.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel2.Location = New System.Drawing.Point(6, 6)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(211, 88)
        Me.Panel2.TabIndex = 118
        'lbSkippedHour
        Me.lbSkippedHour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbSkippedHour.AutoSize = True
        Me.lbSkippedHour.BackColor = System.Drawing.Color.Transparent
        Me.lbSkippedHour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbSkippedHour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbSkippedHour.ForeColor = System.Drawing.Color.Black
        Me.lbSkippedHour.Location = New System.Drawing.Point(91, 61)
        Me.lbSkippedHour.Name = "lbSkippedHour"
        Me.lbSkippedHour.Size = New System.Drawing.Size(7, 17)
        Me.lbSkippedHour.TabIndex = 117
        Me.lbSkippedHour.Text = "-"
        'lbFailedHour
        Me.lbFailedHour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbFailedHour.AutoSize = True
        Me.lbFailedHour.BackColor = System.Drawing.Color.Transparent
        Me.lbFailedHour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbFailedHour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbFailedHour.ForeColor = System.Drawing.Color.Black
        Me.lbFailedHour.Location = New System.Drawing.Point(91, 44)
        Me.lbFailedHour.Name = "lbFailedHour"
        Me.lbFailedHour.Size = New System.Drawing.Size(7, 17)
        Me.lbFailedHour.TabIndex = 116
        Me.lbFailedHour.Text = "-"
        'lbProcessedHour
        Me.lbProcessedHour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbProcessedHour.AutoSize = True
        Me.lbProcessedHour.BackColor = System.Drawing.Color.Transparent
        Me.lbProcessedHour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbProcessedHour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbProcessedHour.ForeColor = System.Drawing.Color.Black
        Me.lbProcessedHour.Location = New System.Drawing.Point(91, 26)
        Me.lbProcessedHour.Name = "lbProcessedHour"
        Me.lbProcessedHour.Size = New System.Drawing.Size(7, 17)
        Me.lbProcessedHour.TabIndex = 115
        Me.lbProcessedHour.Text = "-"
        'LabelX15
        Me.LabelX15.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX15.AutoSize = True
        Me.LabelX15.BackColor = System.Drawing.Color.Transparent
        Me.LabelX15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX15.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX15.ForeColor = System.Drawing.Color.Black
        Me.LabelX15.Location = New System.Drawing.Point(9, 61)
        Me.LabelX15.Name = "LabelX15"
        Me.LabelX15.Size = New System.Drawing.Size(44, 17)
        Me.LabelX15.TabIndex = 114
        Me.LabelX15.Text = "Skipped:"
        'LabelX18
        Me.LabelX18.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX18.AutoSize = True
        Me.LabelX18.BackColor = System.Drawing.Color.Transparent
        Me.LabelX18.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX18.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX18.ForeColor = System.Drawing.Color.Black
        Me.LabelX18.Location = New System.Drawing.Point(9, 44)
        Me.LabelX18.Name = "LabelX18"
        Me.LabelX18.Size = New System.Drawing.Size(33, 17)
        Me.LabelX18.TabIndex = 113
        Me.LabelX18.Text = "Failed:"
        'LabelX24
        Me.LabelX24.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX24.AutoSize = True
        Me.LabelX24.BackColor = System.Drawing.Color.Transparent
        Me.LabelX24.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX24.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX24.ForeColor = System.Drawing.Color.Black
        Me.LabelX24.Location = New System.Drawing.Point(9, 26)
        Me.LabelX24.Name = "LabelX24"
        Me.LabelX24.Size = New System.Drawing.Size(54, 17)
        Me.LabelX24.TabIndex = 112
        Me.LabelX24.Text = "Processed:"
        'LabelX28
        Me.LabelX28.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX28.AutoSize = True
        Me.LabelX28.BackColor = System.Drawing.Color.Transparent
        Me.LabelX28.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX28.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelX28.ForeColor = System.Drawing.Color.Black
        Me.LabelX28.Location = New System.Drawing.Point(3, 7)
        Me.LabelX28.Name = "LabelX28"
        Me.LabelX28.Size = New System.Drawing.Size(139, 17)
        Me.LabelX28.TabIndex = 110
        Me.LabelX28.Text = "Emails processed last hour"
        'btResetCounters
        Me.btResetCounters.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btResetCounters.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btResetCounters.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.btResetCounters.Image = CType(resources.GetObject("btResetCounters.Image"), System.Drawing.Image)
        Me.btResetCounters.Location = New System.Drawing.Point(6, 100)
        Me.btResetCounters.Name = "btResetCounters"
        Me.btResetCounters.Size = New System.Drawing.Size(123, 32)
        Me.btResetCounters.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btResetCounters.TabIndex = 23
        Me.btResetCounters.Text = "Reset Counters"
        'Panel3
        Me.Panel3.Controls.Add(Me.lbSkipped24hour)
        Me.Panel3.Controls.Add(Me.lbFailed24hour)
        Me.Panel3.Controls.Add(Me.lbProcessed24hour)
        Me.Panel3.Controls.Add(Me.LabelX33)
        Me.Panel3.Controls.Add(Me.LabelX34)
        Me.Panel3.Controls.Add(Me.LabelX35)
        Me.Panel3.Controls.Add(Me.LabelX36)
        Me.Panel3.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel3.Location = New System.Drawing.Point(223, 6)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(211, 88)
        Me.Panel3.TabIndex = 140
        'lbSkipped24hour
        Me.lbSkipped24hour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbSkipped24hour.AutoSize = True
        Me.lbSkipped24hour.BackColor = System.Drawing.Color.Transparent
        Me.lbSkipped24hour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbSkipped24hour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbSkipped24hour.ForeColor = System.Drawing.Color.Black
        Me.lbSkipped24hour.Location = New System.Drawing.Point(91, 61)
        Me.lbSkipped24hour.Name = "lbSkipped24hour"
        Me.lbSkipped24hour.Size = New System.Drawing.Size(7, 17)
        Me.lbSkipped24hour.TabIndex = 117
        Me.lbSkipped24hour.Text = "-"
        'lbFailed24hour
        Me.lbFailed24hour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbFailed24hour.AutoSize = True
        Me.lbFailed24hour.BackColor = System.Drawing.Color.Transparent
        Me.lbFailed24hour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbFailed24hour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbFailed24hour.ForeColor = System.Drawing.Color.Black
        Me.lbFailed24hour.Location = New System.Drawing.Point(91, 44)
        Me.lbFailed24hour.Name = "lbFailed24hour"
        Me.lbFailed24hour.Size = New System.Drawing.Size(7, 17)
        Me.lbFailed24hour.TabIndex = 116
        Me.lbFailed24hour.Text = "-"
        'lbProcessed24hour
        Me.lbProcessed24hour.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbProcessed24hour.AutoSize = True
        Me.lbProcessed24hour.BackColor = System.Drawing.Color.Transparent
        Me.lbProcessed24hour.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbProcessed24hour.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbProcessed24hour.ForeColor = System.Drawing.Color.Black
        Me.lbProcessed24hour.Location = New System.Drawing.Point(91, 26)
        Me.lbProcessed24hour.Name = "lbProcessed24hour"
        Me.lbProcessed24hour.Size = New System.Drawing.Size(7, 17)
        Me.lbProcessed24hour.TabIndex = 115
        Me.lbProcessed24hour.Text = "-"
        'LabelX33
        Me.LabelX33.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX33.AutoSize = True
        Me.LabelX33.BackColor = System.Drawing.Color.Transparent
        Me.LabelX33.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX33.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX33.ForeColor = System.Drawing.Color.Black
        Me.LabelX33.Location = New System.Drawing.Point(9, 61)
        Me.LabelX33.Name = "LabelX33"
        Me.LabelX33.Size = New System.Drawing.Size(44, 17)
        Me.LabelX33.TabIndex = 114
        Me.LabelX33.Text = "Skipped:"
        'LabelX34
        Me.LabelX34.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX34.AutoSize = True
        Me.LabelX34.BackColor = System.Drawing.Color.Transparent
        Me.LabelX34.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX34.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX34.ForeColor = System.Drawing.Color.Black
        Me.LabelX34.Location = New System.Drawing.Point(9, 44)
        Me.LabelX34.Name = "LabelX34"
        Me.LabelX34.Size = New System.Drawing.Size(33, 17)
        Me.LabelX34.TabIndex = 113
        Me.LabelX34.Text = "Failed:"
        'LabelX35
        Me.LabelX35.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX35.AutoSize = True
        Me.LabelX35.BackColor = System.Drawing.Color.Transparent
        Me.LabelX35.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX35.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX35.ForeColor = System.Drawing.Color.Black
        Me.LabelX35.Location = New System.Drawing.Point(9, 26)
        Me.LabelX35.Name = "LabelX35"
        Me.LabelX35.Size = New System.Drawing.Size(54, 17)
        Me.LabelX35.TabIndex = 112
        Me.LabelX35.Text = "Processed:"
        'LabelX36
        Me.LabelX36.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX36.AutoSize = True
        Me.LabelX36.BackColor = System.Drawing.Color.Transparent
        Me.LabelX36.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX36.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelX36.ForeColor = System.Drawing.Color.Black
        Me.LabelX36.Location = New System.Drawing.Point(3, 7)
        Me.LabelX36.Name = "LabelX36"
        Me.LabelX36.Size = New System.Drawing.Size(159, 17)
        Me.LabelX36.TabIndex = 110
        Me.LabelX36.Text = "Emails processed last 24 hours"
        'Panel1
        Me.Panel1.Controls.Add(Me.lbSkippedAll)
        Me.Panel1.Controls.Add(Me.lbFailedAll)
        Me.Panel1.Controls.Add(Me.lbProcessedAll)
        Me.Panel1.Controls.Add(Me.LabelX12)
        Me.Panel1.Controls.Add(Me.LabelX11)
        Me.Panel1.Controls.Add(Me.LabelX10)
        Me.Panel1.Controls.Add(Me.LabelX9)
        Me.Panel1.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel1.Location = New System.Drawing.Point(440, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(211, 88)
        Me.Panel1.TabIndex = 115
        'lbSkippedAll
        Me.lbSkippedAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbSkippedAll.AutoSize = True
        Me.lbSkippedAll.BackColor = System.Drawing.Color.Transparent
        Me.lbSkippedAll.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbSkippedAll.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbSkippedAll.ForeColor = System.Drawing.Color.Black
        Me.lbSkippedAll.Location = New System.Drawing.Point(91, 61)
        Me.lbSkippedAll.Name = "lbSkippedAll"
        Me.lbSkippedAll.Size = New System.Drawing.Size(7, 17)
        Me.lbSkippedAll.TabIndex = 117
        Me.lbSkippedAll.Text = "-"
        'lbFailedAll
        Me.lbFailedAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbFailedAll.AutoSize = True
        Me.lbFailedAll.BackColor = System.Drawing.Color.Transparent
        Me.lbFailedAll.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbFailedAll.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbFailedAll.ForeColor = System.Drawing.Color.Black
        Me.lbFailedAll.Location = New System.Drawing.Point(91, 44)
        Me.lbFailedAll.Name = "lbFailedAll"
        Me.lbFailedAll.Size = New System.Drawing.Size(7, 17)
        Me.lbFailedAll.TabIndex = 116
        Me.lbFailedAll.Text = "-"
        'lbProcessedAll
        Me.lbProcessedAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbProcessedAll.AutoSize = True
        Me.lbProcessedAll.BackColor = System.Drawing.Color.Transparent
        Me.lbProcessedAll.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbProcessedAll.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbProcessedAll.ForeColor = System.Drawing.Color.Black
        Me.lbProcessedAll.Location = New System.Drawing.Point(91, 26)
        Me.lbProcessedAll.Name = "lbProcessedAll"
        Me.lbProcessedAll.Size = New System.Drawing.Size(7, 17)
        Me.lbProcessedAll.TabIndex = 115
        Me.lbProcessedAll.Text = "-"
        'LabelX12
        Me.LabelX12.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX12.AutoSize = True
        Me.LabelX12.BackColor = System.Drawing.Color.Transparent
        Me.LabelX12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX12.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX12.ForeColor = System.Drawing.Color.Black
        Me.LabelX12.Location = New System.Drawing.Point(9, 61)
        Me.LabelX12.Name = "LabelX12"
        Me.LabelX12.Size = New System.Drawing.Size(44, 17)
        Me.LabelX12.TabIndex = 114
        Me.LabelX12.Text = "Skipped:"
        'LabelX11
        Me.LabelX11.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX11.AutoSize = True
        Me.LabelX11.BackColor = System.Drawing.Color.Transparent
        Me.LabelX11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX11.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX11.ForeColor = System.Drawing.Color.Black
        Me.LabelX11.Location = New System.Drawing.Point(9, 44)
        Me.LabelX11.Name = "LabelX11"
        Me.LabelX11.Size = New System.Drawing.Size(33, 17)
        Me.LabelX11.TabIndex = 113
        Me.LabelX11.Text = "Failed:"
        'LabelX10
        Me.LabelX10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX10.AutoSize = True
        Me.LabelX10.BackColor = System.Drawing.Color.Transparent
        Me.LabelX10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX10.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX10.ForeColor = System.Drawing.Color.Black
        Me.LabelX10.Location = New System.Drawing.Point(9, 26)
        Me.LabelX10.Name = "LabelX10"
        Me.LabelX10.Size = New System.Drawing.Size(54, 17)
        Me.LabelX10.TabIndex = 112
        Me.LabelX10.Text = "Processed:"
        'LabelX9
        Me.LabelX9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelX9.AutoSize = True
        Me.LabelX9.BackColor = System.Drawing.Color.Transparent
        Me.LabelX9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX9.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelX9.ForeColor = System.Drawing.Color.Black
        Me.LabelX9.Location = New System.Drawing.Point(3, 7)
        Me.LabelX9.Name = "LabelX9"
        Me.LabelX9.Size = New System.Drawing.Size(163, 17)
        Me.LabelX9.TabIndex = 110
        Me.LabelX9.Text = "Emails processed by MailPolicy"
        'stiStatisticInfo
        Me.stiStatisticInfo.AttachedControl = Me.SuperTabControlPanel24
        Me.stiStatisticInfo.GlobalItem = False
        Me.stiStatisticInfo.Name = "stiStatisticInfo"
        Me.stiStatisticInfo.Text = "Statistic Information"
        'SideNavPanel8
        Me.SideNavPanel8.AutoScroll = True
        Me.SideNavPanel8.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel8.Controls.Add(Me.stiExtendSettings)
        Me.SideNavPanel8.Controls.Add(Me.Panel10)
        Me.SideNavPanel8.Controls.Add(Me.stiAdminPassword)
        Me.SideNavPanel8.Controls.Add(Me.sHPnl4)
        Me.SideNavPanel8.Controls.Add(Me.SuperTabControl6)
        Me.SideNavPanel8.Controls.Add(Me.Panel11)
        Me.SideNavPanel8.Controls.Add(Me.stiGeneralSettings)
        Me.SideNavPanel8.Controls.Add(Me.sHPnl2)
        Me.SideNavPanel8.Controls.Add(Me.stiADCacheContainer)
        Me.SideNavPanel8.Controls.Add(Me.sHPnl1)
        Me.SideNavPanel8.Controls.Add(Me.SuperTabControl11)
        Me.SideNavPanel8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel8.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel8.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel8.Name = "SideNavPanel8"
        Me.SideNavPanel8.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel8.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel8.TabIndex = 30
        'stiExtendSettings
        Me.stiExtendSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.stiExtendSettings.ControlBox.CloseBox.Name = ""
        Me.stiExtendSettings.ControlBox.MenuBox.Name = ""
        Me.stiExtendSettings.ControlBox.Name = ""
        Me.stiExtendSettings.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiExtendSettings.ControlBox.MenuBox, Me.stiExtendSettings.ControlBox.CloseBox})
        Me.stiExtendSettings.ControlBox.Visible = False
        Me.stiExtendSettings.Controls.Add(Me.SuperTabControlPanel4)
        Me.stiExtendSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.stiExtendSettings.ForeColor = System.Drawing.Color.Black
        Me.stiExtendSettings.Location = New System.Drawing.Point(10, 994)
        Me.stiExtendSettings.Name = "stiExtendSettings"
        Me.stiExtendSettings.ReorderTabsEnabled = True
        Me.stiExtendSettings.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.stiExtendSettings.SelectedTabIndex = 0
        Me.stiExtendSettings.Size = New System.Drawing.Size(923, 354)
        Me.stiExtendSettings.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.stiExtendSettings.TabIndex = 172
        Me.stiExtendSettings.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiExtendSet})
        Me.stiExtendSettings.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.stiExtendSettings.Text = "SuperTabControl12"
        'SuperTabControlPanel4
        Me.SuperTabControlPanel4.Controls.Add(Me.LabelX31)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbMaxProcessTime)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblMaxPTime)
        Me.SuperTabControlPanel4.Controls.Add(Me.cbUseCISignXMLfromDisclaimerPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.LabelX7)
        Me.SuperTabControlPanel4.Controls.Add(Me.bnChangeSettingsPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.bnChangeDisclaimerPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.lbInfoSettingsPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.lbInfoDisclaimerPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblextendSettingsInfo)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbSubmissionQueues)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblSettingsPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblSubmissionQueues)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbDisclaimerPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbMaxQueue)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblDisclaimerPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbMinQueue)
        Me.SuperTabControlPanel4.Controls.Add(Me.tbSettingsPath)
        Me.SuperTabControlPanel4.Controls.Add(Me.LabelX21)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblParallelProcesses)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblMinTCount)
        Me.SuperTabControlPanel4.Controls.Add(Me.numProcesses)
        Me.SuperTabControlPanel4.Controls.Add(Me.LabelX17)
        Me.SuperTabControlPanel4.Controls.Add(Me.cbSkipMessages)
        Me.SuperTabControlPanel4.Controls.Add(Me.lblMaxTCount)
        Me.SuperTabControlPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel4.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel4.Name = "SuperTabControlPanel4"
        Me.SuperTabControlPanel4.Size = New System.Drawing.Size(923, 326)
        Me.SuperTabControlPanel4.TabIndex = 0
        Me.SuperTabControlPanel4.TabItem = Me.stiExtendSet
        'LabelX31
        Me.LabelX31.AutoSize = True
        Me.LabelX31.BackColor = System.Drawing.Color.Transparent
        Me.LabelX31.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX31.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX31.ForeColor = System.Drawing.Color.Black
        Me.LabelX31.Location = New System.Drawing.Point(267, 294)
        Me.LabelX31.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX31.Name = "LabelX31"
        Me.LabelX31.Size = New System.Drawing.Size(21, 17)
        Me.LabelX31.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.LabelX31.TabIndex = 182
        Me.LabelX31.Text = "(85)"
        'tbMaxProcessTime
        Me.tbMaxProcessTime.BackColor = System.Drawing.Color.White
        Me.tbMaxProcessTime.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.tbMaxProcessTime.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbMaxProcessTime.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.tbMaxProcessTime.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbMaxProcessTime.ForeColor = System.Drawing.Color.Black
        Me.tbMaxProcessTime.Location = New System.Drawing.Point(185, 294)
        Me.tbMaxProcessTime.MaxValue = 300
        Me.tbMaxProcessTime.MinValue = 85
        Me.tbMaxProcessTime.Name = "tbMaxProcessTime"
        Me.tbMaxProcessTime.ShowUpDown = True
        Me.tbMaxProcessTime.Size = New System.Drawing.Size(76, 22)
        Me.tbMaxProcessTime.TabIndex = 181
        Me.tbMaxProcessTime.Value = 85
        'lblMaxPTime
        Me.lblMaxPTime.AutoSize = True
        Me.lblMaxPTime.BackColor = System.Drawing.Color.Transparent
        Me.lblMaxPTime.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblMaxPTime.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblMaxPTime.ForeColor = System.Drawing.Color.Black
        Me.lblMaxPTime.Location = New System.Drawing.Point(16, 295)
        Me.lblMaxPTime.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblMaxPTime.Name = "lblMaxPTime"
        Me.lblMaxPTime.Size = New System.Drawing.Size(111, 17)
        Me.lblMaxPTime.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.lblMaxPTime.TabIndex = 180
        Me.lblMaxPTime.Text = "Max process time, sec:"
        'cbUseCISignXMLfromDisclaimerPath
        Me.cbUseCISignXMLfromDisclaimerPath.AutoSize = True
        Me.cbUseCISignXMLfromDisclaimerPath.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cbUseCISignXMLfromDisclaimerPath.ForeColor = System.Drawing.Color.Black
        Me.cbUseCISignXMLfromDisclaimerPath.Location = New System.Drawing.Point(185, 98)
        Me.cbUseCISignXMLfromDisclaimerPath.Name = "cbUseCISignXMLfromDisclaimerPath"
        Me.cbUseCISignXMLfromDisclaimerPath.Size = New System.Drawing.Size(395, 17)
        Me.cbUseCISignXMLfromDisclaimerPath.TabIndex = 179
        Me.cbUseCISignXMLfromDisclaimerPath.Text = "Use GALVENO-Sign.xml (Settings) from Disclaimer-Path instead  of Settings-Path"
        Me.cbUseCISignXMLfromDisclaimerPath.UseVisualStyleBackColor = False
        'LabelX7
        Me.LabelX7.AutoSize = True
        Me.LabelX7.BackColor = System.Drawing.Color.Transparent
        Me.LabelX7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX7.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.LabelX7.ForeColor = System.Drawing.Color.Black
        Me.LabelX7.Location = New System.Drawing.Point(267, 180)
        Me.LabelX7.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelX7.Name = "LabelX7"
        Me.LabelX7.Size = New System.Drawing.Size(15, 17)
        Me.LabelX7.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.LabelX7.TabIndex = 178
        Me.LabelX7.Text = "(4)"
        'bnChangeSettingsPath
        Me.bnChangeSettingsPath.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnChangeSettingsPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bnChangeSettingsPath.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.bnChangeSettingsPath.Location = New System.Drawing.Point(442, 149)
        Me.bnChangeSettingsPath.Name = "bnChangeSettingsPath"
        Me.bnChangeSettingsPath.Size = New System.Drawing.Size(122, 23)
        Me.bnChangeSettingsPath.TabIndex = 177
        Me.bnChangeSettingsPath.Text = "Apply"
        'bnChangeDisclaimerPath
        Me.bnChangeDisclaimerPath.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnChangeDisclaimerPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bnChangeDisclaimerPath.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.bnChangeDisclaimerPath.Location = New System.Drawing.Point(442, 67)
        Me.bnChangeDisclaimerPath.Name = "bnChangeDisclaimerPath"
        Me.bnChangeDisclaimerPath.Size = New System.Drawing.Size(122, 23)
        Me.bnChangeDisclaimerPath.TabIndex = 176
        Me.bnChangeDisclaimerPath.Text = "Apply"
        'lbInfoSettingsPath
        Me.lbInfoSettingsPath.AutoSize = True
        Me.lbInfoSettingsPath.BackColor = System.Drawing.Color.Transparent
        Me.lbInfoSettingsPath.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbInfoSettingsPath.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbInfoSettingsPath.ForeColor = System.Drawing.Color.Black
        Me.lbInfoSettingsPath.Location = New System.Drawing.Point(185, 125)
        Me.lbInfoSettingsPath.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lbInfoSettingsPath.Name = "lbInfoSettingsPath"
        Me.lbInfoSettingsPath.Size = New System.Drawing.Size(24, 17)
        Me.lbInfoSettingsPath.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.lbInfoSettingsPath.TabIndex = 175
        Me.lbInfoSettingsPath.Text = "Path"
        'lbInfoDisclaimerPath
        Me.lbInfoDisclaimerPath.AutoSize = True
        Me.lbInfoDisclaimerPath.BackColor = System.Drawing.Color.Transparent
        Me.lbInfoDisclaimerPath.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbInfoDisclaimerPath.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lbInfoDisclaimerPath.ForeColor = System.Drawing.Color.Black
        Me.lbInfoDisclaimerPath.Location = New System.Drawing.Point(185, 43)
        Me.lbInfoDisclaimerPath.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lbInfoDisclaimerPath.Name = "lbInfoDisclaimerPath"
        Me.lbInfoDisclaimerPath.Size = New System.Drawing.Size(24, 17)
        Me.lbInfoDisclaimerPath.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.lbInfoDisclaimerPath.TabIndex = 174
        Me.lbInfoDisclaimerPath.Text = "Path"
        'lblextendSettingsInfo
        Me.lblextendSettingsInfo.AutoSize = True
        Me.lblextendSettingsInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblextendSettingsInfo.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblextendSettingsInfo.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblextendSettingsInfo.ForeColor = System.Drawing.Color.Black
        Me.lblextendSettingsInfo.Location = New System.Drawing.Point(13, 17)
        Me.lblextendSettingsInfo.Name = "lblextendSettingsInfo"
        Me.lblextendSettingsInfo.Size = New System.Drawing.Size(366, 17)
        Me.lblextendSettingsInfo.TabIndex = 173
        Me.lblextendSettingsInfo.Text = "These settings are essential. Do not change it without having a reason."
        'tbSubmissionQueues
        Me.tbSubmissionQueues.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSubmissionQueues.BackColor = System.Drawing.Color.White
        Me.tbSubmissionQueues.Border.Class = "TextBoxBorder"
        Me.tbSubmissionQueues.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbSubmissionQueues.DisabledBackColor = System.Drawing.Color.White
        Me.tbSubmissionQueues.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.tbSubmissionQueues.ForeColor = System.Drawing.Color.Black
    End Sub

End Class
