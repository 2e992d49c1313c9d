Imports GALVENO.MailPolicy.Core.Logging

Namespace Smtp
    ''' <summary>
    ''' Counts the files in the SMTP service's Queue folder, at most every 10 seconds, with the
    ''' Exchange monitor's hysteresis: full above MaxQueue, normal again at MinQueue or below.
    ''' </summary>
    Public Class SmtpServerQueueMonitor
        Implements IServerQueueMonitor

        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("QueueMonitor")
        Private ReadOnly _lock As New Object
        Private _full As Boolean
        ''' <summary>
        ''' MinValue makes the first call count the queue at once.
        ''' </summary>
        Private _nextCheck As DateTime = DateTime.MinValue

        Public Function IsQueueFull() As Boolean Implements IServerQueueMonitor.IsQueueFull
            If Not Settings.Instance.CheckMaxMinQueue Then Return False
            SyncLock _lock
                ' Within the ten seconds the cached state is returned. The lock lets only one
                ' caller count at a time.
                If DateTime.Now < _nextCheck Then Return _full
                _nextCheck = DateTime.Now.AddSeconds(10)
                Try
                    Dim folder = Environment.QueueDirectory
                    ' A missing folder counts as zero files, which never reads as full.
                    Dim count = If(IO.Directory.Exists(folder), IO.Directory.EnumerateFiles(folder).Count(), 0)
                    ' With MaxQueue 500 and MinQueue 100, 501 files set full. The state then stays
                    ' full until the count drops to 100 or fewer.
                    Dim full = count > If(_full, Settings.Instance.MinQueue, Settings.Instance.MaxQueue)
                    ' The log line is written only when the state flips.
                    If full <> _full Then Log.Warn("SMTP queue {0} holds {1} messages. Rules are {2}", folder, count, If(full, "OFF", "ON"))
                    _full = full
                Catch ex As Exception
                    Log.Error(ex, "Failed to check SMTP queue")
                    ' An error reports not full. _nextCheck was already moved forward, so the next
                    ' attempt waits ten seconds.
                    _full = False
                End Try
                Return _full
            End SyncLock
        End Function
    End Class
End Namespace
