' Tests whether the message body contains the configured search texts, checking the plain, HTML
' and RTF parts one by one and combining the answers for each part. A body can first be cut down
' to the text above the forward line. Each search item has its Macro(...) references replaced by
' values from the context's macro builder. SearchAll chooses between needing every item and
' needing one, and IsInverse selects the negated branches in Match. Items that expand to empty
' text are treated as if they were not in the list.
Imports System.Text.RegularExpressions
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class BodyTextCondition
        Inherits TextConditionBase

        Private Shared Log As ILogger = LogManager.GetLogger("BodyTextCondition")

        ''' <summary>
        ''' The lazy group stops at the first closing parenthesis, so "Macro(a) and Macro(b)" yields
        ''' two matches whose group 1 is "a" and "b"; Singleline lets a name span lines.
        ''' </summary>
        Public Shared MacroSearchPattern As Regex = New Regex("Macro\((.+?)\)", RegexOptions.Singleline Or RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Public Sub New()
            _searchAboveForwardLine = False
        End Sub

        Public Overrides ReadOnly Property IsContentRelated As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsRecipientRelated As Boolean
            Get
                Return False
            End Get
        End Property

        Private _searchAboveForwardLine As Boolean

        ''' <summary>
        ''' When True, Match searches only the top part returned by the forward-line split, so text
        ''' below the split point is ignored.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Public Overridable Property SearchAboveForwardLine As Boolean
            Get
                Return _searchAboveForwardLine
            End Get
            Set(ByVal value As Boolean)
                _searchAboveForwardLine = value
            End Set
        End Property

        Public Overrides Function Check(message As IMessage, context As IRuleContext) As Boolean
            Dim contains As Boolean = False

            If message.ContainsTxtBody Then
                ' Or does not short-circuit, so each present part is matched. In inverse mode one
                ' part passing the negated test is enough: a plain part holding the word and an
                ' HTML part without it gives True. With no body part present, the result is False
                ' in both modes.
                contains = contains Or Match(message.TxtBody, context)
            End If

            If message.ContainsHtmlBody Then
                contains = contains Or Match(message.HtmlBodyText, context)
            End If

            If message.ContainsRtfBody Then
                contains = contains Or Match(message.RtfBodyText, context)
            End If

            Return contains
        End Function

        Private Function Match(ByVal body As String, context As IRuleContext) As Boolean
            If SearchAboveForwardLine Then
                'get above forward text
                Dim forwardLineSettings As ForwardLineSettings = DisclaimerHelper.GetForwardLineSettings(context)
                Dim txtForwardLines As List(Of String) = DisclaimerHelper.GetTxtForwardLines(context)
                ' The split runs when at least one of the two settings exists; the missing one is
                ' replaced by an empty default so the splitter always receives both.
                If Not txtForwardLines Is Nothing OrElse Not forwardLineSettings Is Nothing Then
                    If txtForwardLines Is Nothing Then
                        txtForwardLines = New List(Of String)()
                    End If
                    If forwardLineSettings Is Nothing Then
                        forwardLineSettings = New ForwardLineSettings()
                    End If
                    Dim bodyTopPart As String = Nothing
                    Dim bodyBottomPart As String = Nothing
                    ' If the split fails, the whole body is searched; if it succeeds with an empty
                    ' top part, the empty-body rule below applies.
                    If MessageHelper.SplitTxtMessageByForwardLine(body, bodyTopPart, bodyBottomPart, forwardLineSettings, txtForwardLines, context.MessageReport) = True Then
                        body = bodyTopPart
                    End If
                End If
            End If

            ' With no text to search, normal mode gives False and inverse mode gives True.
            If String.IsNullOrEmpty(body) Then Return IsInverse 'empty message
            If Not IsInverse Then
                For Each item As String In SearchList
                    Dim resultString As String = item
                    ' Each Macro(...) occurrence is replaced by its resolved value and the result
                    ' is trimmed; an unknown or empty macro is noted in the message report and can
                    ' leave the item empty.
                    Dim matches As List(Of Match) = MacroSearchPattern.Matches(item).Cast(Of Match)().ToList()

                    If matches.Count > 0 Then
                        For Each m As Match In matches
                            Dim macroString = context.MacroStringBuilder.GetResultString(m.Groups(1).Value)
                            resultString = resultString.Replace(m.Groups(0).Value, macroString).Trim()
                            If String.IsNullOrEmpty(macroString) Then
                                context.MessageReport.Info("Macro {0} is empty or not exist", m.Groups(0).Value)
                            End If
                        Next
                    End If

                    ' Items that end up empty are skipped and count neither as found nor as
                    ' missing.
                    If Not String.IsNullOrEmpty(resultString) Then
                        If TextProcessor.Contains(body, resultString, True) Then
                            ' SearchAll needs every non-empty item, so a miss returns False at
                            ' once and a hit moves on; without SearchAll the first hit returns
                            ' True.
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
                    End If
                Next
                ' This is reached only when the loop did not return. With SearchAll it means no
                ' item was missing, which also holds when every item was skipped. Without
                ' SearchAll it means nothing was found, for example items "a" and "b" with body
                ' "xyz".
                Return SearchAll
            Else
                ' Records whether any item survived macro expansion, so a list made only of empty
                ' items still has a defined answer.
                Dim hasData As Boolean = False
                ' Inverse with SearchAll is true when at least one item is absent. Example:
                ' items "a" and "b", body holds only "a", so the result is True.
                If SearchAll Then
                    For Each item As String In SearchList
                        Dim resultString As String = item
                        Dim matches As List(Of Match) = MacroSearchPattern.Matches(item).Cast(Of Match)().ToList()

                        If matches.Count > 0 Then
                            For Each m As Match In matches
                                Dim macroString = context.MacroStringBuilder.GetResultString(m.Groups(1).Value)
                                resultString = resultString.Replace(m.Groups(0).Value, macroString).Trim()
                                If String.IsNullOrEmpty(macroString) Then
                                    context.MessageReport.Info("Macro {0} is empty or not exist", m.Groups(0).Value)
                                End If
                            Next
                        End If

                        If Not String.IsNullOrEmpty(resultString) Then
                            hasData = True
                            If Not TextProcessor.Contains(body, resultString, True) Then
                                Return True
                            End If
                        End If
                    Next
                    ' Every non-empty item being present gives False; a list where no item
                    ' survived expansion gives True.
                    Return Not hasData
                Else
                    ' Inverse without SearchAll is true only when no item is present in the body.
                    For Each item As String In SearchList
                        Dim resultString As String = item
                        Dim matches As List(Of Match) = MacroSearchPattern.Matches(item).Cast(Of Match)().ToList()

                        If matches.Count > 0 Then
                            For Each m As Match In matches
                                Dim macroString = context.MacroStringBuilder.GetResultString(m.Groups(1).Value)
                                resultString = resultString.Replace(m.Groups(0).Value, macroString).Trim()
                                If String.IsNullOrEmpty(macroString) Then
                                    context.MessageReport.Info("Macro {0} is empty or not exist", m.Groups(0).Value)
                                End If
                            Next
                        End If

                        If Not String.IsNullOrEmpty(resultString) Then
                            hasData = True
                            If TextProcessor.Contains(body, resultString, True) Then
                                Return False
                            End If
                        End If
                    Next
                    ' No non-empty item found in the body gives True, but a list where no item
                    ' survived expansion gives False.
                    Return hasData
                End If
            End If
        End Function

        ''' <summary>
        ''' Picks the normal or inverse resource text and fills it with the list joined by and or
        ''' or, according to SearchAll.
        ''' </summary>
        Protected Overrides Function GetDescription() As String
            Return IIf(Not IsInverse, _
                       String.Format(My.Resources.Condition_BodyText_Description _
                       , GetFormatedValuesList), _
                       String.Format(My.Resources.Condition_BodyText_Description_Inverse _
                       , GetFormatedValuesList))
        End Function
    End Class
End Namespace
