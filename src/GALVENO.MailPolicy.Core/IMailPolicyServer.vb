''' <summary>
''' Exposes a mail policy server: switching mail processing on and off, reading its settings
''' provider and name, and checking AD credentials for a user and domain. It also reads counters of
''' processed, errored and sent messages.
''' </summary>
Public Interface IMailPolicyServer
	Sub EnableMailProcessing()
	Sub DisableMailProcessing()
	ReadOnly Property IsMailProcessingEnabled As Boolean
	ReadOnly Property SettingsProvider As ISettingsProvider
	ReadOnly Property ServerName As String
	Function IsADUserValid(ByVal user As String, ByVal password As String, ByVal domain As String) As Boolean
	ReadOnly Property ProcessedMessagesCount As Long
	ReadOnly Property ErrorsCount As Long
	ReadOnly Property SentMessagesCount As Long
End Interface
