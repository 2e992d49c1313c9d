Imports System.Collections.Generic
Imports System.ComponentModel

''' <summary>
''' <para>Represents a container for similar or dissimilar properties.
''' This generic class is specifically built to work well in data binding scenarios
''' where many properties with similar names problem
''' (like Property1, Property2, Proprty3 and so on) like in business reporting.</para>
''' <para>This generic class support revert changes in property value by using 
''' MakeClean() method or when compare original property value to updated
''' value by using UpdateCache dictionary.</para>
''' </summary>
<Serializable()> _
<System.Runtime.Serialization.DataContract()>
Public Class PropertyContainer
    Implements IDirty

#Region " Private members "

    ''' <summary>
    ''' Contains the property data with their names.
    ''' </summary>
    Private ReadOnly _properties As Dictionary(Of String, Object)
    ''' <summary>
    ''' Contains the property data with their names.
    ''' Used here to make changes on property value according to
    ''' Cancel editing action.
    ''' </summary>
    Private _updateCache As Dictionary(Of String, Object)
    ''' <summary>
    ''' Read only behavior of this instance.
    ''' </summary>
    Private ReadOnly _isReadOnly As Boolean
    ''' <summary>
    ''' Synchroniztion behavior of this instance.
    ''' </summary>
    Private ReadOnly _isSynchronized As Boolean
    ''' <summary>
    ''' An object to lock when work with properties and they update cache
    ''' when working in synchronied behaviour.
    ''' </summary>
    Private ReadOnly _syncRoot As Object

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised when a property value is updated.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Default constructor, it uses the read/write and synchronized
    ''' internal data structure.
    ''' </summary>
    Public Sub New()
        ' The default is writable, with each access to the dictionaries taken under a lock.
        Me.New(False, True)
    End Sub

    ''' <summary>
    ''' Creates a new instance with the given access and synchroniztion policy.
    ''' </summary>
    ''' <param name="isReadOnly">Read only policy.</param>
    ''' <param name="isSynchronized">Synchornized policy.</param>
    Public Sub New(ByVal isReadOnly As Boolean, ByVal isSynchronized As Boolean)

        _isReadOnly = isReadOnly
        _isSynchronized = isSynchronized

        ' When unsynchronized, _syncRoot stays Nothing. Every SyncLock in this class is guarded by
        ' IsSynchronized, so it is never locked on.
        If _isSynchronized Then
            _syncRoot = New [Object]
        End If
        ' Names are compared case-insensitively through the shared KeyComparer, so "Total" and
        ' "TOTAL" are the same property.
        _properties = New Dictionary(Of String, Object)(_keyComparer)

    End Sub

#End Region

