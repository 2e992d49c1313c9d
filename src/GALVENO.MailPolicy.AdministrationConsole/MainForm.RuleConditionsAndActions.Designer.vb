Partial Class MainForm
    Inherits DevComponents.DotNetBar.Metro.MetroAppForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart5()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        lvSelectedClasses.Size = New System.Drawing.Size(253, 479)
        lvSelectedClasses.TabIndex = 53
        lvSelectedClasses.UseCompatibleStateImageBehavior = False
        lvSelectedClasses.View = System.Windows.Forms.View.Details
        ColumnHeader3.Text = "Class"
        ColumnHeader3.Width = 275
        btRemoveClass.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRemoveClass.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btRemoveClass.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRemoveClass.Location = New System.Drawing.Point(278, 120)
        btRemoveClass.Name = "btRemoveClass"
        btRemoveClass.Size = New System.Drawing.Size(113, 23)
        btRemoveClass.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRemoveClass.TabIndex = 55
        btRemoveClass.Text = "Remove"
        btAddClass.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btAddClass.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btAddClass.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btAddClass.Location = New System.Drawing.Point(278, 91)
        btAddClass.Name = "btAddClass"
        btAddClass.Size = New System.Drawing.Size(113, 23)
        btAddClass.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btAddClass.TabIndex = 54
        btAddClass.Text = "Add ->"
        stiRuleClasses.AttachedControl = Me.SuperTabControlPanel14
        stiRuleClasses.GlobalItem = False
        stiRuleClasses.Name = "stiRuleClasses"
        stiRuleClasses.Text = "Classes"
        SuperTabControlPanel10.Controls.Add(Me.pnlActionTop)
        SuperTabControlPanel10.Controls.Add(Me.pnlActionBottom)
        SuperTabControlPanel10.Controls.Add(Me.StepIndicator3)
        SuperTabControlPanel10.Dock = System.Windows.Forms.DockStyle.Fill
        SuperTabControlPanel10.Location = New System.Drawing.Point(0, 28)
        SuperTabControlPanel10.Name = "SuperTabControlPanel10"
        SuperTabControlPanel10.Size = New System.Drawing.Size(653, 574)
        SuperTabControlPanel10.TabIndex = 0
        SuperTabControlPanel10.TabItem = Me.stiRuleAction
        SuperTabControlPanel10.Visible = False
        pnlActionTop.CanvasColor = System.Drawing.SystemColors.Control
        pnlActionTop.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        pnlActionTop.Controls.Add(Me.Label17)
        pnlActionTop.Controls.Add(Me.ruleActionsList)
        pnlActionTop.Controls.Add(Me.btActionDown)
        pnlActionTop.Controls.Add(Me.btActionUp)
        pnlActionTop.Controls.Add(Me.btAddAction)
        pnlActionTop.Controls.Add(Me.btClearAction)
        pnlActionTop.DisabledBackColor = System.Drawing.Color.Empty
        pnlActionTop.Dock = System.Windows.Forms.DockStyle.Fill
        pnlActionTop.Location = New System.Drawing.Point(0, 4)
        pnlActionTop.Name = "pnlActionTop"
        pnlActionTop.Size = New System.Drawing.Size(653, 340)
        pnlActionTop.Style.Alignment = System.Drawing.StringAlignment.Center
        pnlActionTop.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        pnlActionTop.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        pnlActionTop.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        pnlActionTop.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        pnlActionTop.Style.GradientAngle = 90
        pnlActionTop.TabIndex = 31
        Label17.AutoSize = True
        Label17.BackColor = System.Drawing.Color.Transparent
        Label17.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Label17.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Label17.ForeColor = System.Drawing.Color.Black
        Label17.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Label17.Location = New System.Drawing.Point(11, 8)
        Label17.Name = "Label17"
        Label17.Size = New System.Drawing.Size(369, 17)
        Label17.TabIndex = 19
        Label17.Text = "If conditions matched and exceptions NOT matched, apply selected actions:"
        ruleActionsList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ruleActionsList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        ruleActionsList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        ruleActionsList.ForeColor = System.Drawing.Color.Black
        ruleActionsList.FormattingEnabled = True
        ruleActionsList.Location = New System.Drawing.Point(11, 57)
        ruleActionsList.Name = "ruleActionsList"
        ruleActionsList.Size = New System.Drawing.Size(634, 271)
        ruleActionsList.TabIndex = 18
        btActionDown.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btActionDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btActionDown.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btActionDown.Enabled = False
        btActionDown.Image = CType(resources.GetObject("btActionDown.Image"), System.Drawing.Image)
        btActionDown.Location = New System.Drawing.Point(622, 31)
        btActionDown.Name = "btActionDown"
        btActionDown.Size = New System.Drawing.Size(23, 23)
        btActionDown.TabIndex = 23
        btActionUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btActionUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btActionUp.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btActionUp.Enabled = False
        btActionUp.Image = CType(resources.GetObject("btActionUp.Image"), System.Drawing.Image)
        btActionUp.Location = New System.Drawing.Point(593, 31)
        btActionUp.Name = "btActionUp"
        btActionUp.Size = New System.Drawing.Size(23, 23)
        btActionUp.TabIndex = 22
        btAddAction.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btAddAction.AutoExpandOnClick = True
        btAddAction.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btAddAction.Image = CType(resources.GetObject("btAddAction.Image"), System.Drawing.Image)
        btAddAction.ImeMode = System.Windows.Forms.ImeMode.NoControl
        btAddAction.Location = New System.Drawing.Point(11, 30)
        btAddAction.Name = "btAddAction"
        btAddAction.Size = New System.Drawing.Size(150, 24)
        btAddAction.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btAddAction.TabIndex = 20
        btAddAction.Text = "Add action"
        btClearAction.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btClearAction.AutoExpandOnClick = True
        btClearAction.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btClearAction.Image = CType(resources.GetObject("btClearAction.Image"), System.Drawing.Image)
        btClearAction.Location = New System.Drawing.Point(169, 30)
        btClearAction.Name = "btClearAction"
        btClearAction.Size = New System.Drawing.Size(126, 24)
        btClearAction.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btClearAction.TabIndex = 21
        btClearAction.Text = "Clear"
        pnlActionBottom.CanvasColor = System.Drawing.SystemColors.Control
        pnlActionBottom.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        pnlActionBottom.Controls.Add(Me.Label19)
        pnlActionBottom.Controls.Add(Me.ruleElseActionsList)
        pnlActionBottom.Controls.Add(Me.btAddElseAction)
        pnlActionBottom.Controls.Add(Me.btElseActionUp)
        pnlActionBottom.Controls.Add(Me.btClearElseAction)
        pnlActionBottom.Controls.Add(Me.btElseActionDown)
        pnlActionBottom.DisabledBackColor = System.Drawing.Color.Empty
        pnlActionBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        pnlActionBottom.Location = New System.Drawing.Point(0, 344)
        pnlActionBottom.Name = "pnlActionBottom"
        pnlActionBottom.Size = New System.Drawing.Size(653, 230)
        pnlActionBottom.Style.Alignment = System.Drawing.StringAlignment.Center
        pnlActionBottom.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        pnlActionBottom.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        pnlActionBottom.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        pnlActionBottom.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        pnlActionBottom.Style.GradientAngle = 90
        pnlActionBottom.TabIndex = 35
        Label19.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Label19.AutoSize = True
        Label19.BackColor = System.Drawing.Color.Transparent
        Label19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Label19.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Label19.ForeColor = System.Drawing.Color.Black
        Label19.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Label19.Location = New System.Drawing.Point(11, 8)
        Label19.Name = "Label19"
        Label19.Size = New System.Drawing.Size(344, 17)
        Label19.TabIndex = 25
        Label19.Text = "If conditions matched and exceptions matched, apply selected actions:"
        ruleElseActionsList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ruleElseActionsList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        ruleElseActionsList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        ruleElseActionsList.ForeColor = System.Drawing.Color.Black
        ruleElseActionsList.FormattingEnabled = True
        ruleElseActionsList.Location = New System.Drawing.Point(11, 62)
        ruleElseActionsList.Name = "ruleElseActionsList"
        ruleElseActionsList.Size = New System.Drawing.Size(634, 154)
        ruleElseActionsList.TabIndex = 24
        btAddElseAction.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btAddElseAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btAddElseAction.AutoExpandOnClick = True
        btAddElseAction.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btAddElseAction.Image = CType(resources.GetObject("btAddElseAction.Image"), System.Drawing.Image)
        btAddElseAction.ImeMode = System.Windows.Forms.ImeMode.NoControl
        btAddElseAction.Location = New System.Drawing.Point(11, 30)
        btAddElseAction.Name = "btAddElseAction"
        btAddElseAction.Size = New System.Drawing.Size(150, 24)
        btAddElseAction.TabIndex = 26
        btAddElseAction.Text = "Add action"
        btElseActionUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btElseActionUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btElseActionUp.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btElseActionUp.Enabled = False
        btElseActionUp.Image = CType(resources.GetObject("btElseActionUp.Image"), System.Drawing.Image)
        btElseActionUp.Location = New System.Drawing.Point(593, 30)
        btElseActionUp.Name = "btElseActionUp"
        btElseActionUp.Size = New System.Drawing.Size(23, 23)
        btElseActionUp.TabIndex = 28
        btClearElseAction.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btClearElseAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btClearElseAction.AutoExpandOnClick = True
        btClearElseAction.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btClearElseAction.Image = CType(resources.GetObject("btClearElseAction.Image"), System.Drawing.Image)
        btClearElseAction.Location = New System.Drawing.Point(169, 30)
        btClearElseAction.Name = "btClearElseAction"
        btClearElseAction.Size = New System.Drawing.Size(126, 24)
        btClearElseAction.TabIndex = 27
        btClearElseAction.Text = "Clear"
        btElseActionDown.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btElseActionDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        btElseActionDown.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btElseActionDown.Enabled = False
        btElseActionDown.Image = CType(resources.GetObject("btElseActionDown.Image"), System.Drawing.Image)
        btElseActionDown.Location = New System.Drawing.Point(622, 30)
        btElseActionDown.Name = "btElseActionDown"
        btElseActionDown.Size = New System.Drawing.Size(23, 23)
        btElseActionDown.TabIndex = 29
        StepIndicator3.CurrentStep = 3
        StepIndicator3.Dock = System.Windows.Forms.DockStyle.Top
        StepIndicator3.Location = New System.Drawing.Point(0, 0)
        StepIndicator3.Name = "StepIndicator3"
        StepIndicator3.Size = New System.Drawing.Size(653, 4)
        StepIndicator3.StepCount = 4
        StepIndicator3.TabIndex = 30
        stiRuleAction.AttachedControl = Me.SuperTabControlPanel10
        stiRuleAction.GlobalItem = False
        stiRuleAction.Name = "stiRuleAction"
        stiRuleAction.Text = "Actions"
        SuperTabControlPanel9.Controls.Add(Me.pnlConditionTop)
        SuperTabControlPanel9.Controls.Add(Me.pnlConditionBottom)
        SuperTabControlPanel9.Controls.Add(Me.StepIndicator2)
        SuperTabControlPanel9.Dock = System.Windows.Forms.DockStyle.Fill
        SuperTabControlPanel9.Location = New System.Drawing.Point(0, 28)
        SuperTabControlPanel9.Name = "SuperTabControlPanel9"
        SuperTabControlPanel9.Size = New System.Drawing.Size(653, 574)
        SuperTabControlPanel9.TabIndex = 0
        SuperTabControlPanel9.TabItem = Me.stiRuleCondition
        SuperTabControlPanel9.Visible = False
        pnlConditionTop.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        pnlConditionTop.Controls.Add(Me.cbMoreOptions)
        pnlConditionTop.Controls.Add(Me.Label20)
        pnlConditionTop.Controls.Add(Me.btAddCondition)
        pnlConditionTop.Controls.Add(Me.ruleConditionsList)
        pnlConditionTop.Controls.Add(Me.btClearCondition)
        pnlConditionTop.DisabledBackColor = System.Drawing.Color.Empty
        pnlConditionTop.Dock = System.Windows.Forms.DockStyle.Fill
        pnlConditionTop.Location = New System.Drawing.Point(0, 4)
        pnlConditionTop.Name = "pnlConditionTop"
        pnlConditionTop.Size = New System.Drawing.Size(653, 340)
        pnlConditionTop.Style.Alignment = System.Drawing.StringAlignment.Center
        pnlConditionTop.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        pnlConditionTop.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        pnlConditionTop.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        pnlConditionTop.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        pnlConditionTop.Style.GradientAngle = 90
        pnlConditionTop.TabIndex = 24
        cbMoreOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        cbMoreOptions.AutoSize = True
        cbMoreOptions.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        cbMoreOptions.ForeColor = System.Drawing.Color.Black
        cbMoreOptions.Location = New System.Drawing.Point(14, 309)
        cbMoreOptions.Name = "cbMoreOptions"
        cbMoreOptions.Size = New System.Drawing.Size(169, 17)
        cbMoreOptions.TabIndex = 168
        cbMoreOptions.Text = "Show options for exception"
        cbMoreOptions.UseVisualStyleBackColor = False
        Label20.AutoSize = True
        Label20.BackColor = System.Drawing.Color.Transparent
        Label20.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Label20.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Label20.ForeColor = System.Drawing.Color.Black
        Label20.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Label20.Location = New System.Drawing.Point(11, 8)
        Label20.Name = "Label20"
        Label20.Size = New System.Drawing.Size(268, 17)
        Label20.TabIndex = 12
        Label20.Text = "Rule will be triggered, if selected conditions will match:"
        btAddCondition.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btAddCondition.AutoExpandOnClick = True
        btAddCondition.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btAddCondition.Image = CType(resources.GetObject("btAddCondition.Image"), System.Drawing.Image)
        btAddCondition.Location = New System.Drawing.Point(11, 30)
        btAddCondition.Name = "btAddCondition"
        btAddCondition.Size = New System.Drawing.Size(150, 23)
        btAddCondition.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btAddCondition.TabIndex = 14
        btAddCondition.Text = "Add condition"
        ruleConditionsList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ruleConditionsList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        ruleConditionsList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        ruleConditionsList.ForeColor = System.Drawing.Color.Black
        ruleConditionsList.FormattingEnabled = True
        ruleConditionsList.Location = New System.Drawing.Point(11, 57)
        ruleConditionsList.Name = "ruleConditionsList"
        ruleConditionsList.Size = New System.Drawing.Size(634, 245)
        ruleConditionsList.TabIndex = 10
        btClearCondition.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btClearCondition.AutoExpandOnClick = True
        btClearCondition.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btClearCondition.Image = CType(resources.GetObject("btClearCondition.Image"), System.Drawing.Image)
        btClearCondition.Location = New System.Drawing.Point(169, 30)
        btClearCondition.Name = "btClearCondition"
        btClearCondition.Size = New System.Drawing.Size(150, 23)
        btClearCondition.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btClearCondition.TabIndex = 15
        btClearCondition.Text = "Clear"
        pnlConditionBottom.CanvasColor = System.Drawing.SystemColors.Control
        pnlConditionBottom.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        pnlConditionBottom.Controls.Add(Me.ruleExceptionsList)
        pnlConditionBottom.Controls.Add(Me.btClearException)
        pnlConditionBottom.Controls.Add(Me.Label21)
        pnlConditionBottom.Controls.Add(Me.btAddException)
        pnlConditionBottom.DisabledBackColor = System.Drawing.Color.Empty
        pnlConditionBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        pnlConditionBottom.Location = New System.Drawing.Point(0, 344)
        pnlConditionBottom.Name = "pnlConditionBottom"
        pnlConditionBottom.Size = New System.Drawing.Size(653, 230)
        pnlConditionBottom.Style.Alignment = System.Drawing.StringAlignment.Center
        pnlConditionBottom.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        pnlConditionBottom.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        pnlConditionBottom.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        pnlConditionBottom.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        pnlConditionBottom.Style.GradientAngle = 90
        pnlConditionBottom.TabIndex = 25
        ruleExceptionsList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ruleExceptionsList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        ruleExceptionsList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        ruleExceptionsList.ForeColor = System.Drawing.Color.Black
        ruleExceptionsList.FormattingEnabled = True
        ruleExceptionsList.Location = New System.Drawing.Point(11, 62)
        ruleExceptionsList.Name = "ruleExceptionsList"
        ruleExceptionsList.Size = New System.Drawing.Size(634, 154)
        ruleExceptionsList.TabIndex = 11
        btClearException.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btClearException.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btClearException.AutoExpandOnClick = True
        btClearException.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btClearException.Image = CType(resources.GetObject("btClearException.Image"), System.Drawing.Image)
        btClearException.Location = New System.Drawing.Point(169, 30)
        btClearException.Name = "btClearException"
        btClearException.Size = New System.Drawing.Size(150, 23)
        btClearException.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btClearException.TabIndex = 17
        btClearException.Text = "Clear"
        Label21.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Label21.AutoSize = True
        Label21.BackColor = System.Drawing.Color.Transparent
        Label21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Label21.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Label21.ForeColor = System.Drawing.Color.Black
        Label21.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Label21.Location = New System.Drawing.Point(11, 8)
        Label21.Name = "Label21"
        Label21.Size = New System.Drawing.Size(221, 17)
        Label21.TabIndex = 13
        Label21.Text = "Rule except, if selected conditions will match:"
        btAddException.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btAddException.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        btAddException.AutoExpandOnClick = True
        btAddException.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btAddException.Image = CType(resources.GetObject("btAddException.Image"), System.Drawing.Image)
        btAddException.ImeMode = System.Windows.Forms.ImeMode.NoControl
        btAddException.Location = New System.Drawing.Point(11, 30)
        btAddException.Name = "btAddException"
        btAddException.Size = New System.Drawing.Size(150, 23)
        btAddException.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btAddException.TabIndex = 16
        btAddException.Text = "Add exception"
        StepIndicator2.CurrentStep = 2
        StepIndicator2.Dock = System.Windows.Forms.DockStyle.Top
        StepIndicator2.Location = New System.Drawing.Point(0, 0)
        StepIndicator2.Name = "StepIndicator2"
        StepIndicator2.Size = New System.Drawing.Size(653, 4)
        StepIndicator2.StepCount = 4
        StepIndicator2.TabIndex = 18
        stiRuleCondition.AttachedControl = Me.SuperTabControlPanel9
        stiRuleCondition.GlobalItem = False
        stiRuleCondition.Name = "stiRuleCondition"
        stiRuleCondition.Text = "Conditions"
        sPnl1.DisabledBackColor = System.Drawing.Color.Empty
        sPnl1.Dock = System.Windows.Forms.DockStyle.Left
        sPnl1.Location = New System.Drawing.Point(287, 10)
        sPnl1.Name = "sPnl1"
        sPnl1.Size = New System.Drawing.Size(10, 598)
        sPnl1.TabIndex = 164
        SuperTabControl4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        SuperTabControl4.ControlBox.CloseBox.Name = ""
        SuperTabControl4.ControlBox.MenuBox.Name = ""
        SuperTabControl4.ControlBox.Name = ""
        SuperTabControl4.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl4.ControlBox.MenuBox, Me.SuperTabControl4.ControlBox.CloseBox})
        SuperTabControl4.ControlBox.Visible = False
        SuperTabControl4.Controls.Add(Me.SuperTabControlPanel20)
        SuperTabControl4.Dock = System.Windows.Forms.DockStyle.Left
        SuperTabControl4.ForeColor = System.Drawing.Color.Black
        SuperTabControl4.Location = New System.Drawing.Point(10, 10)
        SuperTabControl4.Name = "SuperTabControl4"
        SuperTabControl4.ReorderTabsEnabled = True
        SuperTabControl4.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        SuperTabControl4.SelectedTabIndex = 0
        SuperTabControl4.Size = New System.Drawing.Size(277, 598)
        SuperTabControl4.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        SuperTabControl4.TabIndex = 163
        SuperTabControl4.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiRulesLeft})
        SuperTabControl4.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010Mail
        SuperTabControlPanel20.Controls.Add(Me.rulesGrid)
        SuperTabControlPanel20.Controls.Add(Me.Panel4)
        SuperTabControlPanel20.Dock = System.Windows.Forms.DockStyle.Fill
        SuperTabControlPanel20.Location = New System.Drawing.Point(0, 25)
        SuperTabControlPanel20.Name = "SuperTabControlPanel20"
        SuperTabControlPanel20.Size = New System.Drawing.Size(277, 573)
        SuperTabControlPanel20.TabIndex = 1
        SuperTabControlPanel20.TabItem = Me.stiRulesLeft
        rulesGrid.BackColor = System.Drawing.Color.Transparent
        rulesGrid.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        rulesGrid.DefaultVisualStyles.CellStyles.ReadOnly.TextColor = System.Drawing.Color.Black
        rulesGrid.Dock = System.Windows.Forms.DockStyle.Fill
        rulesGrid.FilterExprColors.SysFunction = System.Drawing.Color.DarkRed
        rulesGrid.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        rulesGrid.ForeColor = System.Drawing.Color.Black
        rulesGrid.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        rulesGrid.Location = New System.Drawing.Point(0, 55)
        rulesGrid.Name = "rulesGrid"
        rulesGrid.PrimaryGrid.ActiveRowIndicatorStyle = DevComponents.DotNetBar.SuperGrid.ActiveRowIndicatorStyle.None
        rulesGrid.PrimaryGrid.AllowRowResize = True
        rulesGrid.PrimaryGrid.AutoGenerateColumns = False
        rulesGrid.PrimaryGrid.AutoSelectDeleteBoundRows = False
        rulesGrid.PrimaryGrid.AutoSelectNewBoundRows = False
        rulesGrid.PrimaryGrid.Caption.Text = "Rules"
        rulesGrid.PrimaryGrid.Caption.Visible = False
        rulesGrid.PrimaryGrid.CellDragBehavior = DevComponents.DotNetBar.SuperGrid.CellDragBehavior.None
        rulesGrid.PrimaryGrid.ColumnHeader.FilterImageVisibility = DevComponents.DotNetBar.SuperGrid.ImageVisibility.NotSet
        rulesGrid.PrimaryGrid.ColumnHeader.RowHeight = 25
        rulesGrid.PrimaryGrid.ColumnHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.ColumnHeaderClickBehavior.None
        rulesGrid.PrimaryGrid.Columns.Add(Me.GridColumn4)
        rulesGrid.PrimaryGrid.Columns.Add(Me.GridColumn5)
        rulesGrid.PrimaryGrid.Columns.Add(Me.GridColumn6)
        rulesGrid.PrimaryGrid.EnableColumnFiltering = True
        rulesGrid.PrimaryGrid.EnableFiltering = True
        rulesGrid.PrimaryGrid.EnableSelectionBuffering = False
        rulesGrid.PrimaryGrid.ExpandButtonType = DevComponents.DotNetBar.SuperGrid.ExpandButtonType.None
        rulesGrid.PrimaryGrid.Filter.FilterImage = My.Resources.funnel
        rulesGrid.PrimaryGrid.GridLines = DevComponents.DotNetBar.SuperGrid.GridLines.Horizontal
        rulesGrid.PrimaryGrid.GroupHeaderClickBehavior = DevComponents.DotNetBar.SuperGrid.GroupHeaderClickBehavior.SortAndGroup
        rulesGrid.PrimaryGrid.GroupRowHeaderVisibility = DevComponents.DotNetBar.SuperGrid.RowHeaderVisibility.ShowAlways
        rulesGrid.PrimaryGrid.IndentGroups = False
        rulesGrid.PrimaryGrid.InitialSelection = DevComponents.DotNetBar.SuperGrid.RelativeSelection.Next
        rulesGrid.PrimaryGrid.MultiSelect = False
        rulesGrid.PrimaryGrid.SelectionGranularity = DevComponents.DotNetBar.SuperGrid.SelectionGranularity.Row
        rulesGrid.PrimaryGrid.ShowRowDirtyMarker = False
        rulesGrid.PrimaryGrid.ShowRowHeaders = False
        rulesGrid.ShowCustomFilterHelp = False
        rulesGrid.Size = New System.Drawing.Size(277, 518)
        rulesGrid.SizingStyle = DevComponents.DotNetBar.SuperGrid.Style.StyleType.Default
        rulesGrid.TabIndex = 13
        rulesGrid.TabSelection = DevComponents.DotNetBar.SuperGrid.TabSelection.Column
        rulesGrid.Text = "SuperGridControl3"
        Me.GridColumn4.CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
        Me.GridColumn4.DataPropertyName = "Enabled"
        Me.GridColumn4.EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridCheckBoxXEditControl)
        Me.GridColumn4.HeaderText = "Active"
        Me.GridColumn4.MarkRowDirtyOnCellValueChange = False
        Me.GridColumn4.Name = "Active"
        Me.GridColumn4.Width = 30
        Me.GridColumn5.AllowEdit = False
        Me.GridColumn5.AutoSizeMode = DevComponents.DotNetBar.SuperGrid.ColumnAutoSizeMode.Fill
        Me.GridColumn5.DataPropertyName = "Name"
        Me.GridColumn5.HeaderText = "Name"
        Me.GridColumn5.Name = "Name"
        Me.GridColumn5.ReadOnly = True
        Me.GridColumn6.HeaderText = "Notes"
        Me.GridColumn6.Name = "Notes"
        Me.GridColumn6.Width = 50
        Panel4.CanvasColor = System.Drawing.SystemColors.Control
        Panel4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Panel4.Controls.Add(Me.bnFunnel)
        Panel4.Controls.Add(Me.btCopyRule)
        Panel4.Controls.Add(Me.btRuleDelete)
        Panel4.Controls.Add(Me.btRuleDown)
        Panel4.Controls.Add(Me.btRuleEdit)
        Panel4.Controls.Add(Me.btRuleUp)
        Panel4.Controls.Add(Me.btRuleAdd)
        Panel4.DisabledBackColor = System.Drawing.Color.Empty
        Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Panel4.Location = New System.Drawing.Point(0, 0)
        Panel4.Name = "Panel4"
        Panel4.Size = New System.Drawing.Size(277, 55)
        Panel4.Style.Alignment = System.Drawing.StringAlignment.Center
        Panel4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Panel4.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Panel4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Panel4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Panel4.Style.GradientAngle = 90
        Panel4.TabIndex = 145
        bnFunnel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        bnFunnel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        bnFunnel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        bnFunnel.Image = My.Resources.funnel
        bnFunnel.Location = New System.Drawing.Point(168, 4)
        bnFunnel.Name = "bnFunnel"
        bnFunnel.Size = New System.Drawing.Size(24, 24)
        bnFunnel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        bnFunnel.TabIndex = 145
        bnFunnel.Tooltip = "Filter"
        btCopyRule.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btCopyRule.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btCopyRule.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btCopyRule.Image = CType(resources.GetObject("btCopyRule.Image"), System.Drawing.Image)
        btCopyRule.Location = New System.Drawing.Point(142, 4)
        btCopyRule.Name = "btCopyRule"
        btCopyRule.Size = New System.Drawing.Size(24, 24)
        btCopyRule.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btCopyRule.TabIndex = 143
        btCopyRule.Tooltip = "Copy rule"
        btRuleDelete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRuleDelete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRuleDelete.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btRuleDelete.Image = CType(resources.GetObject("btRuleDelete.Image"), System.Drawing.Image)
        btRuleDelete.Location = New System.Drawing.Point(194, 4)
        btRuleDelete.Name = "btRuleDelete"
        btRuleDelete.Size = New System.Drawing.Size(24, 24)
        btRuleDelete.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRuleDelete.TabIndex = 9
        btRuleDelete.Tooltip = "Delete selected rule"
        btRuleDown.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRuleDown.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRuleDown.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btRuleDown.Image = CType(resources.GetObject("btRuleDown.Image"), System.Drawing.Image)
        btRuleDown.Location = New System.Drawing.Point(246, 4)
        btRuleDown.Name = "btRuleDown"
        btRuleDown.Size = New System.Drawing.Size(24, 24)
        btRuleDown.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRuleDown.TabIndex = 12
        btRuleDown.Tooltip = "move down"
        btRuleEdit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRuleEdit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRuleEdit.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btRuleEdit.Image = CType(resources.GetObject("btRuleEdit.Image"), System.Drawing.Image)
        btRuleEdit.Location = New System.Drawing.Point(116, 4)
        btRuleEdit.Name = "btRuleEdit"
        btRuleEdit.Size = New System.Drawing.Size(24, 24)
        btRuleEdit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRuleEdit.TabIndex = 144
        btRuleEdit.Tooltip = "Edit rule"
        btRuleUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRuleUp.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRuleUp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btRuleUp.Image = CType(resources.GetObject("btRuleUp.Image"), System.Drawing.Image)
        btRuleUp.Location = New System.Drawing.Point(220, 4)
        btRuleUp.Name = "btRuleUp"
        btRuleUp.Size = New System.Drawing.Size(24, 24)
        btRuleUp.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRuleUp.TabIndex = 11
        btRuleUp.Tooltip = "move up"
        btRuleAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        btRuleAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btRuleAdd.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        btRuleAdd.Image = CType(resources.GetObject("btRuleAdd.Image"), System.Drawing.Image)
        btRuleAdd.Location = New System.Drawing.Point(68, 4)
        btRuleAdd.Name = "btRuleAdd"
        btRuleAdd.Size = New System.Drawing.Size(46, 24)
        btRuleAdd.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btRuleAdd.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btNewRule, Me.btAddRuleWizard})
        btRuleAdd.TabIndex = 8
        btRuleAdd.Tooltip = "Add new rule"
        btNewRule.GlobalItem = False
        btNewRule.Name = "btNewRule"
        btNewRule.Text = "New blank rule"
        btAddRuleWizard.GlobalItem = False
        btAddRuleWizard.Name = "btAddRuleWizard"
        btAddRuleWizard.Text = "Add rule by wizard..."
        stiRulesLeft.AttachedControl = Me.SuperTabControlPanel20
        stiRulesLeft.GlobalItem = False
        stiRulesLeft.Name = "stiRulesLeft"
        stiRulesLeft.Text = "Rules"
        SideNavPanel3.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(211, Byte), Integer))
        SideNavPanel3.Controls.Add(Me.SuperTabControl3)
        SideNavPanel3.Controls.Add(Me.sPnl3)
        SideNavPanel3.Controls.Add(Me.SuperTabControl2)
        SideNavPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        SideNavPanel3.ForeColor = System.Drawing.Color.Black
        SideNavPanel3.Location = New System.Drawing.Point(176, 31)
        SideNavPanel3.Name = "SideNavPanel3"
        SideNavPanel3.Padding = New System.Windows.Forms.Padding(10)
        SideNavPanel3.Size = New System.Drawing.Size(960, 622)
        SideNavPanel3.TabIndex = 10
        SideNavPanel3.Visible = False
        SuperTabControl3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        SuperTabControl3.ControlBox.CloseBox.Name = ""
        SuperTabControl3.ControlBox.MenuBox.Name = ""
        SuperTabControl3.ControlBox.Name = ""
        SuperTabControl3.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl3.ControlBox.MenuBox, Me.SuperTabControl3.ControlBox.CloseBox})
        SuperTabControl3.ControlBox.Visible = False
        SuperTabControl3.Controls.Add(Me.SuperTabControlPanel19)
        SuperTabControl3.Dock = System.Windows.Forms.DockStyle.Fill
        SuperTabControl3.ForeColor = System.Drawing.Color.Black
        SuperTabControl3.Location = New System.Drawing.Point(297, 10)
        SuperTabControl3.Name = "SuperTabControl3"
        SuperTabControl3.ReorderTabsEnabled = True
        SuperTabControl3.SelectedTabFont = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        SuperTabControl3.SelectedTabIndex = 0
        SuperTabControl3.Size = New System.Drawing.Size(653, 602)
        SuperTabControl3.TabFont = New System.Drawing.Font("Segoe UI", 9.75!)
        SuperTabControl3.TabIndex = 124
        SuperTabControl3.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.stiPreview})
        SuperTabControl3.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010Mail
        SuperTabControl3.Text = "SuperTabControl3"
        SuperTabControlPanel19.Controls.Add(Me.wbPreview)
        SuperTabControlPanel19.Controls.Add(Me.pnlVarDetails)
        SuperTabControlPanel19.Dock = System.Windows.Forms.DockStyle.Fill
        SuperTabControlPanel19.Location = New System.Drawing.Point(0, 25)
        SuperTabControlPanel19.Name = "SuperTabControlPanel19"
        SuperTabControlPanel19.Size = New System.Drawing.Size(653, 577)
        SuperTabControlPanel19.TabIndex = 1
        SuperTabControlPanel19.TabItem = Me.stiPreview
        wbPreview.Dock = System.Windows.Forms.DockStyle.Fill
        wbPreview.IsWebBrowserContextMenuEnabled = False
        wbPreview.Location = New System.Drawing.Point(0, 127)
        wbPreview.MinimumSize = New System.Drawing.Size(20, 20)
        wbPreview.Name = "wbPreview"
        wbPreview.ScriptErrorsSuppressed = True
        wbPreview.Size = New System.Drawing.Size(653, 450)
        wbPreview.TabIndex = 0
        wbPreview.WebBrowserShortcutsEnabled = False
        pnlVarDetails.Controls.Add(Me.lblFileName)
        pnlVarDetails.Controls.Add(Me.bnSpecialVarSave)
        pnlVarDetails.Controls.Add(Me.Label11)
        pnlVarDetails.Controls.Add(Me.TextBox1)
        pnlVarDetails.Controls.Add(Me.lblVarDesc)
        pnlVarDetails.Controls.Add(Me.Label14)
        pnlVarDetails.Controls.Add(Me.DateTimePicker2)
        pnlVarDetails.Controls.Add(Me.Label18)
        pnlVarDetails.Controls.Add(Me.DateTimePicker1)
        pnlVarDetails.DisabledBackColor = System.Drawing.Color.Empty
        pnlVarDetails.Dock = System.Windows.Forms.DockStyle.Top
        pnlVarDetails.Location = New System.Drawing.Point(0, 0)
        pnlVarDetails.Name = "pnlVarDetails"
        pnlVarDetails.Size = New System.Drawing.Size(653, 127)
        pnlVarDetails.TabIndex = 1
        pnlVarDetails.Visible = False
        lblFileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        lblFileName.AutoSize = True
        lblFileName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        lblFileName.ForeColor = System.Drawing.Color.Black
        lblFileName.Location = New System.Drawing.Point(406, 85)
        lblFileName.Name = "lblFileName"
        lblFileName.Size = New System.Drawing.Size(58, 17)
        lblFileName.TabIndex = 61
        lblFileName.Text = "lblFilename"
        lblFileName.Visible = False
        bnSpecialVarSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        bnSpecialVarSave.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        bnSpecialVarSave.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        bnSpecialVarSave.Image = CType(resources.GetObject("bnSpecialVarSave.Image"), System.Drawing.Image)
        bnSpecialVarSave.Location = New System.Drawing.Point(382, 35)
        bnSpecialVarSave.Name = "bnSpecialVarSave"
        bnSpecialVarSave.Size = New System.Drawing.Size(116, 24)
        bnSpecialVarSave.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        bnSpecialVarSave.TabIndex = 60
        bnSpecialVarSave.Text = "Save"
        bnSpecialVarSave.Tooltip = "Save rule"
        Label11.AutoSize = True
        Label11.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Label11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Label11.ForeColor = System.Drawing.Color.Black
        Label11.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Label11.Location = New System.Drawing.Point(14, 88)
        Label11.Name = "Label11"
        Label11.Size = New System.Drawing.Size(60, 17)
        Label11.TabIndex = 59
    End Sub

End Class
