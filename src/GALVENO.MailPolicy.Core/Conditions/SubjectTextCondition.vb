' Condition met when the subject contains the configured texts, with SearchAll choosing between
' needing all items and needing one, and IsInverse selecting negated logic. Items are used as
' stored: there is no macro expansion and no skipping of empty items.
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class SubjectTextCondition
        Inherits TextConditionBase

        Private Shared Log As ILogger = LogManager.GetLogger("SubjectTextCondition")

#Region "Properties"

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
#End Region

        Public Sub New()
        End Sub

        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            ' The subject header is read once and passed to Match; no forward-line cutting applies
            ' here.
            Return Match(message.GetHeaderValue("subject"))
        End Function

        Private Function Match(ByVal body As String) As Boolean
            ' A missing or empty subject gives False normally and True when inverted, whatever the
            ' list holds.
            If String.IsNullOrEmpty(body) Then Return IsInverse 'empty message
            If Not IsInverse Then
                For Each item As String In SearchList
                    If TextProcessor.Contains(body, item, True) Then
                        ' With SearchAll, items "a" and "b" and subject "ab" give True, while
                        ' subject "a" returns False at "b"; without SearchAll the first hit
                        ' returns True.
                        If SearchAll Then
                            Continue For
                        Else
                            Return True
                        End If
                    Else
                        If SearchAll Then
                            Return False
                        End If
                    End If
                Next
                ' The loop finished without returning: this is True when SearchAll found every
                ' item and False when nothing was found, so an empty list gives the value of
                ' SearchAll.
                Return SearchAll
            Else
                ' Inverse with SearchAll is true when any item is absent. An empty list gives
                ' False.
                If SearchAll Then
                    For Each item As String In SearchList
                        If Not TextProcessor.Contains(body, item, True) Then
                            Return True
                        End If
                    Next
                    Return False
                Else
                    ' Inverse without SearchAll is true when no item is present. An empty list
                    ' gives True.
                    For Each item As String In SearchList
                        If TextProcessor.Contains(body, item, True) Then
                            Return False
                        End If
                    Next
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Fills the normal or inverse resource text with the list joined by and or or, according
        ''' to SearchAll.
        ''' </summary>
        Protected Overrides Function GetDescription() As String
            Return IIf(Not IsInverse, _
                       String.Format(My.Resources.Condition_SubjectText_Description _
                       , GetFormatedValuesList), _
                       String.Format(My.Resources.Condition_SubjectText_Description_Inverse _
                       , GetFormatedValuesList))
        End Function
    End Class
End Namespace
