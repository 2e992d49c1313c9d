Imports System.Threading

''' <summary>
''' A work item queued on an AbortableThreadPool: ManualResetEvent is set when it has run or was
''' cancelled, Error holds what it threw (or why it was cancelled).
''' </summary>
Public Class WorkItem
    Friend Sub New(callback As WorkItemCallback, state As Object)
        Me.Callback = callback
        Me.State = state
    End Sub

    Friend ReadOnly Callback As WorkItemCallback
    Friend ReadOnly State As Object
    Friend Thread As Thread
    Public ReadOnly ManualResetEvent As New ManualResetEvent(False)
    Public Property Result As Object
    Public Property [Error] As Exception
    Public Property Status As WorkItemStatus = WorkItemStatus.Queued
End Class

''' <summary>
''' Runs work items on the .NET thread pool and lets a caller cancel one that waits, or abort the
''' thread of one that runs.
''' </summary>
Public Class AbortableThreadPool
    Private ReadOnly _queue As New LinkedList(Of WorkItem)
    Private ReadOnly _running As New List(Of WorkItem)

    Public Function QueueUserWorkItem(callback As WorkItemCallback, state As Object, highPriority As Boolean) As WorkItem
        Dim item As New WorkItem(callback, state)
        SyncLock _queue
            If highPriority Then _queue.AddFirst(item) Else _queue.AddLast(item)
        End SyncLock
        ThreadPool.QueueUserWorkItem(AddressOf HandleItem)
        Return item
    End Function

    Public ReadOnly Property InQueue As Integer
        Get
            SyncLock _queue
                Return _queue.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property InProcess As Integer
        Get
            SyncLock _queue
                Return _running.Count
            End SyncLock
        End Get
    End Property

    Private Sub HandleItem(ignored As Object)
        Dim item As WorkItem
        SyncLock _queue
            If _queue.Count = 0 Then Return
            item = _queue.First.Value
            _queue.RemoveFirst()
            item.Thread = Thread.CurrentThread
            item.Status = WorkItemStatus.Executing
            _running.Add(item)
        End SyncLock
        Try
            item.Result = item.Callback(item.State)
            item.Status = WorkItemStatus.Completed
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        Catch ex As Exception
            item.Error = ex
            item.Status = WorkItemStatus.Completed
        Finally
            SyncLock _queue
                _running.Remove(item)
            End SyncLock
            item.ManualResetEvent.Set()
        End Try
    End Sub

    ''' <summary>
    ''' A queued item is taken out of the queue; a running one is aborted only when allowAbort.
    ''' </summary>
    Public Function Cancel(item As WorkItem, allowAbort As Boolean) As WorkItemStatus
        SyncLock _queue
            If _queue.Remove(item) Then
                item.Status = WorkItemStatus.Aborted
                item.Error = New OperationCanceledException("The work item was cancelled before it ran.")
                item.ManualResetEvent.Set()
            ElseIf allowAbort AndAlso item.Status = WorkItemStatus.Executing Then
                item.Status = WorkItemStatus.Aborted
                item.Error = New OperationCanceledException("The work item was aborted.")
                item.Thread.Abort()
            End If
            Return item.Status
        End SyncLock
    End Function
End Class
