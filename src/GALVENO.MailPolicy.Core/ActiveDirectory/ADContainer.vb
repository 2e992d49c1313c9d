' Represents an Active Directory container; the protected constructor means outside code must
' create it through the shared factory below.
Namespace ActiveDirectory

    <Serializable>
    <System.Runtime.Serialization.DataContract()>
    Public Class ADContainer
        Inherits ADObject
        Protected Sub New()
            ' require use of factory method
        End Sub

        Public Shared Function GetContainer(de As System.DirectoryServices.DirectoryEntry, ByVal cache As ADCache, ByVal objectId As Guid) As ADContainer
            Dim item As ADContainer = New ADContainer
            ' The new instance is returned only after the inherited Fetch has run with the given
            ' entry, cache and GUID.
            item.Fetch(de, cache, objectId)
            Return item
        End Function

    End Class

End Namespace
