' Represents a directory contact as a mail recipient. It reuses the person attributes loaded by
' ADOrganizationalPerson and exposes them through IADMailRecipient. The constructor is private, so
' GetContact builds each instance: it creates an empty object and runs Fetch. Fetch loads the base
' attributes, then the custom attributes, and then stores the finished property set in the cache.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public Class ADContact
    Inherits ADOrganizationalPerson
    Implements IADMailRecipient

    Private Shared _stringAttributeList As String()

    Public Shared Function GetContact(de As DirectoryEntry, cache As ADCache, objectId As Guid) As ADContact
      Dim c As New ADContact
      c.Fetch(de, cache, objectId)
      Return c
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Contains compares with default equality, so the class name "contact" must match exactly,
    ''' including case.
    ''' </summary>
    Public Shared Function IsContact(objectClasses As IEnumerable(Of Object))
      Return objectClasses.Contains("contact")
    End Function

    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)
      ' Custom attributes are read after the base Fetch. The cache entry is made last so it holds
      ' the complete property set. With no entry or no cache, nothing is cached.
      If de IsNot Nothing Then FetchCustomAttributes(de)
      If de IsNot Nothing AndAlso cache IsNot Nothing Then
        cache.AddToCache(Me, Properties)
      End If
    End Sub

    Public ReadOnly Property LegacyExchangeDN As String Implements IADMailRecipient.LegacyExchangeDN
      Get
        Return GetStringPropertyPublic("legacyExchangeDN")
      End Get
    End Property

    Public Overloads Property Comment As String Implements IADMailRecipient.Comment
      Get
        Return MyBase.Comment
      End Get
      Set(Value As String)
        MyBase.Comment = Value
      End Set
    End Property

    Public Overloads Property TelephoneNumber As String Implements IADMailRecipient.TelephoneNumber
      Get
        Return MyBase.TelephoneNumber
      End Get
      Set
        MyBase.TelephoneNumber = Value
      End Set
    End Property

    Private Shared ReadOnly Property StringAttributeList As String()
      Get
        If _stringAttributeList Is Nothing Then
          _stringAttributeList = New String() {"legacyExchangeDN"}
        End If
        Return _stringAttributeList
      End Get
    End Property
  End Class
End Namespace
