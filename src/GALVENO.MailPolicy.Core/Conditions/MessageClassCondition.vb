' Condition met when the message class equals one of the listed classes, ignoring case, with the
' result flipped by IsInverse. SearchAll is forced to False in the constructor, and Check never
' reads it. CommonMessageClasses supplies ready-made lists for out-of-office and meeting-request
' messages.
Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class MessageClassCondition
        Inherits TextConditionBase

        Public ReadOnly Overrides Property IsContentRelated() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Overrides Property IsRecipientRelated() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub New()
            MyBase.New()
            SearchAll = False
        End Sub

        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            Dim messageClass As String = message.MessageClass
            For Each msgClass As String In SearchList
                ' This is a whole-string comparison, not a substring search: "ipm.note" equals
                ' "IPM.Note" but does not equal "IPM.Note.Rules".
                If String.Compare(messageClass, msgClass, True) = 0 Then
                    Return Not IsInverse
                End If
            Next

            ' No entry matched, which includes an empty list, so the result is False normally and
            ' True when inverted.
            Return IsInverse
        End Function

        Public Class CommonMessageClasses
            Public Sub New()
            End Sub

            ''' <summary>
            ''' Each Get builds a new array, so callers can change the returned array without
            ''' affecting later calls.
            ''' </summary>
            Public Shared ReadOnly Property OofMessage As String()
                Get
                    Return New String() {"IPM.Note.Rules.OofTemplate.Microsoft", _
                                         "IPM.Note.Rules.ExternalOofTemplate.Microsoft", _
                                         "IPM.Note.Rules.InternalOofTemplate.Microsoft"}
                End Get
            End Property

            Public Shared ReadOnly Property MeetingRequestMessage As String()
                Get
                    Return New String() {"urn:content-classes:calendarmessage", "IPM.Schedule.Meeting.Request"}
                End Get
            End Property
        End Class
    End Class
End Namespace
