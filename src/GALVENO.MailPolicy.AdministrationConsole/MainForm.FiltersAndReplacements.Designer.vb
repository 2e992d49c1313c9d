Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart7()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Dim Padding25 As DevComponents.DotNetBar.SuperGrid.Style.Padding = New DevComponents.DotNetBar.SuperGrid.Style.Padding
        Me.sPnl2.Dock = System.Windows.Forms.DockStyle.Left
        Me.sPnl2.Location = New System.Drawing.Point(287, 10)
        Me.sPnl2.Name = "sPnl2"
        Me.sPnl2.Size = New System.Drawing.Size(10, 602)
        Me.sPnl2.TabIndex = 164
        '
        'SuperTabControl5
        '
        Me.SuperTabControl5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl5.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl5.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl5.ControlBox.Name = ""
        Me.SuperTabControl5.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl5.ControlBox.MenuBox, Me.SuperTabControl5.ControlBox.CloseBox})
        Me.SuperTabControl5.ControlBox.Visible = False
        Me.SuperTabControl5.Controls.Add(Me.SuperTabControlPanel21)
        Me.SuperTabControl5.Dock = System.Windows.Forms.DockStyle.Left
        Me.SuperTabControl5.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl5.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl5.Name = "SuperTabControl5"
        Me.SuperTabControl5.ReorderTabsEnabled = True
        Me.SuperTabControl5.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl5.SelectedTabIndex = 0
        Me.SuperTabControl5.Size = New System.Drawing.Size(277, 602)
        Me.SuperTabControl5.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl5.TabIndex = 162
        Me.SuperTabControl5.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiUserFilterLeft})
        Me.SuperTabControl5.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl5.Text = "SuperTabControl5"
        '
        'SuperTabControlPanel21
        '
        Me.SuperTabControlPanel21.Controls.Add(Me.userFilterGrid)
        Me.SuperTabControlPanel21.Controls.Add(Me.Panel5)
        Me.SuperTabControlPanel21.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel21.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel21.Name = "SuperTabControlPanel21"
        Me.SuperTabControlPanel21.Size = New System.Drawing.Size(277, 577)
        Me.SuperTabControlPanel21.TabIndex = 1
        Me.SuperTabControlPanel21.TabItem = Me.stiUserFilterLeft
        '
        'userFilterGrid
        '
        Me.userFilterGrid.BackColor = System.Drawing.Color.Transparent
        Me.userFilterGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.userFilterGrid.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.userFilterGrid.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.userFilterGrid.ForeColor = System.Drawing.Color.Black
        Me.userFilterGrid.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.userFilterGrid.Location = New System.Drawing.Point(0, 55)
        Me.userFilterGrid.Name = "userFilterGrid"
        Me.userFilterGrid.PrimaryGrid.ActiveRowIndicatorStyle = DevComponents.DotNetBar.SuperGrid.ActiveRowIndicatorStyle.None
        Me.userFilterGrid.PrimaryGrid.AutoGenerateColumns = False
        Me.userFilterGrid.PrimaryGrid.AutoSelectDeleteBoundRows = False
        Me.userFilterGrid.PrimaryGrid.AutoSelectNewBoundRows = False
        Me.userFilterGrid.PrimaryGrid.Caption.Text = "User-Filter"
        Me.userFilterGrid.PrimaryGrid.Caption.Visible = False
        Me.userFilterGrid.PrimaryGrid.CellDragBehavior = DevComponents.DotNetBar.SuperGrid.CellDragBehavior.[Default]
        Me.userFilterGrid.PrimaryGrid.ColumnHeader.FilterImageVisibility = DevComponents.DotNetBar.SuperGrid.ImageVisibility.NotSet
        Me.userFilterGrid.PrimaryGrid.ColumnHeader.RowHeight = 20
        Me.userFilterGrid.PrimaryGrid.ColumnHeader.Visible = False
        Me.userFilterGrid.PrimaryGrid.Columns.Add(Me.GridColumn1)
        Me.userFilterGrid.PrimaryGrid.DefaultVisualStyles.CellStyles.[ReadOnly].TextColor = System.Drawing.Color.Black
        Me.userFilterGrid.PrimaryGrid.EnableSelectionBuffering = False
        Me.userFilterGrid.PrimaryGrid.ExpandButtonType = DevComponents.DotNetBar.SuperGrid.ExpandButtonType.None
        Me.userFilterGrid.PrimaryGrid.GridLines = DevComponents.DotNetBar.SuperGrid.GridLines.Horizontal
        Me.userFilterGrid.PrimaryGrid.GroupRowHeaderVisibility = DevComponents.DotNetBar.SuperGrid.RowHeaderVisibility.ActiveRowPointer
        Me.userFilterGrid.PrimaryGrid.IndentGroups = False
        Me.userFilterGrid.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.First
        Me.userFilterGrid.PrimaryGrid.MultiSelect = False
        Me.userFilterGrid.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.userFilterGrid.PrimaryGrid.ShowColumnHeader = False
        Me.userFilterGrid.PrimaryGrid.ShowRowDirtyMarker = False
        Me.userFilterGrid.PrimaryGrid.ShowRowHeaders = False
        Me.userFilterGrid.Size = New System.Drawing.Size(277, 522)
        Me.userFilterGrid.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.[Default]
        Me.userFilterGrid.TabIndex = 17
        Me.userFilterGrid.Text = "SuperGridControl3"
        '
        'GridColumn1
        '
        Me.GridColumn1.AllowEdit = False
        Me.GridColumn1.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
        Padding25.Left = 10
        Me.GridColumn1.CellStyles.Default.Margin = Padding25
        Me.GridColumn1.DataPropertyName = "Name"
        Me.GridColumn1.ReadOnly = True
        Me.GridColumn1.SortCycle = DevComponents.DotNetBar.SuperGrid.SortCycle.AscDesc
        Me.GridColumn1.SortIndicator = DevComponents.DotNetBar.SuperGrid.SortIndicator.Ascending
        '
        'Panel5
        '
        Me.Panel5.CanvasColor = System.Drawing.SystemColors.Control
        Me.Panel5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.Panel5.Controls.Add(Me.btEditUserFilter)
        Me.Panel5.Controls.Add(Me.btAddUserFilter)
        Me.Panel5.Controls.Add(Me.btDeleteUserFilter)
        Me.Panel5.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(277, 55)
        Me.Panel5.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.Panel5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.Panel5.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.Panel5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.Panel5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.Panel5.Style.GradientAngle = 90
        Me.Panel5.TabIndex = 19
        '
        'btEditUserFilter
        '
        Me.btEditUserFilter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btEditUserFilter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btEditUserFilter.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btEditUserFilter.Image = CType(resources.GetObject("btEditUserFilter.Image"), System.Drawing.Image)
        Me.btEditUserFilter.Location = New System.Drawing.Point(246, 4)
        Me.btEditUserFilter.Name = "btEditUserFilter"
        Me.btEditUserFilter.Size = New System.Drawing.Size(24, 24)
        Me.btEditUserFilter.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btEditUserFilter.TabIndex = 16
        Me.btEditUserFilter.Tooltip = "edit userfilter"
        '
        'btAddUserFilter
        '
        Me.btAddUserFilter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btAddUserFilter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btAddUserFilter.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btAddUserFilter.Image = CType(resources.GetObject("btAddUserFilter.Image"), System.Drawing.Image)
        Me.btAddUserFilter.Location = New System.Drawing.Point(194, 4)
        Me.btAddUserFilter.Name = "btAddUserFilter"
        Me.btAddUserFilter.Size = New System.Drawing.Size(24, 24)
        Me.btAddUserFilter.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btAddUserFilter.TabIndex = 14
        Me.btAddUserFilter.Tooltip = "add userfilter"
        '
        'btDeleteUserFilter
        '
        Me.btDeleteUserFilter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btDeleteUserFilter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btDeleteUserFilter.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btDeleteUserFilter.Image = CType(resources.GetObject("btDeleteUserFilter.Image"), System.Drawing.Image)
        Me.btDeleteUserFilter.Location = New System.Drawing.Point(220, 4)
        Me.btDeleteUserFilter.Name = "btDeleteUserFilter"
        Me.btDeleteUserFilter.Size = New System.Drawing.Size(24, 24)
        Me.btDeleteUserFilter.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btDeleteUserFilter.TabIndex = 15
        Me.btDeleteUserFilter.Tooltip = "delete selected userfilter"
        '
        'stiUserFilterLeft
        '
        Me.stiUserFilterLeft.AttachedControl = Me.SuperTabControlPanel21
        Me.stiUserFilterLeft.GlobalItem = False
        Me.stiUserFilterLeft.Name = "stiUserFilterLeft"
        Me.stiUserFilterLeft.Text = "User Filter"
        '
        'SideNavPanel7
        '
        Me.SideNavPanel7.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel7.Controls.Add(Me.SuperTabControl14)
        Me.SideNavPanel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel7.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel7.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel7.Name = "SideNavPanel7"
        Me.SideNavPanel7.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel7.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel7.TabIndex = 26
        Me.SideNavPanel7.Visible = False
        '
        'SuperTabControl14
        '
        Me.SuperTabControl14.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl14.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl14.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl14.ControlBox.Name = ""
        Me.SuperTabControl14.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl14.ControlBox.MenuBox, Me.SuperTabControl14.ControlBox.CloseBox})
        Me.SuperTabControl14.ControlBox.Visible = False
        Me.SuperTabControl14.Controls.Add(Me.SuperTabControlPanel30)
        Me.SuperTabControl14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControl14.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl14.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl14.Name = "SuperTabControl14"
        Me.SuperTabControl14.ReorderTabsEnabled = True
        Me.SuperTabControl14.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl14.SelectedTabIndex = 0
        Me.SuperTabControl14.Size = New System.Drawing.Size(940, 602)
        Me.SuperTabControl14.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl14.TabIndex = 164
        Me.SuperTabControl14.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiRegistration})
        Me.SuperTabControl14.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        '
        'SuperTabControlPanel30
        '
        Me.SuperTabControlPanel30.Controls.Add(Me.lblSerialInfo)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label1)
        Me.SuperTabControlPanel30.Controls.Add(Me.lbRegisterStatus)
        Me.SuperTabControlPanel30.Controls.Add(Me.lbMode)
        Me.SuperTabControlPanel30.Controls.Add(Me.cbProductType)
        Me.SuperTabControlPanel30.Controls.Add(Me.tbSerial)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label2)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label6)
        Me.SuperTabControlPanel30.Controls.Add(Me.nudMaintenance)
        Me.SuperTabControlPanel30.Controls.Add(Me.btApply)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label3)
        Me.SuperTabControlPanel30.Controls.Add(Me.tbUserQuantity)
        Me.SuperTabControlPanel30.Controls.Add(Me.dtDate)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label4)
        Me.SuperTabControlPanel30.Controls.Add(Me.Label5)
        Me.SuperTabControlPanel30.Controls.Add(Me.tbUser)
        Me.SuperTabControlPanel30.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel30.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel30.Name = "SuperTabControlPanel30"
        Me.SuperTabControlPanel30.Size = New System.Drawing.Size(940, 577)
        Me.SuperTabControlPanel30.TabIndex = 1
        Me.SuperTabControlPanel30.TabItem = Me.stiRegistration
        '
        'lblSerialInfo
        '
        Me.lblSerialInfo.AutoSize = True
        Me.lblSerialInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblSerialInfo.ForeColor = System.Drawing.Color.Black
        Me.lblSerialInfo.Location = New System.Drawing.Point(102, 218)
        Me.lblSerialInfo.Name = "lblSerialInfo"
        Me.lblSerialInfo.Size = New System.Drawing.Size(207, 13)
        Me.lblSerialInfo.TabIndex = 161
        Me.lblSerialInfo.Text = "11111-22222-33333-44444-55555-66666"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(18, 91)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 17)
        Me.Label1.TabIndex = 160
        Me.Label1.Text = "Username:"
        '
        'lbRegisterStatus
        '
        Me.lbRegisterStatus.AutoSize = True
        Me.lbRegisterStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lbRegisterStatus.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbRegisterStatus.ForeColor = System.Drawing.Color.Black
        Me.lbRegisterStatus.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lbRegisterStatus.Location = New System.Drawing.Point(21, 335)
        Me.lbRegisterStatus.Name = "lbRegisterStatus"
        Me.lbRegisterStatus.Size = New System.Drawing.Size(129, 17)
        Me.lbRegisterStatus.TabIndex = 159
        Me.lbRegisterStatus.Text = "DEMO/Registered Version"
        '
        'lbMode
        '
        Me.lbMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbMode.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lbMode.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbMode.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.lbMode.ForeColor = System.Drawing.Color.Black
        Me.lbMode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lbMode.Location = New System.Drawing.Point(21, 17)
        Me.lbMode.Name = "lbMode"
        Me.lbMode.Size = New System.Drawing.Size(835, 54)
        Me.lbMode.TabIndex = 32
        Me.lbMode.Text = "Trial User"
        '
        'cbProductType
        '
        Me.cbProductType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbProductType.ForeColor = System.Drawing.Color.Black
        Me.cbProductType.FormattingEnabled = True
        Me.cbProductType.Items.AddRange(New Object() {"GALVENO-Mail-Policy", "GALVENO-Archive", "GALVENO-Sign"})
        Me.cbProductType.Location = New System.Drawing.Point(105, 243)
        Me.cbProductType.Name = "cbProductType"
        Me.cbProductType.Size = New System.Drawing.Size(350, 21)
        Me.cbProductType.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.cbProductType.TabIndex = 5
        '
        'tbSerial
        '
        Me.tbSerial.BackColor = System.Drawing.Color.White
        Me.tbSerial.Border.Class = "TextBoxBorder"
        Me.tbSerial.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbSerial.DisabledBackColor = System.Drawing.Color.White
        Me.tbSerial.ForeColor = System.Drawing.Color.Black
        Me.tbSerial.Location = New System.Drawing.Point(105, 193)
        Me.tbSerial.Name = "tbSerial"
        Me.tbSerial.Size = New System.Drawing.Size(350, 22)
        Me.tbSerial.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(18, 198)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(31, 17)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Serial:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label6.Location = New System.Drawing.Point(18, 248)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 17)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "Product type:"
        '
        'nudMaintenance
        '
        Me.nudMaintenance.BackColor = System.Drawing.Color.White
        Me.nudMaintenance.ForeColor = System.Drawing.Color.Black
        Me.nudMaintenance.Location = New System.Drawing.Point(105, 167)
        Me.nudMaintenance.Name = "nudMaintenance"
        Me.nudMaintenance.Size = New System.Drawing.Size(139, 22)
        Me.nudMaintenance.TabIndex = 3
        '
        'btApply
        '
        Me.btApply.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btApply.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btApply.Image = CType(resources.GetObject("btApply.Image"), System.Drawing.Image)
        Me.btApply.Location = New System.Drawing.Point(243, 273)
        Me.btApply.Name = "btApply"
        Me.btApply.Size = New System.Drawing.Size(212, 32)
        Me.btApply.TabIndex = 8
        Me.btApply.Text = "Apply registration"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(18, 120)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 17)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "User Quantity:"
        '
        'tbUserQuantity
        '
        Me.tbUserQuantity.BackColor = System.Drawing.Color.White
        Me.tbUserQuantity.ForeColor = System.Drawing.Color.Black
        Me.tbUserQuantity.Location = New System.Drawing.Point(105, 115)
        Me.tbUserQuantity.Mask = "00000"
        Me.tbUserQuantity.Name = "tbUserQuantity"
        Me.tbUserQuantity.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.tbUserQuantity.Size = New System.Drawing.Size(139, 22)
        Me.tbUserQuantity.TabIndex = 1
        Me.tbUserQuantity.ValidatingType = GetType(Integer)
        '
        'dtDate
        '
        Me.dtDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.dtDate.ForeColor = System.Drawing.Color.Black
        Me.dtDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtDate.Location = New System.Drawing.Point(105, 141)
        Me.dtDate.Name = "dtDate"
        Me.dtDate.Size = New System.Drawing.Size(139, 22)
        Me.dtDate.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label4.Location = New System.Drawing.Point(18, 145)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(28, 17)
        Me.Label4.TabIndex = 30
        Me.Label4.Text = "Date:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label5.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(18, 171)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 17)
        Me.Label5.TabIndex = 31
        Me.Label5.Text = "Maintenance:"
        '
        'tbUser
        '
        Me.tbUser.BackColor = System.Drawing.Color.White
        Me.tbUser.Border.Class = "TextBoxBorder"
        Me.tbUser.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tbUser.DisabledBackColor = System.Drawing.Color.White
        Me.tbUser.ForeColor = System.Drawing.Color.Black
        Me.tbUser.Location = New System.Drawing.Point(105, 89)
        Me.tbUser.Name = "tbUser"
        Me.tbUser.Size = New System.Drawing.Size(350, 22)
        Me.tbUser.TabIndex = 0
        '
        'stiRegistration
        '
        Me.stiRegistration.AttachedControl = Me.SuperTabControlPanel30
        Me.stiRegistration.GlobalItem = False
        Me.stiRegistration.Name = "stiRegistration"
        Me.stiRegistration.Text = "Register GALVENO-Mail-Policy"
        '
        'SideNavPanel4
        '
        Me.SideNavPanel4.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel4.Controls.Add(Me.SuperTabControl7)
        Me.SideNavPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel4.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel4.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel4.Name = "SideNavPanel4"
        Me.SideNavPanel4.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel4.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel4.TabIndex = 14
        Me.SideNavPanel4.Visible = False
        '
        'SuperTabControl7
        '
        Me.SuperTabControl7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl7.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl7.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl7.ControlBox.Name = ""
        Me.SuperTabControl7.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl7.ControlBox.MenuBox, Me.SuperTabControl7.ControlBox.CloseBox})
        Me.SuperTabControl7.Controls.Add(Me.SuperTabControlPanel6)
        Me.SuperTabControl7.Controls.Add(Me.SuperTabControlPanel32)
        Me.SuperTabControl7.Controls.Add(Me.SuperTabControlPanel23)
        Me.SuperTabControl7.Controls.Add(Me.SuperTabControlPanel31)
        Me.SuperTabControl7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControl7.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl7.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl7.Margin = New System.Windows.Forms.Padding(0)
        Me.SuperTabControl7.Name = "SuperTabControl7"
        Me.SuperTabControl7.ReorderTabsEnabled = True
        Me.SuperTabControl7.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl7.SelectedTabIndex = 0
        Me.SuperTabControl7.Size = New System.Drawing.Size(940, 602)
        Me.SuperTabControl7.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl7.TabIndex = 142
        Me.SuperTabControl7.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiEmptyVars, Me.stiGOUinsideFile, Me.stiReplaceFormat, Me.stiReplaceAutoGroupandVars})
        Me.SuperTabControl7.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl7.Text = "SuperTabControl7"
        '
        'SuperTabControlPanel6
        '
        Me.SuperTabControlPanel6.Controls.Add(Me.gbReplaceByDate)
        Me.SuperTabControlPanel6.Controls.Add(Me.gbReplaceGroupsOU)
        Me.SuperTabControlPanel6.Controls.Add(Me.gbReplace)
        Me.SuperTabControlPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel6.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel6.Name = "SuperTabControlPanel6"
        Me.SuperTabControlPanel6.Size = New System.Drawing.Size(940, 577)
        Me.SuperTabControlPanel6.TabIndex = 1
        Me.SuperTabControlPanel6.TabItem = Me.stiEmptyVars
        '
        'gbReplaceByDate
        '
        Me.gbReplaceByDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbReplaceByDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbReplaceByDate.Controls.Add(Me.cmdAddGroup)
        Me.gbReplaceByDate.Controls.Add(Me.gvReplaceByDay)
        Me.gbReplaceByDate.ForeColor = System.Drawing.Color.Black
        Me.gbReplaceByDate.Location = New System.Drawing.Point(5, 381)
        Me.gbReplaceByDate.Name = "gbReplaceByDate"
        Me.gbReplaceByDate.Size = New System.Drawing.Size(921, 180)
        Me.gbReplaceByDate.TabIndex = 6
        Me.gbReplaceByDate.TabStop = False
        Me.gbReplaceByDate.Text = "Replace by Date"
        '
        'cmdAddGroup
        '
        Me.cmdAddGroup.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdAddGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddGroup.BackColor = System.Drawing.Color.White
        Me.cmdAddGroup.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cmdAddGroup.Location = New System.Drawing.Point(886, 152)
        Me.cmdAddGroup.Name = "cmdAddGroup"
        Me.cmdAddGroup.Size = New System.Drawing.Size(30, 30)
        Me.cmdAddGroup.TabIndex = 99
        Me.cmdAddGroup.Visible = False
        '
        'gvReplaceByDay
        '
        Me.gvReplaceByDay.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvReplaceByDay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvReplaceByDay.ForeColor = System.Drawing.Color.Black
        Me.gvReplaceByDay.Location = New System.Drawing.Point(3, 18)
        Me.gvReplaceByDay.Name = "gvReplaceByDay"
        Me.gvReplaceByDay.Size = New System.Drawing.Size(915, 159)
        Me.gvReplaceByDay.TabIndex = 100
        '
        'gbReplaceGroupsOU
        '
        Me.gbReplaceGroupsOU.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbReplaceGroupsOU.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbReplaceGroupsOU.Controls.Add(Me.gvReplace)
        Me.gbReplaceGroupsOU.ForeColor = System.Drawing.Color.Black
        Me.gbReplaceGroupsOU.Location = New System.Drawing.Point(6, 195)
        Me.gbReplaceGroupsOU.Name = "gbReplaceGroupsOU"
        Me.gbReplaceGroupsOU.Size = New System.Drawing.Size(921, 180)
        Me.gbReplaceGroupsOU.TabIndex = 5
        Me.gbReplaceGroupsOU.TabStop = False
        Me.gbReplaceGroupsOU.Text = "Replace by AD-Groups and OU's"
        '
        'gvReplace
        '
        Me.gvReplace.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvReplace.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvReplace.ForeColor = System.Drawing.Color.Black
        Me.gvReplace.Location = New System.Drawing.Point(3, 18)
        Me.gvReplace.Name = "gvReplace"
        Me.gvReplace.Size = New System.Drawing.Size(915, 159)
        Me.gvReplace.TabIndex = 0
        '
        'gbReplace
        '
        Me.gbReplace.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbReplace.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbReplace.Controls.Add(Me.gvDeleteIfEmpty)
        Me.gbReplace.ForeColor = System.Drawing.Color.Black
        Me.gbReplace.Location = New System.Drawing.Point(6, 6)
        Me.gbReplace.Name = "gbReplace"
        Me.gbReplace.Size = New System.Drawing.Size(921, 180)
        Me.gbReplace.TabIndex = 4
        Me.gbReplace.TabStop = False
        Me.gbReplace.Text = "Replace on Empty Variable"
        '
        'gvDeleteIfEmpty
        '
        Me.gvDeleteIfEmpty.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvDeleteIfEmpty.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvDeleteIfEmpty.ForeColor = System.Drawing.Color.Black
        Me.gvDeleteIfEmpty.Location = New System.Drawing.Point(3, 18)
        Me.gvDeleteIfEmpty.Name = "gvDeleteIfEmpty"
        Me.gvDeleteIfEmpty.Size = New System.Drawing.Size(915, 159)
        Me.gvDeleteIfEmpty.TabIndex = 0
        '
        'stiEmptyVars
        '
        Me.stiEmptyVars.AttachedControl = Me.SuperTabControlPanel6
        Me.stiEmptyVars.GlobalItem = False
        Me.stiEmptyVars.Name = "stiEmptyVars"
        Me.stiEmptyVars.Text = "Empty variables, Groups and date"
        '
        'SuperTabControlPanel32
        '
        Me.SuperTabControlPanel32.Controls.Add(Me.gbReplaceInsideVars)
        Me.SuperTabControlPanel32.Controls.Add(Me.gbAutoGroup)
        Me.SuperTabControlPanel32.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel32.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel32.Name = "SuperTabControlPanel32"
        Me.SuperTabControlPanel32.Size = New System.Drawing.Size(940, 574)
        Me.SuperTabControlPanel32.TabIndex = 0
        Me.SuperTabControlPanel32.TabItem = Me.stiReplaceAutoGroupandVars
        Me.SuperTabControlPanel32.Visible = False
        '
        'gbReplaceInsideVars
        '
        Me.gbReplaceInsideVars.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbReplaceInsideVars.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbReplaceInsideVars.Controls.Add(Me.bnTestRegex)
        Me.gbReplaceInsideVars.Controls.Add(Me.gvReplaceInVarAtRuntime)
        Me.gbReplaceInsideVars.ForeColor = System.Drawing.Color.Black
        Me.gbReplaceInsideVars.Location = New System.Drawing.Point(6, 287)
        Me.gbReplaceInsideVars.Name = "gbReplaceInsideVars"
        Me.gbReplaceInsideVars.Size = New System.Drawing.Size(921, 272)
        Me.gbReplaceInsideVars.TabIndex = 6
        Me.gbReplaceInsideVars.TabStop = False
        Me.gbReplaceInsideVars.Text = "Replace in Variable at Runtime"
        '
        'bnTestRegex
        '
        Me.bnTestRegex.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnTestRegex.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bnTestRegex.BackColor = System.Drawing.Color.Transparent
        Me.bnTestRegex.Location = New System.Drawing.Point(886, 151)
        Me.bnTestRegex.Name = "bnTestRegex"
        Me.bnTestRegex.Size = New System.Drawing.Size(30, 30)
        Me.bnTestRegex.TabIndex = 2
        '
        'gvReplaceInVarAtRuntime
        '
        Me.gvReplaceInVarAtRuntime.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvReplaceInVarAtRuntime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvReplaceInVarAtRuntime.ForeColor = System.Drawing.Color.Black
        Me.gvReplaceInVarAtRuntime.Location = New System.Drawing.Point(3, 18)
        Me.gvReplaceInVarAtRuntime.Name = "gvReplaceInVarAtRuntime"
        Me.gvReplaceInVarAtRuntime.Size = New System.Drawing.Size(915, 251)
        Me.gvReplaceInVarAtRuntime.TabIndex = 3
        '
        'gbAutoGroup
        '
        Me.gbAutoGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbAutoGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbAutoGroup.Controls.Add(Me.gvAutoGroup)
        Me.gbAutoGroup.ForeColor = System.Drawing.Color.Black
        Me.gbAutoGroup.Location = New System.Drawing.Point(6, 6)
        Me.gbAutoGroup.Name = "gbAutoGroup"
        Me.gbAutoGroup.Size = New System.Drawing.Size(921, 275)
        Me.gbAutoGroup.TabIndex = 5
        Me.gbAutoGroup.TabStop = False
        Me.gbAutoGroup.Text = "Add Member to Group at Runtime"
        '
        'gvAutoGroup
        '
        Me.gvAutoGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvAutoGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvAutoGroup.ForeColor = System.Drawing.Color.Black
        Me.gvAutoGroup.Location = New System.Drawing.Point(3, 18)
        Me.gvAutoGroup.Name = "gvAutoGroup"
        Me.gvAutoGroup.Size = New System.Drawing.Size(915, 254)
        Me.gvAutoGroup.TabIndex = 0
        '
        'stiReplaceAutoGroupandVars
        '
        Me.stiReplaceAutoGroupandVars.AttachedControl = Me.SuperTabControlPanel32
        Me.stiReplaceAutoGroupandVars.GlobalItem = False
        Me.stiReplaceAutoGroupandVars.Name = "stiReplaceAutoGroupandVars"
        Me.stiReplaceAutoGroupandVars.Text = "Autogroups and variables"
        '
        'SuperTabControlPanel23
        '
        Me.SuperTabControlPanel23.Controls.Add(Me.gbRbCFG)
        Me.SuperTabControlPanel23.Controls.Add(Me.gbRACFG)
        Me.SuperTabControlPanel23.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel23.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel23.Name = "SuperTabControlPanel23"
        Me.SuperTabControlPanel23.Size = New System.Drawing.Size(940, 576)
        Me.SuperTabControlPanel23.TabIndex = 0
        Me.SuperTabControlPanel23.TabItem = Me.stiGOUinsideFile
        Me.SuperTabControlPanel23.Visible = False
        '
        'gbRbCFG
        '
        Me.gbRbCFG.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbRbCFG.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbRbCFG.Controls.Add(Me.gvRbCfG)
        Me.gbRbCFG.ForeColor = System.Drawing.Color.Black
        Me.gbRbCFG.Location = New System.Drawing.Point(6, 6)
        Me.gbRbCFG.Name = "gbRbCFG"
        Me.gbRbCFG.Size = New System.Drawing.Size(921, 275)
        Me.gbRbCFG.TabIndex = 106
        Me.gbRbCFG.TabStop = False
        Me.gbRbCFG.Text = "Replace by AD-Groups inside Files (bevore convert)"
        '
        'gvRbCfG
        '
        Me.gvRbCfG.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvRbCfG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvRbCfG.ForeColor = System.Drawing.Color.Black
        Me.gvRbCfG.Location = New System.Drawing.Point(3, 18)
        Me.gvRbCfG.Name = "gvRbCfG"
        Me.gvRbCfG.Size = New System.Drawing.Size(915, 254)
        Me.gvRbCfG.TabIndex = 0
        '
        'gbRACFG
        '
        Me.gbRACFG.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbRACFG.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbRACFG.Controls.Add(Me.gvRACfG)
        Me.gbRACFG.ForeColor = System.Drawing.Color.Black
        Me.gbRACFG.Location = New System.Drawing.Point(6, 287)
        Me.gbRACFG.Name = "gbRACFG"
        Me.gbRACFG.Size = New System.Drawing.Size(921, 274)
        Me.gbRACFG.TabIndex = 105
        Me.gbRACFG.TabStop = False
        Me.gbRACFG.Text = "Replace by AD-Groups inside Files (after convert)"
        '
        'gvRACfG
        '
        Me.gvRACfG.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvRACfG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvRACfG.ForeColor = System.Drawing.Color.Black
        Me.gvRACfG.Location = New System.Drawing.Point(3, 18)
        Me.gvRACfG.Name = "gvRACfG"
        Me.gvRACfG.Size = New System.Drawing.Size(915, 253)
        Me.gvRACfG.TabIndex = 0
        '
        'stiGOUinsideFile
        '
        Me.stiGOUinsideFile.AttachedControl = Me.SuperTabControlPanel23
        Me.stiGOUinsideFile.GlobalItem = False
        Me.stiGOUinsideFile.Name = "stiGOUinsideFile"
        Me.stiGOUinsideFile.Text = "Groups or OU's inside Files"
        '
        'SuperTabControlPanel31
        '
        Me.SuperTabControlPanel31.Controls.Add(Me.gbrbcFormat)
        Me.SuperTabControlPanel31.Controls.Add(Me.gbracFormat)
        Me.SuperTabControlPanel31.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel31.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel31.Name = "SuperTabControlPanel31"
        Me.SuperTabControlPanel31.Size = New System.Drawing.Size(940, 576)
        Me.SuperTabControlPanel31.TabIndex = 0
        Me.SuperTabControlPanel31.TabItem = Me.stiReplaceFormat
        Me.SuperTabControlPanel31.Visible = False
        '
        'gbrbcFormat
        '
        Me.gbrbcFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbrbcFormat.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbrbcFormat.Controls.Add(Me.gvRbcFormat)
        Me.gbrbcFormat.ForeColor = System.Drawing.Color.Black
        Me.gbrbcFormat.Location = New System.Drawing.Point(5, 7)
        Me.gbrbcFormat.Name = "gbrbcFormat"
        Me.gbrbcFormat.Size = New System.Drawing.Size(921, 275)
        Me.gbrbcFormat.TabIndex = 108
        Me.gbrbcFormat.TabStop = False
        Me.gbrbcFormat.Text = "Replace by Format inside Files (bevore convert)"
        '
        'gvRbcFormat
        '
        Me.gvRbcFormat.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvRbcFormat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvRbcFormat.ForeColor = System.Drawing.Color.Black
        Me.gvRbcFormat.Location = New System.Drawing.Point(3, 18)
        Me.gvRbcFormat.Name = "gvRbcFormat"
        Me.gvRbcFormat.Size = New System.Drawing.Size(915, 254)
        Me.gvRbcFormat.TabIndex = 0
        '
        'gbracFormat
        '
        Me.gbracFormat.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbracFormat.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gbracFormat.Controls.Add(Me.gvRacFormat)
        Me.gbracFormat.ForeColor = System.Drawing.Color.Black
        Me.gbracFormat.Location = New System.Drawing.Point(5, 288)
        Me.gbracFormat.Name = "gbracFormat"
        Me.gbracFormat.Size = New System.Drawing.Size(921, 274)
        Me.gbracFormat.TabIndex = 107
        Me.gbracFormat.TabStop = False
        Me.gbracFormat.Text = "Replace by Format inside Files (after convert)"
        '
        'gvRacFormat
        '
        Me.gvRacFormat.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.gvRacFormat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvRacFormat.ForeColor = System.Drawing.Color.Black
        Me.gvRacFormat.Location = New System.Drawing.Point(3, 18)
        Me.gvRacFormat.Name = "gvRacFormat"
        Me.gvRacFormat.Size = New System.Drawing.Size(915, 253)
        Me.gvRacFormat.TabIndex = 0
        '
        'stiReplaceFormat
        '
        Me.stiReplaceFormat.AttachedControl = Me.SuperTabControlPanel31
        Me.stiReplaceFormat.GlobalItem = False
        Me.stiReplaceFormat.Name = "stiReplaceFormat"
        Me.stiReplaceFormat.Text = "Format"
        '
        'SideNavPanel9
        '
        Me.SideNavPanel9.Controls.Add(Me.brwWebBrowser)
        Me.SideNavPanel9.Controls.Add(Me.Panel12)
        Me.SideNavPanel9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel9.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel9.Name = "SideNavPanel9"
        Me.SideNavPanel9.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel9.TabIndex = 46
        Me.SideNavPanel9.Visible = False
        '
        'brwWebBrowser
        '
        Me.brwWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.brwWebBrowser.Location = New System.Drawing.Point(0, 48)
        Me.brwWebBrowser.Name = "brwWebBrowser"
        Me.brwWebBrowser.Size = New System.Drawing.Size(960, 574)
        Me.brwWebBrowser.TabIndex = 1
        '
        'Panel12
        '
        Me.Panel12.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.Panel12.Controls.Add(Me.BrowserAdress)
        Me.Panel12.Controls.Add(Me.bnBrowserGoToAdress)
        Me.Panel12.Controls.Add(Me.lblBrowserAdress)
        Me.Panel12.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel12.ForeColor = System.Drawing.Color.Black
        Me.Panel12.Location = New System.Drawing.Point(0, 0)
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Size = New System.Drawing.Size(960, 48)
        Me.Panel12.TabIndex = 0
        '
        'BrowserAdress
        '
        Me.BrowserAdress.BackColor = System.Drawing.Color.White
        Me.BrowserAdress.Border.Class = "TextBoxBorder"
        Me.BrowserAdress.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.BrowserAdress.DisabledBackColor = System.Drawing.Color.White
        Me.BrowserAdress.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.BrowserAdress.ForeColor = System.Drawing.Color.Black
        Me.BrowserAdress.Location = New System.Drawing.Point(73, 13)
        Me.BrowserAdress.Name = "BrowserAdress"
        Me.BrowserAdress.Size = New System.Drawing.Size(575, 22)
        Me.BrowserAdress.TabIndex = 178
        '
        'bnBrowserGoToAdress
        '
        Me.bnBrowserGoToAdress.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnBrowserGoToAdress.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bnBrowserGoToAdress.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnBrowserGoToAdress.Image = CType(resources.GetObject("bnBrowserGoToAdress.Image"), System.Drawing.Image)
        Me.bnBrowserGoToAdress.Location = New System.Drawing.Point(654, 7)
        Me.bnBrowserGoToAdress.Name = "bnBrowserGoToAdress"
        Me.bnBrowserGoToAdress.Size = New System.Drawing.Size(34, 34)
        Me.bnBrowserGoToAdress.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.bnBrowserGoToAdress.TabIndex = 177
        '
        'lblBrowserAdress
        '
        Me.lblBrowserAdress.AutoSize = True
        Me.lblBrowserAdress.BackColor = System.Drawing.Color.Transparent
        Me.lblBrowserAdress.ForeColor = System.Drawing.Color.Black
        Me.lblBrowserAdress.Location = New System.Drawing.Point(17, 17)
        Me.lblBrowserAdress.Name = "lblBrowserAdress"
        Me.lblBrowserAdress.Size = New System.Drawing.Size(44, 13)
        Me.lblBrowserAdress.TabIndex = 0
        Me.lblBrowserAdress.Text = "Adress:"
        '
        'SideNavPanel6
        '
        Me.SideNavPanel6.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel6.Controls.Add(Me.SuperTabControl10)
        Me.SideNavPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel6.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel6.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel6.Name = "SideNavPanel6"
        Me.SideNavPanel6.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel6.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel6.TabIndex = 22
        Me.SideNavPanel6.Visible = False
        '
        'SuperTabControl10
        '
        Me.SuperTabControl10.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SuperTabControl10.ControlBox.CloseBox.Name = ""
        Me.SuperTabControl10.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl10.ControlBox.Name = ""
        Me.SuperTabControl10.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl10.ControlBox.MenuBox, Me.SuperTabControl10.ControlBox.CloseBox})
        Me.SuperTabControl10.ControlBox.Visible = False
        Me.SuperTabControl10.Controls.Add(Me.SuperTabControlPanel26)
        Me.SuperTabControl10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControl10.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl10.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl10.Name = "SuperTabControl10"
        Me.SuperTabControl10.ReorderTabsEnabled = True
        Me.SuperTabControl10.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl10.SelectedTabIndex = 0
        Me.SuperTabControl10.Size = New System.Drawing.Size(940, 602)
        Me.SuperTabControl10.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl10.TabIndex = 164
        Me.SuperTabControl10.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiReportConfig})
        Me.SuperTabControl10.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl10.Text = "SuperTabControl10"
        '
        'SuperTabControlPanel26
        '
        Me.SuperTabControlPanel26.Controls.Add(Me.lblDebugReportInfo2)
        Me.SuperTabControlPanel26.Controls.Add(Me.lblDebugReportInfo)
        Me.SuperTabControlPanel26.Controls.Add(Me.cbSendReports)
        Me.SuperTabControlPanel26.Controls.Add(Me.tbReportFromEmail)
        Me.SuperTabControlPanel26.Controls.Add(Me.tbReportOnlySenders)
        Me.SuperTabControlPanel26.Controls.Add(Me.cbReportOnlySenders)
        Me.SuperTabControlPanel26.Controls.Add(Me.lblSendReportFrom)
        Me.SuperTabControlPanel26.Controls.Add(Me.numReportPerMail)
        Me.SuperTabControlPanel26.Controls.Add(Me.LabelX27)
        Me.SuperTabControlPanel26.Controls.Add(Me.lblDebugReport)
        Me.SuperTabControlPanel26.Controls.Add(Me.tbReportEmail)
        Me.SuperTabControlPanel26.Controls.Add(Me.cbAttachOriginal)
        Me.SuperTabControlPanel26.Controls.Add(Me.lblSendReportTo)
        Me.SuperTabControlPanel26.Controls.Add(Me.PictureBox1)
        Me.SuperTabControlPanel26.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel26.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel26.Name = "SuperTabControlPanel26"
    End Sub

End Class
