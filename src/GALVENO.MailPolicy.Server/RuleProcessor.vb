' Runs a message's policy rules for one recipient and records each step in the context's
' MessageReport. For each rule, conditions are checked in order, then exceptions, and the result
' picks either the main actions or the else actions. Condition and action results are cached in
' instance dictionaries keyed by rule, item, relatedness flags and the message version, so later
' calls on the same instance can reuse results that do not depend on the recipient. An action that
' changes the message moves the context to a new version key, and the message for each cached
' version is kept so a cache hit can restore it. The shared helpers filter rules by direction, run
' post-actions and build the cache keys.
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Repositories
Imports GALVENO.MailPolicy.Core.Services
Imports GALVENO.MailPolicy.AdministrationConsole.Controls
Imports System.Threading
Imports System.ServiceModel
Imports GALVENO.MailPolicy.Core.Models
Imports System


Public Class RuleProcessor

    ''' <summary>
    ''' Maps a message version key to the message stored for it. Every key written to an
    ''' ActionStep's ResultMessageVersion is added here in the same step, so a later cache hit at
    ''' the restore below can always find its message.
    ''' </summary>
    Public MessageVersions As Dictionary(Of String, GALVENO.MailPolicy.Core.IMessage) = New Dictionary(Of String, GALVENO.MailPolicy.Core.IMessage)
    ''' <summary>
    ''' Condition results by GetConditionStepKey, kept for the life of this instance and never
    ''' cleared here, so they carry over between calls.
    ''' </summary>
    Dim _conditionSteps As Dictionary(Of String, ConditionStep) = New Dictionary(Of String, ConditionStep)
    ''' <summary>
    ''' Action outcomes (result, Block, Stop and resulting version) by GetActionStepKey. Entries are
    ''' only added on a cache miss for an action that is not recipient-related, so a key is never
    ''' added twice.
    ''' </summary>
    Dim _actionSteps As Dictionary(Of String, ActionStep) = New Dictionary(Of String, ActionStep)

    ''' <summary>
    ''' Rules run in list order until the context is stopped or blocked. Any exception is reported
    ''' to MessageReport and rethrown, ending processing for this recipient.
    ''' </summary>
    Public Sub ProcessRulesForRecipient(ByVal rules As System.Collections.Generic.List(Of Rule), ByVal context As IRuleContext)
        Dim _logger As Core.Logging.ILogger = context.MessageReport
        ' When the Using block ends, the callback logs the total time for this recipient in
        ' seconds with two decimals.
        Using t As Core.Stopwatcher = New Core.Stopwatcher(Sub(elapsed As TimeSpan) _logger.Debug("Processed rules for recipient {0}. Time:{1:0.00}", context.CurrentRecipient.Address, elapsed.TotalSeconds))
            ' Sticky for the whole call: once a recipient-related action has run, no later action
            ' in any later rule is added to the action cache.
            Dim macroWasUsed As Boolean = False
            Try
                For Each currentRule As Rule In rules

                    context.Timer.StartProcess(String.Format("start rule {0} for recipient {1}", currentRule.Name, context.CurrentRecipient.Address))
                    ' Checked before each rule, so a Block or Stop set by an action still lets
                    ' that rule's remaining actions run. It only prevents the next rule from
                    ' starting.
                    If context.Stop OrElse (context.Block) Then
                        Exit For
                    End If

                    Try
                        ' Cleared per rule so the merge after the actions sees only the groups
                        ' this rule's conditions recorded.
                        context.RuleProperties.SetProperty("DistributionGroupCondition", Nothing)

                        Dim direction As String = ""
                        Dim _directions As List(Of String) = New List(Of String)
                        ' Builds the report label from the direction flags in the fixed order
                        ' Inbound, Internal, External, Outbound. For example, Inbound|Outbound
                        ' gives the two names joined by ", ". No flags gives an empty string.
                        If (currentRule.RuleDirection And MessageDirection.Inbound) = MessageDirection.Inbound Then
                            _directions.Add(Rule.GetDirectionName(MessageDirection.Inbound))
                        End If
                        If (currentRule.RuleDirection And MessageDirection.Internal) = MessageDirection.Internal Then
                            _directions.Add(Rule.GetDirectionName(MessageDirection.Internal))
                        End If
                        If (currentRule.RuleDirection And MessageDirection.External) = MessageDirection.External Then
                            _directions.Add(Rule.GetDirectionName(MessageDirection.External))
                        End If
                        If (currentRule.RuleDirection And MessageDirection.Outbound) = MessageDirection.Outbound Then
                            _directions.Add(Rule.GetDirectionName(MessageDirection.Outbound))
                        End If
                        direction = String.Join(", ", _directions.ToArray())

                        context.MessageReport.StartRule(currentRule.Name, direction)

                        Debug(_logger, String.Format("Checking rule {0}.", currentRule.Name))
                        If currentRule.IsConditionsContentRelated Then Debug(_logger, "rule conditions is content-related")
                        If currentRule.IsConditionsRecipientRelated Then Debug(_logger, "rule conditions is recipient-related")
                        If currentRule.IsActionsContentRelated Then Debug(_logger, "rule actions is content-related")
                        If currentRule.IsActionsRecipientRelated Then Debug(_logger, "rule actions is recipient-related")
                        If currentRule.IsExceptionsContentRelated Then Debug(_logger, "rule exceptions is content-related")
                        If currentRule.IsExceptionsRecipientRelated Then Debug(_logger, "rule exceptions is recipient-related")
                        If currentRule.IsElseActionsContentRelated Then Debug(_logger, "rule exception actions is content-related")
                        If currentRule.IsElseActionsRecipientRelated Then Debug(_logger, "rule exception actions is recipient-related")

                        ' Stays True when the rule has no conditions, so a rule without conditions
                        ' always goes on to its exceptions and actions.
                        Dim conditionsMatch As Boolean = True

                        For Each cond As Condition In currentRule.Conditions
                            cond.CheckRelated()

                            context.MessageReport.StartCondition(cond.Description)
                            Dim conditionMatch As Boolean = True
                            Dim conditionResult As String = Resources.ConditionResult_Match
                            Dim conditionResultClass As String = "condition_match"
                            Try
                                ' A cached result is used only when the condition is not
                                ' recipient-related and its key is already present.
                                ' Recipient-related results are still stored below but are never
                                ' read back.
                                Dim isCache As Boolean = cond.IsRecipientRelated = False
                                ' The key includes the current MessageVersion, so a cached result
                                ' applies only to the message content it was checked against.
                                Dim conditionStepKey As String = GetConditionStepKey(currentRule, cond, context)
                                If isCache AndAlso cond.IsContentRelated Then isCache = (Me._conditionSteps.ContainsKey(conditionStepKey))
                                If isCache AndAlso (Me._conditionSteps.ContainsKey(conditionStepKey)) Then
                                    conditionMatch = Me._conditionSteps(conditionStepKey).ConditionMatch
                                Else
                                    Using t2 As Core.Stopwatcher = New Core.Stopwatcher(Sub(elapse As TimeSpan)
                                                                                             If elapse.TotalSeconds > 1 Then _logger.Debug("Condition ""{0}"" time:{1:0.00} sec", cond.Description, elapse.TotalSeconds)
                                                                                         End Sub)
                                        context.Timer.StartProcess(String.Format("start condition {0} for recipient {1}", cond.Description, context.CurrentRecipient.Address))
                                        conditionMatch = cond.Check(context.Message, context)
                                    End Using

                                    ' Guarded because a recipient-related condition takes the else
                                    ' branch even when its key already exists, and Dictionary.Add
                                    ' would throw on the duplicate.
                                    If Not Me._conditionSteps.ContainsKey(conditionStepKey) Then
                                        Me._conditionSteps.Add(conditionStepKey, New ConditionStep() With {.ConditionId = cond.Id, .IsContentRelated = cond.IsContentRelated, .IsRecipientRelated = cond.IsRecipientRelated, .MessageVersion = context.MessageVersion, .ConditionMatch = conditionMatch})
                                    End If
                                End If
                                ' The first non-matching condition ends the loop, so the remaining
                                ' conditions are neither checked nor reported, and the rule is
                                ' skipped.
                                If conditionMatch = False Then
                                    conditionResult = Resources.ConditionResult_NotMatch
                                    conditionResultClass = "condition_not_match"
                                    conditionsMatch = False
                                    Debug(_logger, String.Format("Condition not match."))
                                    Exit For
                                End If
                            Catch ex As Exception
                                conditionResult = Resources.ConditionResult_Error
                                conditionResultClass = "error"
                                ' The error is reported here and again by the outer handler when
                                ' it reaches there. Finally still records the "error" result for
                                ' this condition.
                                context.MessageReport.Error(ex, "")
                                Throw
                            Finally
                                context.MessageReport.SetItemResult(conditionResult, conditionResultClass)
                            End Try
                        Next

                        If conditionsMatch = False Then Continue For

                        Debug(_logger, String.Format("Conditions match."))

                        ' exceptionFound becomes True as soon as any exception is evaluated.
                        ' exceptionMatch becomes False on the first one that fails, so else
                        ' actions need at least one exception and every evaluated exception to
                        ' match.
                        Dim exceptionFound As Boolean = False
                        Dim exceptionMatch As Boolean = True

                        ' Uses the same caching scheme as the conditions, but without the
                        ' slow-check timing log.
                        For Each cond As Condition In currentRule.Exceptions
                            cond.CheckRelated()

                            exceptionFound = True
                            context.MessageReport.StartCondition(cond.Description)
                            Dim conditionMatch As Boolean = True
                            Dim conditionResult As String = Resources.ConditionResult_Match
                            Dim conditionResultClass As String = "condition_match"
                            Try
                                Dim isCache As Boolean = cond.IsRecipientRelated = False
                                Dim conditionStepKey As String = GetConditionStepKey(currentRule, cond, context)
                                If isCache AndAlso cond.IsContentRelated Then isCache = (Me._conditionSteps.ContainsKey(conditionStepKey))
                                If isCache AndAlso (Me._conditionSteps.ContainsKey(conditionStepKey)) Then
                                    conditionMatch = Me._conditionSteps(conditionStepKey).ConditionMatch
                                Else
                                    context.Timer.StartProcess(String.Format("start condition {0} for recipient {1}", cond.Description, context.CurrentRecipient.Address))
                                    conditionMatch = cond.Check(context.Message, context)
                                    If Not Me._conditionSteps.ContainsKey(conditionStepKey) Then
                                        Me._conditionSteps.Add(conditionStepKey, New ConditionStep() With {.ConditionId = cond.Id, .IsContentRelated = cond.IsContentRelated, .IsRecipientRelated = cond.IsRecipientRelated, .MessageVersion = context.MessageVersion, .ConditionMatch = conditionMatch})
                                    End If
                                End If
                                If conditionMatch = False Then
                                    conditionResult = Resources.ConditionResult_NotMatch
                                    conditionResultClass = "condition_not_match"
                                    exceptionMatch = False
                                    Exit For
                                End If
                            Catch ex As Exception
                                conditionResult = Resources.ConditionResult_Error
                                conditionResultClass = "error"
                                context.MessageReport.Error(ex, "")
                                Throw
                            Finally
                                context.MessageReport.SetItemResult(conditionResult, conditionResultClass)
                            End Try
                        Next

                        Dim currentActions As List(Of Core.Action) = Nothing
                        ' Example: two exceptions, both match, so ElseActions are used. No
                        ' exceptions, or the second one fails, so Actions are used.
                        If exceptionFound AndAlso exceptionMatch Then
                            Debug(_logger, String.Format("Exceptions match. Using exception actions"))
                            currentActions = currentRule.ElseActions
                        Else
                            Debug(_logger, String.Format("Using condition actions."))
                            currentActions = currentRule.Actions
                        End If
                        ' Copies the list because actions are removed from it as they run.
                        ' Removing from the rule's own list would empty it for later recipients.
                        currentActions = currentActions.ToList

                        'performs only read only actions in read only mode
                        If context.ReadOnly Then currentActions = currentActions.Where(Function(f) f.UseInReadonly).ToList

                        While True
                            Dim action As Core.Action = Nothing
                            ' Dynamic actions are checked on every pass, so any added while an
                            ' action runs execute before the next rule action. The read-only
                            ' filter above does not apply to them.
                            If context.DynamicActions.Count > 0 Then
                                action = context.DynamicActions(0)
                                context.DynamicActions.Remove(action)
                            Else
                                If currentActions.Count > 0 Then
                                    action = currentActions(0)
                                    currentActions.Remove(action)
                                Else
                                    Exit While
                                End If
                            End If

                            Debug(_logger, String.Format("Performing action {0}.", action.Id))
                            Dim wasBlock As Boolean = context.Block
                            context.MessageReport.StartAction(action.Description)
                            action.CheckRelated()

                            Dim actionResultText As String = Resources.ActionResult_Nothing
                            Dim actionResultClass As String = "action_nothing"
                            Try
                                ' A calendar message only runs AddDisclaimerAction. Every other
                                ' action is reported as "nothing" without running or touching the
                                ' cache.
                                If String.Compare(context.Message.MessageClass, "urn:content-classes:calendarmessage", True) = 0 AndAlso (Not TypeOf action Is AddDisclaimerAction) Then
                                    actionResultText = Resources.ActionResult_Nothing
                                    actionResultClass = "action_nothing"
                                Else
                                    Dim _actionResult As ActionResult = Nothing
                                    Dim actionStepKey As String = GetActionStepKey(currentRule, action, context)
                                    ' A cache hit needs an action that is not recipient-related
                                    ' and a key for this rule, action and current version.
                                    Dim isCache = action.IsRecipientRelated = False
                                    If isCache Then isCache = _actionSteps.ContainsKey(actionStepKey)
                                    If isCache Then
                                        Debug(context.MessageReport, "Use action ({0}) result from cache ({1})", action.Id, actionStepKey)
                                        Dim actionStep = _actionSteps(actionStepKey)
                                        _actionResult = actionStep.Result
                                        ' A hit replays the stored outcome: it restores the
                                        ' resulting message and version as well as the Block and
                                        ' Stop flags, so later steps see the same state the first
                                        ' run produced.
                                        context.Message = MessageVersions(actionStep.ResultMessageVersion)
                                        context.MessageVersion = actionStep.ResultMessageVersion
                                        context.Block = actionStep.ResultBlock
                                        context.Stop = actionStep.ResultStop
                                    Else
                                        ' When the current version is stored, context.Message may
                                        ' be the stored object handed out by a cache hit. Taking
                                        ' the Clone result first keeps PerformAction from working
                                        ' on that entry.
                                        If MessageVersions.ContainsKey(context.MessageVersion) Then
                                            context.Message = context.Message.Clone
                                        End If
                                        ' The key the step is stored under (MessageVersion) must
                                        ' be the pre-action version, matching the key computed
                                        ' above before the action ran.
                                        Dim _oldMessageVersion = context.MessageVersion
                                        Using t2 As Core.Stopwatcher = New Core.Stopwatcher(Sub(elapse As TimeSpan)
                                                                                                 If elapse.TotalSeconds > 1 Then _logger.Debug("Action ""{0}"" time:{1:0.00} sec", action.Description, elapse.TotalSeconds)
                                                                                             End Sub)
                                            context.Timer.StartProcess(String.Format("start action {0} for recipient {1}", action.Description, context.CurrentRecipient.Address))
                                            _actionResult = action.PerformAction(context)
                                        End Using
                                        ' A changed message gets a new version key, so cached
                                        ' steps from the old content no longer match. For example,
                                        ' version "v1" after action 7 becomes "v1/7". A
                                        ' recipient-related action also appends the recipient's
                                        ' email, so each recipient gets a distinct version.
                                        If _actionResult = ActionResult.MessageChanged Then
                                            context.MessageVersion = context.MessageVersion & "/" & action.Id
                                            If action.IsRecipientRelated Then context.MessageVersion = context.MessageVersion & "/" & context.CurrentRecipient.Address.Email
                                        End If
                                        macroWasUsed = macroWasUsed Or action.IsRecipientRelated
                                        If macroWasUsed = False Then
                                            Me._actionSteps.Add(actionStepKey, New ActionStep() With {.ActionId = action.Id, .IsContentRelated = action.IsContentRelated, .IsRecipientRelated = action.IsRecipientRelated, .MessageVersion = _oldMessageVersion, .Result = _actionResult, .ResultBlock = context.Block, .ResultStop = context.Stop, .ResultMessageVersion = context.MessageVersion})
                                            ' The resulting message is stored once per version. A
                                            ' later action reaching the same version key leaves
                                            ' the first stored message in place.
                                            If Not Me.MessageVersions.ContainsKey(context.MessageVersion) Then
                                                Me.MessageVersions.Add(context.MessageVersion, context.Message.Clone)
                                            End If
                                        End If
                                    End If
                                    Select Case _actionResult
                                        Case ActionResult.Nothing
                                            actionResultText = Resources.ActionResult_Nothing
                                            actionResultClass = "action_nothing"
                                        Case ActionResult.Postaction
                                            actionResultText = Resources.ActionResult_PostAction
                                            actionResultClass = "action_postaction"
                                        Case ActionResult.MessageChanged
                                            actionResultText = Resources.ActionResult_MessageChanged
                                            actionResultClass = "action_changed"
                                    End Select
                                End If

                                ' Runs only when Block turned on during this action, including
                                ' when it was restored from the cache. The recipient's email is
                                ' appended with "; ". For example, an empty macro becomes "a@x",
                                ' and a second block makes it "a@x; b@x".
                                If context.Block Then
                                    If context.Block <> wasBlock Then
                                        Dim _blockedRecipients As String = context.MacroStringBuilder.GetMacro("BlockedRecipients")
                                        context.MacroStringBuilder.SetMacro("BlockedRecipients", If(String.IsNullOrEmpty(_blockedRecipients), context.CurrentRecipient.Address.Email, _blockedRecipients & "; " & context.CurrentRecipient.Address.Email))
                                    End If
                                End If

                                ' Exit For here leaves the rule loop, not just the action loop.
                                ' Remaining actions, this rule's distribution group merge and all
                                ' later rules are skipped, though the Finally blocks still record
                                ' results.
                                If context.Stop Then Exit For

                            Catch ex As Exception
                                context.MessageReport.Error(ex)
                                actionResultText = Resources.ActionResult_Error
                                actionResultClass = "error"
                                Throw
                            Finally
                                context.MessageReport.SetItemResult(actionResultText, actionResultClass)
                            End Try
                        End While

                        ' Carries groups recorded by this rule's conditions into a process-wide
                        ' list that persists beyond the rule, creating the list on first use.
                        If context.RuleProperties.ContainsProperty("DistributionGroupCondition", False) Then
                            If (Not context.ProcessProperties.ContainsProperty("DistributionGroupConditionProcessed", False)) Then
                                context.ProcessProperties.SetProperty("DistributionGroupConditionProcessed", New List(Of String) _
                                                                     )
                            End If
                            Dim gr As List(Of String) = context.RuleProperties.GetPropertyAs(Of List(Of String))("DistributionGroupCondition", False)
                            Dim gk As List(Of String) = context.ProcessProperties.GetPropertyAs(Of List(Of String))("DistributionGroupConditionProcessed", False)
                            ' Merges without duplicates, keeping first-seen order. For example, gr
                            ' = [A, B] and gk = [B] leaves gk = [B, A].
                            For Each trud As String In gr
                                If (Not gk.Contains(trud)) Then gk.Add(trud)
                            Next

                        End If
                    Finally

                    End Try
                Next

            Catch ex As Exception
                ' Any failure in rule processing is reported once more at this level and rethrown
                ' to the caller.
                context.MessageReport.Error(ex)
                Throw
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Invokes a post-action between a StartPostAction and a SetItemResult entry. SetItemResult
    ''' runs even if StartPostAction or the delegate throws, and then records the error result. The
    ''' exception is rethrown without a separate MessageReport.Error entry.
    ''' </summary>
    Public Shared Sub RunPostAction(action As PostActionDelegate, args() As Object, context As IPostActionContext, description As String)
        Dim actionResult As String = Resources.PostActionResult_Success
        Dim actionResultClass As String = "complete"
        Try
            context.MessageReport.StartPostAction(description)
            action.Invoke(context, args)
        Catch ex As Exception
            actionResult = Resources.PostActionResult_Error
            actionResultClass = "error"
            Throw
        Finally
            context.MessageReport.SetItemResult(actionResult, actionResultClass)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the enabled rules, in their original order, whose direction flags include every bit
    ''' of the requested direction.
    ''' </summary>
    Public Shared Function GetRulesForDirection(direction As MessageDirection, rules As List(Of Rule)) As List(Of Rule)
        Dim _rules As List(Of Rule) = New List(Of Rule)
        For Each r In rules
            If (r.Enabled = False) Then
                Continue For
            End If
            ' Example: a rule flagged Inbound|Outbound passes for Inbound but fails for
            ' Inbound|Internal. A direction with no bits set passes every enabled rule.
            If (r.RuleDirection And direction) = direction Then
                _rules.Add(r)
            End If
        Next
        Return _rules
    End Function

    ''' <summary>
    ''' The key format is rule Id;condition Id;content flag;recipient flag;version. For example,
    ''' rule 5, condition 12, content-related, not recipient-related, version "v1" gives
    ''' "5;12;True;False;v1".
    ''' </summary>
    Private Function GetConditionStepKey(rule As Rule, condition As Condition, context As IRuleContext) As String
        Return String.Format("{4};{0};{1};{2};{3}", condition.Id, condition.IsContentRelated, condition.IsRecipientRelated, context.MessageVersion, rule.Id)
    End Function

    ''' <summary>
    ''' Uses the same layout as the condition key, with the action Id in place of the condition Id.
    ''' Because the version is part of the key, a MessageChanged action makes later lookups miss
    ''' until that version has been cached.
    ''' </summary>
    Private Function GetActionStepKey(rule As Rule, action As Core.Action, context As IRuleContext) As String
        Return String.Format("{4};{0};{1};{2};{3}", action.Id, action.IsContentRelated, action.IsRecipientRelated, context.MessageVersion, rule.Id)
    End Function

End Class
