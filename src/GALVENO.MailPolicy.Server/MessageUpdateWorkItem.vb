' Holds one message update job: retry timing and attempt count, whether a report is forced, a
' fresh context and report log for each instance, and the original message id.
Imports GALVENO.MailPolicy.Core

Public Class MessageUpdateWorkItem
    Public Property ForceSendReport As Boolean = False
    Public Property StartTime As Date
    Public Property NextTry As Date
    Public Property Attempts as Integer

    Public Property Context As IUpdaterContext = New UpdaterContext()
    Public Property ItemLog As MessageReport = New MessageReport()

    Public Property OriginalMessageId as String
End Class
