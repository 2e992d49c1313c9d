' Keeps a bounded, thread-safe set of items, each holding a named property bag and a last-access
' time, in two dictionaries keyed by the same id. AddItem creates both entries, then may evict:
' first every item idle over 10 minutes, then the least recently accessed one if the count is
' still at the limit. Reads and writes refresh the access time before touching the bag. Each bag
' is locked on itself, and deletions are serialized on a shared lock. Deletion disposes any
' IDisposable property values before dropping both entries.
Imports System.Collections.Concurrent
Imports GALVENO.MailPolicy.Core.Logging

Public Class ItemTracker

#Region " Fields "
    ''' <summary>
    ''' Inner dictionaries are not thread-safe, so every read or write of one locks that dictionary
    ''' instance.
    ''' </summary>
    Private ReadOnly _itemTable As New ConcurrentDictionary(Of String, Dictionary(Of String, Object))
    ''' <summary>
    ''' Last-access time per id, driving both the staleness test and oldest-item selection.
    ''' </summary>
    Private ReadOnly _itemTime As New ConcurrentDictionary(Of String, Date)
    Private ReadOnly _maxItemCount As Integer
    Private ReadOnly _syncDeleteRoot As New Object()
#End Region 'Fields

    Private Shared Log As ILogger = LogManager.GetLogger("ItemTracker")


    Sub New(maxItemCount As Integer)
        _maxItemCount = maxItemCount
    End Sub

    Public Sub AddItem(itemId As String)
        ' An existing id is left untouched, keeping its properties and its old timestamp.
        _itemTable.TryAdd(itemId, New Dictionary(Of String, Object))
        _itemTime.TryAdd(itemId, DateTime.Now)

        'if itemtracker is full or items are stale, delete old items
        If _itemTable.Count >= _maxItemCount OrElse _itemTime.Values.Any(Function(f) DateTime.Now.Subtract(f).TotalMinutes > 10) Then
            ' With max 100, the 100th add triggers this, and DeleteOldestItem removes at least one
            ' entry, leaving 99 or fewer.
            DeleteOldestItem()
        End If
    End Sub

    Private Sub UpdateAccessTime(itemId As String)
        Dim t As Date
        If _itemTime.TryGetValue(itemId, t) Then
            ' Compares against the value just read, so a concurrent refresh wins and this update
            ' is skipped harmlessly.
            _itemTime.TryUpdate(itemId, DateTime.Now, t)
        End If
    End Sub


    Public Function Contains(itemId As String) As Boolean

        ' For an unknown id the refresh does nothing.
        UpdateAccessTime(itemId)

        Return _itemTable.ContainsKey(itemId)

    End Function

    Public Function ContainsProperty(itemId As String, propertyName As String) As Boolean

        UpdateAccessTime(itemId)

        Dim tempDictionary As Dictionary(Of String, Object) = Nothing
        If Not _itemTable.TryGetValue(itemId, tempDictionary) Then Return False
        SyncLock tempDictionary
            Return tempDictionary.ContainsKey(propertyName)
        End SyncLock

    End Function

    Public Function GetItemProperty(itemId As String, propertyName As String) As Object

        UpdateAccessTime(itemId)

        ' Any exception here is swallowed and the method falls through to return Nothing.
        Try
            Dim tempDictionary As Dictionary(Of String, Object) = Nothing
            If _itemTable.TryGetValue(itemId, tempDictionary) Then
                SyncLock tempDictionary
                    If tempDictionary.ContainsKey(propertyName) Then
                        Return tempDictionary(propertyName)
                    End If
                End SyncLock
            End If
        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    Public Function GetItemPropertyAs(Of t)(itemId As String, propertyName As String) As t
        ' A missing property converts to the default of t, while a value of an incompatible type
        ' raises InvalidCastException.
        Return CType(GetItemProperty(itemId, propertyName), t)
    End Function

    Public Sub SetItemProperty(itemId As String, propertyName As String, value As Object)

        UpdateAccessTime(itemId)

        Dim tempDictionary As Dictionary(Of String, Object) = Nothing
        ' For an unknown id the value is silently dropped.
        If _itemTable.TryGetValue(itemId, tempDictionary) Then
            SyncLock tempDictionary
                If tempDictionary.ContainsKey(propertyName) Then
                    tempDictionary(propertyName) = value
                Else
                    tempDictionary.Add(propertyName, value)
                End If
            End SyncLock
        End If

    End Sub

    Public Sub DeleteItem(itemId As String)
        Dim _dictionary As Dictionary(Of String, Object) = Nothing
        If _itemTable.TryGetValue(itemId, _dictionary) Then
            ' Concurrent deletes of the same id run one at a time, so the later one finds an
            ' emptied bag and logs the warning below.
            SyncLock _syncDeleteRoot
                Try
                    If _dictionary IsNot Nothing Then
                        SyncLock _dictionary
                        For Each kvp As KeyValuePair(Of String, Object) In _dictionary
                            If TypeOf kvp.Value Is IDisposable Then
                                Try
                                    ' A failing Dispose is logged and the loop moves on to the
                                    ' remaining values.
                                    CType(kvp.Value, IDisposable).Dispose()
                                Catch ex As Exception
                                    Log.[Error](ex, "Error on disposing property item from tracker queue")
                                End Try
                            End If
                        Next
                        _dictionary.Clear()
                        End SyncLock
                    End If
                Catch ex As Exception
                    Log.[Error](ex, "Error on clearing properties item from tracker queue")
                End Try

                Dim r As Dictionary(Of String, Object) = Nothing
                Dim time As Date
                ' AndAlso means the timestamp is removed only if the table entry was removed
                ' first.
                If _itemTable.TryRemove(itemId, r) AndAlso _itemTime.TryRemove(itemId, time) Then
                    Log.Info("Successfully deleted item and its timestamp: " & itemId)
                Else
                    Log.Warn("Failed to remove item or timestamp: " & itemId)
                End If
            End SyncLock
        End If
    End Sub

    Private Sub DeleteOldestItem()
        ' Ids are collected first and deleted afterwards, keeping deletion out of the enumeration.
        Dim toDeleteIds As New List(Of String)
        For Each item In _itemTime
            ' Strictly greater: an item last touched 10.5 minutes ago is flagged, one at exactly
            ' 10 is kept.
            If DateTime.Now.Subtract(item.Value).TotalMinutes > 10 Then
                Log.Debug("Flagging old item for deletion. Last access {0} mins ago. {1}", DateTime.Now.Subtract(item.Value).TotalMinutes, item.Key)
                toDeleteIds.Add(item.Key)
            End If
        Next

        For Each id In toDeleteIds
            DeleteItem(id)
        Next

        If _itemTable.Count >= _maxItemCount Then
            ' An empty map yields a default pair whose key is Nothing, which the next check skips.
            Dim oldest = _itemTime.OrderBy(Function(f) f.Value).FirstOrDefault()
            If oldest.Key IsNot Nothing Then
                DeleteItem(oldest.Key)
            End If
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _itemTable.Count
        End Get
    End Property

    Public Function OldestItemTime() As DateTime
        ' With no items the current time is returned, so the oldest age reads as zero.
        If Not _itemTime.Any() Then Return DateTime.Now
        Return _itemTime.Min(Function(f) f.Value)
    End Function
End Class
