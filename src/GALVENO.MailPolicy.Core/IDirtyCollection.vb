''' <summary>
''' Wraps a List(Of T) and sets a dirty flag whenever its contents change through Add, Clear,
''' Insert, RemoveAt, the indexer setter or a Remove that found the item; reads and enumeration
''' leave the flag alone, and MakeClean resets it. The flag tracks only the list's membership, and
''' the items' own IsDirty is never consulted.
''' </summary>
<Serializable()>
Public Class IDirtyCollection(Of T As IDirty)
    Implements IList(Of T)
    Implements IMutableDirty

    Private ReadOnly _list As New List(Of T)
    Private _isDirty As Boolean = False


    ''' <summary>
    ''' This reflects only _isDirty, so editing an item in place without assigning it back through
    ''' the indexer does not make the collection dirty.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean Implements IDirty.IsDirty
        Get
            If _isDirty Then Return True
            Return False
        End Get
    End Property

    Public Sub MakeClean() Implements IMutableDirty.MakeClean
        _isDirty = False
    End Sub

    Public Sub MakeDirty() Implements IMutableDirty.MakeDirty
        _isDirty = True
    End Sub

    Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        _list.Add(item)
        MakeDirty()
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        _list.Clear()
        ' The flag is set even when the list was already empty, so clearing an empty collection
        ' still counts as a change.
        MakeDirty()
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Return _list.Contains(item)
    End Function

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        _list.CopyTo(array, arrayIndex)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            Return _list.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Overridable Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        Dim removed As Boolean = _list.Remove(item)
        ' Only a successful removal counts; removing an absent item returns False and leaves the
        ' flag unchanged.
        If removed Then
            MakeDirty()
            Return True
        End If
        Return False
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        ' This is the inner list's enumerator, so changing the collection while enumerating throws
        ' InvalidOperationException.
        Return _list.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function

    Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        Return _list.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        ' An out-of-range index makes List.Insert throw before MakeDirty runs, so a failed insert
        ' leaves the flag as it was.
        _list.Insert(index, item)
        MakeDirty()
    End Sub

    Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            Return _list(index)
        End Get
        Set(ByVal Value As T)
            _list(index) = Value
            ' Any assignment counts as a change, including writing back the same value.
            MakeDirty()
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        _list.RemoveAt(index)
        MakeDirty()
    End Sub

End Class
