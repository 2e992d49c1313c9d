''' <summary>
''' The directory user as the signature code reads it: a User whose default property is the xData
''' slot (1 to 30), with the few attributes User does not keep.
''' </summary>
Public Class CIUser
    Inherits User

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal login As String)
        MyBase.New(login)
    End Sub

    Default Public Shadows Property Item(ByVal i As Integer) As String
        Get
            Return xData(i)
        End Get
        Set(ByVal value As String)
            xData(i) = value
        End Set
    End Property

    Public Property preferredLanguage As String = String.Empty
    Public Property destinationIndicator As String = String.Empty
    Public Property publicDelegates As New List(Of String)
End Class
