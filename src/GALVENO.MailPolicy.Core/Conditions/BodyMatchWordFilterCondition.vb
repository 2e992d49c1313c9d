' Decides whether the message body matches a configured word filter, found by comparing
' WordFilterId with each filter the settings provider returns. Plain text, HTML text and RTF text
' are each tested only when the message reports that part, and the results are combined so that a
' hit in any part counts. When no filter carries the id, a warning is logged and False is returned
' whatever IsInverse says.
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class BodyMatchWordFilterCondition
        Inherits WordFilterConditionBase

        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("BodyMatchWordFilterCondition")

        Public Sub New()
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

        Public Overrides Function Check(message As IMessage, context As IRuleContext) As Boolean
            For Each filter As WordFilter In context.GetService(GetType(ISettingsProvider)).GetWordFilters

                If filter.Id = WordFilterId Then
                    Dim match As Boolean = False

                    If message.ContainsTxtBody Then
                        ' VB Or does not short-circuit, so every present part is scanned even
                        ' after an earlier part has matched.
                        match = match Or TextProcessor.WordFilterMatch(message.TxtBody, filter)
                    End If
                    If message.ContainsHtmlBody Then
                        match = match Or TextProcessor.WordFilterMatch(message.HtmlBodyText, filter)
                    End If
                    If message.ContainsRtfBody Then
                        match = match Or TextProcessor.WordFilterMatch(message.RtfBodyText, filter)
                    End If

                    ' A hit gives Not IsInverse and a miss gives IsInverse; with IsInverse set and
                    ' no part matching, the result is True.
                    Return If(match, Not IsInverse, IsInverse)
                End If

            Next

            Log.Warn(String.Format("Word filter with id {0} not found. Condition will be marked as not match. Check your settings", WordFilterId))
            Return False
        End Function

    End Class
End Namespace
