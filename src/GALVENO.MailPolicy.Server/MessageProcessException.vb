''' <summary>
''' Exception type that adds no members to the base Exception.
''' </summary>
Public Class MessageProcessException
    Inherits Exception

End Class
