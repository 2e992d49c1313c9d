<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.btCancel = New System.Windows.Forms.Button()
        Me.tbSchemaUserDomain = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tbSchemaUserPassword = New System.Windows.Forms.TextBox()
        Me.tbSchemaUser = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbSchemaUserDomainController = New System.Windows.Forms.TextBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.worker = New System.ComponentModel.BackgroundWorker()
        Me.btOk = New System.Windows.Forms.Button()
        Me.rbExchange = New System.Windows.Forms.RadioButton()
        Me.rbCloud = New System.Windows.Forms.RadioButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PnlTopBar = New System.Windows.Forms.Panel()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btSelectUser = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.PnlTopBar.SuspendLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btCancel.Image = My.Resources.Resources.delete
        Me.btCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btCancel.Location = New System.Drawing.Point(12, 11)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(150, 33)
        Me.btCancel.TabIndex = 4
        Me.btCancel.Text = "Cancel Installation"
        Me.btCancel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'tbSchemaUserDomain
        '
        Me.tbSchemaUserDomain.Location = New System.Drawing.Point(183, 98)
        Me.tbSchemaUserDomain.Name = "tbSchemaUserDomain"
        Me.tbSchemaUserDomain.Size = New System.Drawing.Size(264, 22)
        Me.tbSchemaUserDomain.TabIndex = 2
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label6.Location = New System.Drawing.Point(86, 101)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(86, 13)
        Me.Label6.TabIndex = 27
        Me.Label6.Text = "Domain (FQDN)"
        '
        'tbSchemaUserPassword
        '
        Me.tbSchemaUserPassword.Location = New System.Drawing.Point(183, 72)
        Me.tbSchemaUserPassword.Name = "tbSchemaUserPassword"
        Me.tbSchemaUserPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbSchemaUserPassword.Size = New System.Drawing.Size(264, 22)
        Me.tbSchemaUserPassword.TabIndex = 1
        '
        'tbSchemaUser
        '
        Me.tbSchemaUser.Location = New System.Drawing.Point(183, 46)
        Me.tbSchemaUser.Name = "tbSchemaUser"
        Me.tbSchemaUser.Size = New System.Drawing.Size(264, 22)
        Me.tbSchemaUser.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(86, 75)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 13)
        Me.Label5.TabIndex = 26
        Me.Label5.Text = "Password"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label4.Location = New System.Drawing.Point(86, 49)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(30, 13)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "User"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label1.Location = New System.Drawing.Point(89, 169)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(444, 57)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "Active Directory user must be member of:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Exchange Servers Gr" & _
            "oup" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Domain Users Group" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.user_gearwheel
        Me.PictureBox1.Location = New System.Drawing.Point(19, 49)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 29
        Me.PictureBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(86, 127)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "AD Controller"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbSchemaUserDomainController
        '
        Me.tbSchemaUserDomainController.Location = New System.Drawing.Point(183, 124)
        Me.tbSchemaUserDomainController.Name = "tbSchemaUserDomainController"
        Me.tbSchemaUserDomainController.Size = New System.Drawing.Size(264, 22)
        Me.tbSchemaUserDomainController.TabIndex = 31
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.information
        Me.PictureBox2.Location = New System.Drawing.Point(19, 169)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox2.TabIndex = 30
        Me.PictureBox2.TabStop = False
        '
        'worker
        '
        '
        'btOk
        '
        Me.btOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btOk.Image = My.Resources.Resources.checks
        Me.btOk.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btOk.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btOk.Location = New System.Drawing.Point(379, 11)
        Me.btOk.Name = "btOk"
        Me.btOk.Size = New System.Drawing.Size(150, 33)
        Me.btOk.TabIndex = 33
        Me.btOk.Text = "Install"
        Me.btOk.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btOk.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btOk.UseVisualStyleBackColor = True
        '
        'rbExchange
        '
        Me.rbExchange.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbExchange.AutoSize = True
        Me.rbExchange.Checked = True
        Me.rbExchange.Dock = System.Windows.Forms.DockStyle.Top
        Me.rbExchange.Enabled = False
        Me.rbExchange.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbExchange.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbExchange.Image = My.Resources.Resources.exchange64
        Me.rbExchange.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbExchange.Location = New System.Drawing.Point(0, 119)
        Me.rbExchange.Name = "rbExchange"
        Me.rbExchange.Size = New System.Drawing.Size(545, 72)
        Me.rbExchange.TabIndex = 34
        Me.rbExchange.TabStop = True
        Me.rbExchange.Text = "Exchange 2013 / 2016 / 2019 (incl. Core Servers)"
        Me.rbExchange.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbExchange.UseVisualStyleBackColor = True
        '
        'rbCloud
        '
        Me.rbCloud.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbCloud.AutoSize = True
        Me.rbCloud.Dock = System.Windows.Forms.DockStyle.Top
        Me.rbCloud.Enabled = False
        Me.rbCloud.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbCloud.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbCloud.Image = My.Resources.Resources.office_icon64
        Me.rbCloud.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rbCloud.Location = New System.Drawing.Point(0, 191)
        Me.rbCloud.Name = "rbCloud"
        Me.rbCloud.Size = New System.Drawing.Size(545, 72)
        Me.rbCloud.TabIndex = 35
        Me.rbCloud.Text = "Office 365 / Cloud / SMTP (EoL)"
        Me.rbCloud.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.rbCloud.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.PnlTopBar)
        Me.Panel2.Controls.Add(Me.Panel5)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(545, 119)
        Me.Panel2.TabIndex = 36
        '
        'PnlTopBar
        '
        Me.PnlTopBar.BackColor = System.Drawing.Color.White
        Me.PnlTopBar.Controls.Add(Me.PictureBox5)
        Me.PnlTopBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlTopBar.Location = New System.Drawing.Point(0, 5)
        Me.PnlTopBar.Name = "PnlTopBar"
        Me.PnlTopBar.Size = New System.Drawing.Size(545, 74)
        Me.PnlTopBar.TabIndex = 1
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = My.Resources.Resources.cisolution
        Me.PictureBox5.Location = New System.Drawing.Point(8, 12)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(297, 57)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox5.TabIndex = 0
        Me.PictureBox5.TabStop = False
        '
        'Panel5
        '
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(545, 5)
        Me.Panel5.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 86)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(211, 25)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Install GALVENO-Mail-Policy at:"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btCancel)
        Me.Panel1.Controls.Add(Me.btOk)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 498)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(545, 54)
        Me.Panel1.TabIndex = 37
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.tbSchemaUser)
        Me.Panel3.Controls.Add(Me.tbSchemaUserDomainController)
        Me.Panel3.Controls.Add(Me.tbSchemaUserDomain)
        Me.Panel3.Controls.Add(Me.tbSchemaUserPassword)
        Me.Panel3.Controls.Add(Me.btSelectUser)
        Me.Panel3.Controls.Add(Me.Label7)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Controls.Add(Me.PictureBox2)
        Me.Panel3.Controls.Add(Me.Label6)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.PictureBox1)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 263)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(545, 235)
        Me.Panel3.TabIndex = 38
        '
        'btSelectUser
        '
        Me.btSelectUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btSelectUser.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btSelectUser.Image = My.Resources.Resources.user_find
        Me.btSelectUser.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btSelectUser.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btSelectUser.Location = New System.Drawing.Point(453, 46)
        Me.btSelectUser.Name = "btSelectUser"
        Me.btSelectUser.Size = New System.Drawing.Size(48, 48)
        Me.btSelectUser.TabIndex = 34
        Me.btSelectUser.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(14, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(245, 25)
        Me.Label7.TabIndex = 33
        Me.Label7.Text = "Active Directory Credentials"
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = My.Resources.Resources.exchange64
        Me.PictureBox3.Location = New System.Drawing.Point(6, 126)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(64, 64)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox3.TabIndex = 39
        Me.PictureBox3.TabStop = False
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = My.Resources.Resources.office_icon64
        Me.PictureBox4.Location = New System.Drawing.Point(6, 196)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(64, 64)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox4.TabIndex = 40
        Me.PictureBox4.TabStop = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DimGray
        Me.ClientSize = New System.Drawing.Size(545, 552)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox4)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.rbCloud)
        Me.Controls.Add(Me.rbExchange)
        Me.Controls.Add(Me.Panel2)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GALVENO-MailPolicy Setup"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.PnlTopBar.ResumeLayout(False)
        Me.PnlTopBar.PerformLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents tbSchemaUserDomain As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tbSchemaUserPassword As System.Windows.Forms.TextBox
    Friend WithEvents tbSchemaUser As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents worker As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbSchemaUserDomainController As System.Windows.Forms.TextBox
    Friend WithEvents btOk As System.Windows.Forms.Button
    Friend WithEvents rbExchange As System.Windows.Forms.RadioButton
    Friend WithEvents rbCloud As System.Windows.Forms.RadioButton
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents PnlTopBar As System.Windows.Forms.Panel
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents btSelectUser As System.Windows.Forms.Button

End Class
