' Condition met when the recipient under evaluation belongs to a configured user filter, with
' IsInverse flipping the result. Check loads the filter by UserFilterId from the settings provider
' and records a description of it in the message report. It then passes the recipient's address,
' directory object, the filter, the directory controller service and the context to
' UserFilterResolver.RecipientMatch. Because it reads CurrentRecipient, it is recipient-related
' and gives an answer for each recipient.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable(), Runtime.Serialization.DataContract()>
    Public Class RecipientInUserFilterCondition
        Inherits UserFilterConditionBase

        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("RecipientInUserFilterCondition")

#Region "Properties"
        Public ReadOnly Overrides Property IsContentRelated() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Overrides Property IsRecipientRelated() As Boolean
            Get
                Return True
            End Get
        End Property
#End Region

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            Dim filter As UserFilter = context.GetService(GetType(ISettingsProvider)).GetUserFilter(UserFilterId)
            If Not filter Is Nothing Then
                ' The report entry is written before matching, so it appears whether or not the
                ' recipient matches.
                context.MessageReport.SetItemDescription(GetDescriptionPrivate(filter))
                Return If(UserFilterResolver.RecipientMatch(context.CurrentRecipient.Address _
                                                            , context.CurrentRecipientAdObject _
                                                            , filter _
                                                            , context.GetService(GetType(ADController)), context), Not IsInverse, IsInverse)
            End If
            ' A missing filter gives False even when IsInverse is set, so an inverted condition
            ' does not match either.
            Log.Warn(String.Format("User filter with id {0} not found. Condition will be marked as not match. Check your settings", UserFilterId))
            Return False
        End Function

        Private Function GetDescriptionPrivate(ByVal filter As UserFilter) As String
            If Not IsInverse Then
                Return String.Format(My.Resources.Condition_RecipientInUserFilter_Description, filter.Description)
            Else
                Return String.Format(My.Resources.Condition_RecipientInUserFilter_Description_Inverse, filter.Description)
            End If
        End Function
    End Class
End Namespace
