' Base for conditions that refer to a word filter by id, with the id serialized as a data member.
' A condition without an id counts as empty. BodyMatchWordFilterCondition resolves the id against
' the configured word filters when it checks a message.
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions

    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public MustInherit Class WordFilterConditionBase
        Inherits Condition

        ''' <summary>
        ''' Id of word filter to use in this condition
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Public Property WordFilterId() As String

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return String.IsNullOrEmpty(WordFilterId)
            End Get
        End Property

        Public Shared Function GetWordFilterDescription(ByVal filter As WordFilter) As String
            Return "word filter description"
        End Function
    End Class

End Namespace
