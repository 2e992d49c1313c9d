' Base class for directory objects held as a case-insensitive property bag filled from a
' DirectoryEntry, an ADCache, or both. Fetch clears the bag, records the GUID, copies any cached
' properties, then overwrites them with fresh values read from the entry; subclasses call it first
' and add their own attributes. Public setters leave the bag alone and go into a separate change
' cache, which the public getters consult first. CommitChanges writes those edits back through
' Update and then clears them. Up to ten custom attribute names live in shared fields and apply to
' every instance.
Imports System.Windows.Forms

Imports GALVENO.MailPolicy.Core.Logging

Namespace ActiveDirectory

	<Serializable(), System.Runtime.Serialization.DataContractAttribute()> _
	Public Class ADObject
        ''' <summary>
        ''' Pending edits keyed by attribute name, created lazily by ChangesCache, so Nothing means
        ''' no edits. It uses the default case-sensitive comparer, unlike the bag.
        ''' </summary>
        Private _changesCache As Dictionary(Of String, Object)
        ''' <summary>
        ''' Values loaded from the directory or cache, created lazily by Properties with a
        ''' case-insensitive comparer.
        ''' </summary>
        Private _properties As Dictionary(Of String, Object)

        Private Shared Log As ILogger = LogManager.GetLogger("ADObject")

        ''' <summary>
        ''' Shared by all instances; an empty name turns that slot off, so GetCustomAtributes leaves
        ''' it out and the matching CustomADAttributeN property returns an empty string.
        ''' </summary>
        Public Shared CustomADAttribute1Name As String = String.Empty
        Public Shared CustomADAttribute2Name As String = String.Empty
        Public Shared CustomADAttribute3Name As String = String.Empty
        Public Shared CustomADAttribute4Name As String = String.Empty
        Public Shared CustomADAttribute5Name As String = String.Empty
        Public Shared CustomADAttribute6Name As String = String.Empty
        Public Shared CustomADAttribute7Name As String = String.Empty
        Public Shared CustomADAttribute8Name As String = String.Empty
        Public Shared CustomADAttribute9Name As String = String.Empty
        Public Shared CustomADAttribute10Name As String = String.Empty

        Public ReadOnly Property CustomADAttribute1 As String
            Get
                Return GetCustomProperty(CustomADAttribute1Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute2 As String
            Get
                Return GetCustomProperty(CustomADAttribute2Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute3 As String
            Get
                Return GetCustomProperty(CustomADAttribute3Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute4 As String
            Get
                Return GetCustomProperty(CustomADAttribute4Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute5 As String
            Get
                Return GetCustomProperty(CustomADAttribute5Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute6 As String
            Get
                Return GetCustomProperty(CustomADAttribute6Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute7 As String
            Get
                Return GetCustomProperty(CustomADAttribute7Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute8 As String
            Get
                Return GetCustomProperty(CustomADAttribute8Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute9 As String
            Get
                Return GetCustomProperty(CustomADAttribute9Name)
            End Get
        End Property

        Public ReadOnly Property CustomADAttribute10 As String
            Get
                Return GetCustomProperty(CustomADAttribute10Name)
            End Get
        End Property

        ''' <summary>
        ''' An empty name returns before any lookup, and GetStringProperty maps a missing value to
        ''' an empty string, so callers never get Nothing.
        ''' </summary>
        Private Function GetCustomProperty(name As String) As String
            If String.IsNullOrEmpty(name) Then
                Return String.Empty
            End If

            Return GetStringProperty(name)
        End Function

        ''' <summary>
        ''' Collects the configured names in slot order, skipping empty ones; with only slots 1 and
        ''' 3 set the result has two elements, slot 1 first. Duplicate names are kept as given.
        ''' </summary>
        Public Shared Function GetCustomAtributes() As String()

            Dim attributes As New List(Of String)
            If Not String.IsNullOrEmpty(CustomADAttribute1Name) Then
                attributes.Add(CustomADAttribute1Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute2Name) Then
                attributes.Add(CustomADAttribute2Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute3Name) Then
                attributes.Add(CustomADAttribute3Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute4Name) Then
                attributes.Add(CustomADAttribute4Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute5Name) Then
                attributes.Add(CustomADAttribute5Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute6Name) Then
                attributes.Add(CustomADAttribute6Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute7Name) Then
                attributes.Add(CustomADAttribute7Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute8Name) Then
                attributes.Add(CustomADAttribute8Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute9Name) Then
                attributes.Add(CustomADAttribute9Name)
            End If

            If Not String.IsNullOrEmpty(CustomADAttribute10Name) Then
                attributes.Add(CustomADAttribute10Name)
            End If

            Return attributes.ToArray()
        End Function


        ''' <summary>
        ''' Multi-valued attributes read as String() during Fetch, with an empty array as the
        ''' default when absent.
        ''' </summary>
        Private Shared ReadOnly StringArrayAttributeList As String() _
            = {"memberOf", "objectClass", "proxyAddresses"}

        ''' <summary>
        ''' Single-valued attributes read as strings during Fetch. Because name is listed here, the
        ''' attribute value read later overwrites the de.Name stored first, or removes it when the
        ''' attribute is empty.
        ''' </summary>
        Private Shared ReadOnly StringAttributeList As String() _
           = {"cn", "displayName", "name", "distinguishedName"}

        ''' <summary>
        ''' Fetches without a cache, taking the GUID from the entry.
        ''' </summary>
        Public Shared Function GetObject(de As DirectoryServices.DirectoryEntry) As ADObject
            Dim newObject As New ADObject()
            newObject.Fetch(de, Nothing, de.GetObjectGuid())

            Return newObject
        End Function

        ''' <summary>
        ''' Cache-aware variant; ADObjectFactory uses it when only a cache is given and no more
        ''' specific class matched.
        ''' </summary>
        Public Shared Function GetObject( _
                ByVal de As System.DirectoryServices.DirectoryEntry,
                ByVal cache As ADCache,
                ByVal objectId As Guid) As ADObject

            Dim newObject As New ADObject()
            newObject.Fetch(de, cache, objectId)

            Return newObject
        End Function

        ''' <summary>
        ''' Protected, so instances come from GetObject or from subclass factories.
        ''' </summary>
        Protected Sub New()

        End Sub

		''' <summary>
		''' Non-virtual convenience overload that passes no cache and the entry's own GUID to the
		''' overridable Fetch, so subclass overrides still run.
		''' </summary>
		Public Sub Fetch(ByVal de As DirectoryServices.DirectoryEntry)
            Fetch(de, Nothing, de.GetObjectGuid())
		End Sub

        ''' <summary>
        ''' Reads only configured names not already in the bag, so attributes loaded by the fixed
        ''' lists are not read twice, and a value that came from the cache keeps its cached value. A
        ''' Nothing result stores nothing.
        ''' </summary>
        Protected Sub FetchCustomAttributes(ByVal de As DirectoryServices.DirectoryEntry)
            Dim customAttributes() As String = GetCustomAtributes()

            For Each attr As String In customAttributes
                If Not Me.Properties.ContainsKey(attr) Then
                    Dim value As String = ADController.GetProperty(Of String)(de, attr, Nothing)

                    If value IsNot Nothing Then
                        SetStringProperty(attr, value)
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' On a hit the whole bag is replaced by a copy of the cached entries, which then supplies
        ''' objectGUID too. It returns False, leaving the bag as it was, when cache is Nothing or
        ''' TryGetFromCache finds nothing.
        ''' </summary>
        Protected Function FetchFromCache(cache As ADCache) As Boolean
            If cache IsNot Nothing Then
                Dim cachedProperties As Dictionary(Of String, Object) = Nothing

                If cache.TryGetFromCache(Me, cachedProperties) Then
                    Me.Properties.Clear()

                    For Each pair As KeyValuePair(Of String, Object) In cachedProperties
                        Me.Properties.Add(pair.Key, pair.Value)
                    Next

                    Return True
                End If
            End If

            Return False
        End Function


		''' <summary>
		''' The cache is read before the entry, so a cached value survives only for attributes this
		''' method does not read from the entry; every attribute read here is overwritten, or
		''' removed when empty. With de Nothing, the object holds only the cached bag, or just the
		''' GUID on a cache miss.
		''' </summary>
		Public Overridable Sub Fetch(ByVal de As DirectoryServices.DirectoryEntry,
                                     ByVal cache As ADCache, _
                                     ByVal objectId As System.Guid)

            ' Clearing first means a re-fetch never keeps values from an earlier load.
            Me.Properties.Clear()
            SetObjectProperty("objectGUID", objectId)

            Dim loadedFromCache As Boolean = False

            ' Times only the cache lookup. The logging lambda receives f, whose Elapsed it
            ' reports, and captures loadedFromCache and Me, so it logs whatever they hold when
            ' Stopwatcher invokes it.
            Using New Stopwatcher(
                Sub(f)
                    Dim deSet As String = String.Format("de set: {0}; loadedFromCache: {1}", (de IsNot Nothing).ToString(), loadedFromCache)
                    Dim dn As String = ""
                    Dim wc As String = "whenChanged:"

                    ' Any failure while building the diagnostic text, such as a cache hit that
                    ' lacks whenChanged, is swallowed, so building the log text cannot abort
                    ' Fetch.
                    Try

                        dn = Me.DistinguishedName
                        dn = String.Format("DN: {0}", If(String.IsNullOrEmpty(dn), "not set", dn)).Replace("{", "{{").Replace("}", "}}")

                        If loadedFromCache Then
                            wc += String.Format(" cache: {0}", Me.Properties("whenChanged").ToString())
                        End If

                        If de IsNot Nothing Then
                            wc += String.Format(" de: {0}", ADController.GetProperty(Of String)(de, "whenChanged", "not set"))
                        End If
                    Catch ex As Exception

                    End Try

                    Log.Debug(String.Format("FetchFromCache ({0:ss\.fffffff} sec.): {1}; {2}; {3}; Guid: {4}", f.Elapsed, deSet, dn, wc, objectId))
                End Sub)

                loadedFromCache = FetchFromCache(cache)
            End Using

            
            ' whenChanged is stored as a DateTime, with DateTime.MinValue when absent, so an entry
            ' value always replaces a cached one.
            If de IsNot Nothing Then
                SetObjectProperty("whenChanged", ADController.GetProperty(Of DateTime)(de, "whenChanged", DateTime.MinValue))
            End If

            If de IsNot Nothing Then
                SetStringProperty("path", de.Path)
                SetStringProperty("name", de.Name)
                SetObjectProperty("memberOf", ADController.GetProperty(Of String())(de, "memberOf", New String() {}))

            End If

            If de IsNot Nothing Then
                For Each attr As String In StringAttributeList
                    Try
                        SetStringProperty(attr, ADController.GetProperty(Of String)(de, attr, String.Empty))
                    Catch ex As Exception
                        SetStringProperty(attr, ADController.GetProperty(Of String)(de, attr, String.Empty))
                    End Try
                Next

                For Each attr As String In StringArrayAttributeList
                    SetObjectProperty(attr, ADController.GetProperty(Of String())(de, attr, New String() {}))
                Next
            End If

        End Sub

        Public ReadOnly Property MemberOf() As IEnumerable(Of String)
            Get
                Return CType(GetPropertyPublic("memberOf"), String())
            End Get
        End Property

        ''' <summary>
        ''' controller must resolve this object's entry. Update stages the pending attributes,
        ''' de.CommitChanges writes them, and MakeClean runs only after that succeeds; if the commit
        ''' throws, the edits stay pending. The bag itself is not updated, so after MakeClean the
        ''' getters return the loaded values until the next Fetch.
        ''' </summary>
        Public Overridable Sub CommitChanges(ByVal controller As ADController)
            Using de As DirectoryServices.DirectoryEntry = controller.GetDirectoryEntry(Me)
                Me.Update(de)

                de.CommitChanges()
                Me.MakeClean()
            End Using
        End Sub

        ''' <summary>
        ''' Does nothing unless IsDirty; visits each name in ChangesCache once and writes it through
        ''' ADController.SetProperty.
        ''' </summary>
        Protected Overridable Sub Update(ByVal de As DirectoryServices.DirectoryEntry)
            If Me.IsDirty Then
                For Each atteName As String In ChangesCache.Keys
                    If atteName = "displayName" Then
                        ADController.SetProperty(de, atteName, GetStringPropertyPublic(atteName))
                    ElseIf TypeOf GetObjectProperty(atteName) Is Byte() Then
                        ADController.SetProperty(de, atteName, GetPropertyPublic(atteName))
                    Else
                        ADController.SetProperty(de, atteName, GetStringProperty(atteName))
                    End If
                Next
            End If
        End Sub

		Public ReadOnly Property CN() As String
			Get
                Return GetStringProperty("cn")
            End Get
		End Property

		Public ReadOnly Property Email() As String
			Get
				Return GetStringProperty("mail")
			End Get
		End Property

		Public ReadOnly Property Name() As String
			Get
                Return GetStringProperty("name")
			End Get
		End Property

		Public ReadOnly Property Path() As String
			Get
                Return GetStringProperty("path")
			End Get
		End Property

		Public Property DisplayName() As String
			Get
                Return CType(GetStringPropertyPublic("displayName"), String)
			End Get
			Set(ByVal value As String)
                SetPropertyPublic("displayName", value)
			End Set
		End Property

		Public ReadOnly Property WhenChanged() As String
			Get
				Return GetStringProperty("whenChanged")
			End Get
		End Property

		Public ReadOnly Property ObjectGUID() As Guid
			Get
                Dim guid As Object = GetObjectProperty("objectGUID")
                If guid Is Nothing Then
                    Return Nothing
                End If

				Return CType(guid, Guid)
			End Get
		End Property

		Public ReadOnly Property ObjectClass() As IEnumerable(Of String)
            Get
                Return CType(GetObjectProperty("objectClass"), String())
			End Get
		End Property

		Public ReadOnly Property DistinguishedName() As String
			Get
                Return CType(GetStringPropertyPublic("distinguishedName"), String)
			End Get
		End Property

		Public ReadOnly Property DistinguishedNameParts() As String()
			Get
				' Splits on commas and drops empty pieces; "CN=a,OU=b,DC=c" gives three parts, and
				' an unset DN gives an empty array because DistinguishedName returns an empty
				' string.
				Return DistinguishedName.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
			End Get
		End Property

		Public ReadOnly Property ProxyAddresses() As String()
			Get
                ' Nothing when never loaded; Fetch stores an empty array when the entry has no
                ' proxy addresses.
                Return GetObjectProperty("proxyAddresses")
			End Get
		End Property

		Public Overrides Function ToString() As String
            ' Returns the pending displayName if one was set, else the loaded one, else an empty
            ' string.
            Return Me.DisplayName
		End Function

        Protected ReadOnly Property ChangesCache As Dictionary(Of String, Object)
            Get
                If _changesCache Is Nothing Then
                    _changesCache = New Dictionary(Of String, Object)()
                End If

                Return _changesCache
            End Get
        End Property

        ''' <summary>
        ''' True only while at least one edit is pending; it does not create the change cache.
        ''' </summary>
        Public ReadOnly Property IsDirty As Boolean
            Get
                If _changesCache Is Nothing Then
                    Return False
                End If

                Return _changesCache.Count > 0
            End Get
        End Property

        Public Sub MakeClean()
            If _changesCache IsNot Nothing Then
                _changesCache.Clear()
            End If
        End Sub

        ''' <summary>
        ''' A later write to the same attribute replaces the earlier one, so only the last value is
        ''' committed.
        ''' </summary>
        Protected Sub AddToCache(attrName As String, value As Object)
            If Not CacheContains(attrName) Then
                ChangesCache.Add(attrName, value)
            Else
                ChangesCache(attrName) = value
            End If
        End Sub

        Protected Function CacheContains(attrName As String) As Boolean
            Return ChangesCache.ContainsKey(attrName)
        End Function

        ''' <summary>
        ''' Equality is by distinguished name, ignoring case; two objects with no DN both read as
        ''' empty strings and so compare equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If Not TypeOf obj Is ADObject Then
                Return False
            End If

            Return String.Compare(Me.DistinguishedName, CType(obj, ADObject).DistinguishedName, ignoreCase:=True) = 0

        End Function

        Protected ReadOnly Property Properties As Dictionary(Of String, Object)
            Get
				If _properties Is Nothing Then
					' Case-insensitive, so keys such as MEMBER and member, or Description and
					' description, hit the same entry.
					_properties = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
				End If


				Return _properties
			End Get

        End Property

		''' <summary>
		''' Empty and Nothing both become Nothing, which SetObjectProperty treats as removal, so the
		''' bag never holds empty strings.
		''' </summary>
		Protected Sub SetStringProperty(ByVal propertyName As String, ByVal value As String)
            SetObjectProperty(propertyName, IIf(String.IsNullOrEmpty(value), Nothing, value))
		End Sub

		''' <summary>
		''' Nothing removes an existing key and is ignored for a new one, so Nothing is never stored
		''' as a value.
		''' </summary>
		Protected Sub SetObjectProperty(ByVal propertyName As String, ByVal value As Object)
			If Me.Properties.ContainsKey(propertyName) Then
				If value Is Nothing Then
					Me.Properties.Remove(propertyName)
				Else
					Me.Properties(propertyName) = value
				End If
			Else
				If value Is Nothing Then
					Return
				End If

				Me.Properties.Add(propertyName, value)
			End If
		End Sub

		''' <summary>
		''' The stored value goes through VB's implicit string conversion, so a DateTime such as
		''' whenChanged comes back as text; a missing or empty value returns an empty string.
		''' </summary>
		Protected Function GetStringProperty(ByVal propertyName As String) As String
			Dim p As String = GetObjectProperty(propertyName)

			If String.IsNullOrEmpty(p) Then
				Return String.Empty
			End If
			Return p
		End Function

		Protected Function GetObjectProperty(ByVal propertyName As String) As Object
			If Me.Properties.ContainsKey(propertyName) Then
				Return Me.Properties(propertyName)
			End If

			Return Nothing


		End Function

        ''' <summary>
        ''' Joins any IEnumerable(Of String), such as a String() from the bag; {"a","b"} with the
        ''' default separator gives "a b". Nothing or any other type gives an empty string.
        ''' </summary>
        Public Shared Function GetStringFromArray(array As Object, Optional ByVal separator As String = " ") As String
            If array Is Nothing Then
                Return String.Empty
            End If

            If TypeOf array Is IEnumerable(Of String) Then
                Return String.Join(separator, CType(array, IEnumerable(Of String)).ToArray())
            End If

            Return String.Empty

        End Function

        Public Shared Function FormatHexString(data As Byte()) As String
            ' Hex digits of the whole array with BitConverter's dashes removed; {&H0A, &HFF} gives
            ' "0AFF".
            Return FormatHexString(data, 0, data.Length)
        End Function

        Public Shared Function FormatHexString(data As Byte(), startIndex As Integer, length As Integer) As String
            Return BitConverter.ToString(data, startIndex, length).Replace("-", "")
        End Function

#Region "Public Object Property Proxy"

		''' <summary>
		''' Same empty-string mapping as GetStringProperty, but pending edits are seen first.
		''' </summary>
		Protected Function GetStringPropertyPublic(ByVal propertyName As String) As Object
			Dim p As String = GetPropertyPublic(propertyName)
            If String.IsNullOrEmpty(p) Then
				Return String.Empty
			End If
			Return p
        End Function

        ''' <summary>
        ''' Pending edits win over loaded values, so setters are visible before CommitChanges; a
        ''' pending Nothing returns Nothing rather than the loaded value.
        ''' </summary>
        Protected Function GetPropertyPublic(ByVal propertyName As String) As Object
            If CacheContains(propertyName) Then
                Return ChangesCache(propertyName)
            End If

            Return GetObjectProperty(propertyName)
        End Function

        Protected Sub SetPropertyPublic(ByVal propertyName As String, ByVal value As Object)
            AddToCache(propertyName, value)
        End Sub

#End Region

        ''' <summary>
        ''' Reads each name as a single string; empty values are removed from the bag.
        ''' </summary>
        Protected Sub LoadStringProperties(de As System.DirectoryServices.DirectoryEntry, propNames() As String)
            For Each propName As String In propNames
                SetStringProperty(propName, ADController.GetPropertyAsString(de, propName))
            Next
        End Sub

        ''' <summary>
        ''' Stores each name as String(), with an empty array as the default when absent.
        ''' </summary>
        Protected Sub LoadMultiStringProperties(de As System.DirectoryServices.DirectoryEntry, propNames() As String)
            For Each propName As String In propNames
                SetObjectProperty(propName, ADController.GetProperty(Of String())(de, propName, New String() {}))
            Next
        End Sub
    End Class

End Namespace
