' Loads a server object and collects the SMTP server entries below it. Fetch walks the child
' entries to the first one named CN=Protocols, then to its first child named CN=SMTP. It builds an
' ADSmtpServer for each child of that entry, passing the same cache.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public Class ADExchangeServer2003
    Inherits ADExchangeServer

    Private ReadOnly _smtpServers As New List(Of ADSmtpServer)

    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)
      ' The search stops after the first CN=Protocols child, whether or not an SMTP entry was
      ' found. _smtpServers is only appended to and never cleared.
      For Each entry As DirectoryEntry In de.Children
        If entry.Name = "CN=Protocols" Then
          For Each proto As DirectoryEntry In entry.Children
            If proto.Name = "CN=SMTP" Then
              For Each smtp As DirectoryEntry In proto.Children
                _smtpServers.Add(ADSmtpServer.GetSmtpServer(smtp, cache, smtp.GetObjectGuid()))
              Next
              Exit Sub
            End If
          Next
          Exit Sub
        End If
      Next
    End Sub

    Protected Overrides Sub Update(de As DirectoryEntry)
    End Sub

    Public ReadOnly Property SmtpServers As List(Of ADSmtpServer)
      Get
        Return _smtpServers
      End Get
    End Property
  End Class
End Namespace
