' Wraps a directory group. GetGroup builds an instance through the private constructor and fetches
' it. Fetch adds Description, mail, the MEMBER values and any configured custom attributes on top
' of the ADObject properties, then stores the bag in the cache. The Description and Mail setters
' go into the change cache through SetPropertyPublic, so their getters return the pending value
' until CommitChanges writes it and clears the pending edits.
Namespace ActiveDirectory

    <Serializable(), System.Runtime.Serialization.DataContractAttribute()> _
    Public Class ADGroup
        Inherits ADObject

        Public Shared Function GetGroup( _
                ByVal de As System.DirectoryServices.DirectoryEntry,
                ByVal cache As ADCache,
                ByVal objectId As Guid) As ADGroup

            Dim newGroup As New ADGroup()
            newGroup.Fetch(de, cache, objectId)

            Return newGroup

        End Function

        ''' <summary>
        ''' True when the objectClass values include group; ADObjectFactory checks this only after
        ''' the user and contact tests.
        ''' </summary>
        Public Shared Function IsGroup(ByVal objectClasses As IEnumerable(Of Object)) As Boolean
            Return objectClasses.Contains("group")
        End Function

        Protected Overrides Sub Update(ByVal de As DirectoryServices.DirectoryEntry)
            ' The base Update writes the pending Description and Mail edits along with any other
            ' changed attributes.
            MyBase.Update(de)

        End Sub

        Public Overrides Sub Fetch(ByVal de As DirectoryServices.DirectoryEntry,
            ByVal cache As ADCache, ByVal objectId As System.Guid)
            MyBase.Fetch(de, cache, objectId)
            If de IsNot Nothing Then
                SetObjectProperty("Description", ADController.GetPropertyAsString(de, "Description"))
                SetObjectProperty("mail", ADController.GetPropertyAsString(de, "mail"))
                SetObjectProperty("MEMBER", ADController.GetProperty(Of String())(de, "MEMBER", New String() {}))

                ' Runs after the fixed attributes; FetchCustomAttributes skips any configured name
                ' already in the bag, so a custom name such as mail keeps the value loaded above.
                FetchCustomAttributes(de)
            End If
            ' The cache receives the bag only when both an entry and a cache are given, so an
            ' object built purely from the cache is not re-added.
            If de IsNot Nothing AndAlso cache IsNot Nothing Then
                cache.AddToCache(Me, Me.Properties)
            End If
        End Sub

        Private Sub New()
            MyBase.New()
        End Sub

        Public Property Description As String
            Get
                Return GetStringPropertyPublic("Description")
            End Get
            Set(ByVal value As String)
                SetPropertyPublic("Description", value)
            End Set
        End Property

        Public Property Mail As String
            Get
                Return GetStringPropertyPublic("mail")
            End Get
            Set(ByVal value As String)
                SetPropertyPublic("mail", value)
            End Set
        End Property

        Public ReadOnly Property Members As IEnumerable(Of String)
            Get
                ' If MEMBER was never stored, GetPropertyPublic returns Nothing and the cast
                ' yields Nothing rather than an empty list.
                Return CType(GetPropertyPublic("MEMBER"), String())
            End Get
        End Property

    End Class
End Namespace
