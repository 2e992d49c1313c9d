Imports GALVENO.MailPolicy.Core
Imports DevComponents.AdvTree
Imports DevComponents.Editors
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart6()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.Label11.Text = "Description:"
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.White
        Me.TextBox1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.TextBox1.DisabledBackColor = System.Drawing.Color.White
        Me.TextBox1.Enabled = False
        Me.TextBox1.ForeColor = System.Drawing.Color.Black
        Me.TextBox1.Location = New System.Drawing.Point(87, 85)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(269, 30)
        Me.TextBox1.TabIndex = 58
        '
        'lblVarDesc
        '
        Me.lblVarDesc.AutoSize = True
        Me.lblVarDesc.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.lblVarDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.lblVarDesc.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblVarDesc.ForeColor = System.Drawing.Color.Black
        Me.lblVarDesc.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblVarDesc.Location = New System.Drawing.Point(14, 9)
        Me.lblVarDesc.Name = "lblVarDesc"
        Me.lblVarDesc.Size = New System.Drawing.Size(60, 24)
        Me.lblVarDesc.TabIndex = 57
        Me.lblVarDesc.Text = "Variable"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label14.Location = New System.Drawing.Point(14, 65)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(41, 17)
        Me.Label14.TabIndex = 56
        Me.Label14.Text = "valid to:"
        '
        'DateTimePicker2
        '
        Me.DateTimePicker2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DateTimePicker2.Checked = False
        Me.DateTimePicker2.ForeColor = System.Drawing.Color.Black
        Me.DateTimePicker2.Location = New System.Drawing.Point(87, 61)
        Me.DateTimePicker2.Name = "DateTimePicker2"
        Me.DateTimePicker2.ShowCheckBox = True
        Me.DateTimePicker2.Size = New System.Drawing.Size(269, 22)
        Me.DateTimePicker2.TabIndex = 55
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label18.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.Label18.ForeColor = System.Drawing.Color.Black
        Me.Label18.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label18.Location = New System.Drawing.Point(14, 41)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(54, 17)
        Me.Label18.TabIndex = 54
        Me.Label18.Text = "valid from:"
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DateTimePicker1.Checked = False
        Me.DateTimePicker1.ForeColor = System.Drawing.Color.Black
        Me.DateTimePicker1.Location = New System.Drawing.Point(87, 37)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.ShowCheckBox = True
        Me.DateTimePicker1.Size = New System.Drawing.Size(269, 22)
        Me.DateTimePicker1.TabIndex = 53
        '
        'stiPreview
        '
        Me.stiPreview.AttachedControl = Me.SuperTabControlPanel19
        Me.stiPreview.GlobalItem = False
        Me.stiPreview.Name = "stiPreview"
        Me.stiPreview.Text = "Preview"
        '
        'sPnl3
        '
        Me.sPnl3.DisabledBackColor = System.Drawing.Color.Empty
        Me.sPnl3.Dock = System.Windows.Forms.DockStyle.Left
        Me.sPnl3.Location = New System.Drawing.Point(287, 10)
        Me.sPnl3.Name = "sPnl3"
        Me.sPnl3.Size = New System.Drawing.Size(10, 602)
        Me.sPnl3.TabIndex = 125
        '
        'SuperTabControl2
        '
        Me.SuperTabControl2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.SuperTabControl2.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.SuperTabControl2.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl2.ControlBox.Name = ""
        Me.SuperTabControl2.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl2.ControlBox.MenuBox, Me.SuperTabControl2.ControlBox.CloseBox})
        Me.SuperTabControl2.Controls.Add(Me.SuperTabControlPanel16)
        Me.SuperTabControl2.Controls.Add(Me.SuperTabControlPanel18)
        Me.SuperTabControl2.Controls.Add(Me.SuperTabControlPanel17)
        Me.SuperTabControl2.Dock = System.Windows.Forms.DockStyle.Left
        Me.SuperTabControl2.ForeColor = System.Drawing.Color.Black
        Me.SuperTabControl2.Location = New System.Drawing.Point(10, 10)
        Me.SuperTabControl2.Name = "SuperTabControl2"
        Me.SuperTabControl2.ReorderTabsEnabled = True
        Me.SuperTabControl2.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl2.SelectedTabIndex = 0
        Me.SuperTabControl2.Size = New System.Drawing.Size(277, 602)
        Me.SuperTabControl2.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.SuperTabControl2.TabIndex = 123
        Me.SuperTabControl2.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiDisclaimerLeft, Me.stiMarketingLeft, Me.stiTemplatesLeft})
        Me.SuperTabControl2.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl2.Text = "SuperTabControl2"
        '
        'SuperTabControlPanel16
        '
        Me.SuperTabControlPanel16.Controls.Add(Me.sgDisclaimer)
        Me.SuperTabControlPanel16.Controls.Add(Me.Panel6)
        Me.SuperTabControlPanel16.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel16.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel16.Name = "SuperTabControlPanel16"
        Me.SuperTabControlPanel16.Size = New System.Drawing.Size(277, 577)
        Me.SuperTabControlPanel16.TabIndex = 1
        Me.SuperTabControlPanel16.TabItem = Me.stiDisclaimerLeft
        '
        'sgDisclaimer
        '
        Me.sgDisclaimer.BackColor = System.Drawing.Color.Transparent
        Me.sgDisclaimer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.sgDisclaimer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sgDisclaimer.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.sgDisclaimer.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sgDisclaimer.ForeColor = System.Drawing.Color.Black
        Me.sgDisclaimer.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.sgDisclaimer.Location = New System.Drawing.Point(0, 55)
        Me.sgDisclaimer.Name = "sgDisclaimer"
        '
        '
        '
        Me.sgDisclaimer.PrimaryGrid.ActiveRowIndicatorStyle = DevComponents.DotNetBar.SuperGrid.ActiveRowIndicatorStyle.None
        Me.sgDisclaimer.PrimaryGrid.AutoGenerateColumns = False
        Me.sgDisclaimer.PrimaryGrid.AutoSelectDeleteBoundRows = False
        Me.sgDisclaimer.PrimaryGrid.AutoSelectNewBoundRows = False
        Me.sgDisclaimer.PrimaryGrid.Caption.Text = "Rules"
        Me.sgDisclaimer.PrimaryGrid.Caption.Visible = False
        Me.sgDisclaimer.PrimaryGrid.CellDragBehavior = DevComponents.DotNetBar.SuperGrid.CellDragBehavior.None
        Me.sgDisclaimer.PrimaryGrid.ColumnHeader.FilterImageVisibility = DevComponents.DotNetBar.SuperGrid.ImageVisibility.NotSet
        Me.sgDisclaimer.PrimaryGrid.ColumnHeader.RowHeight = 20
        Me.sgDisclaimer.PrimaryGrid.ColumnHeader.Visible = False
        Me.sgDisclaimer.PrimaryGrid.ColumnHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.ColumnHeaderClickBehavior.None
        Me.sgDisclaimer.PrimaryGrid.Columns.Add(Me.GridColumn14)
        Me.sgDisclaimer.PrimaryGrid.DefaultVisualStyles.CellStyles.ReadOnly.TextColor = System.Drawing.Color.Black
        Me.sgDisclaimer.PrimaryGrid.EnableSelectionBuffering = False
        Me.sgDisclaimer.PrimaryGrid.ExpandButtonType = DevComponents.DotNetBar.SuperGrid.ExpandButtonType.None
        Me.sgDisclaimer.PrimaryGrid.GridLines = DevComponents.DotNetBar.SuperGrid.GridLines.Horizontal
        Me.sgDisclaimer.PrimaryGrid.GroupRowHeaderVisibility = DevComponents.DotNetBar.SuperGrid.RowHeaderVisibility.PanelControlled
        Me.sgDisclaimer.PrimaryGrid.Header.Visible = False
        Me.sgDisclaimer.PrimaryGrid.IndentGroups = False
        Me.sgDisclaimer.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.Next
        Me.sgDisclaimer.PrimaryGrid.MultiSelect = False
        Me.sgDisclaimer.PrimaryGrid.ReadOnly = True
        Me.sgDisclaimer.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.sgDisclaimer.PrimaryGrid.ShowColumnHeader = False
        Me.sgDisclaimer.PrimaryGrid.ShowRowDirtyMarker = False
        Me.sgDisclaimer.PrimaryGrid.ShowRowHeaders = False
        Me.sgDisclaimer.ShowCustomFilterHelp = False
        Me.sgDisclaimer.Size = New System.Drawing.Size(277, 522)
        Me.sgDisclaimer.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.Default
        Me.sgDisclaimer.TabIndex = 115
        Me.sgDisclaimer.TabSelection = DevComponents.DotNetBar.SuperGrid.TabSelection.Row
        Me.sgDisclaimer.Text = "SuperGridControl3"
        '
        'GridColumn14
        '
        Me.GridColumn14.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
        Me.GridColumn14.Name = "File"
        '
        'Panel6
        '
        Me.Panel6.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.Panel6.Controls.Add(Me.bnCopyDisclaimer)
        Me.Panel6.Controls.Add(Me.bnrefresh)
        Me.Panel6.Controls.Add(Me.ButtonX5)
        Me.Panel6.Controls.Add(Me.bnDisclaimerEdit)
        Me.Panel6.Controls.Add(Me.bnDisclaimerDelete)
        Me.Panel6.Controls.Add(Me.bnDisclaimerNew)
        Me.Panel6.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel6.Location = New System.Drawing.Point(0, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(277, 55)
        Me.Panel6.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.Panel6.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.Panel6.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.Panel6.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBorder
        Me.Panel6.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.Panel6.Style.GradientAngle = 90
        Me.Panel6.TabIndex = 89
        '
        'bnCopyDisclaimer
        '
        Me.bnCopyDisclaimer.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnCopyDisclaimer.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnCopyDisclaimer.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnCopyDisclaimer.Image = CType(resources.GetObject("bnCopyDisclaimer.Image"), System.Drawing.Image)
        Me.bnCopyDisclaimer.Location = New System.Drawing.Point(194, 3)
        Me.bnCopyDisclaimer.Name = "bnCopyDisclaimer"
        Me.bnCopyDisclaimer.Size = New System.Drawing.Size(24, 24)
        Me.bnCopyDisclaimer.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnCopyDisclaimer.TabIndex = 90
        '
        'bnrefresh
        '
        Me.bnrefresh.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnrefresh.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnrefresh.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnrefresh.Image = CType(resources.GetObject("bnrefresh.Image"), System.Drawing.Image)
        Me.bnrefresh.Location = New System.Drawing.Point(29, 3)
        Me.bnrefresh.Name = "bnrefresh"
        Me.bnrefresh.Size = New System.Drawing.Size(24, 24)
        Me.bnrefresh.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnrefresh.TabIndex = 89
        '
        'ButtonX5
        '
        Me.ButtonX5.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX5.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX5.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ButtonX5.Image = CType(resources.GetObject("ButtonX5.Image"), System.Drawing.Image)
        Me.ButtonX5.Location = New System.Drawing.Point(3, 3)
        Me.ButtonX5.Name = "ButtonX5"
        Me.ButtonX5.Size = New System.Drawing.Size(24, 24)
        Me.ButtonX5.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX5.TabIndex = 88
        '
        'bnDisclaimerEdit
        '
        Me.bnDisclaimerEdit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnDisclaimerEdit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnDisclaimerEdit.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnDisclaimerEdit.Image = CType(resources.GetObject("bnDisclaimerEdit.Image"), System.Drawing.Image)
        Me.bnDisclaimerEdit.Location = New System.Drawing.Point(246, 3)
        Me.bnDisclaimerEdit.Name = "bnDisclaimerEdit"
        Me.bnDisclaimerEdit.Size = New System.Drawing.Size(24, 24)
        Me.bnDisclaimerEdit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnDisclaimerEdit.TabIndex = 85
        '
        'bnDisclaimerDelete
        '
        Me.bnDisclaimerDelete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnDisclaimerDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnDisclaimerDelete.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnDisclaimerDelete.Image = CType(resources.GetObject("bnDisclaimerDelete.Image"), System.Drawing.Image)
        Me.bnDisclaimerDelete.Location = New System.Drawing.Point(220, 3)
        Me.bnDisclaimerDelete.Name = "bnDisclaimerDelete"
        Me.bnDisclaimerDelete.Size = New System.Drawing.Size(24, 24)
        Me.bnDisclaimerDelete.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnDisclaimerDelete.TabIndex = 84
        '
        'bnDisclaimerNew
        '
        Me.bnDisclaimerNew.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnDisclaimerNew.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnDisclaimerNew.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnDisclaimerNew.Image = CType(resources.GetObject("bnDisclaimerNew.Image"), System.Drawing.Image)
        Me.bnDisclaimerNew.Location = New System.Drawing.Point(168, 3)
        Me.bnDisclaimerNew.Name = "bnDisclaimerNew"
        Me.bnDisclaimerNew.Size = New System.Drawing.Size(24, 24)
        Me.bnDisclaimerNew.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnDisclaimerNew.TabIndex = 86
        '
        'stiDisclaimerLeft
        '
        Me.stiDisclaimerLeft.AttachedControl = Me.SuperTabControlPanel16
        Me.stiDisclaimerLeft.GlobalItem = False
        Me.stiDisclaimerLeft.Name = "stiDisclaimerLeft"
        Me.stiDisclaimerLeft.Text = "Disclaimer"
        '
        'SuperTabControlPanel18
        '
        Me.SuperTabControlPanel18.Controls.Add(Me.PanelEx1)
        Me.SuperTabControlPanel18.Controls.Add(Me.Panel7)
        Me.SuperTabControlPanel18.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel18.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel18.Name = "SuperTabControlPanel18"
        Me.SuperTabControlPanel18.Size = New System.Drawing.Size(277, 574)
        Me.SuperTabControlPanel18.TabIndex = 0
        Me.SuperTabControlPanel18.TabItem = Me.stiMarketingLeft
        Me.SuperTabControlPanel18.Visible = False
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx1.Controls.Add(Me.sgSpecialVarList)
        Me.PanelEx1.Controls.Add(Me.PanelEx2)
        Me.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 170)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(277, 404)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 99
        '
        'sgSpecialVarList
        '
        Me.sgSpecialVarList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.sgSpecialVarList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sgSpecialVarList.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.sgSpecialVarList.FilterUseExtendedCustomDialog = True
        Me.sgSpecialVarList.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.sgSpecialVarList.ForeColor = System.Drawing.Color.Black
        Me.sgSpecialVarList.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.sgSpecialVarList.Location = New System.Drawing.Point(0, 55)
        Me.sgSpecialVarList.Name = "sgSpecialVarList"
        '
        '
        '
        Me.sgSpecialVarList.PrimaryGrid.Columns.Add(Me.GridColumn7)
        Me.sgSpecialVarList.PrimaryGrid.Columns.Add(Me.GridColumn8)
        Me.sgSpecialVarList.PrimaryGrid.Columns.Add(Me.GridColumn9)
        Me.sgSpecialVarList.PrimaryGrid.Columns.Add(Me.GridColumn10)
        Me.sgSpecialVarList.PrimaryGrid.Columns.Add(Me.GridColumn11)
        Me.sgSpecialVarList.PrimaryGrid.DefaultVisualStyles.CellStyles.ReadOnly.TextColor = System.Drawing.Color.Black
        Me.sgSpecialVarList.PrimaryGrid.EnableColumnFiltering = True
        Me.sgSpecialVarList.PrimaryGrid.EnableFiltering = True
        Me.sgSpecialVarList.PrimaryGrid.EnterKeySelectsNextRow = False
        Me.sgSpecialVarList.PrimaryGrid.Filter.ShowPanelFilterExpr = True
        Me.sgSpecialVarList.PrimaryGrid.Filter.Visible = True
        Me.sgSpecialVarList.PrimaryGrid.FilterLevel = DevComponents.DotNetBar.SuperGrid.FilterLevel.Column
        Me.sgSpecialVarList.PrimaryGrid.FilterMatchType = DevComponents.DotNetBar.SuperGrid.FilterMatchType.ExtendedCustom
        Me.sgSpecialVarList.PrimaryGrid.MultiSelect = False
        Me.sgSpecialVarList.PrimaryGrid.ReadOnly = True
        Me.sgSpecialVarList.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.sgSpecialVarList.PrimaryGrid.ShowRowHeaders = False
        Me.sgSpecialVarList.PrimaryGrid.Title.Visible = False
        Me.sgSpecialVarList.Size = New System.Drawing.Size(277, 349)
        Me.sgSpecialVarList.TabIndex = 102
        Me.sgSpecialVarList.Text = "SuperGridControl1"
        '
        'GridColumn7
        '
        Me.GridColumn7.Name = "Variable"
        Me.GridColumn7.SortCycle = DevComponents.DotNetBar.SuperGrid.SortCycle.Ascending
        Me.GridColumn7.Width = 180
        '
        'GridColumn8
        '
        Me.GridColumn8.Name = "Value"
        Me.GridColumn8.Visible = False
        '
        'GridColumn9
        '
        Me.GridColumn9.EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridDateTimeInputEditControl)
        Me.GridColumn9.Name = "Start"
        '
        'GridColumn10
        '
        Me.GridColumn10.EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridDateTimeInputEditControl)
        Me.GridColumn10.Name = "End"
        '
        'GridColumn11
        '
        Me.GridColumn11.Name = "Description"
        '
        'PanelEx2
        '
        Me.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx2.Controls.Add(Me.bnCopySvar)
        Me.PanelEx2.Controls.Add(Me.bnSpecialVarNew)
        Me.PanelEx2.Controls.Add(Me.bnSpecialVarEdit)
        Me.PanelEx2.Controls.Add(Me.bnSpecialVarDelete)
        Me.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelEx2.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx2.Name = "PanelEx2"
        Me.PanelEx2.Size = New System.Drawing.Size(277, 55)
        Me.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.PanelEx2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBorder
        Me.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.PanelEx2.Style.GradientAngle = 90
        Me.PanelEx2.TabIndex = 98
        '
        'bnCopySvar
        '
        Me.bnCopySvar.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnCopySvar.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnCopySvar.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnCopySvar.Image = CType(resources.GetObject("bnCopySvar.Image"), System.Drawing.Image)
        Me.bnCopySvar.Location = New System.Drawing.Point(193, 3)
        Me.bnCopySvar.Name = "bnCopySvar"
        Me.bnCopySvar.Size = New System.Drawing.Size(24, 24)
        Me.bnCopySvar.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnCopySvar.TabIndex = 97
        '
        'bnSpecialVarNew
        '
        Me.bnSpecialVarNew.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnSpecialVarNew.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnSpecialVarNew.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnSpecialVarNew.Image = CType(resources.GetObject("bnSpecialVarNew.Image"), System.Drawing.Image)
        Me.bnSpecialVarNew.Location = New System.Drawing.Point(167, 3)
        Me.bnSpecialVarNew.Name = "bnSpecialVarNew"
        Me.bnSpecialVarNew.Size = New System.Drawing.Size(24, 24)
        Me.bnSpecialVarNew.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnSpecialVarNew.TabIndex = 96
        '
        'bnSpecialVarEdit
        '
        Me.bnSpecialVarEdit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnSpecialVarEdit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnSpecialVarEdit.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnSpecialVarEdit.Image = CType(resources.GetObject("bnSpecialVarEdit.Image"), System.Drawing.Image)
        Me.bnSpecialVarEdit.Location = New System.Drawing.Point(244, 3)
        Me.bnSpecialVarEdit.Name = "bnSpecialVarEdit"
        Me.bnSpecialVarEdit.Size = New System.Drawing.Size(24, 24)
        Me.bnSpecialVarEdit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnSpecialVarEdit.TabIndex = 95
        '
        'bnSpecialVarDelete
        '
        Me.bnSpecialVarDelete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnSpecialVarDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnSpecialVarDelete.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnSpecialVarDelete.Image = CType(resources.GetObject("bnSpecialVarDelete.Image"), System.Drawing.Image)
        Me.bnSpecialVarDelete.Location = New System.Drawing.Point(219, 3)
        Me.bnSpecialVarDelete.Name = "bnSpecialVarDelete"
        Me.bnSpecialVarDelete.Size = New System.Drawing.Size(24, 24)
        Me.bnSpecialVarDelete.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnSpecialVarDelete.TabIndex = 94
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.sgSVar)
        Me.Panel7.Controls.Add(Me.Panel8)
        Me.Panel7.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel7.Location = New System.Drawing.Point(0, 0)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(277, 170)
        Me.Panel7.TabIndex = 98
        '
        'sgSVar
        '
        Me.sgSVar.BackColor = System.Drawing.Color.Transparent
        Me.sgSVar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.sgSVar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sgSVar.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.sgSVar.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sgSVar.ForeColor = System.Drawing.Color.Black
        Me.sgSVar.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.sgSVar.Location = New System.Drawing.Point(0, 55)
        Me.sgSVar.Name = "sgSVar"
        '
        '
        '
        Me.sgSVar.PrimaryGrid.ActiveRowIndicatorStyle = DevComponents.DotNetBar.SuperGrid.ActiveRowIndicatorStyle.None
        Me.sgSVar.PrimaryGrid.AutoGenerateColumns = False
        Me.sgSVar.PrimaryGrid.AutoSelectDeleteBoundRows = False
        Me.sgSVar.PrimaryGrid.AutoSelectNewBoundRows = False
        Me.sgSVar.PrimaryGrid.Caption.Text = "Rules"
        Me.sgSVar.PrimaryGrid.Caption.Visible = False
        Me.sgSVar.PrimaryGrid.CellDragBehavior = DevComponents.DotNetBar.SuperGrid.CellDragBehavior.None
        Me.sgSVar.PrimaryGrid.ColumnHeader.FilterImageVisibility = DevComponents.DotNetBar.SuperGrid.ImageVisibility.NotSet
        Me.sgSVar.PrimaryGrid.ColumnHeader.RowHeight = 20
        Me.sgSVar.PrimaryGrid.ColumnHeader.Visible = False
        Me.sgSVar.PrimaryGrid.ColumnHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.ColumnHeaderClickBehavior.None
        Me.sgSVar.PrimaryGrid.Columns.Add(Me.GridColumn12)
        Me.sgSVar.PrimaryGrid.DefaultVisualStyles.CellStyles.ReadOnly.TextColor = System.Drawing.Color.Black
        Me.sgSVar.PrimaryGrid.EnableSelectionBuffering = False
        Me.sgSVar.PrimaryGrid.ExpandButtonType = DevComponents.DotNetBar.SuperGrid.ExpandButtonType.None
        Me.sgSVar.PrimaryGrid.GridLines = DevComponents.DotNetBar.SuperGrid.GridLines.Horizontal
        Me.sgSVar.PrimaryGrid.GroupRowHeaderVisibility = DevComponents.DotNetBar.SuperGrid.RowHeaderVisibility.PanelControlled
        Me.sgSVar.PrimaryGrid.Header.Visible = False
        Me.sgSVar.PrimaryGrid.IndentGroups = False
        Me.sgSVar.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.Next
        Me.sgSVar.PrimaryGrid.MultiSelect = False
        Me.sgSVar.PrimaryGrid.ReadOnly = True
        Me.sgSVar.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.sgSVar.PrimaryGrid.ShowColumnHeader = False
        Me.sgSVar.PrimaryGrid.ShowRowDirtyMarker = False
        Me.sgSVar.PrimaryGrid.ShowRowHeaders = False
        Me.sgSVar.ShowCustomFilterHelp = False
        Me.sgSVar.Size = New System.Drawing.Size(277, 115)
        Me.sgSVar.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.Default
        Me.sgSVar.TabIndex = 113
        Me.sgSVar.TabSelection = DevComponents.DotNetBar.SuperGrid.TabSelection.Row
        Me.sgSVar.Text = "SuperGridControl3"
        '
        'GridColumn12
        '
        Me.GridColumn12.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
        Me.GridColumn12.Name = "File"
        '
        'Panel8
        '
        Me.Panel8.CanvasColor = System.Drawing.SystemColors.Control
        Me.Panel8.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.Panel8.Controls.Add(Me.bnRefresh1)
        Me.Panel8.Controls.Add(Me.btTemplateAdd)
        Me.Panel8.Controls.Add(Me.btTemplateDel)
        Me.Panel8.DisabledBackColor = System.Drawing.Color.Empty
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel8.Location = New System.Drawing.Point(0, 0)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(277, 55)
        Me.Panel8.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.Panel8.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.Panel8.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.Panel8.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBorder
        Me.Panel8.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.Panel8.Style.GradientAngle = 90
        Me.Panel8.TabIndex = 93
        '
        'bnRefresh1
        '
        Me.bnRefresh1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnRefresh1.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnRefresh1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnRefresh1.Image = CType(resources.GetObject("bnRefresh1.Image"), System.Drawing.Image)
        Me.bnRefresh1.Location = New System.Drawing.Point(3, 3)
        Me.bnRefresh1.Name = "bnRefresh1"
        Me.bnRefresh1.Size = New System.Drawing.Size(24, 24)
        Me.bnRefresh1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnRefresh1.TabIndex = 93
        '
        'btTemplateAdd
        '
        Me.btTemplateAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btTemplateAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btTemplateAdd.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btTemplateAdd.Image = CType(resources.GetObject("btTemplateAdd.Image"), System.Drawing.Image)
        Me.btTemplateAdd.Location = New System.Drawing.Point(221, 3)
        Me.btTemplateAdd.Name = "btTemplateAdd"
        Me.btTemplateAdd.Size = New System.Drawing.Size(24, 24)
        Me.btTemplateAdd.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btTemplateAdd.TabIndex = 91
        '
        'btTemplateDel
        '
        Me.btTemplateDel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btTemplateDel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btTemplateDel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btTemplateDel.Image = CType(resources.GetObject("btTemplateDel.Image"), System.Drawing.Image)
        Me.btTemplateDel.Location = New System.Drawing.Point(246, 3)
        Me.btTemplateDel.Name = "btTemplateDel"
        Me.btTemplateDel.Size = New System.Drawing.Size(24, 24)
        Me.btTemplateDel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btTemplateDel.TabIndex = 89
        '
        'stiMarketingLeft
        '
        Me.stiMarketingLeft.AttachedControl = Me.SuperTabControlPanel18
        Me.stiMarketingLeft.GlobalItem = False
        Me.stiMarketingLeft.Name = "stiMarketingLeft"
        Me.stiMarketingLeft.Text = "Marketing"
        '
        'SuperTabControlPanel17
        '
        Me.SuperTabControlPanel17.Controls.Add(Me.sgTemplates)
        Me.SuperTabControlPanel17.Controls.Add(Me.PanelEx3)
        Me.SuperTabControlPanel17.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel17.Location = New System.Drawing.Point(0, 28)
        Me.SuperTabControlPanel17.Name = "SuperTabControlPanel17"
        Me.SuperTabControlPanel17.Size = New System.Drawing.Size(277, 574)
        Me.SuperTabControlPanel17.TabIndex = 0
        Me.SuperTabControlPanel17.TabItem = Me.stiTemplatesLeft
        Me.SuperTabControlPanel17.Visible = False
        '
        'sgTemplates
        '
        Me.sgTemplates.BackColor = System.Drawing.Color.Transparent
        Me.sgTemplates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.sgTemplates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sgTemplates.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        Me.sgTemplates.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sgTemplates.ForeColor = System.Drawing.Color.Black
        Me.sgTemplates.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.sgTemplates.Location = New System.Drawing.Point(0, 55)
        Me.sgTemplates.Name = "sgTemplates"
        '
        '
        '
        Me.sgTemplates.PrimaryGrid.ActiveRowIndicatorStyle = DevComponents.DotNetBar.SuperGrid.ActiveRowIndicatorStyle.None
        Me.sgTemplates.PrimaryGrid.AutoGenerateColumns = False
        Me.sgTemplates.PrimaryGrid.AutoSelectDeleteBoundRows = False
        Me.sgTemplates.PrimaryGrid.AutoSelectNewBoundRows = False
        Me.sgTemplates.PrimaryGrid.Caption.Text = "Rules"
        Me.sgTemplates.PrimaryGrid.Caption.Visible = False
        Me.sgTemplates.PrimaryGrid.CellDragBehavior = DevComponents.DotNetBar.SuperGrid.CellDragBehavior.None
        Me.sgTemplates.PrimaryGrid.ColumnHeader.FilterImageVisibility = DevComponents.DotNetBar.SuperGrid.ImageVisibility.NotSet
        Me.sgTemplates.PrimaryGrid.ColumnHeader.RowHeight = 20
        Me.sgTemplates.PrimaryGrid.ColumnHeader.Visible = False
        Me.sgTemplates.PrimaryGrid.ColumnHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.ColumnHeaderClickBehavior.None
        Me.sgTemplates.PrimaryGrid.Columns.Add(Me.GridColumn13)
        Me.sgTemplates.PrimaryGrid.DefaultVisualStyles.CellStyles.ReadOnly.TextColor = System.Drawing.Color.Black
        Me.sgTemplates.PrimaryGrid.EnableSelectionBuffering = False
        Me.sgTemplates.PrimaryGrid.ExpandButtonType = DevComponents.DotNetBar.SuperGrid.ExpandButtonType.None
        Me.sgTemplates.PrimaryGrid.GridLines = DevComponents.DotNetBar.SuperGrid.GridLines.Horizontal
        Me.sgTemplates.PrimaryGrid.GroupRowHeaderVisibility = DevComponents.DotNetBar.SuperGrid.RowHeaderVisibility.PanelControlled
        Me.sgTemplates.PrimaryGrid.Header.Visible = False
        Me.sgTemplates.PrimaryGrid.IndentGroups = False
        Me.sgTemplates.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.Next
        Me.sgTemplates.PrimaryGrid.MultiSelect = False
        Me.sgTemplates.PrimaryGrid.ReadOnly = True
        Me.sgTemplates.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        Me.sgTemplates.PrimaryGrid.ShowColumnHeader = False
        Me.sgTemplates.PrimaryGrid.ShowRowDirtyMarker = False
        Me.sgTemplates.PrimaryGrid.ShowRowHeaders = False
        Me.sgTemplates.ShowCustomFilterHelp = False
        Me.sgTemplates.Size = New System.Drawing.Size(277, 519)
        Me.sgTemplates.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.Default
        Me.sgTemplates.TabIndex = 114
        Me.sgTemplates.TabSelection = DevComponents.DotNetBar.SuperGrid.TabSelection.Row
        Me.sgTemplates.Text = "SuperGridControl3"
        '
        'GridColumn13
        '
        Me.GridColumn13.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
        Me.GridColumn13.Name = "File"
        '
        'PanelEx3
        '
        Me.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx3.Controls.Add(Me.bnRefresh2)
        Me.PanelEx3.Controls.Add(Me.ButtonX12)
        Me.PanelEx3.Controls.Add(Me.ButtonX10)
        Me.PanelEx3.Controls.Add(Me.ButtonX11)
        Me.PanelEx3.Controls.Add(Me.ButtonX9)
        Me.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelEx3.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx3.Name = "PanelEx3"
        Me.PanelEx3.Size = New System.Drawing.Size(277, 55)
        Me.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.PanelEx3.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBorder
        Me.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.PanelEx3.Style.GradientAngle = 90
        Me.PanelEx3.TabIndex = 90
        '
        'bnRefresh2
        '
        Me.bnRefresh2.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.bnRefresh2.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.bnRefresh2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.bnRefresh2.Image = CType(resources.GetObject("bnRefresh2.Image"), System.Drawing.Image)
        Me.bnRefresh2.Location = New System.Drawing.Point(28, 3)
        Me.bnRefresh2.Name = "bnRefresh2"
        Me.bnRefresh2.Size = New System.Drawing.Size(24, 24)
        Me.bnRefresh2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.bnRefresh2.TabIndex = 90
        '
        'ButtonX12
        '
        Me.ButtonX12.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX12.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX12.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ButtonX12.Image = CType(resources.GetObject("ButtonX12.Image"), System.Drawing.Image)
        Me.ButtonX12.Location = New System.Drawing.Point(3, 3)
        Me.ButtonX12.Name = "ButtonX12"
        Me.ButtonX12.Size = New System.Drawing.Size(24, 24)
        Me.ButtonX12.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX12.TabIndex = 89
        '
        'ButtonX10
        '
        Me.ButtonX10.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX10.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX10.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ButtonX10.Image = CType(resources.GetObject("ButtonX10.Image"), System.Drawing.Image)
        Me.ButtonX10.Location = New System.Drawing.Point(246, 3)
        Me.ButtonX10.Name = "ButtonX10"
        Me.ButtonX10.Size = New System.Drawing.Size(24, 24)
        Me.ButtonX10.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX10.TabIndex = 85
        '
        'ButtonX11
        '
        Me.ButtonX11.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX11.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX11.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ButtonX11.Image = CType(resources.GetObject("ButtonX11.Image"), System.Drawing.Image)
        Me.ButtonX11.Location = New System.Drawing.Point(221, 3)
        Me.ButtonX11.Name = "ButtonX11"
        Me.ButtonX11.Size = New System.Drawing.Size(24, 24)
        Me.ButtonX11.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX11.TabIndex = 84
        '
        'ButtonX9
        '
        Me.ButtonX9.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX9.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX9.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ButtonX9.Image = CType(resources.GetObject("ButtonX9.Image"), System.Drawing.Image)
        Me.ButtonX9.Location = New System.Drawing.Point(196, 3)
        Me.ButtonX9.Name = "ButtonX9"
        Me.ButtonX9.Size = New System.Drawing.Size(24, 24)
        Me.ButtonX9.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX9.TabIndex = 86
        '
        'stiTemplatesLeft
        '
        Me.stiTemplatesLeft.AttachedControl = Me.SuperTabControlPanel17
        Me.stiTemplatesLeft.GlobalItem = False
        Me.stiTemplatesLeft.Name = "stiTemplatesLeft"
        Me.stiTemplatesLeft.Text = "Templates"
        '
        'SideNavPanel2
        '
        Me.SideNavPanel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        Me.SideNavPanel2.Controls.Add(Me.tabsUserFilter)
        Me.SideNavPanel2.Controls.Add(Me.sPnl2)
        Me.SideNavPanel2.Controls.Add(Me.SuperTabControl5)
        Me.SideNavPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SideNavPanel2.ForeColor = System.Drawing.Color.Black
        Me.SideNavPanel2.Location = New System.Drawing.Point(176, 31)
        Me.SideNavPanel2.Name = "SideNavPanel2"
        Me.SideNavPanel2.Padding = New System.Windows.Forms.Padding(10)
        Me.SideNavPanel2.Size = New System.Drawing.Size(960, 622)
        Me.SideNavPanel2.TabIndex = 6
        Me.SideNavPanel2.Visible = False
        '
        'tabsUserFilter
        '
        Me.tabsUserFilter.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.tabsUserFilter.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.tabsUserFilter.ControlBox.MenuBox.Name = ""
        Me.tabsUserFilter.ControlBox.Name = ""
        Me.tabsUserFilter.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tabsUserFilter.ControlBox.MenuBox, Me.tabsUserFilter.ControlBox.CloseBox})
        Me.tabsUserFilter.ControlBox.Visible = False
        Me.tabsUserFilter.Controls.Add(Me.SuperTabControlPanel22)
        Me.tabsUserFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsUserFilter.ForeColor = System.Drawing.Color.Black
        Me.tabsUserFilter.Location = New System.Drawing.Point(297, 10)
        Me.tabsUserFilter.Name = "tabsUserFilter"
        Me.tabsUserFilter.ReorderTabsEnabled = True
        Me.tabsUserFilter.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.tabsUserFilter.SelectedTabIndex = 0
        Me.tabsUserFilter.Size = New System.Drawing.Size(653, 602)
        Me.tabsUserFilter.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.tabsUserFilter.TabIndex = 163
        Me.tabsUserFilter.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiUserFilterDetails})
        Me.tabsUserFilter.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.tabsUserFilter.Text = "SuperTabControl6"
        '
        'SuperTabControlPanel22
        '
        Me.SuperTabControlPanel22.Controls.Add(Me.TextBoxX6)
        Me.SuperTabControlPanel22.Controls.Add(Me.Label13)
        Me.SuperTabControlPanel22.Controls.Add(Me.TextBoxX5)
        Me.SuperTabControlPanel22.Controls.Add(Me.Label12)
        Me.SuperTabControlPanel22.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel22.Location = New System.Drawing.Point(0, 25)
        Me.SuperTabControlPanel22.Name = "SuperTabControlPanel22"
        Me.SuperTabControlPanel22.Size = New System.Drawing.Size(653, 577)
        Me.SuperTabControlPanel22.TabIndex = 1
        Me.SuperTabControlPanel22.TabItem = Me.stiUserFilterDetails
        '
        'TextBoxX6
        '
        Me.TextBoxX6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxX6.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.TextBoxX6.Border.Class = "TextBoxBorder"
        Me.TextBoxX6.Border.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.TextBoxX6.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.filterSource, "Name", True))
        Me.TextBoxX6.DisabledBackColor = System.Drawing.Color.White
        Me.TextBoxX6.ForeColor = System.Drawing.Color.Black
        Me.TextBoxX6.Location = New System.Drawing.Point(94, 16)
        Me.TextBoxX6.Name = "TextBoxX6"
        Me.TextBoxX6.Size = New System.Drawing.Size(545, 22)
        Me.TextBoxX6.TabIndex = 154
        '
        'filterSource
        '
        Me.filterSource.DataSource = GetType(GALVENO.MailPolicy.Core.Filters.UserFilter)
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label13.Location = New System.Drawing.Point(14, 18)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(34, 17)
        Me.Label13.TabIndex = 155
        Me.Label13.Text = "Name:"
        '
        'TextBoxX5
        '
        Me.TextBoxX5.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxX5.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.TextBoxX5.Border.Class = "TextBoxBorder"
        Me.TextBoxX5.Border.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.TextBoxX5.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.filterSource, "Notes", True))
        Me.TextBoxX5.DisabledBackColor = System.Drawing.Color.White
        Me.TextBoxX5.ForeColor = System.Drawing.Color.Black
        Me.TextBoxX5.Location = New System.Drawing.Point(94, 47)
        Me.TextBoxX5.Multiline = True
        Me.TextBoxX5.Name = "TextBoxX5"
        Me.TextBoxX5.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxX5.Size = New System.Drawing.Size(545, 520)
        Me.TextBoxX5.TabIndex = 156
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        '
        '
        Me.Label12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label12.Location = New System.Drawing.Point(14, 49)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(29, 17)
        Me.Label12.TabIndex = 157
        Me.Label12.Text = "Note:"
        '
        'stiUserFilterDetails
        '
        Me.stiUserFilterDetails.AttachedControl = Me.SuperTabControlPanel22
        Me.stiUserFilterDetails.GlobalItem = False
        Me.stiUserFilterDetails.Name = "stiUserFilterDetails"
        Me.stiUserFilterDetails.Text = "Details"
        '
        'sPnl2
        '
        Me.sPnl2.DisabledBackColor = System.Drawing.Color.Empty
    End Sub

End Class
