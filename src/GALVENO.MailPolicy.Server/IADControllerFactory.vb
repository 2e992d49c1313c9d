' Contract for connecting to a directory with credentials, supplying and checking controllers, and
' reporting cache update activity.
Imports GALVENO.MailPolicy.Core

Public Interface IADControllerFactory
    Function TryConnect(ByVal user As String, ByVal password As String, ByVal domain As String) As Boolean
    Function GetADController() As ActiveDirectory.ADController
    Sub CheckAdController(ByVal controller As ActiveDirectory.ADController)
    ReadOnly Property IsCacheUpdateRunning As Boolean
End Interface
