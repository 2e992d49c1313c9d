Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' The installer step of the server's setup.
''' </summary>
Public Class SetupInstaller
    Public Shared Log As ILogger = LogManager.GetLogger("Setup")
End Class
