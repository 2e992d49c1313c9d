' Lets the user view and edit the proxy server, port and protocol that the ModXML settings hold.
' On load, Init copies those settings into the text boxes and applies the display language. After
' that, edits mark the form as changed and enable Apply. Apply, or answering Yes when leaving,
' copies the fields back into ModXML and writes the settings file. Closing the form restores the
' main form's toolbar and panels.
Imports Independentsoft.Webdav.Exchange
Imports System.Xml

Public Class frm_Proxy

    ''' <summary>
    ''' Set to True by any edit made after startup and reset to False after a save. It decides
    ''' whether Apply is enabled and whether leaving the form asks to save.
    ''' </summary>
    Private SomeChanged As Boolean = False
    ''' <summary>
    ''' Stays False while Init fills the fields, so the TextChanged events raised by that filling
    ''' are not counted as user edits.
    ''' </summary>
    Private StartupComplete As Boolean = False

    Private Sub bnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Undoes the main form's layout while this form is shown: it shows the toolbar and server info
    ''' panel again and hides the config panel.
    ''' </summary>
    Private Sub frmConfigure_EWS_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        My.Application.MainForm.MetroToolbar1.Visible = True
        My.Application.MainForm.pnlServerInfo.Visible = True

        If My.Application.MainForm.pnlConfig.Visible = True Then
            My.Application.MainForm.pnlConfig.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Copies the three fields into ModXML without checking them. It always returns True, so
    ''' ApplySettings always writes.
    ''' </summary>
    Private Function CheckSaving() As Boolean

        ModXML.INI_ProxyServer = txtProxy.Text
        ModXML.INI_ProxyPort = txtProxyPort.Text
        ModXML.INI_ProxyProtocol = cboProxyProtocol.Text

        Return True

    End Function

    Private Sub bnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnApply.Click

        ApplySettings()

    End Sub

    Private Sub ApplySettings()

        If CheckSaving() Then
            ' The settings file is written only after CheckSaving has stored the current field
            ' values in ModXML.
            cisXMLWriter(My.Application.SettingsPath & "\GALVENO-Sign.xml")

        End If

        ' Reset after writing so that Apply turns disabled and BackButton no longer asks to save.
        SomeChanged = False
        CheckButtonState()

    End Sub

    ''' <summary>
    ''' Runs from the Load event. Any exception, including one from a missing language value, is
    ''' shown in a message box. StartupComplete is still set afterwards, so later edits are tracked.
    ''' </summary>
    Public Sub Init()

        Try


            cboProxyProtocol.Text = ModXML.INI_ProxyProtocol
            txtProxy.Text = ModXML.INI_ProxyServer
            txtProxyPort.Text = ModXML.INI_ProxyPort

            SomeChanged = False

            SetLanguage(INI_StartUpLanguage)

            CheckButtonState()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)

        End Try

        StartupComplete = True

    End Sub

    ''' <summary>
    ''' Checks whether the apply button should be enabled or disabled
    ''' </summary>
    Private Sub CheckButtonState()

        If SomeChanged = False Then
            bnApply.Enabled = False

        Else
            bnApply.Enabled = True
        End If

    End Sub

    Private Sub frm_Config_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated

        If StartupComplete = False Then
            StartupComplete = True

        End If

    End Sub


    ''' <summary>
    ''' A language whose lowercase form starts with "de", for example "DE-at", gets German captions.
    ''' Any other value gets English. The form title is also copied into lblConfigInfo.
    ''' </summary>
    Private Sub SetLanguage(ByVal language As String)

        If language.ToLower.StartsWith("de") Then

            Text = "Proxy-Einstellungen"

            lblConfigInfo.Text = Text

            gbOWAProxy.Text = "Proxy"
            lblInf.Text = "Proxy Einstellungen werden von  OWA, EWS und CLOUD verwendet"
            lblOptional.Text = "Optional"
            lblProtocol.Text = "Protokoll:"
            lblSampleProtocol.Text = "http://proxyserver:80/ (Adresse wird verwendet wenn Port leer ist)"
            lblBypasshelp.Text = "Eingabe bei Protokoll erforderlich, wird sonst ignoriert."
            cbBypassonLocal.Text = "Lokale Adressen umgehen"

            btClearAll.Text = "Zurücksetzen"
            bnCancel.Text = "Abbrechen"
            bnApply.Text = "Übernehmen"

        Else
            Text = "Proxy settings"

            lblConfigInfo.Text = Text

            gbOWAProxy.Text = "Proxy"
            lblInf.Text = "Proxy settings are used by OWA, EWS and CLOUD"
            lblOptional.Text = "Optional"
            lblProtocol.Text = "Protocol:"
            lblSampleProtocol.Text = "http://proxyserver:80/ (leave port blank to use Adress)"
            lblBypasshelp.Text = "Requires protocol. Otherwise ignored."
            cbBypassonLocal.Text = "Bypass on local"

            btClearAll.Text = "Reset"
            bnCancel.Text = "Cancel"
            bnApply.Text = "Apply"

        End If

    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only if it is wired to an event elsewhere.
    ''' </summary>
    Private Sub cBoxLss_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If StartupComplete = False Then
            Exit Sub

        End If

        SomeChanged = True
        CheckButtonState()

    End Sub

    Private Sub cboProxyProtocol_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProxyProtocol.TextChanged

        If StartupComplete = False Then
            Exit Sub

        End If

        SomeChanged = True
        CheckButtonState()

    End Sub

    ''' <summary>
    ''' One handler covers both the server and the port text boxes. It ignores changes made before
    ''' startup completes.
    ''' </summary>
    Private Sub myHandleTextchanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProxy.TextChanged, txtProxyPort.TextChanged

        If StartupComplete = False Then
            Exit Sub

        End If

        SomeChanged = True
        CheckButtonState()

    End Sub


    Private Sub myCheckBoxHandleCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If StartupComplete = False Then
            Exit Sub

        End If

        SomeChanged = True
        CheckButtonState()

    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        System.Diagnostics.Process.Start("http://technet.microsoft.com/en-us/library/aa997435.aspx")

    End Sub

    ''' <summary>
    ''' Also handles Disposed, so on close both this handler and the one above check the config
    ''' panel.
    ''' </summary>
    Private Sub frm_Proxy_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        If My.Application.MainForm.pnlConfig.Visible = True Then
            My.Application.MainForm.pnlConfig.Visible = False
        End If

    End Sub


    Private Sub frm_Config3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Init()

    End Sub

    Private Sub bnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bnBack.Click

        BackButton()

    End Sub

    ''' <summary>
    ''' Clearing only empties the fields. Because startup is complete, the TextChanged handlers mark
    ''' the form as changed. The stored settings stay as they were until the user applies.
    ''' </summary>
    Private Sub ClearFields()

        txtProxy.Text = String.Empty
        txtProxyPort.Text = String.Empty
        cboProxyProtocol.Text = String.Empty

    End Sub

    ''' <summary>
    ''' If anything changed, the user is asked in their language whether to save. Yes applies the
    ''' settings and No discards the edits. In both cases the form then closes.
    ''' </summary>
    Public Sub BackButton()

        If SomeChanged = True Then
            Dim result As DialogResult

            If INI_StartUpLanguage.ToLower.StartsWith("de") Then
                result = MessageBox.Show("Sollen die Änderungen gespeichert werden?", "Frage", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Else
                result = MessageBox.Show("Save the changes you made?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            End If

            If result = Windows.Forms.DialogResult.Yes Then

                ApplySettings()

            End If

        End If

        Me.Close()

    End Sub

    Private Sub btClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClearAll.Click
        ClearFields()
    End Sub

End Class
