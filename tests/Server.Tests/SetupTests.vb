Imports System.Collections
Imports System.Configuration.Install
Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms

''' <summary>
''' The setup's install step as installutil runs it, against the AD stand-in (corp.example); the
''' dialogs are answered from a timer on their own thread.
''' </summary>
<Collection("Server")>
Public Class SetupTests
    Implements IDisposable

    ''' <summary>
    ''' These match the schema user, domain and password that RunningServer.Prepare writes to the
    ''' settings.
    ''' </summary>
    Private Const Domain = "corp.example", User = "svc-mailpolicy", Password = "Passw0rd!MailPolicy"
    ''' <summary>
    ''' Captured when the instance is built and put back in Dispose, so logging changes made during
    ''' an install do not carry into later tests.
    ''' </summary>
    Private ReadOnly logConfig As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration
    Private ReadOnly messages As New List(Of String)
    Private ReadOnly schemaUser, schemaMachine As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor and Dispose wrap every test
    ''' method.
    ''' </summary>
    Public Sub New()
        ' Points the settings at the tests' folder and the AD stand-in, in Exchange mode.
        Assert.NotNull(RunningServer.DataPath)
        schemaUser = Settings.Instance.SchemaUser
        schemaMachine = Settings.Instance.SchemaMachine
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NLog.LogManager.Configuration = logConfig
        ' A good login saves its own schema user; the other tests go on with the fixture's.
        Settings.Instance.SchemaUser = schemaUser
        Settings.Instance.SchemaMachine = schemaMachine
        ' Saving writes the restored schema values back to settings.xml, which later tests and
        ' processes read.
        Settings.Save()
    End Sub

    ''' <summary>
    ''' Hands each setup dialog that comes on top to the next answer; message boxes, a dialog left
    ''' without an answer and one whose answer fails are noted and closed.
    ''' </summary>
    Private Function Install(ParamArray answers As Action(Of Form)()) As SetupInstaller
        Dim installer As New SetupInstaller()
        ' Answers are used in order, and only MainForm or SelectServiceUserForm takes one; any
        ' other form goes to Answer.
        Dim pending As New Queue(Of Action(Of Form))(answers)
        ' Remembers the last form handled, so a dialog still open on the next tick is not answered
        ' twice.
        Dim seen As Form = Nothing
        ' A Windows Forms timer ticks through this thread's message loop, so ticks only arrive
        ' while the installer is showing a modal dialog that pumps messages.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       ' OpenForms keeps forms in the order they were opened, so
                                       ' the last visible one is the dialog on top.
                                       Dim top = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible)
                                       If top Is Nothing OrElse top Is seen Then Return
                                       seen = top
                                       ' With the queue empty, or with a message box on top,
                                       ' Answer records the caption and closes it; this also ends
                                       ' a dialog that has no answer left.
                                       Dim reply = If(pending.Count > 0 AndAlso (TypeOf top Is MainForm OrElse TypeOf top Is SelectServiceUserForm), pending.Dequeue(), AddressOf Answer)
                                       ' BeginInvoke posts the answer, so the tick handler returns
                                       ' before the click or close runs inside the dialog's loop.
                                       top.BeginInvoke(New MethodInvoker(Sub()
                                                                             Try
                                                                                 reply(top)
                                                                             Catch ex As Exception
                                                                                 ' A failing answer is noted and its form closed, so
                                                                                 ' the modal loop ends and Install returns instead of
                                                                                 ' hanging.
                                                                                 messages.Add(ex.Message)
                                                                                 top.Close()
                                                                             End Try
                                                                         End Sub))
                                   End Sub
            timer.Start()
            Try
                ' Blocks here while the dialogs are shown and answered from the timer.
                installer.Install(New Hashtable)
            Catch ex As InstallException
                ' Adds the captions of every box shown to the failure, so a failed install reports
                ' what the dialogs said.
                Throw New InstallException(ex.Message & " Shown: " & String.Join(" | ", messages), ex)
            End Try
        End Using
        Return installer
    End Function

    Private Sub Answer(messageBox As Form)
        messages.Add(messageBox.Text)
        messageBox.Close()
    End Sub

    Private Shared Function SetupLog() As String
        Return File.ReadAllText(Path.Combine(Settings.LogsPath, "setup.log"))
    End Function

    Private Shared Sub Click(form As Form, button As String)
        ' Single throws if the named button is missing or appears twice anywhere in the control
        ' tree.
        DirectCast(form.Controls.Find(button, True).Single(), Button).PerformClick()
    End Sub

    Private Shared Sub LogIn(form As Form, user As String, password As String)
        With DirectCast(form, MainForm)
            .User = user
            .Password = password
            .Domain = Domain
        End With
        ' btOk submits the login with the values set just above.
        Click(form, "btOk")
    End Sub

    <Fact>
    Public Sub GoodLoginListsTheGroupsSavesTheSchemaUserAndTakesTheServiceUser()
        Dim installer = Install(Sub(f) LogIn(f, User, Password),
                                Sub(f)
                                    ' Picks the user account option before filling in the user and
                                    ' password.
                                    DirectCast(f.Controls.Find("rbUser", True).Single(), RadioButton).Checked = True
                                    DirectCast(f, SelectServiceUserForm).User = Domain & "\" & User
                                    DirectCast(f, SelectServiceUserForm).Pass = Password
                                    Click(f, "Button1")
                                End Sub)
        Assert.Empty(messages)
        ' The setup log lists the group membership found for the login user.
        Assert.Contains("MemberOf: CN=Exchange Servers,OU=Groups,DC=corp,DC=example", SetupLog())
        Assert.Equal(User, Settings.Instance.SchemaUser)
        ' The saved schema user is the short name, not the distinguished name the fixture used.
        Assert.Contains("<SchemaUser>svc-mailpolicy</SchemaUser>", File.ReadAllText(Path.Combine(Settings.SettingsPath, "settings.xml")))
        Assert.Equal(ServiceAccount.User, installer.ProcessInstaller.Account)
        Assert.Equal(Domain & "\" & User, installer.ProcessInstaller.Username)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheErrorAndCancelStopsTheInstallation()
        ' The answers go in order to each MainForm or SelectServiceUserForm that comes on top,
        ' while the error boxes in between are recorded by Answer.
        Dim ex = Assert.Throws(Of InstallException)(Function() Install(Sub(f) Click(f, "btSelectUser"),
                                                                     Sub(f) LogIn(f, "CN=svc-mailpolicy,CN=Users,DC=corp,DC=example", "wrong"),
                                                                     Sub(f) Click(f, "btCancel")))
        ' Exactly two message boxes, in this order; any extra box would fail the test.
        Assert.Equal({"Error", "Failed to connect to AD Directory"}, messages)
        Assert.Contains("Invalid Credentials", SetupLog())
        Assert.Contains("User canceled installation", ex.Message)
    End Sub
End Class
