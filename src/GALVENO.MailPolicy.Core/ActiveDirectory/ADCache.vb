Imports System.Collections.Concurrent
Imports System.Threading
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports GALVENO.MailPolicy.Core.Logging
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Namespace ActiveDirectory
''' <summary>
''' Specifies a cache where each item consists of a key (distinguished name of an AD object) and a list of named properties.
''' </summary>
Public Class ADCache

    Public Shared Property Loaded As Boolean = False

    Private _proxyAddresses As IndexedProperty(Of String) = New StringIndexedProperty("proxyAddresses", Me)
    Private _mails As IndexedProperty(Of String) = New StringIndexedProperty("mail", Me)
    Private _externalEmails As New HashSet(Of String)
    Private Shared Log As ILogger = LogManager.GetLogger("ADCache")
    Public ReadOnly Property ProxyAddresses As StringIndexedProperty
        Get
            Return CType(_proxyAddresses, StringIndexedProperty)
        End Get
    End Property
    Public ReadOnly Property Mails As StringIndexedProperty
        Get
            Return CType(_mails, StringIndexedProperty)
        End Get
    End Property
    Public ReadOnly Property ExternalEmails As HashSet(Of String)
        Get
            Return _externalEmails
        End Get
    End Property
    Public Function GetKey(obj As ADObject) As String
        Try
            Return obj.ObjectGUID.ToString()
        Catch ex As Exception
            Log.Error($"GetKey: Error converting obj.ObjectGUID.ToString. " &
                      $"obj is nothing: {obj Is Nothing}; " & vbCrLf &
                      $"                            obj.ObjectGUID is nothing: {obj?.ObjectGUID Is Nothing}. " &
                      ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Serializable object to store state
    ''' </summary>
    <DataContract>
    <Serializable()>
    Public Class CacheContainer
        <DataMember>
        Public PropDictionary As New ConcurrentDictionary(Of [String], Dictionary(Of String, Object))
        <DataMember>
        Public Version As String
        <DataMember>
        Public ExternalMailboxes As New ConcurrentDictionary(Of [String], DateTime)
    End Class

    Private ReadOnly _indexedProperties As Dictionary(Of String, IndexedProperty)
    Private ReadOnly _syncRoot As New Object()
    Private ReadOnly _container As CacheContainer = New CacheContainer()
    Private Shared ReadOnly _serializer As BinaryFormatter = New BinaryFormatter()

    Public Sub LoadFromBin(stream As Stream)
        SyncLock _syncRoot
            Dim res As CacheContainer = Nothing
            Using New Stopwatcher(Sub(sw) Log.Debug($"Load: Cache file successfuly loaded in {sw.Elapsed:mm\:ss\.fffffff} min."))
                res = DirectCast(_serializer.Deserialize(stream), CacheContainer)
            End Using

            If res.ExternalMailboxes Is Nothing Then
                res.ExternalMailboxes = New ConcurrentDictionary(Of [String], DateTime)
            End If
            For Each kvp In res.ExternalMailboxes
                _container.ExternalMailboxes.TryAdd(kvp.Key, kvp.Value)
            Next

            Using New Stopwatcher(Sub(sw) Log.Debug($"Load: Cache successfully loaded: {_itemsCount} items and {_propertiesCount} properties in {sw.Elapsed:mm\:ss\.fffffff} min."))
                For Each key In res.PropDictionary.Keys
                    If Not _container.PropDictionary.ContainsKey(key) Then AddToCacheInternal(key, String.Empty, res.PropDictionary.Item(key), False, True)
                Next
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads a cache that SerializeJson wrote; entries already held stay as they are. JSON keeps no
    ''' types: lists come back as String() and objectGUID as Guid, as read from the directory.
    ''' </summary>
    Public Sub LoadFromJson(stream As Stream)
        Dim res As CacheContainer
        Using reader As New JsonTextReader(New StreamReader(stream))
            res = New JsonSerializer().Deserialize(Of CacheContainer)(reader)
        End Using
        For Each properties In res.PropDictionary.Values
            For Each name In properties.Keys.ToList()
                If TypeOf properties(name) Is Linq.JArray Then properties(name) = CType(properties(name), Linq.JArray).ToObject(Of String())()
                If name = "objectGUID" AndAlso TypeOf properties(name) Is String Then properties(name) = Guid.Parse(CStr(properties(name)))
            Next
        Next
        SyncLock _syncRoot
            For Each kvp In res.ExternalMailboxes
                _container.ExternalMailboxes.TryAdd(kvp.Key, kvp.Value)
            Next
            For Each key In res.PropDictionary.Keys
                If Not _container.PropDictionary.ContainsKey(key) Then AddToCacheInternal(key, String.Empty, res.PropDictionary.Item(key), False, True)
            Next
        End SyncLock
    End Sub

    Public Sub SerializeBin(stream As Stream)
        SyncLock _syncRoot
            _serializer.Serialize(stream, _container)
        End SyncLock
    End Sub

    Public Sub SerializeJson(sw As StreamWriter)
        SyncLock _syncRoot
            Dim ser = New JsonSerializer
            ser.Formatting = Formatting.Indented
            Using New Stopwatcher(Sub(watch) Log.Debug($"SerializeJson: AD Cache serialized in {watch.Elapsed:mm\:ss\.fffffff} min."))
                ser.Serialize(sw, _container)
            End Using
        End SyncLock
    End Sub

    Public Function CacheContains(obj As ADObject) As Boolean
        Dim key = GetKey(obj)
        Return _container.PropDictionary.ContainsKey(key)
    End Function


    Public Function TryRemoveFromCache(key As String, ByRef value As Dictionary(Of String, Object)) As Boolean
        Try
            Dim propertyDictionary = New Dictionary(Of String, Object)
            If _container.PropDictionary.TryRemove(key, propertyDictionary) Then
                CleanIndex(key)
                value = propertyDictionary.ToDictionary(Function(f) f.Key, Function(f) f.Value)
                Interlocked.Decrement(_itemsCount)
                Interlocked.Add(_propertiesCount, -propertyDictionary.Count)
                Return True
            End If
        Catch ex As Exception
            Log.Error("TryRemoveFromCache: ", ex)
        End Try

        Return False
    End Function

    Private Sub CleanIndex(key As String)
        For Each indexedProperty In _indexedProperties
            indexedProperty.Value.RemoveKey(key)
        Next
    End Sub

    Private Sub FillIndex(key As String, properties As Dictionary(Of String, Object))
        If properties.ContainsKey("mail") Then _mails.AddValue(CStr(properties("mail")), key)
        If properties.ContainsKey("proxyAddresses") Then
            Dim proxies = CType(properties("proxyAddresses"), String())
            For Each p In proxies
                _proxyAddresses.AddValue(p, key)
            Next
        End If
    End Sub

    Private Sub AddToCacheInternal(key As String, whenChanged As String, properties As Dictionary(Of String, Object), updateIfExists As Boolean, suppressLog As Boolean)
        Dim cacheStatus As String
        Dim objectDescription As String = String.Empty
        Dim isNew = False
        Dim updated = False
        Dim propertyCount = 0

        Try
            Using New Stopwatcher(Sub(sw)
                                      If Not suppressLog Then

                                          If isNew Then
                                              cacheStatus = "Object fully added to cache"
                                          Else
                                              If updated Then
                                                  cacheStatus = "Object updated in cache"
                                              Else
                                                  cacheStatus = $"Object already in cache (updateIfExists = {updateIfExists.ToString()})"
                                              End If
                                          End If
                                          Log.Debug($"AddToCacheInternal ({sw.Elapsed:ss\.fffffff} sec.): {cacheStatus}: {objectDescription.Replace("{", "{{").Replace("}", "}}")}")
                                      End If
                                  End Sub)

                If Not properties.TryGetValue("path", objectDescription) Then
                    objectDescription = key
                End If

                Dim propertiesCopy = properties.ToDictionary(Function(f) f.Key, Function(f) f.Value)

                If updateIfExists Then
                    _container.PropDictionary.AddOrUpdate(key,
                                                          Function() As Dictionary(Of [String], Object)
                                                              isNew = True
                                                              Return propertiesCopy
                                                          End Function,
                                                          Function(k As String, v As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
                                                              Try
                                                                  updated = Not whenChanged.Equals(v("WhenChanged").ToString(), StringComparison.InvariantCultureIgnoreCase)
                                                              Catch ex As Exception
                                                                  updated = True
                                                              End Try
                                                              propertyCount = v.Count
                                                              Return propertiesCopy
                                                          End Function
                    )
                Else
                    isNew = _container.PropDictionary.TryAdd(key, propertiesCopy)

                End If
                If updated Then
                    CleanIndex(key)
                End If
                If isNew Then
                    Interlocked.Increment(_itemsCount)
                End If
                If updated OrElse isNew Then
                    FillIndex(key, propertiesCopy)
                    Interlocked.Add(_propertiesCount, propertiesCopy.Count - propertyCount)
                End If
            End Using
        Catch ex As Exception
            Log.Error(ex, $"AddToCacheInternal: Failed to add/update object in cache {objectDescription}")
        End Try

    End Sub

    Public Sub AddToCache(obj As ADObject, properties As Dictionary(Of String, Object))
        AddToCacheInternal(GetKey(obj), obj.WhenChanged, properties, True, False)
    End Sub

    Public Function GetKeys() As HashSet(Of String)
        Return _container.PropDictionary.Keys.ToHashSet()
    End Function

    Public Function TryGetFromCache(key As String, ByRef value As Dictionary(Of String, Object)) As Boolean
        Try
            Dim propertyDictionary As Dictionary(Of String, Object) = Nothing
            If _container.PropDictionary.TryGetValue(key, propertyDictionary) Then
                value = propertyDictionary.ToDictionary(Function(f) f.Key, Function(f) f.Value)

                Return True
            End If
        Catch ex As Exception
            Log.Error("TryGetFromCache: ", ex)
        End Try


        Return False
    End Function

    Public Function TryGetFromCache(obj As ADObject, ByRef value As Dictionary(Of String, Object)) As Boolean
        Try
            Dim key = GetKey(obj)
            Return TryGetFromCache(key, value)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Clear()
        SyncLock _syncRoot
            For Each key In _container.PropDictionary.Keys
                CleanIndex(key)
            Next
            _container.PropDictionary.Clear()
            Interlocked.Exchange(_itemsCount, 0)
            Interlocked.Exchange(_propertiesCount, 0)
        End SyncLock
    End Sub
    Private _itemsCount As Integer = 0
    Private _propertiesCount As Integer = 0
    ReadOnly Property ItemsCount As Integer
        Get
            Return _itemsCount
        End Get
    End Property
    ReadOnly Property PropertiesCount As Integer
        Get
            Return _propertiesCount
        End Get
    End Property

    Public Function GetItemDnByEmail(email As String) As String
        Try
            Dim itemId = GetItemIdByEmail(email)

            If itemId <> Guid.Empty Then
                Dim properties As Dictionary(Of String, Object) = Nothing
                If TryGetFromCache(itemId.ToString(), properties) Then
                    Return properties("distinguishedName").ToString()
                End If
            End If
        Catch ex As Exception

            Log.Error(ex, "GetItemDnByEmail for {0}", email)

        End Try

        Return Nothing
    End Function

    <Obsolete("This function is slow, especially in big AD environments. Use GetItemByEmail(string) or consider creating an indexed property if it is used frequently.")>
    Public Function GetItemByStringProperty(propertyName As String, propertyValue As String) As String
        SyncLock _syncRoot
            For Each kvp In _container.PropDictionary
                Dim props = kvp.Value
                Dim value As Object = Nothing
                If props.TryGetValue(propertyName, value) AndAlso
                    [String].Compare(propertyValue, value.ToString(), True) = 0 Then
                    Return CStr(props("distinguishedName"))
                End If
            Next
        End SyncLock

        Return Nothing
    End Function

    Public Function GetItemIdByEmail(email As String) As Guid
        Try
            Dim fromProxy = _proxyAddresses.KeySearch("smtp:" & email)
            Dim fromMail = _mails.KeySearch(email)
            Dim concat = fromProxy.Concat(fromMail).Distinct().ToList()
            If concat.Count > 0 Then
                Return Guid.Parse(concat.FirstOrDefault())
            End If
        Catch ex As Exception

            Log.Error(ex, "GetItemIdByEmail for {0}", email)

        End Try

        Return Guid.Empty
    End Function


    <Obsolete("This function is slow, especially in big AD environments. Use GetItemByEmail(string) or consider creating an indexed property if it is used frequently.")>
    Public Function GetItemIdByStringProperty(propertyName As String, propertyValue As String) As Guid
        SyncLock _syncRoot
            For Each kvp In _container.PropDictionary
                Dim props = kvp.Value
                Dim value As Object = Nothing
                If props.TryGetValue(propertyName, value) AndAlso
                    [String].Compare(propertyValue, value.ToString(), True) = 0 Then
                    Return Guid.Parse(props("objectGUID").ToString)
                End If
            Next
        End SyncLock

        Return Guid.Empty
    End Function

    Public Sub New()
        _indexedProperties = New Dictionary(Of String, IndexedProperty)
        _indexedProperties.Add(_mails.Attribute, _mails)
        _indexedProperties.Add(_proxyAddresses.Attribute, _proxyAddresses)
    End Sub

    Public Function GetProperty(Of T)(key As String, attribute As String) As T
        Dim propertyDictionary As Dictionary(Of String, Object) = Nothing
        If _container.PropDictionary.TryGetValue(key, propertyDictionary) Then
            Dim value As Object = Nothing
            If propertyDictionary.TryGetValue(attribute, value) Then
                Return CType(value, T)
            End If
        End If
        Return Nothing
    End Function


    Public MustInherit Class IndexedProperty

        Friend MustOverride Sub RemoveKey(key As String)
    End Class

    Public Class StringIndexedProperty
        Inherits IndexedProperty(Of String)
        Public Sub New(attribute As String, adcache As ADCache, comparer As IEqualityComparer(Of String))
            MyBase.New(attribute, adcache, comparer)
        End Sub

        Public Sub New(attribute As String, adcache As ADCache)
            Me.New(attribute, adcache, StringComparer.InvariantCultureIgnoreCase)
        End Sub
    End Class

    Public Class IndexedProperty(Of T)
        Inherits IndexedProperty
        Private _cache As ADCache
        Private _comparer As IEqualityComparer(Of T)
        Private _values As ConcurrentDictionary(Of T, HashSet(Of String))
        Private _keys As ConcurrentDictionary(Of String, HashSet(Of T))

        Private _attribute As String
        Private ReadOnly _lock As New Object()

        Public Sub New(attribute As String, adcache As ADCache, comparer As IEqualityComparer(Of T))
            _attribute = attribute
            _cache = adcache
            _comparer = comparer
            _values = New ConcurrentDictionary(Of T, HashSet(Of String))(_comparer)
            _keys = New ConcurrentDictionary(Of String, HashSet(Of T))()
        End Sub

        Friend Sub AddValue(value As T, key As String)
            SyncLock _lock
                _values.GetOrAdd(value, Function(s) New HashSet(Of String)()).Add(key)
                _keys.GetOrAdd(key, Function(s) New HashSet(Of T)()).Add(value)
            End SyncLock
        End Sub

        Friend Overrides Sub RemoveKey(key As String)
            SyncLock _lock
                Dim values As HashSet(Of T) = Nothing
                If _keys.TryRemove(key, values) Then
                    For Each value In values
                        Dim keys As HashSet(Of String) = Nothing
                        If _values.TryGetValue(value, keys) Then
                            keys.Remove(key)
                            If keys.Count = 0 Then
                                _values.TryRemove(value, keys)
                            End If
                        End If
                    Next
                End If
            End SyncLock
        End Sub

        ReadOnly Property Attribute As String
            Get
                Return _attribute
            End Get
        End Property

        Public Function KeySearchOne(value As T) As String
            Dim keys As HashSet(Of String) = Nothing
            If _values.TryGetValue(value, keys) Then
                For Each key In keys
                    Dim properties As Dictionary(Of String, Object) = Nothing
                    If _cache._container.PropDictionary.TryGetValue(key, properties) Then
                        Return key
                    End If
                Next
            End If
            Return Nothing
        End Function

        Public Function KeySearch(value As T) As List(Of String)
            Dim results = New List(Of String)
            Dim keys As HashSet(Of String) = Nothing
            If _values.TryGetValue(value, keys) Then
                For Each key In keys
                    Dim properties As Dictionary(Of String, Object) = Nothing
                    If _cache._container.PropDictionary.TryGetValue(key, properties) Then
                        results.Add(key)
                    End If
                Next
            End If
            Return results
        End Function

        Public Function SearchOne(value As T, returnAttribute As String) As String
            Dim keys As HashSet(Of String) = Nothing
            If _values.TryGetValue(value, keys) Then
                For Each key In keys
                    Dim properties As Dictionary(Of String, Object) = Nothing
                    If _cache._container.PropDictionary.TryGetValue(key, properties) Then
                        Dim res As Object = Nothing
                        If properties.TryGetValue(returnAttribute, res) Then
                            Return CStr(res)
                        End If
                    End If
                Next
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' slow function, consider using KeySearch
        ''' </summary>
        Public Function Search(value As T, returnAttribute As String) As List(Of String)
            Dim results = New List(Of String)
            Dim keys As HashSet(Of String) = Nothing
            If _values.TryGetValue(value, keys) Then
                For Each key In keys
                    Dim properties As Dictionary(Of String, Object) = Nothing
                    If _cache._container.PropDictionary.TryGetValue(key, properties) Then
                        Dim res As Object = Nothing
                        If properties.TryGetValue(returnAttribute, res) Then
                            results.Add(CStr(res))
                        End If
                    End If
                Next
            End If
            Return results
        End Function
    End Class

End Class
End Namespace
