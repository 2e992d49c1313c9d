''' <summary>
''' Holds values for an updater run: mailbox, credentials, message time, a property bag, updater
''' path, logger, last error and a log of attempts keyed by time.
''' </summary>
Public Interface IUpdaterContext
	Property Properties As IDictionary(Of String, Object)
	Property UpdaterPath As String
	Property Mailbox As String
	Property Credentials As Net.NetworkCredential
	Property MessageTime As DateTime
	Property LastError As String
	Property Log As Logging.ILogger
	Property Attempts As Dictionary(Of DateTime, String)
End Interface
