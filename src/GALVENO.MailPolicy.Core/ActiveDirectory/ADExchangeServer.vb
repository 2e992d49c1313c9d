' Abstract base for directory objects whose classes include msExchExchangeServer.
' GetExchangeServer chooses the concrete subclass by whether the entry carries a
' msExchTransportPickupDirectoryPath value, then fetches it before returning. Fetch loads the
' shared ADObject properties and then searches the entry's subtree for msExchPrivateMDB objects,
' keeping the result as the mailbox store list.
Namespace ActiveDirectory

	<Serializable(), System.Runtime.Serialization.DataContractAttribute()> _
	Public MustInherit Class ADExchangeServer
		Inherits ADObject

		Protected Sub New()
		End Sub

        ''' <summary>
        ''' True when the objectClass values include msExchExchangeServer; ADObjectFactory uses this
        ''' test to route an entry to GetExchangeServer.
        ''' </summary>
        Public Shared Function IsExchangeServer(ByVal objectClasses As IEnumerable(Of Object))
            Return objectClasses.Contains("msExchExchangeServer")
        End Function

        Public Shared Function GetExchangeServer(de As DirectoryServices.DirectoryEntry, cache As ADCache, objectId As Guid) As ADExchangeServer
            Dim exchangeServer As ADExchangeServer = Nothing

            ' A missing or empty pickup path selects ADExchangeServer2003, and any non-empty path
            ' selects ADExchangeServer2007; both branches fetch at once, so the caller gets a
            ' loaded object.
            If String.IsNullOrEmpty(ADController.GetPropertyAsString(de, "msExchTransportPickupDirectoryPath")) Then
                exchangeServer = New ADExchangeServer2003
                exchangeServer.Fetch(de, cache, objectId)
            Else
                exchangeServer = New ADExchangeServer2007
                exchangeServer.Fetch(de, cache, objectId)
            End If

            Return exchangeServer
        End Function

        Public Overrides Sub Fetch(ByVal de As DirectoryServices.DirectoryEntry, ByVal cache As ADCache, ByVal objectId As System.Guid)
            MyBase.Fetch(de, cache, objectId)
            _mailBoxStores = ADController.SearchADObjects(de, "(objectClass=msExchPrivateMDB)", DirectoryServices.SearchScope.Subtree)
        End Sub

        Public ReadOnly Property Version() As String
            Get
                ' GetStringProperty returns an empty string when no serialNumber was stored.
                Return GetStringProperty("serialNumber")
            End Get
        End Property


        'Load exchange mailbox Stores
        Private _mailBoxStores As New System.Collections.Generic.List(Of ADObject)

        Public ReadOnly Property MailboxStores As System.Collections.Generic.List(Of ADObject)
            Get
                Return _mailBoxStores
            End Get
        End Property
    End Class
End Namespace
