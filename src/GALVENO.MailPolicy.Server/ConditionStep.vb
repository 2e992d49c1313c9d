''' <summary>
''' Holds one condition's evaluation: its id, relevance, message version and match result.
''' </summary>
Public Class ConditionStep

    Public ConditionId As String
    Public IsContentRelated As Boolean
    Public IsRecipientRelated As Boolean
    Public MessageVersion As String
    Public ConditionMatch As Boolean

End Class
