' Collects a directory account's credentials, checks them against Active Directory and, if the
' checks pass, stores them in the shared settings and closes with DialogResult.OK. When shown, the
' form loads saved values. If an Exchange version number above zero is found, it hides the domain
' controller field; otherwise it shows that field so a controller can be entered. btOk_Click
' connects first, then on an Exchange host requires membership of a group matching "Exchange
' Servers", and saves only after both steps succeed.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging

Public Class MainForm
  ''' <summary>
  ''' Cleared at each OK click. Cancel adds a line to it, so a caller can tell that the dialog was
  ''' abandoned.
  ''' </summary>
  Public InstallErrors As New Text.StringBuilder
  Private drag As Boolean
  Private mousex As Int32
  Private mousey As Int32

  ''' <summary>
  ''' These properties read and write the text boxes directly, so assigning User or Domain in code
  ''' also updates the visible fields.
  ''' </summary>
  Public Property User As String
    Get
      Return tbSchemaUser.Text
    End Get
    Set(value As String)
      tbSchemaUser.Text = value
    End Set
  End Property

  Public Property Password As String
    Get
      Return tbSchemaUserPassword.Text
    End Get
    Set(value As String)
      tbSchemaUserPassword.Text = value
    End Set
  End Property

  Public Property Domain As String
    Get
      Return tbSchemaUserDomain.Text
    End Get
    Set(value As String)
      tbSchemaUserDomain.Text = value
    End Set
  End Property

  Public Property DomainController As String
    Get
      Return tbSchemaUserDomainController.Text
    End Get
    Set(value As String)
      tbSchemaUserDomainController.Text = value
    End Set
  End Property


  Private Sub btOk_Click(sender As Object, e As EventArgs) Handles btOk.Click
    InstallErrors = New Text.StringBuilder
    Dim adc As ADController = Nothing
    Try

      ' An empty controller field passes no server list and leaves the choice to GetAdController.
      ' Otherwise the single entered name is passed as a one-element array.
      If String.IsNullOrEmpty(DomainController) Then
        adc = ADController.GetAdController(Domain, User, Password, Nothing)
      Else
        adc = ADController.GetAdController(Domain, User, Password, Nothing, New String() {DomainController})
      End If


    Catch ex As Exception
      SetupInstaller.Log.Error(ex, "Failed to connect to AD Directory")
      MsgBox(ex.Message, MsgBoxStyle.Critical, "Failed to connect to AD Directory")
      ' Leaving before DialogResult is set keeps the dialog open, so the user can correct the
      ' input.
      Exit Sub
    End Try
    Try

      ' The group check runs only when an Exchange version is detected. Otherwise a successful
      ' connection is enough.
      If Exchange.Environment.ExchangeVersion > 0 Then
        Dim u As ADUser = adc.GetUserBysamAccountName(User)
        SetupInstaller.Log.Debug("User: " & u.DistinguishedName)
        If Not u.MemberOf Is Nothing Then
          SetupInstaller.Log.Debug("--- MemberOf ---")
          For i = 0 To u.MemberOf.Count - 1
            SetupInstaller.Log.Debug("MemberOf: " & u.MemberOf(i))
          Next
        Else
          SetupInstaller.Log.Debug("MemberOf is NOTHING for " & u.DistinguishedName)
        End If

        ' This is a substring test on each group entry, so "CN=Exchange Servers,OU=Groups,..."
        ' passes. A Nothing list fails.
        If u.MemberOf Is Nothing OrElse u.MemberOf.Any(Function(f) f.Contains("Exchange Servers")) = False Then
          MsgBox("User is not member of ""Exchange Servers"" group", MsgBoxStyle.Critical, "AD Error")
          Exit Sub
        End If
      End If
    Catch ex As Exception
      SetupInstaller.Log.Error(ex, "Failed to connect to AD Directory")
      MsgBox("Failed to connect to AD Directory", MsgBoxStyle.Critical, "AD Error")
      Exit Sub
    End Try


    ' Settings are written from the text boxes only after both checks pass. In the Exchange layout
    ' SchemaMachine receives an empty string, because Shown cleared that field.
    Settings.Instance.SchemaUser = tbSchemaUser.Text
    Settings.Instance.SchemaUserDomain = tbSchemaUserDomain.Text
    Settings.Instance.SchemaUserPassword = tbSchemaUserPassword.Text
    Settings.Instance.SchemaMachine = DomainController
    ' A failed save is ignored, and the dialog still returns OK.
    Try
      Settings.Save()
    Catch ex As Exception

    End Try

    DialogResult = DialogResult.OK

  End Sub

  Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    tbSchemaUser.Text = Settings.Instance.SchemaUser
    tbSchemaUserPassword.Text = Settings.Instance.SchemaUserPassword
    tbSchemaUserDomain.Text = Settings.Instance.SchemaUserDomain
    ' If no domain has been saved, the field falls back to the domain of the current Windows
    ' session.
    If String.IsNullOrEmpty(tbSchemaUserDomain.Text) Then tbSchemaUserDomain.Text = System.Environment.UserDomainName

    If Exchange.Environment.GetExchangeVersionNumber() > 0 Then
      rbExchange.Checked = True
      tbSchemaUserDomainController.Text = ""
      tbSchemaUserDomainController.Visible = False
      Label2.Visible = False
    Else
      rbCloud.Checked = True
      tbSchemaUserDomainController.Text = Settings.Instance.SchemaMachine
      tbSchemaUserDomainController.Visible = True
      Label2.Visible = True

      Label1.Visible = False
      PictureBox2.Visible = False
    End If

    ' Briefly setting TopMost and then clearing it brings the window to the front without leaving
    ' it always on top.
    Focus()
    Activate()
    TopMost = True
    Update()
    TopMost = False
  End Sub

  Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
    InstallErrors.AppendLine("User canceled installation")
    Close()
  End Sub

  Private Sub btSelectUser_Click(sender As Object, e As EventArgs) Handles btSelectUser.Click
    Try
      Using obj As New AdministrationConsole.Controls.ActiveDirectory.ADPicker
        With obj
          .ReturnFormat = AdministrationConsole.Controls.ActiveDirectory.adPickerReturnFormat.adrfLDAP
          .ScopeFormat = AdministrationConsole.Controls.ActiveDirectory.adPickerScopeFormat.adpfObjectClass
          .ScopeType = AdministrationConsole.Controls.ActiveDirectory.adPickerScopeType.adptObjectCustom

          If .ShowDialog() = DialogResult.OK Then
            ' Each returned entry overwrites User and Domain, so with several selections the last
            ' one wins.
            For Each m_objItem As Object In .ReturnValues
              Try
                Using m_objEntry As New DirectoryServices.DirectoryEntry(m_objItem)


                User = CStr(m_objEntry.Properties("sAMAccountName")(0))
                ' The DNS domain is rebuilt from the DC= parts of the distinguished name. For
                ' example, "CN=Ann,OU=Staff,DC=corp,DC=example,DC=com" is uppercased, split at the
                ' commas, filtered to its DC= parts and joined as "CORP.EXAMPLE.COM".
                Domain = String.Join(".",
                                     CStr(m_objEntry.Properties("distinguishedName").Value).ToUpper.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries) _
                                     .Where(Function(f As String) f.Contains("DC=")) _
                                     .Select(Function(f) f.Replace("DC=", "")).ToArray)
                End Using

              Catch ex As Exception
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
              End Try
            Next
          End If
        End With

      End Using
    Catch ex As Exception
      MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

  Private Sub PnlTopBar_MouseDown(sender As Object, e As MouseEventArgs) Handles PnlTopBar.MouseDown
    drag = True
    ' Stores the cursor's offset from the form's corner, so MouseMove can keep that offset while
    ' dragging. For example, a cursor 30 px right of Left stays 30 px right.
    mousex = Windows.Forms.Cursor.Position.X - Me.Left
    mousey = Windows.Forms.Cursor.Position.Y - Me.Top
  End Sub

  Private Sub PnlTopBar_MouseMove(sender As Object, e As MouseEventArgs) Handles PnlTopBar.MouseMove
    If drag Then
      Top = Windows.Forms.Cursor.Position.Y - mousey
      Left = Windows.Forms.Cursor.Position.X - mousex
    End If
  End Sub

  Private Sub PnlTopBar_MouseUp(sender As Object, e As MouseEventArgs) Handles PnlTopBar.MouseUp
    ' Ends dragging, so later mouse moves over the bar no longer shift the window.
    drag = False
  End Sub

  Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    BringToFront()
  End Sub
End Class
