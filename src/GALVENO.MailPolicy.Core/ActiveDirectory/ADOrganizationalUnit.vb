' Represents an organizational unit as a container object. GetOrganizationalUnit builds an
' instance and runs Fetch. Fetch adds the loaded properties to the cache after the base Fetch
' finishes.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public Class ADOrganizationalUnit
    Inherits ADContainer

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Contains uses default equality, so "organizationalUnit" must match exactly, including case.
    ''' </summary>
    Public Shared Function IsOrganizationalUnit(objectClasses As IEnumerable(Of Object)) As Boolean
      Return objectClasses.Contains("organizationalUnit")
    End Function

    Public Shared Function GetOrganizationalUnit(de As DirectoryEntry, cache As ADCache, objectId As Guid) _
        As ADOrganizationalUnit
      Dim o As New ADOrganizationalUnit()
      o.Fetch(de, cache, objectId)
      Return o
    End Function

    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)
      If de IsNot Nothing AndAlso cache IsNot Nothing Then
        cache.AddToCache(Me, Properties)
      End If
    End Sub
  End Class
End Namespace
