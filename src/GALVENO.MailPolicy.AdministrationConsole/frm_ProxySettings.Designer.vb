<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Proxy
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Proxy))
        Me.pnlBtm = New System.Windows.Forms.Panel()
        Me.bnCancel = New System.Windows.Forms.Button()
        Me.bnApply = New System.Windows.Forms.Button()
        Me.pnlConfigInfo = New System.Windows.Forms.Panel()
        Me.bnBack = New System.Windows.Forms.Button()
        Me.lblConfigInfo = New DevComponents.DotNetBar.LabelX()
        Me.gbOWAProxy = New System.Windows.Forms.GroupBox()
        Me.lblBypasshelp = New DevComponents.DotNetBar.LabelX()
        Me.cbBypassonLocal = New System.Windows.Forms.CheckBox()
        Me.Label3 = New DevComponents.DotNetBar.LabelX()
        Me.Label2 = New DevComponents.DotNetBar.LabelX()
        Me.lblSampleProtocol = New DevComponents.DotNetBar.LabelX()
        Me.lblInf = New DevComponents.DotNetBar.LabelX()
        Me.lblOptional = New DevComponents.DotNetBar.LabelX()
        Me.lblProtocol = New DevComponents.DotNetBar.LabelX()
        Me.lblProxy = New DevComponents.DotNetBar.LabelX()
        Me.txtProxy = New System.Windows.Forms.TextBox()
        Me.lblProxyPort = New DevComponents.DotNetBar.LabelX()
        Me.txtProxyPort = New System.Windows.Forms.TextBox()
        Me.cboProxyProtocol = New System.Windows.Forms.ComboBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.btClearAll = New System.Windows.Forms.Button()
        Me.pnlBtm.SuspendLayout()
        Me.pnlConfigInfo.SuspendLayout()
        Me.gbOWAProxy.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBtm
        '
        Me.pnlBtm.Controls.Add(Me.bnCancel)
        Me.pnlBtm.Controls.Add(Me.bnApply)
        Me.pnlBtm.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBtm.Location = New System.Drawing.Point(0, 628)
        Me.pnlBtm.Name = "pnlBtm"
        Me.pnlBtm.Size = New System.Drawing.Size(968, 50)
        Me.pnlBtm.TabIndex = 2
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
        Me.bnCancel.Location = New System.Drawing.Point(695, 11)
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
        Me.bnApply.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
        Me.bnApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bnApply.Image = My.Resources.Resources.check
        Me.bnApply.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.bnApply.Location = New System.Drawing.Point(821, 11)
        Me.bnApply.Name = "bnApply"
        Me.bnApply.Size = New System.Drawing.Size(120, 30)
        Me.bnApply.TabIndex = 0
        Me.bnApply.Text = "Apply"
        Me.bnApply.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.bnApply.UseVisualStyleBackColor = False
        '
        'pnlConfigInfo
        '
        Me.pnlConfigInfo.BackColor = System.Drawing.Color.Black
        Me.pnlConfigInfo.Controls.Add(Me.bnBack)
        Me.pnlConfigInfo.Controls.Add(Me.lblConfigInfo)
        Me.pnlConfigInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlConfigInfo.Location = New System.Drawing.Point(0, 0)
        Me.pnlConfigInfo.Name = "pnlConfigInfo"
        Me.pnlConfigInfo.Size = New System.Drawing.Size(968, 40)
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
        'gbOWAProxy
        '
        Me.gbOWAProxy.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbOWAProxy.Controls.Add(Me.lblBypasshelp)
        Me.gbOWAProxy.Controls.Add(Me.cbBypassonLocal)
        Me.gbOWAProxy.Controls.Add(Me.Label3)
        Me.gbOWAProxy.Controls.Add(Me.Label2)
        Me.gbOWAProxy.Controls.Add(Me.lblSampleProtocol)
        Me.gbOWAProxy.Controls.Add(Me.lblInf)
        Me.gbOWAProxy.Controls.Add(Me.lblOptional)
        Me.gbOWAProxy.Controls.Add(Me.lblProtocol)
        Me.gbOWAProxy.Controls.Add(Me.lblProxy)
        Me.gbOWAProxy.Controls.Add(Me.txtProxy)
        Me.gbOWAProxy.Controls.Add(Me.lblProxyPort)
        Me.gbOWAProxy.Controls.Add(Me.txtProxyPort)
        Me.gbOWAProxy.Controls.Add(Me.cboProxyProtocol)
        Me.gbOWAProxy.Location = New System.Drawing.Point(134, 40)
        Me.gbOWAProxy.Name = "gbOWAProxy"
        Me.gbOWAProxy.Size = New System.Drawing.Size(659, 582)
        Me.gbOWAProxy.TabIndex = 1
        Me.gbOWAProxy.TabStop = False
        Me.gbOWAProxy.Text = "Proxy"
        '
        'lblBypasshelp
        '
        Me.lblBypasshelp.AutoSize = True
        Me.lblBypasshelp.Location = New System.Drawing.Point(361, 329)
        Me.lblBypasshelp.Name = "lblBypasshelp"
        Me.lblBypasshelp.Size = New System.Drawing.Size(205, 13)
        Me.lblBypasshelp.TabIndex = 30
        Me.lblBypasshelp.Text = "Requires protocol. Otherwise ignored."
        '
        'cbBypassonLocal
        '
        Me.cbBypassonLocal.AutoSize = True
        Me.cbBypassonLocal.Checked = True
        Me.cbBypassonLocal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbBypassonLocal.Enabled = False
        Me.cbBypassonLocal.Location = New System.Drawing.Point(138, 328)
        Me.cbBypassonLocal.Name = "cbBypassonLocal"
        Me.cbBypassonLocal.Size = New System.Drawing.Size(105, 17)
        Me.cbBypassonLocal.TabIndex = 3
        Me.cbBypassonLocal.Text = "Bypass on local"
        Me.cbBypassonLocal.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(361, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(31, 13)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "8080"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(361, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 13)
        Me.Label2.TabIndex = 27
        Me.Label2.Text = "Server01"
        '
        'lblSampleProtocol
        '
        Me.lblSampleProtocol.AutoSize = True
        Me.lblSampleProtocol.Location = New System.Drawing.Point(361, 304)
        Me.lblSampleProtocol.Name = "lblSampleProtocol"
        Me.lblSampleProtocol.Size = New System.Drawing.Size(281, 13)
        Me.lblSampleProtocol.TabIndex = 26
        Me.lblSampleProtocol.Text = "http://proxyserver:80/ (leave port blank to use Adress)"
        '
        'lblInf
        '
        Me.lblInf.AutoSize = True
        Me.lblInf.Location = New System.Drawing.Point(12, 27)
        Me.lblInf.Name = "lblInf"
        Me.lblInf.Size = New System.Drawing.Size(242, 13)
        Me.lblInf.TabIndex = 25
        Me.lblInf.Text = "Proxy settings are used by OWA, EWS, CLOUD"
        '
        'lblOptional
        '
        Me.lblOptional.AutoSize = True
        Me.lblOptional.Location = New System.Drawing.Point(51, 281)
        Me.lblOptional.Name = "lblOptional"
        Me.lblOptional.Size = New System.Drawing.Size(53, 13)
        Me.lblOptional.TabIndex = 17
        Me.lblOptional.Text = "Optional"
        '
        'lblProtocol
        '
        Me.lblProtocol.AutoSize = True
        Me.lblProtocol.Location = New System.Drawing.Point(51, 304)
        Me.lblProtocol.Name = "lblProtocol"
        Me.lblProtocol.Size = New System.Drawing.Size(53, 13)
        Me.lblProtocol.TabIndex = 16
        Me.lblProtocol.Text = "Protocol:"
        '
        'lblProxy
        '
        Me.lblProxy.AutoSize = True
        Me.lblProxy.Location = New System.Drawing.Point(51, 88)
        Me.lblProxy.Name = "lblProxy"
        Me.lblProxy.Size = New System.Drawing.Size(72, 13)
        Me.lblProxy.TabIndex = 11
        Me.lblProxy.Text = "Proxy-Server:"
        '
        'txtProxy
        '
        Me.txtProxy.Location = New System.Drawing.Point(138, 85)
        Me.txtProxy.Name = "txtProxy"
        Me.txtProxy.Size = New System.Drawing.Size(166, 22)
        Me.txtProxy.TabIndex = 0
        '
        'lblProxyPort
        '
        Me.lblProxyPort.Location = New System.Drawing.Point(51, 116)
        Me.lblProxyPort.Name = "lblProxyPort"
        Me.lblProxyPort.Size = New System.Drawing.Size(32, 12)
        Me.lblProxyPort.TabIndex = 14
        Me.lblProxyPort.Text = "Port:"
        '
        'txtProxyPort
        '
        Me.txtProxyPort.Location = New System.Drawing.Point(138, 113)
        Me.txtProxyPort.Name = "txtProxyPort"
        Me.txtProxyPort.Size = New System.Drawing.Size(40, 22)
        Me.txtProxyPort.TabIndex = 1
        '
        'cboProxyProtocol
        '
        Me.cboProxyProtocol.Items.AddRange(New Object() {"http://", "https://"})
        Me.cboProxyProtocol.Location = New System.Drawing.Point(138, 301)
        Me.cboProxyProtocol.Name = "cboProxyProtocol"
        Me.cboProxyProtocol.Size = New System.Drawing.Size(217, 21)
        Me.cboProxyProtocol.TabIndex = 2
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.earth_plug
        Me.PictureBox1.Location = New System.Drawing.Point(0, 40)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(128, 128)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 152
        Me.PictureBox1.TabStop = False
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PanelEx1.Controls.Add(Me.btClearAll)
        Me.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Right
        Me.PanelEx1.Location = New System.Drawing.Point(799, 40)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(169, 588)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 158
        '
        'btClearAll
        '
        Me.btClearAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClearAll.BackColor = System.Drawing.Color.Transparent
        Me.btClearAll.FlatAppearance.BorderColor = System.Drawing.Color.RoyalBlue
        Me.btClearAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btClearAll.Image = My.Resources.Resources.delete
        Me.btClearAll.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.btClearAll.Location = New System.Drawing.Point(18, 11)
        Me.btClearAll.Name = "btClearAll"
        Me.btClearAll.Size = New System.Drawing.Size(130, 70)
        Me.btClearAll.TabIndex = 6
        Me.btClearAll.Text = "Reset"
        Me.btClearAll.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btClearAll.UseVisualStyleBackColor = False
        '
        'frm_Proxy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(968, 678)
        Me.Controls.Add(Me.PanelEx1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.gbOWAProxy)
        Me.Controls.Add(Me.pnlConfigInfo)
        Me.Controls.Add(Me.pnlBtm)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(550, 500)
        Me.Name = "frm_Proxy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmConfigurre_EWS"
        Me.pnlBtm.ResumeLayout(False)
        Me.pnlConfigInfo.ResumeLayout(False)
        Me.pnlConfigInfo.PerformLayout()
        Me.gbOWAProxy.ResumeLayout(False)
        Me.gbOWAProxy.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlBtm As System.Windows.Forms.Panel
    Friend WithEvents bnCancel As System.Windows.Forms.Button
    Friend WithEvents bnApply As System.Windows.Forms.Button
    Friend WithEvents pnlConfigInfo As System.Windows.Forms.Panel
    Friend WithEvents bnBack As System.Windows.Forms.Button
    Friend WithEvents lblConfigInfo As DevComponents.DotNetBar.LabelX
    Friend WithEvents gbOWAProxy As System.Windows.Forms.GroupBox
    Friend WithEvents lblProxy As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtProxy As System.Windows.Forms.TextBox
    Friend WithEvents lblProxyPort As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents cboProxyProtocol As System.Windows.Forms.ComboBox
    Friend WithEvents lblOptional As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblProtocol As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblInf As DevComponents.DotNetBar.LabelX
    Friend WithEvents cbBypassonLocal As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblSampleProtocol As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblBypasshelp As DevComponents.DotNetBar.LabelX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents btClearAll As System.Windows.Forms.Button
End Class
