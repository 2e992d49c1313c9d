''' <summary>
''' Extends BackgroundWorker so running work can be forcibly stopped: OnDoWork records the start
''' time and the executing thread, and Abort aborts that thread, which OnDoWork catches, marks as
''' cancelled and resets.
''' </summary>
Public Class AbortableBackgroundWorker
    Inherits System.ComponentModel.BackgroundWorker

    Private workerThread As Threading.Thread
    Private _startTime As Date = Date.MinValue

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property StartTime As Date
        Get
            Return _startTime
        End Get
        Private Set(value As Date)
            _startTime = value
        End Set
    End Property

    Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)
        StartTime = Date.Now

        workerThread = Threading.Thread.CurrentThread

        Try

            MyBase.OnDoWork(e)

        Catch ex As Threading.ThreadAbortException

            e.Cancel = True
            Threading.Thread.ResetAbort()

        Finally
            ' Cleared on every exit, so a later Abort does nothing once the work has finished.
            workerThread = Nothing
        End Try
    End Sub

    Public Sub Abort()
        If workerThread IsNot Nothing Then
            workerThread.Abort()
            workerThread = Nothing
        End If
    End Sub

End Class
