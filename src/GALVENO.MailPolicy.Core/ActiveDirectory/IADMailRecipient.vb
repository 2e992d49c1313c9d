' Exposes a recipient's read-only legacy Exchange DN plus editable comment and telephone.
Namespace ActiveDirectory

    Public Interface IADMailRecipient

        ReadOnly Property LegacyExchangeDN() As String

        Property Comment() As String

        Property TelephoneNumber() As String
    End Interface

End Namespace
