''' <summary>
''' Holds one action's outcome: its id, content and recipient relevance, message version before and
''' after, result, and block and stop flags (both start False).
''' </summary>
Public Class ActionStep

    Public ActionId As String
    Public IsContentRelated As Boolean
    Public IsRecipientRelated As Boolean
    Public MessageVersion As String
    Public Result As Core.ActionResult
    Public ResultMessageVersion As String
    Public ResultBlock As Boolean = False
    Public ResultStop As Boolean = False

End Class