#Region " Public members "

    ''' <summary>
    ''' Gets a value indicates if this instance is read only.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicates if this instance is synchronized.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return _isSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Clears all properties and their old data.
    ''' </summary>
    Public Sub Clear()

        ThrowIfReadOnly()

        If IsSynchronized Then
            SyncLock _syncRoot
                _properties.Clear()
            End SyncLock
        Else
            _properties.Clear()
        End If

        ' Originals are cleared first, then pending edits, so nothing of the old state remains in
        ' either dictionary.
        MakeClean()

    End Sub

    ''' <summary>
    ''' Gets a value indicates if this instance is modified and contains
    ''' cache changes, means, if one or more properties are updated and
    ''' the container not make clean of canceled, this property will
    ''' return True.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean Implements IDirty.IsDirty
        Get
            ' A read-only instance rejects UpdateProperty, so it can never hold pending edits.
            If _isReadOnly Then
                Return False
            End If

            If IsSynchronized Then
                SyncLock _syncRoot
                    ' Returning inside SyncLock still releases the lock.
                    If _updateCache Is Nothing OrElse _updateCache.Count = 0 Then
                        Return False
                    End If
                End SyncLock
            Else
                If _updateCache Is Nothing OrElse _updateCache.Count = 0 Then
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Gets the given property name as generic type.
    ''' </summary>
    ''' <typeparam name="T">Generic type to convert the return value type.</typeparam>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns>An object contains the property value, Nothing if
    ''' the property name not exists in Properties dictionary.</returns>
    Public Function GetPropertyAs(Of T)(ByVal propertyName As String, Optional ByVal getOriginalValue As Boolean = False) As T

        ' When the name is missing, CType of Nothing gives the default of T, for example 0 for
        ' Integer. A stored value of an unconvertible type throws InvalidCastException.
        Return CType(GetProperty(propertyName, getOriginalValue), T)

    End Function

    ''' <summary>
    ''' Gets the given string property value.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns>If the property not exists or its value is empty
    ''' the return value will be String.Empty, else the real value returned.</returns>
    ''' <remarks>Use this method with cautious, it see String.Empty and
    ''' Nothing as one.</remarks>
    Public Function GetStringProperty(ByVal propertyName As String, Optional ByVal getOriginalValue As Boolean = False) As String

        ' Nothing and String.Empty both come back as String.Empty, so callers cannot tell a
        ' missing property from an empty one.
        Dim propValue As String = CStr(GetProperty(propertyName, getOriginalValue))

        If String.IsNullOrEmpty(propValue) Then
            Return String.Empty
        Else
            Return propValue
        End If

    End Function

    ''' <summary>
    ''' Sets string property value, if Value
    ''' parameter is Nothing, the
    ''' property will be stored as a String.Empty value.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <param name="value">Object to insert as property value.</param>
    Public Sub SetStringProperty(ByVal propertyName As String, ByVal value As String)

        ' String.Empty is stored instead of Nothing, so SetProperty keeps the name rather than
        ' removing it.
        If String.IsNullOrEmpty(value) Then
            value = String.Empty
        End If

        SetProperty(propertyName, value)

    End Sub

    ''' <summary>
    ''' Updates string property value, if Value
    ''' parameter is Nothing, the
    ''' property will be stored as a String.Empty value.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <param name="value">Object to update as property value.</param>
    Public Sub UpdateStringProperty(ByVal propertyName As String, ByVal value As String)

        ' String edits are cached as String.Empty, never as Nothing, so GetProperty returns an
        ' empty string rather than Nothing for them.
        If String.IsNullOrEmpty(value) Then
            value = String.Empty
        End If

        UpdateProperty(propertyName, value)

    End Sub

    ''' <summary>
    ''' Gets the given property name.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns>An object contains the property value, Nothing if the 
    ''' property name not exists in Properties dictionary.</returns>
    Public Function GetProperty(ByVal propertyName As String, Optional ByVal getOriginalValue As Boolean = False) As Object

        If IsSynchronized Then
            SyncLock _syncRoot
                ' The original value is returned when the instance is read-only, when it is asked
                ' for, or when the name has no pending edit; otherwise the pending edit wins. For
                ' example, with original "A"=1 and UpdateProperty("a", 2), the result is 2, or 1
                ' with getOriginalValue.
                If IsReadOnly OrElse getOriginalValue OrElse _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                    If _properties.ContainsKey(propertyName) Then
                        Return _properties(propertyName)
                    Else
                        Return Nothing
                    End If
                Else
                    Return _updateCache(propertyName)
                End If
            End SyncLock
        Else
            If IsReadOnly OrElse getOriginalValue OrElse _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                If _properties.ContainsKey(propertyName) Then
                    Return _properties(propertyName)
                Else
                    Return Nothing
                End If
            Else
                Return _updateCache(propertyName)
            End If
        End If

    End Function

    ''' <summary>
    ''' Sets the given property name.
    ''' If the property not exists, it added, if exists,
    ''' the old value is replaced.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <param name="value">Object to insert as property value.</param>
    ''' <remarks>When the Value parameter set to Nothing the property
    ''' automatically removed.</remarks>
    Public Sub SetProperty(ByVal propertyName As String, ByVal value As Object)

        If IsSynchronized Then
            SyncLock _syncRoot
                ' Nothing removes the name. After removal ContainsKey is False and the Add is
                ' skipped, so Nothing is never stored in _properties.
                If value Is Nothing Then
                    _properties.Remove(propertyName)
                End If

                If _properties.ContainsKey(propertyName) Then
                    _properties(propertyName) = value
                Else
                    If value IsNot Nothing Then
                        _properties.Add(propertyName, value)
                    End If
                End If
            End SyncLock
        Else
            If value Is Nothing Then
                _properties.Remove(propertyName)
            End If

            If _properties.ContainsKey(propertyName) Then
                _properties(propertyName) = value
            Else
                If value IsNot Nothing Then
                    _properties.Add(propertyName, value)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates the given property name (only in UpdateCache dictionary).
    ''' If the property not exists in the cache, it is added.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <param name="value">Object to insert as property value.</param>
    Public Sub UpdateProperty(ByVal propertyName As String, ByVal value As Object)

        ThrowIfReadOnly()

        Dim isNeedToRaiseEvent As Boolean = True
        If IsSynchronized Then
            SyncLock _syncRoot
                ' The cache is created on the first edit, with the same case-insensitive comparer
                ' as _properties, so names match across both dictionaries.
                If _updateCache Is Nothing Then
                    _updateCache = New Dictionary(Of String, Object)(_keyComparer)
                End If
                ' Edits go only to the cache. _properties keeps the original, so GetProperty(name,
                ' True) can still return it and MakeClean can discard the edit.
                If _updateCache.ContainsKey(propertyName) Then
                    _updateCache(propertyName) = value
                Else
                    _updateCache.Add(propertyName, value)
                End If
            End SyncLock
        Else
            If _updateCache Is Nothing Then
                _updateCache = New Dictionary(Of String, Object)(_keyComparer)
            End If

            If _updateCache.ContainsKey(propertyName) Then
                _updateCache(propertyName) = value
            Else
                _updateCache.Add(propertyName, value)
            End If
        End If

        ' The event is raised after the lock is released, so handlers do not run while holding
        ' _syncRoot.
        If isNeedToRaiseEvent Then
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' Gets a value indicates if the given property name
    ''' is updated. A property updated by using
    ''' UpdateProperty(...) method.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns>True if the property is updated, else, it
    ''' returns False.</returns>
    Public Function IsPropertyChanged(ByVal propertyName As String) As Boolean

        If IsReadOnly Then
            Return False
        End If

        If IsSynchronized Then
            SyncLock _syncRoot
                If _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                    Return False
                Else
                    Return True
                End If
            End SyncLock
        Else
            If _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Gets a value indicates if the given property name is a new property
    ''' that not originally part of the properties collection.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns>True if the property is new, else, it
    ''' returns False.</returns>
    Public Function IsAddedProperty(ByVal propertyName As String) As Boolean
        If IsReadOnly Then
            Return False
        End If

        If IsSynchronized Then
            SyncLock _syncRoot
                ' A name counts as added only when it is in the cache and absent from the
                ' originals.
                If _updateCache Is Nothing OrElse _properties.ContainsKey(propertyName) OrElse Not _updateCache.ContainsKey(propertyName) Then
                    Return False
                Else
                    Return True
                End If
            End SyncLock
        Else
            If _updateCache Is Nothing OrElse _properties.ContainsKey(propertyName) OrElse Not _updateCache.ContainsKey(propertyName) Then
                Return False
            Else
                Return True
            End If
        End If

    End Function


    ''' <summary>
    ''' Determines whether the Properties dictionary or Updated cache
    ''' contains the specific key.
    ''' </summary>
    ''' <param name="propertyName">The key to look for.</param>
    ''' <param name="lookInOriginalOnly">True to search only in Properties 
    ''' dictionary and to skip UpdateCache dictionary, False to search in both.</param>
    ''' <returns>True if the property found else, False.</returns>
    Public Function ContainsProperty(ByVal propertyName As String, Optional ByVal lookInOriginalOnly As Boolean = False) As Boolean

        If IsSynchronized Then
            SyncLock _syncRoot
                ' A name with a pending edit counts as present even when it is absent from the
                ' originals. Read-only instances and lookInOriginalOnly check the originals alone.
                If IsReadOnly OrElse lookInOriginalOnly OrElse _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                    Return _properties.ContainsKey(propertyName)
                Else
                    Return True
                End If
            End SyncLock
        Else
            If IsReadOnly OrElse lookInOriginalOnly OrElse _updateCache Is Nothing OrElse Not _updateCache.ContainsKey(propertyName) Then
                Return _properties.ContainsKey(propertyName)
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Gets list of properties names in Properties dictionary
    ''' with UpdateCache property names.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As List(Of String)
        Get
            ' A new list is built on every call, so changing it does not affect the container.
            Dim propertyNameAndUpdateCacheNames As New List(Of String)

            If IsSynchronized Then
                SyncLock _syncRoot
                    ' Original names come first, followed by names that exist only in the cache.
                    propertyNameAndUpdateCacheNames.AddRange(_properties.Keys)
                    If _updateCache IsNot Nothing Then
                        For Each key As String In _updateCache.Keys
                            If Not _properties.ContainsKey(key) Then
                                propertyNameAndUpdateCacheNames.Add(key)
                            End If
                        Next key
                    End If
                End SyncLock
            Else
                propertyNameAndUpdateCacheNames.AddRange(_properties.Keys)
                If _updateCache IsNot Nothing Then
                    For Each key As String In _updateCache.Keys
                        If Not _properties.ContainsKey(key) Then
                            propertyNameAndUpdateCacheNames.Add(key)
                        End If
                    Next key
                End If
            End If

            Return propertyNameAndUpdateCacheNames
        End Get
    End Property

    ''' <summary>
    ''' Clears the changes in UpdateCache dictionary.
    ''' </summary>
    Public Sub MakeClean()

        ' Only pending edits are discarded; the originals in _properties are kept. Read-only
        ' instances throw here.
        ThrowIfReadOnly()

        If IsSynchronized Then
            SyncLock _syncRoot
                If _updateCache Is Nothing Then
                    Return
                End If
                _updateCache.Clear()
            End SyncLock
        Else
            If _updateCache IsNot Nothing Then
                _updateCache.Clear()
            End If
        End If

    End Sub

#End Region

#Region " Protected members "

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

#End Region

#Region " Private members "

    Private Shared ReadOnly _keyComparer As New KeyComparer

    Private Sub ThrowIfReadOnly()
        If IsReadOnly Then
            Throw New InvalidOperationException("PropertyContainer is readonly")
        End If
    End Sub

    <Serializable()>
    Private Class KeyComparer
        Inherits EqualityComparer(Of String)

        Public Overrides Overloads Function Equals(
        ByVal x As String,
        ByVal y As String
    ) As Boolean
            ' The same reference, including both being Nothing, counts as equal.
            If Object.ReferenceEquals(x, y) Then
                Return True
            End If

            If x Is Nothing OrElse y Is Nothing Then
                Return False
            End If

            ' Strings of different lengths are rejected before the case-insensitive comparison
            ' runs.
            If x.Length <> y.Length Then
                Return False
            End If

            Return System.String.Compare(x, y, True, System.Globalization.CultureInfo.InvariantCulture) = 0
        End Function

        Public Overrides Overloads Function GetHashCode(
        ByVal obj As String
    ) As Integer
            ' The hash must agree with Equals. Lower-casing under the invariant culture gives
            ' "Name" and "NAME" the same hash, matching the case-insensitive comparison above.
            Return obj.ToLower(System.Globalization.CultureInfo.InvariantCulture).GetHashCode()
        End Function
    End Class

#End Region

End Class
