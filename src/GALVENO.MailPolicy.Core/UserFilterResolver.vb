' Decides whether a mail recipient falls under a user filter, with RecipientMatch as the single
' entry point. It tries the filter's criteria in a fixed order (email masks, listed directory
' users, groups, organizational units, then textual additional filters) and returns True at the
' first hit, False if none hits. The directory criteria use the directory object passed in or,
' failing that, one looked up by the recipient's email. Additional filters are strings such as
' "$Department=Sales" whose prefix selects a private filter function from a shared dispatch table,
' which receives the rest of the string as its value.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Filters
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' All members are Shared and the class holds no instance state, so callers use it without creating
''' an instance.
''' </summary>
Public Class UserFilterResolver

	'sub delegate for filters
	Delegate Function FilterDelegate(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean

	'table with filters
	Private Shared FilterFunctionsTable As New Dictionary(Of String, FilterDelegate) From {
	{"$MemberOf=", AddressOf Filter_MemberOf},
	{"$User=", AddressOf Filter_User},
	{"$Department=", AddressOf Filter_Department},
	{"$Company=", AddressOf Filter_Company},
	{"$Office=", AddressOf Filter_Office},
	{"$OUb=", AddressOf Filter_OuBase},
	{"$OUc=", AddressOf Filter_OuContains},
	{"$OUe=", AddressOf Filter_OuExact},
	{"$OUx=", AddressOf Filter_OuStringContains},
	{"$MemberOf<>", AddressOf Filter_NotMemberOf},
	{"$User<>", AddressOf Filter_NotUser},
	{"$Department<>", AddressOf Filter_NotDepartment},
	{"$Company<>", AddressOf Filter_NotCompany},
	{"$Office<>", AddressOf Filter_NotOffice},
	{"$OUb<>", AddressOf Filter_NotOuBase},
	{"$OUc<>", AddressOf Filter_NotOuContains},
	{"$OUe<>", AddressOf Filter_NotOuExact},
	{"$OUx<>", AddressOf Filter_NotOuStringContains}
}

	''' <summary>
	''' Built lazily on the first read of ReplaceList and kept for the life of the process.
	''' </summary>
	Private Shared _replaceList As Dictionary(Of String, String)

	Public Shared ReadOnly Property ReplaceList() As Dictionary(Of String, String)
		Get
			If _replaceList Is Nothing Then
				FillReplaceList()
			End If
			Return _replaceList
		End Get
	End Property

	''' <summary>
	''' Maps characters that are special in regular expressions to their escaped forms, and turns
	''' the "*" wildcard into the lazy "match anything" pattern.
	''' </summary>
	Private Shared Sub FillReplaceList()
		_replaceList = New Dictionary(Of String, String)
		_replaceList.Add("(", "\(")
		_replaceList.Add(")", "\)")
		_replaceList.Add("[", "\[")
		_replaceList.Add("]", "\]")
		_replaceList.Add(".", "\.")
		_replaceList.Add("*", ".*?")
	End Sub

	''' <summary>
	''' Walks the criteria in the order below and returns on the first one that matches; a filter
	''' with no enabled criterion, or with none that hit, yields False.
	''' </summary>
	Public Shared Function RecipientMatch(recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean

		'check email first, then disabled users
		If (userFilter.UseEmailMasks) Then

			'when recipient is redirected by rules, check OriginalRecipient
			Dim recipientEmail As String = recipient.Email
			' For a redirected recipient the masks are tested against the address it originally
			' had, while the directory lookup further down still uses recipient.Email.
			If TypeOf recipient Is ServerAddressItem AndAlso DirectCast(recipient, ServerAddressItem).OriginalRecipient IsNot Nothing Then
				recipientEmail = DirectCast(recipient, ServerAddressItem).OriginalRecipient.Email
			End If

			For Each mask In userFilter.EmailMasks
				If mask.Contains("*") Then
					' Regex.Escape turns each "*" into "\*", which is then widened to the lazy
					' ".*?", while other metacharacters stay escaped. Example: mask "a*b" becomes
					' the pattern ^(?:a.*?b)$, which matches "ab" and "axyzb" but not "xab".
					Dim emailMask As String = Text.RegularExpressions.Regex.Escape(mask).Replace("\*", ".*?")
					' The pattern is anchored, so it must match the whole address.
					Dim r As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(recipientEmail, "^(?:" & emailMask & ")$", Text.RegularExpressions.RegexOptions.IgnoreCase)
					If r.Success Then
						Return True
					End If
				Else
					' A mask without a wildcard must equal the whole address, ignoring case.
					If String.Compare(mask, recipientEmail, True) = 0 Then
						Return True
					End If
				End If
			Next
		End If

		' A directory object supplied by the caller is used as is; the lookup below runs only when
		' none was given and some directory-based criterion is enabled.
		Dim adObjectToCompare = recipientAdObject
		'find recipient in Active Directory
		If (adObjectToCompare Is Nothing) AndAlso (userFilter.UseADUsers OrElse userFilter.UseADGroups OrElse userFilter.UseADOrgUnits OrElse userFilter.UseAdditionalFilters) Then
			adObjectToCompare = adprovider.GetObjectByEmail(recipient.Email)
			If (adObjectToCompare Is Nothing) Then
				context.MessageReport.Info("User with email '{0}' not found in ActiveDirectory.", recipient.Email)
				' Returning here skips every remaining criterion; the table filters would all
				' return False for a missing object anyway.
				Return False
			End If
		End If

		'if user from AD compare by properties
		If (userFilter.UseADUsers) Then
			For Each adUser In userFilter.ADUsers
				If (String.Compare(adObjectToCompare.DistinguishedName, adUser.DistinguishedName, True) = 0 OrElse
					adUser.DistinguishedName.EndsWith(adObjectToCompare.DistinguishedName, StringComparison.InvariantCultureIgnoreCase)) Then
					Return True
				End If
			Next
		End If

		'if user from AD compare by groups
		If (userFilter.UseADGroups AndAlso adObjectToCompare.MemberOf IsNot Nothing) Then
			' Entered only when the object reports a MemberOf list; an object without one skips
			' the group checks and falls through to the OU and additional filters.
			For Each adGroup In userFilter.ADGroups
				Dim groupDn As String = adGroup.DistinguishedName
				Dim groupName As String = adGroup.Name
				Dim memberOf As New List(Of String)
				For Each groupItem In adObjectToCompare.MemberOf
					' Each listed group is compared with the recipient's memberships by
					' distinguished name, ignoring case; the first hit ends the whole method with
					' True.
					If String.Compare(groupDn, groupItem, True) = 0 OrElse groupDn.EndsWith(groupItem, StringComparison.InvariantCultureIgnoreCase) Then
						context.MessageReport.Info("User '{0}' is member of group '{1}' ({2}).", adObjectToCompare.Name, groupName, groupDn)
						Return True
					End If
				Next
				' When a group finds no hit, the recipient's full membership is logged before the
				' next group is tried.
				context.MessageReport.Info("User '{0}' is not a member of group '{1}' ({2}). User membership: {3}.", adObjectToCompare.Name, groupName, groupDn, String.Join("; ", adObjectToCompare.MemberOf.ToArray))
			Next
		End If

		'if user from AD compare by Organizational Units
		If (userFilter.UseADOrgUnits) Then
			For Each adOU In userFilter.ADOrgUnits
				' The object's DN must end with the OU's DN, and what remains after removing the
				' OU DN must hold no further "OU=", so only direct members count. Example: for OU
				' "OU=Sales,DC=corp", "CN=Ann,OU=Sales,DC=corp" leaves "CN=Ann," and matches,
				' while "CN=Ann,OU=East,OU=Sales,DC=corp" leaves "CN=Ann,OU=East," and does not.
				If adObjectToCompare.DistinguishedName.EndsWith(adOU.DistinguishedName) AndAlso
					Not adObjectToCompare.DistinguishedName.Replace(adOU.DistinguishedName, String.Empty).Contains("OU=") Then
					Return True
				End If
			Next
		End If

		'calculate additional filters
		If (userFilter.UseAdditionalFilters) Then
			' Each filter string is tested against every key of FilterFunctionsTable by
			' case-insensitive prefix. No key is a prefix of another, so at most one function runs
			' per string, and a string with no known prefix is skipped without a log entry.
			For Each filterItem As String In userFilter.AdditionalFilters

				For Each functionsTableItem In UserFilterResolver.FilterFunctionsTable

					If filterItem.StartsWith(functionsTableItem.Key, StringComparison.InvariantCultureIgnoreCase) Then

						' Example: "$Department=Sales" matches the key "$Department=" and passes
						' "Sales" as the value.
						Dim filterValue As String = filterItem.Substring(functionsTableItem.Key.Length)

						' Filters receive the AD object looked up above, or the
						' recipientAdObject argument when one was passed.
						If functionsTableItem.Value.Invoke(filterValue, recipient, adObjectToCompare, userFilter, adprovider, context) Then
							context.MessageReport.Info("Filter {0} match", filterItem)
							Return True
						Else
							' A miss is only logged and later filters still get their chance, so
							' additional filters combine as OR.
							context.MessageReport.Info("Filter {0} NOT match", filterItem)
						End If

					End If

				Next

			Next
		End If

		'no crtieria matches
		Return False

	End Function

#Region "filter functions"

	'MemberOf for AD User
	Private Shared Function Filter_MemberOf(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		' Both guards make the filter False for non-users and for objects without a MemberOf list,
		' before any group search.
		If (recipientAdObject Is Nothing OrElse recipientAdObject.MemberOf Is Nothing) Then Return False
		If TypeOf recipientAdObject IsNot ADUser Then Return False

		Dim userSettings As clsCISignSettings = context.CISignSettings
		' The search runs on the MemberOf of the user returned by ToCIUser, passed through
		' clsReplacements.AutoAddGroupAtRuntime when CISignSettings is set, not on the directory
		' object's own list.
		Dim ciuser = DirectCast(recipientAdObject, ADUser).ToCIUser(context.CISignSettings)
		If Not context.CISignSettings Is Nothing Then
			ciuser = clsReplacements.AutoAddGroupAtRuntime(ciuser, userSettings)
		End If

		' The first pass looks for a membership that starts with "CN=<value>,", so value "Sales"
		' matches "CN=Sales,OU=Groups,..." but not "CN=SalesTeam,...". The second pass accepts any
		' membership that merely starts with value, which lets a full or partial distinguished
		' name be given instead.
		Dim foundGroup As String = ciuser.MemberOf.FirstOrDefault(Function(f) f.StartsWith(String.Format("CN={0},", value), StringComparison.InvariantCultureIgnoreCase))
		If String.IsNullOrEmpty(foundGroup) Then
			foundGroup = ciuser.MemberOf.FirstOrDefault(Function(f) f.StartsWith(String.Format("{0}", value), StringComparison.InvariantCultureIgnoreCase))
		End If

		If Not String.IsNullOrEmpty(foundGroup) Then
			context.MessageReport.Debug("Found match memberOf: {0}", foundGroup)
			Return True
		End If

		Return False
	End Function

	'User for AD user
	Private Shared Function Filter_User(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		' Compares with Login only, ignoring case.
		Return String.Compare(value, adUser.Login, True) = 0
	End Function

	'Department for AD user
	Private Shared Function Filter_Department(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		Return String.Compare(value, adUser.Department, True) = 0
	End Function

	'Company for AD user
	Private Shared Function Filter_Company(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)

		' The special value "$comparesender", in any letter case, compares against the sender's
		' company instead of a literal; with no sender user in the context the filter fails.
		If (value.ToLower = "$comparesender") Then
			If context.SenderAdObject Is Nothing OrElse Not TypeOf context.SenderAdObject Is ADUser Then
				Return False
			End If
			value = CType(context.SenderAdObject, ADUser).Company
		End If

		Return String.Compare(value, adUser.Company, True) = 0
	End Function

	'Office for AD user
	Private Shared Function Filter_Office(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		Return String.Compare(value, adUser.PhysicalDeliveryOfficeName, True) = 0
	End Function

	'User email
	Private Shared Function Filter_PopEMail(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Compares value with the Mail attribute for organizational persons and groups, and with
		' the recipient's address for any other object type.
		Dim recipientEmail As String = recipient.Email
		If TypeOf recipientAdObject Is ADOrganizationalPerson Then
			recipientEmail = CType(recipientAdObject, ADOrganizationalPerson).Mail
		ElseIf TypeOf recipientAdObject Is ADGroup Then
			recipientEmail = CType(recipientAdObject, ADGroup).Mail
		End If
		Return String.Compare(value, recipientEmail, True) = 0
	End Function

	'first OU of DN for AD user
	Private Shared Function Filter_OuBase(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Takes the first OU= part in DistinguishedNameParts order, and Substring(3) drops the
		' "OU=" prefix. Example: for parts CN=Ann, OU=East, OU=Sales, DC=corp, only "East" is
		' compared. The prefix test is case-sensitive, so a part written "ou=" is not seen.
		Dim dnParts = recipientAdObject.DistinguishedNameParts
		Dim firstOu = dnParts.FirstOrDefault(Function(f) f.StartsWith("OU="))
		If Not String.IsNullOrEmpty(firstOu) Then
			Return String.Compare(firstOu.Substring(3), value, True) = 0
		Else
			Return False
		End If
	End Function

	'any OU of DN for AD user
	Private Shared Function Filter_OuContains(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Any OU part may match here: in the same example both "East" and "Sales" succeed.
		Dim foundMatch As Boolean = recipientAdObject.DistinguishedNameParts.Where(Function(f) f.StartsWith("OU=")).Any(Function(p) String.Compare(p.Substring(3), value, True) = 0)

		Return foundMatch
	End Function

	'DN exact for AD user
	Private Shared Function Filter_OuExact(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Leading CN= parts are dropped until the first other part, and from then on every part is
		' kept. Example: CN=Ann, OU=Sales, DC=corp yields "OU=Sales,DC=corp", which value must
		' equal, ignoring case.
		Dim adDnList As New List(Of String)
		For Each p As String In recipientAdObject.DistinguishedNameParts
			If adDnList.Count = 0 Then
				If Not p.StartsWith("CN=", StringComparison.InvariantCultureIgnoreCase) Then
					adDnList.Add(p)
				End If
			Else
				adDnList.Add(p)
			End If
		Next
		Dim adDN As String = String.Join(",", adDnList.ToArray)
		Return String.Compare(value, adDN, True) = 0
	End Function


	'DN contains for AD user
	Private Shared Function Filter_OuStringContains(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' A plain substring search over the whole distinguished name, so it can also hit CN or DC
		' parts, not only OUs.
		Return recipientAdObject.DistinguishedName.IndexOf(value, StringComparison.InvariantCultureIgnoreCase) >= 0
	End Function


#Region "check the conditions don't match"

	'group different for AD users
	Private Shared Function Filter_NotMemberOf(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		' Negated filters are not plain inverses: a missing object, a non-user or a missing
		' MemberOf still gives False here, just as in Filter_MemberOf.
		If (recipientAdObject Is Nothing OrElse recipientAdObject.MemberOf Is Nothing) Then Return False
		If TypeOf recipientAdObject IsNot ADUser Then Return False

		Dim userSettings As clsCISignSettings = context.CISignSettings
		Dim ciuser = DirectCast(recipientAdObject, ADUser).ToCIUser(context.CISignSettings)
		If Not context.CISignSettings Is Nothing Then
			ciuser = clsReplacements.AutoAddGroupAtRuntime(ciuser, userSettings)
		End If

		' Same two-pass search as Filter_MemberOf; any hit turns the result to False.
		Dim foundGroup As String = ciuser.MemberOf.FirstOrDefault(Function(f) f.StartsWith(String.Format("CN={0},", value), StringComparison.InvariantCultureIgnoreCase))
		If String.IsNullOrEmpty(foundGroup) Then
			foundGroup = ciuser.MemberOf.FirstOrDefault(Function(f) f.StartsWith(String.Format("{0}", value), StringComparison.InvariantCultureIgnoreCase))
		End If

		If Not String.IsNullOrEmpty(foundGroup) Then
			context.MessageReport.Debug("Found match memberOf: {0}", foundGroup)
			Return False
		End If

		Return True
	End Function

	'the user for AD user does not match
	Private Shared Function Filter_NotUser(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		' A non-user object fails this negated filter as well, rather than counting as "not this
		' user".
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		Return String.Compare(value, adUser.Login, True) <> 0
	End Function

	'the department for AD user does not match
	Private Shared Function Filter_NotDepartment(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		Return String.Compare(value, adUser.Department, True) <> 0
	End Function

	'the company for AD user does not match
	Private Shared Function Filter_NotCompany(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)

		' As in Filter_Company, but with no sender user it still returns False, not True.
		If (value.ToLower = "$comparesender") Then
			If context.SenderAdObject Is Nothing OrElse Not TypeOf context.SenderAdObject Is ADUser Then
				Return False
			End If
			value = CType(context.SenderAdObject, ADUser).Company
		End If

		Return String.Compare(value, adUser.Company, True) <> 0
	End Function

	'the office for AD user does not match
	Private Shared Function Filter_NotOffice(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing OrElse Not TypeOf recipientAdObject Is ADUser) Then
			Return False
		End If

		Dim adUser As ADUser = DirectCast(recipientAdObject, ADUser)
		Return String.Compare(value, adUser.PhysicalDeliveryOfficeName, True) <> 0
	End Function

	'the user email does not match
	Private Shared Function Filter_NotPopEMail(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Same address choice as Filter_PopEMail, with the comparison inverted.
		Dim recipientEmail As String = recipient.Email
		If TypeOf recipientAdObject Is ADOrganizationalPerson Then
			recipientEmail = CType(recipientAdObject, ADOrganizationalPerson).Mail
		ElseIf TypeOf recipientAdObject Is ADGroup Then
			recipientEmail = CType(recipientAdObject, ADGroup).Mail
		End If
		Return String.Compare(value, recipientEmail, True) <> 0
	End Function

	'first OU of DN does not match
	Private Shared Function Filter_NotOuBase(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' An object whose parts hold no OU= entry at all counts as outside the named OU and
		' passes.
		Dim foundOU = recipientAdObject.DistinguishedNameParts.FirstOrDefault(Function(f) f.StartsWith("OU="))
		If Not String.IsNullOrEmpty(foundOU) Then
			Return (String.Compare(foundOU.Substring(3), value, True) <> 0)
		End If

		Return True
	End Function

	'no OU of DN matches
	Private Shared Function Filter_NotOuContains(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' All over an empty sequence is True, so an object without OU parts passes, in line with
		' Filter_NotOuBase.
		Dim foundMatch As Boolean = recipientAdObject.DistinguishedNameParts.Where(Function(f) f.StartsWith("OU=")).All(Function(p) (String.Compare(p.Substring(3), value, True) <> 0))

		Return foundMatch
	End Function

	'DN exact does not match
	Private Shared Function Filter_NotOuExact(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' Builds the same trimmed DN as Filter_OuExact and succeeds when it differs from value.
		Dim adDnList As New List(Of String)
		For Each p As String In recipientAdObject.DistinguishedNameParts
			If adDnList.Count = 0 Then
				If Not p.StartsWith("CN=", StringComparison.InvariantCultureIgnoreCase) Then
					adDnList.Add(p)
				End If
			Else
				adDnList.Add(p)
			End If
		Next
		Dim adDN As String = String.Join(",", adDnList.ToArray)
		Return String.Compare(value, adDN, True) <> 0
	End Function

	'DN does not contain value
	Private Shared Function Filter_NotOuStringContains(value As String, recipient As IAddressItem, recipientAdObject As ADObject, userFilter As UserFilter, adprovider As ADController, context As IRuleContext) As Boolean
		If (recipientAdObject Is Nothing) Then
			Return False
		End If

		' The substring test inverted; only a missing object returns False.
		Return recipientAdObject.DistinguishedName.IndexOf(value, StringComparison.InvariantCultureIgnoreCase) < 0
	End Function

#End Region


#End Region


End Class
