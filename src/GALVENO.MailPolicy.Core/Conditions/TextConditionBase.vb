' Shared base for conditions that search for a list of texts. It holds the list and the SearchAll
' flag, which subclasses read in their matching and description code. The list starts empty, and a
' condition with no entries reports itself as empty. The formatting helpers turn the list into one
' quoted string for descriptions.
Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public MustInherit Class TextConditionBase
        Inherits Condition

        Public Sub New()
            SearchList = New List(Of String)()
        End Sub

#Region "Properties"

        Private _SearchList As List(Of String)
        <Runtime.Serialization.DataMember()>
        Public Property SearchList() As List(Of String)
            Get
                Return _SearchList
            End Get
            Set(ByVal value As List(Of String))
                _SearchList = value
            End Set
        End Property

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return (SearchList.Count = 0)
            End Get
        End Property

        Private _SearchAll As Boolean
        <Runtime.Serialization.DataMember()>
        Public Overridable Property SearchAll() As Boolean
            Get
                Return _SearchAll
            End Get
            Set(ByVal value As Boolean)
                _SearchAll = value
            End Set
        End Property
#End Region
        Protected Function GetFormatedValuesList() As Object
            ' IIf evaluates both arguments, so both joined strings are built and the one matching
            ' SearchAll is returned.
            Return IIf(SearchAll, GetFormatedAndValuesList, GetFormatedOrValuesList)
        End Function

        Protected Function GetFormatedAndValuesList() As Object
            Dim result As String = String.Empty
            ' The whole list becomes one quoted string with the localized and-word between items,
            ' rather than quotes around each item.
            Return """" & String.Join(" " & My.Resources._And & " ", SearchList.ToArray()) & """"
        End Function

        Protected Function GetFormatedOrValuesList() As Object
            Dim result As String = String.Empty
            Return """" & String.Join(" " & My.Resources._Or & " ", SearchList.ToArray()) & """"
        End Function
    End Class
End Namespace
