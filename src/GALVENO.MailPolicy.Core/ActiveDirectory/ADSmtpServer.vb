' Represents one SMTP server entry with its pickup directory and fully qualified domain name.
' Fetch takes the values from the cache when it already holds this object; otherwise it reads both
' attributes and caches them. Update writes nothing back.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public Class ADSmtpServer
    Inherits ADObject

    Public Shared Function GetSmtpServer(de As DirectoryEntry, cache As ADCache, objectId As Guid) As ADSmtpServer
      Dim server As New ADSmtpServer
      server.Fetch(de, cache, objectId)
      Return server
    End Function

    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)
      If cache IsNot Nothing Then
        Dim entry As Dictionary(Of String, Object) = Nothing
        ' On a cache hit, the store is cleared and refilled from the cached dictionary. This
        ' replaces what the base Fetch loaded, and the directory attributes are not read.
        If cache.TryGetFromCache(Me, entry) Then
          Properties.Clear()
          For Each pair As KeyValuePair(Of String, Object) In entry
            Properties.Add(pair.Key, pair.Value)
          Next
          Exit Sub
        End If
      End If

      SetStringProperty("msExchSmtpPickupDirectory", ADController.GetPropertyAsString(de, "msExchSmtpPickupDirectory"))
      SetStringProperty("msExchSmtpFullyQualifiedDomainName",
                        ADController.GetPropertyAsString(de, "msExchSmtpFullyQualifiedDomainName"))

      ' A new entry is cached only when both a directory entry and a cache were given.
      If de IsNot Nothing AndAlso cache IsNot Nothing Then
        cache.AddToCache(Me, Properties)
      End If
    End Sub

    Private Sub New()
    End Sub

    Protected Overrides Sub Update(de As DirectoryEntry)

    End Sub

    Public ReadOnly Property FullyQualifiedDomainName As String
      Get
        Return GetStringProperty("msExchSmtpFullyQualifiedDomainName")
      End Get
    End Property

    Public ReadOnly Property PickupDirectory As String
      Get
        Return GetStringProperty("msExchSmtpPickupDirectory")
      End Get
    End Property
  End Class
End Namespace
