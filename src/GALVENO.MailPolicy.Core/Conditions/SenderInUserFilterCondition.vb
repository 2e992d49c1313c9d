' Decides whether a message's sender matches a configured user filter, and records a readable
' description of the test in the message report. Check looks up the filter by UserFilterId through
' the settings provider and hands the sender and its Active Directory object to
' UserFilterResolver. IsInverse flips both the outcome and the description text.
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.My
Imports System.Runtime.Serialization

Namespace Conditions
  <Serializable()> _
  <DataContract()> _
  Public Class SenderInUserFilterCondition
    Inherits UserFilterConditionBase

#Region " Private "

    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("SenderInUserFilterCondition")

    Private Function GetDescriptionPrivate(userFilter As UserFilter) As String
      If Not IsInverse Then
        Return String.Format(My.Resources.Condition_SenderInUserFilter_Description, userFilter.Description)
      Else
        Return String.Format(My.Resources.Condition_SenderInUserFilter_Description_Inverse, userFilter.Description)
      End If
    End Function

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property IsContentRelated() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns RecipientMatch XOR IsInverse. For example, when the sender matches and IsInverse is
    ''' True, the result is False. The report description is set before matching, so it is recorded
    ''' even if the match returns False.
    ''' </summary>
    Public Overrides Function Check(message As IMessage, context As IRuleContext) As Boolean
      Dim userFilter As UserFilter = context.GetService(GetType(ISettingsProvider)).GetUserFilter(UserFilterId)
      If userFilter IsNot Nothing Then
        context.MessageReport.SetItemDescription(GetDescriptionPrivate(userFilter))

        If UserFilterResolver.RecipientMatch(context.Sender, context.SenderAdObject, userFilter, DirectCast(context.GetService(GetType(ActiveDirectory.ADController)), ActiveDirectory.ADController), context) Then
          Return Not IsInverse
        Else
          Return IsInverse
        End If
      Else
        ' A missing filter returns False whatever IsInverse is. A condition that refers to a
        ' deleted filter therefore never matches, not even in its inverted form.
        Log.Warn(String.Format("User filter with id {0} not found. Condition will be marked as not match. Check your settings", UserFilterId))
        Return False
      End If
    End Function

#End Region

  End Class
End Namespace
