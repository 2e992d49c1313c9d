' Bundles a message with its sender and its To, Cc and Bcc recipients, ready to be submitted to a
' message sender.
Imports GALVENO.MailPolicy.Core

Public Class SendMessageItem
    Public Property Message As IMessage
    Public Property Sender As IAddressItem
    Public Property [TO] As IEnumerable(Of IAddressItem)
    Public property CC As IEnumerable(Of IAddressItem)
    Public Property BCC As IEnumerable(Of IAddressItem)

    Public Property SenderChanged As Boolean = False
End Class
