' frm_Proxy under Xvfb: its fields through Apply into ModXML and GALVENO-Sign.xml, read back by cisXMLReader.
Imports System.IO
Imports System.Windows.Forms
Imports GALVENO.MailPolicy.AdministrationConsole
Imports Xunit

Public Class ProxyTests

    <Fact>
    Public Sub ApplyWritesTheProxyIntoTheSettingsFile()
        ' Reading MailboxTests.Data runs its setup, so the settings file lands in the temporary
        ' settings folder.
        Dim unused = MailboxTests.Data
        Dim form As New frm_Proxy()
        form.Show()
        Application.DoEvents()
        Field(Of TextBox)(form, "txtProxy").Text = "proxy.corp.example"
        Field(Of TextBox)(form, "txtProxyPort").Text = "3128"
        Field(Of ComboBox)(form, "cboProxyProtocol").Text = "http://"
        Dim apply = Field(Of Button)(form, "bnApply")
        ' Apply is enabled after the edits and disabled once the click has applied them.
        Assert.True(apply.Enabled)
        apply.PerformClick()
        Assert.False(apply.Enabled)
        form.Hide()
        Assert.Equal("proxy.corp.example", ModXML.INI_ProxyServer)
        Dim file = Path.Combine(Server.Settings.SettingsPath, "GALVENO-Sign.xml")
        Assert.Contains("ProxyServer=""proxy.corp.example""", IO.File.ReadAllText(file))
        ' Clearing the three values before cisXMLReader reads the file shows that Apply wrote the
        ' port and protocol as well as the server.
        ModXML.INI_ProxyServer = "" : ModXML.INI_ProxyPort = "" : ModXML.INI_ProxyProtocol = ""
        ModXML.cisXMLReader(file)
        Assert.Equal({"proxy.corp.example", "3128", "http://"}, {ModXML.INI_ProxyServer, ModXML.INI_ProxyPort, ModXML.INI_ProxyProtocol})
    End Sub
End Class
