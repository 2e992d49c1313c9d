' Chooses the ADObject subclass for a directory object from its objectClass values, read from the
' entry when one is given, else from the cache by the GUID string. The tests run in a fixed order
' and the first match wins: user, contact, group, server, protocolCfgSMTPServer, container, then
' organizational unit. Anything else becomes a plain ADObject, and Nothing is returned when
' neither an entry nor a cache is given and no test matches.
Namespace ActiveDirectory

    Public Class ADObjectFactory

        Private Sub New()
        End Sub

        Public Shared Function GetADObject( _
                ByVal de As System.DirectoryServices.DirectoryEntry,
                ByVal cache As ADCache,
                ByVal objectId As Guid) As ADObject

            Dim objectClass() As Object = New Object() {}

            If de IsNot Nothing Then
                objectClass = de.Properties("objectClass").Value
            ElseIf cache IsNot Nothing Then
                objectClass = cache.GetProperty(Of String())(objectId.ToString(), "objectClass")
            End If


            If ADUser.IsUser(objectClass) Then
                Return ADUser.GetUser(de, cache, objectId)
            ElseIf ADContact.IsContact(objectClass) Then
                Return ADContact.GetContact(de, cache, objectId)
            ElseIf ADGroup.IsGroup(objectClass) Then
                Return ADGroup.GetGroup(de, cache, objectId)
            ElseIf ADExchangeServer.IsExchangeServer(objectClass) Then
                Return ADExchangeServer.GetExchangeServer(de, cache, objectId)

            ElseIf objectClass.Contains("protocolCfgSMTPServer") Then
                Return ADSmtpServer.GetSmtpServer(de, cache, objectId)

            ElseIf objectClass.Contains("container") Then
                Return ADContainer.GetContainer(de, cache, objectId)
            ElseIf ADOrganizationalUnit.IsOrganizationalUnit(objectClass) Then
                Return ADOrganizationalUnit.GetOrganizationalUnit(de, cache, objectId)

            ElseIf de IsNot Nothing Then
                Return ADObject.GetObject(de)
            ElseIf cache IsNot Nothing Then
                Return ADObject.GetObject(de, cache, objectId)
            End If

            Return Nothing

        End Function

    End Class
End Namespace
