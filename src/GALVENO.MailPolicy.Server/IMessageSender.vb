''' <summary>
''' Submits a prepared send item and can test the outgoing connection.
''' </summary>
Public Interface IMessageSender
    Sub Submit(ByVal sendItem As SendMessageItem)
    Sub TestConnection()
End Interface
