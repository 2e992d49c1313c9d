Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' The installer step of the server's setup.
''' </summary>
<RunInstaller(True)>
Public Class SetupInstaller
    Inherits Installer
    Public Shared Log As ILogger = LogManager.GetLogger("Setup")

    Public ReadOnly ProcessInstaller As New ServiceProcessInstaller With {.Account = ServiceAccount.LocalSystem}
    ''' <summary>
    ''' The service name matches AgentManager.BindingName, and Automatic start means the service
    ''' starts with Windows once it is registered.
    ''' </summary>
    Public ReadOnly ServiceInstaller As New ServiceInstaller With {.ServiceName = "CIMailPolicy", .DisplayName = "GALVENO Mail Policy Server", .Description = "GALVENO Mail Policy Server", .StartType = ServiceStartMode.Automatic}

    Public Sub New()
        ' Both child installers go into the Installers collection, so the base Install call at the
        ' end of Install runs them and registers the service under the chosen account.
        Installers.AddRange(New Installer() {ProcessInstaller, ServiceInstaller})
    End Sub

    ''' <summary>
    ''' Asks for the AD credentials and then the service account before the service is registered;
    ''' a dialog closed without OK stops the installation with its reason.
    ''' </summary>
    Public Overrides Sub Install(stateSaver As IDictionary)
        Program.ConfigureSetupLog(Settings.AppPath)
        ' The logger is fetched again after ConfigureSetupLog, so every later entry uses a logger
        ' obtained after the setup log was configured.
        Log = LogManager.GetLogger("Setup")
        Using form As New MainForm
            If form.ShowDialog() <> DialogResult.OK Then Throw New InstallException(form.InstallErrors.ToString())
        End Using
        ' The dialog opens with the installer's current user name and password. Returning an empty
        ' user name selects LocalSystem.
        Using form As New SelectServiceUserForm With {.User = ProcessInstaller.Username, .Pass = ProcessInstaller.Password}
            If form.ShowDialog() <> DialogResult.OK Then Throw New InstallException("User canceled installation")
            If String.IsNullOrEmpty(form.User) Then
                ProcessInstaller.Account = ServiceAccount.LocalSystem
            Else
                ProcessInstaller.Account = ServiceAccount.User
                ProcessInstaller.Username = form.User
                ProcessInstaller.Password = form.Pass
            End If
        End Using
        ' When no user name has been set, If falls back to the account kind, so LocalSystem is
        ' logged.
        Log.Info("Service account: {0}", If(ProcessInstaller.Username, ProcessInstaller.Account.ToString()))
        ' Registration happens only after both dialogs returned OK, because any earlier
        ' InstallException leaves before this call.
        MyBase.Install(stateSaver)
    End Sub
End Class
