' Concrete server type chosen when the entry has a transport pickup directory path. After the base
' fetch it stores serialNumber and the pickup path, then adds the filled property bag to the
' cache. Update is empty and does not call the base, so CommitChanges sends no attribute changes
' for this type.
Namespace ActiveDirectory

	<Serializable(), System.Runtime.Serialization.DataContractAttribute()> _
	Public Class ADExchangeServer2007
		Inherits ADExchangeServer

        Public Overrides Sub Fetch(ByVal de As DirectoryServices.DirectoryEntry, ByVal cache As ADCache, ByVal objectId As Guid)
            MyBase.Fetch(de, cache, objectId)

            If de IsNot Nothing Then
                SetStringProperty("serialNumber", ADController.GetPropertyAsString(de, "serialNumber"))
                SetStringProperty("msExchTransportPickupDirectoryPath", ADController.GetPropertyAsString(de, "msExchTransportPickupDirectoryPath"))
            End If

            ' Caching happens after both values are set, so a later FetchFromCache restores them
            ' as well.
            If de IsNot Nothing AndAlso cache IsNot Nothing Then
                cache.AddToCache(Me, Me.Properties)
            End If
        End Sub

        Protected Overrides Sub Update(ByVal de As DirectoryServices.DirectoryEntry)

        End Sub

        Public ReadOnly Property PickupDirectory As String
            Get
                Return GetStringProperty("msExchTransportPickupDirectoryPath")
            End Get
        End Property
    End Class
End Namespace
