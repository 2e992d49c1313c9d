' The console's main window under Xvfb: its screens and tabs, FillView and the embedded config panel.
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Filters
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainFormTests

    ''' <summary>
    ''' Installs the settings as the console application's settings before the form is built, then
    ''' shows it and pumps pending messages once so layout has run before the tests read sizes and
    ''' visibility.
    ''' </summary>
    Private Shared Function ShowMainForm(settings As Server.Settings) As MainForm
        Global.GALVENO.MailPolicy.AdministrationConsole.My.MyProject.Application.Settings = settings
        Dim form As New MainForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub MainFormLaysOutItsScreensAndTabs()
        Using form = ShowMainForm(New Server.Settings)
            ' System menu entries are left out so only the nine screens remain; the expected texts
            ' double the ampersand because a single one in control text marks a mnemonic.
            Dim items = form.SideNav1.Items.OfType(Of SideNavItem)().Where(Function(i) Not i.IsSystemMenu).ToList()
            Assert.Equal({"Rules && Actions", "Userfilters", "Signatures && Marketing", "Replacements", "Statistic && Log", "Report", "Download", "Registration", "Settings"}, items.Select(Function(i) i.Text))
            For Each item In items
                ' Checking one item must leave exactly that item's panel visible, and the size
                ' check catches a panel that did not fill the window; the assertion message
                ' carries the item text and size.
                item.Checked = True
                Application.DoEvents()
                Assert.All(items, Sub(other) Assert.Equal(other Is item, other.Panel.Visible))
                Assert.True(item.Panel.Width > 500 AndAlso item.Panel.Height > 400, item.Text & " " & item.Panel.Size.ToString())
            Next
            ' The loop left the last screen checked, so the rules screen is checked again before
            ' its tabs are read.
            form.SideNavRules.Checked = True
            Assert.Equal({"Details", "Direction", "Conditions", "Actions", "Classes"}, form.tabsRule.Tabs.Cast(Of BaseItem)().Select(Function(t) t.Text))
            ' Index 3 is the fourth tab, Actions, whose attached page must then be visible.
            form.tabsRule.SelectedTabIndex = 3
            Assert.Equal("Actions", form.tabsRule.SelectedTab.Text)
            Assert.True(form.tabsRule.SelectedTab.AttachedControl.Visible)
            ' pnlConfig stays hidden while no config form is embedded.
            Assert.False(form.pnlConfig.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub FillViewShowsTheSettingsInUse()
        Using form = ShowMainForm(New Server.Settings)
            ' The form starts from empty settings, so no rule is bound yet.
            Assert.Equal(0, form.ruleSource.Count)
            Dim s As New Server.Settings With {.LogMaxDays = 12, .QueueCount = 3, .ReportEmail = "audit@example.com", .AutoDiscoverUrl = "mail.example.com", .LicensedUser = "Ann Lee", .SchemaUser = "svc-ad", .SchemaUserPassword = "Pw1", .SchemaUserDomain = "corp.example"}
            s.Rules.Add(New Rule With {.Name = "Footer", .Notes = "all mail"})
            s.Rules.Add(New Rule With {.Name = "Block", .Enabled = False})
            s.UserFilters.Add(New UserFilter With {.Name = "Sales"})
            s.InternalEmails.AddRange({"a@example.com", "b@example.com"})
            s.ADRoots.AddRange({"dc1.corp.example", "dc2.corp.example"})
            ' The new settings replace the application's settings after the form was built; only
            ' the FillView call below carries them into the controls.
            Global.GALVENO.MailPolicy.AdministrationConsole.My.MyProject.Application.Settings = s
            form.FillView()
            form.SideNavRules.Checked = True
            Application.DoEvents()

            ' The rules grid hosts one DataGridView; row 1 is the second rule added, and cell 1
            ' holds its name.
            Dim grid = form.rulesGrid.Controls.OfType(Of DataGridView)().Single()
            Assert.Equal(2, grid.Rows.Count)
            Assert.Equal("Block", grid.Rows(1).Cells(1).Value)
            ' TextBoxX2 follows ruleSource's current item: it shows the first rule at position 0
            ' and the second once the position moves to 1.
            Assert.Equal("Footer", form.TextBoxX2.Text)
            form.ruleSource.Position = 1
            Assert.Equal("Block", form.TextBoxX2.Text)
            Assert.Equal("Sales", form.TextBoxX6.Text)
            Assert.Equal(12, form.numKeepLogs.Value)
            Assert.Equal(3, form.numProcesses.Value)
            Assert.Equal("audit@example.com", form.tbReportEmail.Text)
            Assert.Equal("mail.example.com", form.tbAutoDiscover.Text)
            ' List settings come back as one entry per line of a multi-line text box.
            Assert.Equal({"a@example.com", "b@example.com"}, form.tbInternalEmails.Lines)
            Assert.Equal("Ann Lee", form.tbUser.Text)
            Assert.Equal({"svc-ad", "Pw1", "corp.example"}, {form.tbAdUser.Text, form.tbAdPass.Text, form.tbAdDomain.Text})
            Assert.Equal({"dc1.corp.example", "dc2.corp.example"}, form.tbADController.Lines)
        End Using
    End Sub

    <Fact>
    Public Sub ShowConfigFormInPanelEmbedsTheFormOverTheScreens()
        Using form = ShowMainForm(New Server.Settings)
            Dim config As New Form With {.Text = "Proxy settings"}
            ' Embedding makes the form a borderless, non-top-level child of pnlConfig sized to the
            ' panel's client area, and hides the toolbar and the server info panel while it shows.
            form.ShowConfigFormInPanel(config)
            Application.DoEvents()
            Assert.True(form.pnlConfig.Visible)
            Assert.Same(form.pnlConfig, config.Parent)
            Assert.False(config.TopLevel)
            Assert.True(config.Visible)
            Assert.Equal(FormBorderStyle.None, config.FormBorderStyle)
            Assert.False(form.MetroToolbar1.Visible)
            Assert.False(form.pnlServerInfo.Visible)
            Assert.True(form.pnlConfig.Width > 1000, form.pnlConfig.Size.ToString())
            Assert.Equal(form.pnlConfig.ClientSize, config.Size)
        End Using
    End Sub
End Class
