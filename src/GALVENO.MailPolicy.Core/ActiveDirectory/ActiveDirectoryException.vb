' Defines the exception type for directory errors, with a message and, optionally, the exception
' that caused it.
Namespace ActiveDirectory
  Public Class ActiveDirectoryException
    Inherits Exception

    Public Sub New(message As String)
      MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
      MyBase.New(message, innerException)
    End Sub

  End Class
End Namespace
