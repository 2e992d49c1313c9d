' Shared base for conditions that test against a user filter chosen by UserFilterId, which is
' serialized as a data member. The base decides emptiness from that id. It also builds a localized
' text for a filter from its four kinds of entries: e-mail masks, AD users, AD groups and OUs.
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.My
Imports System.Runtime.Serialization

Namespace Conditions
  <Serializable()> _
  <DataContract()> _
  Public MustInherit Class UserFilterConditionBase
    Inherits Condition

#Region " Properties "

    <DataMember()> _
    Public Property UserFilterId As String

    ''' <summary>
    ''' A null or "" id counts as empty. Any other id counts as set, even if no filter with that id
    ''' exists.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
      Get
        Return String.IsNullOrEmpty(Me.UserFilterId)
      End Get
    End Property

#End Region

#Region " Static "

    ''' <summary>
    ''' Each kind of entry that is present adds one clause. Its values are joined with the localized
    ''' "or" and wrapped in a single pair of quotes for the whole group. A further _Or goes between
    ''' clauses. For example, masks {"a@x","b@y"} give " " plus EmailAdressesMatch formatted with
    ''' "a@x &lt;or&gt; b@y" in quotes. AD users, groups and OUs contribute their DistinguishedName
    ''' values.
    ''' </summary>
    Public Shared Function GetUserFilterDescription(filter As UserFilter) As String
      Dim result = String.Empty

      If filter.EmailMasks.Count > 0 Then
        If Not String.IsNullOrEmpty(result) Then
          result &= My.Resources._Or
        End If
        result &= " " & String.Format(My.Resources.EmailAdressesMatch, """" & String.Join(" " & My.Resources._Or & " ", New List(Of String)(filter.EmailMasks).ToArray()) & """")
      End If

      If filter.ADUsers.Count > 0 Then
        If Not String.IsNullOrEmpty(result) Then
          result &= My.Resources._Or
        End If
        Dim distinguishedNames As New List(Of String)
        For Each user As ADRecord In filter.ADUsers
          distinguishedNames.Add(user.DistinguishedName)
        Next
        result &= " " & String.Format(My.Resources.RecipientIsActiveDirectoryUser, """" & String.Join(" " & My.Resources._Or & " ", distinguishedNames.ToArray()) & """")
      End If

      If filter.ADGroups.Count > 0 Then
        If Not String.IsNullOrEmpty(result) Then
          result &= My.Resources._Or
        End If
        Dim distinguishedNames As New List(Of String)
        For Each group In filter.ADGroups
          distinguishedNames.Add(group.DistinguishedName)
        Next
        result &= " " & String.Format(My.Resources.RecipientIsMemberOfActiveDirectoryGroup, """" & String.Join(" " & My.Resources._Or & " ", distinguishedNames.ToArray()) & """")
      End If

      If filter.ADOrgUnits.Count > 0 Then
        If Not String.IsNullOrEmpty(result) Then
          result &= My.Resources._Or
        End If
        Dim distinguishedNames As New List(Of String)
        For Each ou In filter.ADOrgUnits
          distinguishedNames.Add(ou.DistinguishedName)
        Next
        result &= " " & String.Format(My.Resources.RecipientIsInOU, """" & String.Join(" " & My.Resources._Or & " ", distinguishedNames.ToArray()) & """")
      End If

      ' A filter with no entries still passes through StartPart, with an empty string.
      Return String.Format(My.Resources.UserFilterDescription_StartPart, result)
    End Function

#End Region

  End Class
End Namespace
