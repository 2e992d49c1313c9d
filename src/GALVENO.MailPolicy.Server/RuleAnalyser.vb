' Implements IRuleAnalyser with a skip check that returns False for every request, plus a helper
' that classifies the enabled rules in the shared Settings instance by their condition types.
Imports GALVENO.MailPolicy.Core

Public Class RuleAnalyser
    Implements IRuleAnalyser

    Private ReadOnly _messageProcessorManager As IMessageProcessorManager

    Public Sub New(ByVal messageProcessorManager As IMessageProcessorManager)
        _messageProcessorManager = messageProcessorManager
    End Sub

    ''' <summary>
    ''' The request is not inspected, so no message processing is ever skipped by this check.
    ''' </summary>
    Public Function NeedSkipProcess(ByVal request As StartMessageProcessRequest) As Boolean Implements IRuleAnalyser.NeedSkipProcess
        Return False
    End Function

    ''' <summary>
    ''' Returns True at the first enabled rule with no conditions, or with any condition other than
    ''' the two user-filter types. For example, a rule holding a RecipientInUserFilterCondition and
    ''' one other condition gives True. It returns False when no rule is enabled.
    ''' </summary>
    Private Function RulesAreNotUserFilterbased() As Boolean
        For Each rule In Settings.Instance.Rules.Where(Function(f) f.Enabled)
            If rule.Conditions.Count = 0 Then
                Return True
            End If
            For Each condition In rule.Conditions
                If TypeOf condition Is Conditions.RecipientInUserFilterCondition Then
                    Continue For
                End If
                If TypeOf condition Is Conditions.SenderInUserFilterCondition Then
                    Continue For
                End If
                Return True
            Next
        Next
        Return False
    End Function
End Class
