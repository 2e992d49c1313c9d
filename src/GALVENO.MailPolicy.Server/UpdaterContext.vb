Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' What one Sent-Items update needs: the .data package, the mailbox, the account and the log.
''' </summary>
Public Class UpdaterContext
    Implements IUpdaterContext

    ''' <summary>
    ''' Created empty for every context, so callers can add entries without a null check.
    ''' </summary>
    Public Property Properties As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IUpdaterContext.Properties
    Public Property UpdaterPath As String Implements IUpdaterContext.UpdaterPath
    Public Property Mailbox As String Implements IUpdaterContext.Mailbox
    Public Property Credentials As Net.NetworkCredential Implements IUpdaterContext.Credentials
    Public Property MessageTime As DateTime Implements IUpdaterContext.MessageTime
    Public Property LastError As String Implements IUpdaterContext.LastError
    Public Property Log As ILogger Implements IUpdaterContext.Log
    ''' <summary>
    ''' Created empty and keyed by time, so it holds at most one entry for each distinct DateTime.
    ''' </summary>
    Public Property Attempts As Dictionary(Of DateTime, String) = New Dictionary(Of DateTime, String) Implements IUpdaterContext.Attempts

End Class
