' Expands signature text for one user. Placeholder expansion fills in the user's attributes and
' the nine configured own values. Rule lists from the settings object then replace text depending
' on OU, user, group, machine name, local IP, date, output file name and format. Each rule is a
' semicolon-separated string whose fields are read by position, and most rule kinds share one
' selector step: $user= compares mail or account name, and anything else goes to FoundUserInGroup.
' When a value is empty, the surrounding word or line is dropped by ReplaceInTXT, ReplaceInHTM,
' ReplaceInRTF and ReplaceHashNumber. AutoAddGroupAtRuntime and ReplaceInVariable write to the
' user object through MemberOf and SetValue, and return it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports GALVENO.MailPolicy.Core.Logging

Public Class clsReplacements
    Private Shared Log As ILogger = LogManager.GetLogger("clsReplacements")
    Private Shared CompanyEOS As Boolean = False
    ''' <summary>
    ''' While True, ReplaceInTXT, ReplaceInHTM and ReplaceInRTF return their input unchanged, so no
    ''' line is ever removed. It is False here, and nothing in this class assigns it.
    ''' </summary>
    Private Shared FreeDemo As Boolean = False
    ''' <summary>
    ''' Gates most Log.Debug and Log.Trace calls in this class. Errors caught in FoundUserInGroup,
    ''' AutoAddGroupAtRuntime, ReplaceInVariable and the variable setters are logged whatever its
    ''' value.
    ''' </summary>
    Private Shared Debugmode As Boolean = True
    ''' <summary>
    ''' Target markup of the text being processed. It decides which rows of the format rule lists
    ''' apply, through the strings htm, rtf and txt in field 1. It also decides what a [linebreak]
    ''' marker becomes and which line-removal routine ReplaceByType calls.
    ''' </summary>
    Public Enum myFormat
        htm = 0
        rtf = 1
        txt = 2
    End Enum

    ''' <summary>
    ''' Applies each entry of INI_3_DefReplaceByMemberOrOU to g in list order, so each entry sees
    ''' the output of the ones before it. An entry is
    ''' condition;search;replaceIfMatch;replaceIfNoMatch, and the replacement index for the chosen
    ''' branch is read directly, so a missing field throws. The condition prefix picks the test, and
    ''' an entry with no known prefix is a group name. An empty search text skips the entry. An
    ''' empty replacement for the chosen branch leaves g as it is, so a rule can act only on a match
    ''' or only on a miss.
    ''' </summary>
    Public Shared Function ReplaceByMemberOrOU(g As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_3_DefReplaceByMemberOrOU.Count - 1
            If Not mySettings.INI_3_DefReplaceByMemberOrOU(i) Is Nothing Then
                ' $oub= looks only at the first OU component of the distinguished name, because
                ' the loop leaves at the first ou= part whether or not it matched. For
                ' CN=User1,OU=Sales,OU=Emea,DC=x,DC=y, $oub=sales matches and $oub=emea does not.
                If mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$oub=") Then
                    ' Only field 0 is lower-cased, with its prefix removed; the search and
                    ' replacement fields keep their case for the case-sensitive String.Replace
                    ' below.
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    b(0) = b(0).ToLower.Replace("$oub=", "")
                    Dim aa = Split(cUser.DistinguishedName, ",")
                    Dim OuifFound As Boolean = False
                    For j As Integer = 0 To aa.Length - 1
                        If aa(j).ToLower.StartsWith("ou=") Then
                            If aa(j).ToLower.Replace("ou=", "") = b(0) Then
                                OuifFound = True
                            End If
                            Exit For
                        End If
                    Next
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$ouc=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    b(0) = b(0).ToLower.Replace("$ouc=", "")
                    Dim aa = Split(cUser.DistinguishedName, ",")
                    Dim OuifFound As Boolean = False
                    For j As Integer = 0 To aa.Length - 1
                        If aa(j).ToLower.StartsWith("ou=") Then
                            If aa(j).ToLower.Replace("ou=", "") = b(0) Then
                                OuifFound = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$oue=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    ' $oue= compares the DN from its first OU onward with the text after the
                    ' five-character prefix; Mid is one-based, so position 6 is the first
                    ' character after $oue=. For CN=User1,OU=Sales,DC=x,DC=y the compared text is
                    ' ou=sales,dc=x,dc=y, where the +1 drops the leading comma. If the DN has no
                    ' ,ou=, IndexOf gives -1 and the whole DN is compared.
                    Dim myTXTou As String = Mid(b(0).ToLower, 6)
                    Dim myUserou As String = cUser.DistinguishedName.ToLower.Substring(cUser.DistinguishedName.ToLower.IndexOf(",ou=") + 1)
                    Dim OuifFound As Boolean = False
                    If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU OUe compare with: " & myUserou.ToLower)
                    If myUserou.ToLower = myTXTou.ToLower Then
                        If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU OUe match: " & myTXTou & " --- " & myUserou.ToLower)
                        OuifFound = True
                    End If
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$oux=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    Dim myTXTou As String = Mid(b(0).ToLower, 6)

                    Dim myUserou As String = cUser.DistinguishedName
                    Dim OuifFound As Boolean = False
                    If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU OUx inside: " & myUserou.ToLower)
                    ' $oux= is a plain case-insensitive substring test on the whole DN, so
                    ' $oux=ou=sales also matches a DN with OU=Sales-EU.
                    If myUserou.ToLower.Contains(myTXTou.ToLower) Then
                        If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU OUx contains: " & myTXTou & " --- " & myUserou.ToLower)
                        OuifFound = True
                    End If
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$user=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    ' Mid from 7 skips the six-character $user= prefix. A value containing @ is
                    ' compared with Mail, and any other value with sAMAccountName.
                    Dim myTXTuser As String = Mid(b(0).ToLower, 7)
                    Dim OuifFound As Boolean = False
                    If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU User compare with: " & myTXTuser.ToLower)
                    If myTXTuser.Contains("@") Then
                        If cUser.Mail.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)
                            OuifFound = True
                        End If
                    Else
                        If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                            OuifFound = True
                        End If
                    End If
                    ' This account-name comparison runs for every $user= entry after the branch
                    ' above, so an entry containing @ can also match through sAMAccountName.
                    If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                        If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                        OuifFound = True
                    End If
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$ip=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    ' $ip= tests the IPv4 addresses that the local host name resolves to;
                    ' addresses of other families are only logged. Asterisks choose the kind of
                    ' match: *x* means contains, *x means ends with, x* means starts with. A value
                    ' without asterisks never matches, so such an entry always takes the no-match
                    ' replacement. Replace removes every asterisk, not only those at the ends.
                    Dim myTXTip As String = Mid(b(0).ToLower, 5)
                    If Debugmode = True Then Log.Debug("$ip= to find in ReplaceByMemberOrOU: " & myTXTip)
                    Dim myHost As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
                    Dim OuifFound As Boolean = False
                    For Each myIP As IPAddress In myHost.AddressList
                        If myIP.AddressFamily = AddressFamily.InterNetwork Then
                            Dim myTXTipLocal As String = myIP.ToString
                            If Debugmode = True Then Log.Debug("$ip check: " & myIP.ToString)
                            If myTXTip.StartsWith("*") And myTXTip.EndsWith("*") Then
                                If myTXTipLocal.ToLower.IndexOf(myTXTip.ToLower.Replace("*", "")) > -1 Then
                                    OuifFound = True
                                    Exit For
                                End If
                            ElseIf myTXTip.StartsWith("*") Then
                                If myTXTipLocal.ToLower.EndsWith(myTXTip.ToLower.Replace("*", "")) Then
                                    OuifFound = True
                                    Exit For
                                End If
                            ElseIf (myTXTip.EndsWith("*")) Then
                                If myTXTipLocal.ToLower.StartsWith(myTXTip.ToLower.Replace("*", "")) Then
                                    OuifFound = True
                                    Exit For
                                End If
                            Else
                                'Nothing
                            End If
                        Else
                            If Debugmode = True Then Log.Debug(String.Format("ip {0} ignored ", myIP.ToString))
                        End If
                    Next
                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf mySettings.INI_3_DefReplaceByMemberOrOU(i).ToLower.StartsWith("$system=") Then
                    Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                    ' $system= applies the same asterisk rules to the lower-cased machine name.
                    ' Mid from 9 skips the eight-character prefix, and a value without asterisks
                    ' again never matches.
                    Dim myTXTsystem As String = Mid(b(0).ToLower, 9)
                    If Debugmode = True Then Log.Debug("$system= to find in ReplaceByMemberOrOU: " & myTXTsystem)
                    Dim sys As String = System.Environment.MachineName.ToLower
                    Dim OuifFound As Boolean = False
                    If Debugmode = True Then Log.Debug("$system check: " & sys)

                    If myTXTsystem.StartsWith("*") And myTXTsystem.EndsWith("*") Then
                        If sys.ToLower.IndexOf(myTXTsystem.ToLower.Replace("*", "")) > -1 Then
                            OuifFound = True
                        End If
                    ElseIf myTXTsystem.StartsWith("*") Then
                        If sys.ToLower.EndsWith(myTXTsystem.ToLower.Replace("*", "")) Then
                            OuifFound = True
                        End If
                    ElseIf (myTXTsystem.EndsWith("*")) Then
                        If sys.ToLower.StartsWith(myTXTsystem.ToLower.Replace("*", "")) Then
                            OuifFound = True
                        End If
                    Else
                        'Nothing
                    End If

                    If Not String.IsNullOrEmpty(b(1)) Then
                        If OuifFound = True Then
                            If Not String.IsNullOrEmpty(b(2)) Then
                                g = g.Replace(b(1), b(2))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(b(3)) Then
                                g = g.Replace(b(1), b(3))
                            End If
                        End If
                    End If
                ElseIf Not cUser.MemberOf Is Nothing Then
                    If Not String.IsNullOrEmpty(mySettings.INI_3_DefReplaceByMemberOrOU(i)) Then
                        Dim b = Split(mySettings.INI_3_DefReplaceByMemberOrOU(i), ";")
                        If Not String.IsNullOrEmpty(b(1)) Then
                            If FoundUserInGroup(b(0).ToLower, cUser, mySettings) Then
                                If Not String.IsNullOrEmpty(b(2)) Then
                                    g = g.Replace(b(1), b(2))
                                End If
                            Else
                                If Not String.IsNullOrEmpty(b(3)) Then
                                    g = g.Replace(b(1), b(3))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Applies INI_3_DefRbcfG entries to g, guarded by the output file name. Field 0 holds file
    ''' patterns joined by |, field 1 the search text, field 2 the replacement, and field 3
    ''' selectors joined by |. An empty field 3 means *, which FoundUserInGroup accepts for every
    ''' user. Every pattern is combined with every selector, so two patterns and two selectors are
    ''' tested four times and can replace up to four times. Unlike ReplaceByMemberOrOU, an empty
    ''' replacement is allowed and deletes the search text.
    ''' </summary>
    Public Shared Function ReplaceByRbCfG(g As String, SaveAsNameBlank As String, cUser As CIUser, cBaseuser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByRbCfG Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_3_DefRbcfG.Count - 1
            If Not mySettings.INI_3_DefRbcfG(i) Is Nothing Then
                ' Because fields are split on ;, a literal semicolon must be written as
                ' [semicolon] or [semikolon], and [space] keeps a blank. Both markers are decoded
                ' in the loop below.
                Dim a As String() = mySettings.INI_3_DefRbcfG(i).Split(";")

                Dim _FileCfG() As String = a(0).Split("|")
                If String.IsNullOrEmpty(a(3)) Then
                    a(3) = "*"
                End If
                Dim _users() As String = a(3).Split("|")
                For i2 As Integer = 0 To _FileCfG.Length - 1
                    For i3 As Integer = 0 To _users.Length - 1
                        Dim bRun As Boolean = False
                        ' a(0) and a(3) are reset from the split arrays on each pass, so the
                        ' variable expansion of a(0) further down does not carry into the next
                        ' combination.
                        a(0) = _FileCfG(i2)
                        a(1) = a(1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        a(2) = a(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        a(3) = _users(i3)
                        ' $user= selects on the current user: by Mail when the value contains @,
                        ' otherwise by sAMAccountName. Substring(6) drops the prefix.
                        If a(3).ToLower.StartsWith("$user=") Then
                            Dim myTXTuser As String = a(3).Substring(6)
                            If Debugmode = True Then Log.Debug("ReplaceByRbCfG User compare with: " & myTXTuser.ToLower)
                            If myTXTuser.Contains("@") Then
                                If cUser.Mail.ToLower = myTXTuser.ToLower Then
                                    If Debugmode = True Then Log.Debug("ReplaceByRbCfG User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)
                                    bRun = True
                                End If
                            ElseIf cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceByRbCfG User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                                bRun = True
                            End If
                        ElseIf a(3).ToLower.StartsWith("$buser=") Then
                            If mySettings.INI_ProcessBaseUser Then
                                If mySettings.INI_UseActiveDirectory = True Then
                                    If Not cBaseuser Is Nothing Then
                                        Dim myTXTuser As String = ReplaceTxTVariable(a(3).Substring(7), cUser, mySettings)
                                        If Debugmode = True Then Log.Debug("ReplaceByRbCfG BaseUser compare with: " & myTXTuser.ToLower)
                                        If myTXTuser.Contains("@") Then
                                            If cBaseuser.Mail.ToLower = myTXTuser.ToLower Then
                                                If Debugmode = True Then Log.Debug("ReplaceByRbCfG User match: " & myTXTuser & " --- " & cBaseuser.Mail.ToLower)
                                                bRun = True
                                            End If
                                        ElseIf cBaseuser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                                            If Debugmode = True Then Log.Debug("ReplaceByRbCfG User match: " & myTXTuser & " --- " & cBaseuser.sAMAccountName.ToLower)
                                            bRun = True
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf a(3).ToLower.StartsWith("$buser<>") Then
                            If mySettings.INI_ProcessBaseUser Then
                                If mySettings.INI_UseActiveDirectory = True Then
                                    If Not cBaseuser Is Nothing Then
                                        Dim myTXTuser As String = ReplaceTxTVariable(a(3).Substring(8), cUser, mySettings)
                                        If Debugmode = True Then Log.Debug("ReplaceByRbCfG BaseUser <> compare with: " & myTXTuser.ToLower)
                                        If myTXTuser.Contains("@") Then
                                            If cBaseuser.Mail.ToLower <> myTXTuser.ToLower Then
                                                If Debugmode = True Then Log.Debug("ReplaceByRbCfG User <> match: " & myTXTuser & " --- " & cBaseuser.Mail.ToLower)
                                                bRun = True
                                            End If
                                        ElseIf cBaseuser.sAMAccountName.ToLower <> myTXTuser.ToLower Then
                                            If Debugmode = True Then Log.Debug("ReplaceByRbCfG User <> match: " & myTXTuser & " --- " & cBaseuser.sAMAccountName.ToLower)
                                            bRun = True
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Any other selector, including the default *, is taken as a group
                            ' name.
                            If FoundUserInGroup(a(3), cUser, mySettings) Then
                                bRun = True
                            End If
                        End If
                        If bRun = True Then
                            ' The pattern is expanded and then matched case-insensitively against
                            ' SaveAsNameBlank: *x* means contains, *x means ends with, x* means
                            ' starts with. A pattern without asterisks is also an ends-with test
                            ' rather than equality, so sig matches both sig and mysig.
                            a(0) = ReplaceTxTVariable(a(0), cUser, mySettings)
                            If a(0).StartsWith("*") And a(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.IndexOf(a(0).ToLower.Replace("*", "")) > -1 Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            ElseIf a(0).StartsWith("*") Then
                                If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower.Replace("*", "")) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            ElseIf a(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.StartsWith(a(0).ToLower.Replace("*", "")) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            Else
                                If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Works like ReplaceByRbCfG on INI_3_DefRacfG, with the same field layout, the
    ''' pattern-by-selector combination and the same file-name matching. It has no base-user
    ''' selectors, so a $buser= value is passed to FoundUserInGroup as a group name. The search text
    ''' and replacement are also expanded through ReplaceTxTVariable, so both may contain @@ or ##
    ''' placeholders of cUser.
    ''' </summary>
    Public Shared Function ReplaceByRACfG(g As String, SaveAsNameBlank As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_3_DefRacfG.Count - 1
            If Not mySettings.INI_3_DefRacfG(i) Is Nothing Then
                Dim a As String() = mySettings.INI_3_DefRacfG(i).Split(";")

                Dim _FileCfG() As String = a(0).Split("|")
                If String.IsNullOrEmpty(a(3)) Then
                    a(3) = "*"
                End If
                Dim _users() As String = a(3).Split("|")
                For i2 As Integer = 0 To _FileCfG.Length - 1
                    For i3 As Integer = 0 To _users.Length - 1
                        Dim bRun As Boolean = False
                        a(0) = _FileCfG(i2)
                        a(1) = a(1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        a(2) = a(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        ' If the search text expands to nothing, for example a lone placeholder of
                        ' an empty attribute, the non-empty check below skips the replacement.
                        a(1) = ReplaceTxTVariable(a(1), cUser, mySettings)
                        a(2) = ReplaceTxTVariable(a(2), cUser, mySettings)
                        a(3) = _users(i3)
                        If a(3).ToLower.StartsWith("$user=") Then
                            Dim myTXTuser As String = a(3).Substring(6)
                            If Debugmode = True Then Log.Debug("ReplaceByRACfG User compare with: " & myTXTuser.ToLower)
                            If myTXTuser.Contains("@") Then
                                If cUser.Mail.ToLower = myTXTuser.ToLower Then
                                    If Debugmode = True Then Log.Debug("ReplaceByRACfG User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)
                                    bRun = True
                                End If
                            ElseIf cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceByRACfG User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                                bRun = True
                            End If
                        ElseIf FoundUserInGroup(a(3), cUser, mySettings) Then
                            bRun = True
                        End If
                        If bRun = True Then
                            a(0) = ReplaceTxTVariable(a(0), cUser, mySettings)
                            If a(0).StartsWith("*") And a(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.IndexOf(a(0).ToLower.Replace("*", "")) > -1 Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            ElseIf a(0).StartsWith("*") Then
                                If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower.Replace("*", "")) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            ElseIf a(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.StartsWith(a(0).ToLower.Replace("*", "")) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            Else
                                If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower) Then
                                    If Not String.IsNullOrEmpty(a(1)) Then
                                        g = g.Replace(a(1), a(2))
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Replaces text only when every listed user variable is empty. An entry is
    ''' var1;var2;...;search;replacement, so every field except the last two is a variable name read
    ''' through GetValue. An unknown name counts as empty. For mobile;pager;[Mobile]; the text
    ''' [Mobile] is removed when both mobile and pager are empty.
    ''' </summary>
    Public Shared Function DeleteIfEmpty(g As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_3_DefmyDeleteIfEmpty.Count - 1
            If Not mySettings.INI_3_DefmyDeleteIfEmpty(i) Is Nothing Then
                Dim b() As String = mySettings.INI_3_DefmyDeleteIfEmpty(i).Split(";")
                ' An entry whose first field is empty is skipped.
                If Not String.IsNullOrEmpty(b(0)) Then
                    ' mybAllOk starts False, so an entry with fewer than three fields never fires,
                    ' because the loop below then runs zero times. The loop stops at the first
                    ' variable that has a value.
                    Dim mybAllOk As Boolean

                    For x As Integer = 0 To b.Length - 3
                        mybAllOk = isVarEmpty(b(x), cUser)
                        If mybAllOk = False Then
                            Exit For
                        End If
                    Next
                    If mybAllOk = True Then
                        ' The last two fields are the search text and the replacement. The
                        ' replacement may be empty, which deletes the search text.
                        b(b.Length - 2) = b(b.Length - 2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        b(b.Length - 1) = b(b.Length - 1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        If Not String.IsNullOrEmpty(b(b.Length - 2)) Then
                            g = g.Replace(b(b.Length - 2), b(b.Length - 1))
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Applies INI_5_DefReplaceByDate entries. Fields 0 to 3 are the date definition read by
    ''' GetDate, field 4 the search text, field 5 the replacement while the date matches, field 6
    ''' the replacement otherwise, and field 7 the selector, where empty means *. An entry needs
    ''' eight fields. A non-empty sMySimulateOnDate is used instead of today's date; if it does not
    ''' parse as a date, the entry takes the no-match branch.
    ''' </summary>
    Public Shared Function ReplaceByDate(g As String, sMySimulateOnDate As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_5_DefReplaceByDate.Count - 1
            If Not mySettings.INI_5_DefReplaceByDate(i) Is Nothing Then
                Dim a As String() = mySettings.INI_5_DefReplaceByDate(i).Split(";")
                Dim bRun As Boolean = False

                If String.IsNullOrEmpty(a(7)) Then
                    a(7) = "*"
                End If
                If a(7).ToLower.StartsWith("$user=") Then
                    Dim myTXTuser As String = a(7).Substring(6)
                    If Debugmode = True Then Log.Debug("ReplaceByDate User compare with: " & myTXTuser.ToLower)
                    If myTXTuser.Contains("@") Then
                        If cUser.Mail.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceByDate User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)
                            bRun = True
                        End If
                    Else
                        If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceByDate User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                            bRun = True
                        End If
                    End If
                ElseIf FoundUserInGroup(a(7), cUser, mySettings) Then
                    bRun = True
                End If

                If bRun = True Then
                    Dim bSwitch As Boolean = False
                    If Not String.IsNullOrEmpty(sMySimulateOnDate) Then
                        If Debugmode = True Then Log.Debug("ReplaceByDate: " & sMySimulateOnDate.ToString & " Value: " & mySettings.INI_5_DefReplaceByDate(i))
                        ' IsDate and CDate parse with the current culture, so the simulated date
                        ' must be written in that culture's format.
                        If IsDate(sMySimulateOnDate) Then
                            bSwitch = GetDate(CDate(sMySimulateOnDate), a)
                        End If
                    Else
                        If Debugmode = True Then Log.Debug("ReplaceByDate: " & Today.ToString & " Value: " & mySettings.INI_5_DefReplaceByDate(i))
                        bSwitch = GetDate(Today, a)
                    End If
                    ' Nothing is replaced when the chosen field 5 or 6 is empty, so a date rule
                    ' cannot delete text. The search text in field 4 must also be non-empty.
                    If bSwitch = True Then
                        If Debugmode = True Then Log.Debug("ReplaceByDate b Value Return: " & bSwitch.ToString)
                        If Not String.IsNullOrEmpty(a(5)) Then
                            If Not String.IsNullOrEmpty(a(4)) Then
                                g = g.Replace(a(4), a(5))
                            End If
                            If Debugmode = True Then Log.Debug("ReplaceByDate " & a(4) & " by " & a(5))
                        Else
                            If Debugmode = True Then Log.Debug("ReplaceByDate NOTHING replaced, because Value 5 is empty")
                        End If
                    Else
                        If Debugmode = True Then Log.Debug("ReplaceByDate b Value Return: " & bSwitch.ToString)
                        If Not String.IsNullOrEmpty(a(6)) Then
                            If Not String.IsNullOrEmpty(a(4)) Then
                                g = g.Replace(a(4), a(6))
                            End If
                            If Debugmode = True Then Log.Debug("ReplaceByDate " & a(4) & " by " & a(6))
                        Else
                            If Debugmode = True Then Log.Debug("ReplaceByDate NOTHING replaced, because Value 6 is empty")
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Decides whether dt falls under a date definition. Field 0 is an ordinal (Every, First to
    ''' Fourth, Last), field 1 is Day or a weekday name, field 2 an hour range h1-h2, and field 3 a
    ''' date or a from-to date range. The hour range is checked first and can reject at once. A
    ''' non-empty field 3 then decides alone and ignores fields 0 and 1; otherwise fields 0 and 1
    ''' decide. Words are compared case-insensitively.
    ''' </summary>
    Public Shared Function GetDate(ByVal dt As Date, ByVal sDefinition() As String) As Boolean
        Dim bRet As Boolean = False
        Dim mysFrom As String = sDefinition(0)
        Dim mysDay As String = sDefinition(1)
        Dim mysHours As String = sDefinition(2)
        Dim mysEveryMonths As String = sDefinition(3)

        Dim bHTput As Boolean = False
        ' An empty hour field, or one without a hyphen, means no time restriction.
        If String.IsNullOrEmpty(mysHours) Then
            mysHours = "24Hours"
        End If
        If mysHours.IndexOf("-") = -1 Then
            mysHours = "24Hours"
        End If
        If mysHours.ToLower <> "24Hours".ToLower Then
            Dim a() As String = Split(mysHours, "-")
            ' Both bounds go through CInt, so a non-numeric bound throws to the caller.
            Dim Hour1 As Integer = CInt(a(0))
            Dim Hour2 As Integer = CInt(a(1))
            ' The current time of day from Now is added to dt and compared with dt plus each
            ' bound, so any time dt carries cancels out: only the clock time counts. The test is
            ' strict at both ends, so with 8-17, 12:30 passes but exactly 8:00:00 or 17:00:00 does
            ' not. A range whose first hour is larger, such as 22-6, never passes.
            Dim myHTnow As Date = Now
            Dim dtHTfull As Date = dt
            dtHTfull = dtHTfull.AddHours(myHTnow.Hour)
            dtHTfull = dtHTfull.AddMinutes(Now.Minute)

            Dim dtHT As Date = dtHTfull.AddSeconds(Now.Second)
            If dtHT > dt.AddHours(Hour1) And dtHT < dt.AddHours(Hour2) Then
                bHTput = True
            End If
            If bHTput = False Then
                Return False
            End If
        End If
        ' An empty date field means Month, that is, no date restriction.
        If String.IsNullOrEmpty(mysEveryMonths) Then
            mysEveryMonths = "Month"
        End If

        If mysEveryMonths.ToLower <> "Month".ToLower Then
            Try
                ' With a hyphen the field is a from-to range, inclusive at both ends; without one,
                ' it must equal dt exactly. Because the hyphen separates the two ends, the dates
                ' themselves must be written without hyphens. Any parse failure gives False.
                Dim aVal() As String = mysEveryMonths.Split("-")
                If aVal.Length > 1 Then

                    Dim dtFrom As Date = CDate(aVal(0))
                    Dim dtTo As Date = CDate(aVal(1))
                    If dt >= dtFrom And dt <= dtTo Then
                        bRet = True
                    End If
                Else
                    If CDate(mysEveryMonths) = dt Then
                        bRet = True
                    End If
                End If
            Catch ex As Exception
                bRet = False
            End Try

            ' Returning here means a date field fully overrides the ordinal and day fields.
            Return bRet
        End If

        '    Every|First|Second|Third|Fourth|Last
        'Day|Sunday|Monday|Tuesday|Wednesday|Thursday|Friday|Saturday

        Dim iNumber As Integer = 0
        ' Last maps to 5, which GetNthDayOfNthWeek turns into the last occurrence in the month. An
        ' unknown word leaves 0 and behaves like Every.
        Select Case mysFrom.ToLower
            Case "Every".ToLower
                iNumber = 0
            Case "First".ToLower
                iNumber = 1
            Case "Second".ToLower
                iNumber = 2
            Case "Third".ToLower
                iNumber = 3
            Case "Fourth".ToLower
                iNumber = 4
            Case "Last".ToLower
                iNumber = 5
        End Select


        Dim iDay As Integer = 1
        ' iDay follows the numbering of DayOfWeek, Sunday 0 to Saturday 6, so it can be compared
        ' with it directly below. Day is -1, and any unknown word keeps the default 1, which is
        ' Monday.
        Select Case mysDay.ToLower
            Case "Day".ToLower
                iDay = -1
            Case "Sunday".ToLower
                iDay = 0
            Case "Monday".ToLower
                iDay = 1
            Case "Tuesday".ToLower
                iDay = 2
            Case "Wednesday".ToLower
                iDay = 3
            Case "Thursday".ToLower
                iDay = 4
            Case "Friday".ToLower
                iDay = 5
            Case "Saturday".ToLower
                iDay = 6
        End Select


        ' With an ordinal and a weekday, dt must be that exact occurrence: Second;Tuesday is true
        ' only on the month's second Tuesday. The helper returns a midnight date, so dt must carry
        ' no time of day.
        If iNumber > 0 Then
            If iDay >= 0 Then
                If GetNthDayOfNthWeek(dt, iDay, iNumber) = dt Then
                    bRet = True
                End If
            Else
                ' Reached when iDay is below 0, as with "Day". First to Fourth then mean the
                ' 1st to the 4th of the month, and Last means its final day.
                Select Case mysFrom.ToLower
                    Case "First".ToLower
                        If dt.Day = 1 Then
                            bRet = True
                        End If
                    Case "Second".ToLower
                        If dt.Day = 2 Then
                            bRet = True
                        End If
                    Case "Third".ToLower
                        If dt.Day = 3 Then
                            bRet = True
                        End If
                    Case "Fourth".ToLower
                        If dt.Day = 4 Then
                            bRet = True
                        End If
                    Case "Last".ToLower
                        If dt.Day = LastDayOfMonth(dt).Day Then
                            bRet = True
                        End If
                End Select

            End If
        ElseIf mysEveryMonths.ToLower = "Month".ToLower And mysDay.ToLower = "day" And mysFrom.ToLower = "every" Then
            bRet = True
        Else
            ' Every with a weekday matches each such weekday. With an unknown ordinal and Day,
            ' iDay is -1, which no weekday equals, so the result stays False.
            Dim dCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Dim dayNumber As DayOfWeek = dCulture.Calendar.GetDayOfWeek(dt)
            dCulture.DateTimeFormat.GetDayName(dayNumber)

            If dayNumber = iDay Then
                bRet = True
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Finds the WhichWeek-th occurrence of weekday DayofWeek (0 is Sunday) in dt's month. Stepping
    ''' back DayofWeek+1 days from the 1st and taking 6 minus that weekday gives the offset to the
    ''' first match. A month starting on Wednesday, searched for Monday, steps back to a Monday (1),
    ''' and 6-1 = 5 lands on the following Monday. Each further week adds 7 days; if that runs into
    ''' the next month, one week is taken back, so WhichWeek 5 yields the last occurrence.
    ''' </summary>
    Private Shared Function GetNthDayOfNthWeek(ByVal dt As Date, ByVal DayofWeek As Integer, ByVal WhichWeek As Integer) As Date
        Dim dtMonthStart As Date = DateSerial(dt.Year, dt.Month, 1)

        Dim dtFirstMatchingDay As Date = dtMonthStart.AddDays(6 - CInt(dtMonthStart.AddDays((DayofWeek + 1) * -1).DayOfWeek))
        dtFirstMatchingDay = dtFirstMatchingDay.AddDays((WhichWeek - 1) * 7)
        If dtFirstMatchingDay >= dtMonthStart.AddMonths(1) Then
            dtFirstMatchingDay = dtFirstMatchingDay.AddDays(-7)
        End If

        Return dtFirstMatchingDay
    End Function

    ''' <summary>
    ''' DaysInMonth accounts for leap years, so February can end on the 29th.
    ''' </summary>
    Private Shared Function LastDayOfMonth(ByVal aDate As Date) As Date
        LastDayOfMonth = New Date(aDate.Year, aDate.Month, System.DateTime.DaysInMonth(aDate.Year, aDate.Month))
    End Function

    ''' <summary>
    ''' GetValue is called without a default, so an empty value and an unknown name both come back
    ''' as Nothing and count as empty.
    ''' </summary>
    Private Shared Function isVarEmpty(ByVal VarName As String, ByVal cUser As CIUser) As Boolean
        If String.IsNullOrEmpty(GetValue(VarName, cUser)) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies INI_5_DefFormatRBC entries whose field 1 names the current format (htm, rtf or txt,
    ''' in any case). Field 0 is a single file pattern (it is not split on |), field 2 the search
    ''' text, field 3 the replacement and field 4 the selector, so an entry needs five fields. The
    ''' replacement goes through ReplaceWithLineBreak, so it can carry [linebreak] or [newline]
    ''' markers that become format-specific breaks. Field 4 gets no * default here.
    ''' </summary>
    Public Shared Function ReplaceFormatRbc(g As String, SaveAsNameBlank As String, myExtension As myFormat, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_5_DefFormatRBC.Count - 1
            If Not mySettings.INI_5_DefFormatRBC(i) Is Nothing Then
                Dim a As String() = mySettings.INI_5_DefFormatRBC(i).Split(";")

                Dim bFORMfound As Boolean = False
                ' Any format other than htm and rtf is treated as txt.
                Select Case myExtension
                    Case myFormat.htm
                        If a(1).ToLower = "htm" Then
                            bFORMfound = True
                        End If
                    Case myFormat.rtf
                        If a(1).ToLower = "rtf" Then
                            bFORMfound = True
                        End If
                    Case Else
                        If a(1).ToLower = "txt" Then
                            bFORMfound = True
                        End If
                End Select
                If bFORMfound = True Then
                    Dim bRun As Boolean = False
                    If a(4).ToLower.StartsWith("$user=") Then
                        Dim myTXTuser As String = a(4).Substring(6)
                        If Debugmode = True Then Log.Debug("ReplaceFormatRbc User compare with: " & myTXTuser.ToLower)
                        If myTXTuser.Contains("@") Then
                            If cUser.Mail.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceFormatRbc User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)

                                bRun = True
                            End If
                        Else
                            If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceFormatRbc User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                                bRun = True
                            End If
                        End If
                    ElseIf FoundUserInGroup(a(4), cUser, mySettings) Then
                        bRun = True
                    End If
                    If bRun = True Then
                        a(0) = ReplaceTxTVariable(a(0), cUser, mySettings)
                        a(2) = a(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        a(3) = a(3).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        ' Same pattern rules as ReplaceByRbCfG: *x* means contains, *x ends with,
                        ' x* starts with, and a plain pattern is also an ends-with test.
                        If a(0).StartsWith("*") And a(0).EndsWith("*") Then
                            If SaveAsNameBlank.ToLower.IndexOf(a(0).ToLower.Replace("*", "")) > -1 Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        ElseIf a(0).StartsWith("*") Then
                            If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower.Replace("*", "")) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        ElseIf a(0).EndsWith("*") Then
                            If SaveAsNameBlank.ToLower.StartsWith(a(0).ToLower.Replace("*", "")) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        Else
                            If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Chooses how a replacement that holds break markers is inserted. The marker tests here ignore
    ''' case, and the whole-value tests also ignore surrounding blanks. [linebreak] is checked
    ''' before [newline], so a value holding both is handled as a [linebreak] value. A value without
    ''' markers is a plain case-sensitive replacement.
    ''' </summary>
    Private Shared Function ReplaceWithLineBreak(g As String, sfind As String, sreplace As String, myExtension As myFormat) As String
        If sreplace.ToLower.Trim = "[linebreak]" Then
            Return ReplaceWithLineBreak(g, sfind, True, myExtension)
        ElseIf sreplace.ToLower.Contains("[linebreak]") Then
            Return ReplaceLineBreakinValue(g, sfind, sreplace, myExtension)
        ElseIf sreplace.ToLower.Trim = "[newline]" Then
            Return ReplaceWithNewLine(g, sfind, True, myExtension)
        ElseIf sreplace.ToLower.Contains("[newline]") Then
            Return ReplaceNewLineinValue(g, sfind, sreplace, myExtension)
        Else
            Return g.Replace(sfind, sreplace)
        End If
    End Function

    ''' <summary>
    ''' Inserts the replacement with its markers first, then rewrites every occurrence of that
    ''' marked text in g into the format's break: &lt;br&gt; for htm, \line for rtf, a system
    ''' newline for txt. For search ##addr and value Street[linebreak]Town in htm, the result is
    ''' Street&lt;br&gt;Town. The second step also rewrites copies of the marked text that were
    ''' already in g. The marker is matched in lower case only here; written otherwise, g is
    ''' returned without any replacement.
    ''' </summary>
    Private Shared Function ReplaceLineBreakinValue(g As String, sfind As String, sreplace As String, myExtension As myFormat) As String
        Select Case myExtension
            Case myFormat.htm
                Dim h3 As String
                If sreplace.Contains("[linebreak]") Then
                    g = g.Replace(sfind, sreplace)
                    h3 = sreplace.Replace("[linebreak]", "<br>")
                    g = g.Replace(sreplace, h3)
                End If
                Return g
            Case myFormat.rtf
                Dim hrtf As String
                If sreplace.Contains("[linebreak]") Then
                    g = g.Replace(sfind, sreplace)
                    hrtf = sreplace.Replace("[linebreak]", "\line")
                    g = g.Replace(sreplace, hrtf)
                End If
                Return g
            Case Else
                If sreplace.Contains("[linebreak]") Then
                    g = g.Replace(sfind, sreplace)
                    Dim htxt As String = sreplace.Replace("[linebreak]", Environment.NewLine)
                    g = g.Replace(sreplace, htxt)
                End If
                Return g
        End Select

    End Function

    ''' <summary>
    ''' Used when the whole replacement is [linebreak]: the search text becomes &lt;br&gt;, \line or
    ''' a system newline, depending on the format.
    ''' </summary>
    Private Shared Function ReplaceWithLineBreak(g As String, sfind As String, InsertLineBreak As Boolean, myExtension As myFormat) As String
        Select Case myExtension
            Case myFormat.htm
                Return g.Replace(sfind, "<br>")
            Case myFormat.rtf
                Return g.Replace(sfind, "\line")
            Case Else
                Return g.Replace(sfind, Environment.NewLine)
        End Select
    End Function

    ''' <summary>
    ''' Same two-step insertion as ReplaceLineBreakinValue, but [newline] becomes a system newline
    ''' in every format. In HTML that renders as white space rather than as a visible break.
    ''' </summary>
    Private Shared Function ReplaceNewLineinValue(g As String, sfind As String, sreplace As String, myExtension As myFormat) As String
        Select Case myExtension
            Case myFormat.htm
                Dim h3 As String

                If sreplace.Contains("[newline]") Then
                    g = g.Replace(sfind, sreplace)
                    h3 = sreplace.Replace("[newline]", Environment.NewLine)
                    g = g.Replace(sreplace, h3)
                End If
                Return g
            Case myFormat.rtf
                Dim hrtf As String
                If sreplace.Contains("[newline]") Then
                    g = g.Replace(sfind, sreplace)
                    hrtf = sreplace.Replace("[newline]", Environment.NewLine)
                    g = g.Replace(sreplace, hrtf)
                End If
                Return g
            Case Else
                If sreplace.Contains("[newline]") Then
                    g = g.Replace(sfind, sreplace)
                    Dim htxt As String = sreplace.Replace("[newline]", Environment.NewLine)
                    g = g.Replace(sreplace, htxt)
                End If
                Return g
        End Select

    End Function

    ''' <summary>
    ''' Used when the whole replacement is [newline]; every format gets a system newline.
    ''' </summary>
    Private Shared Function ReplaceWithNewLine(g As String, sfind As String, InsertLineBreak As Boolean, myExtension As myFormat) As String
        Select Case myExtension
            Case myFormat.htm
                Return g.Replace(sfind, Environment.NewLine)
            Case myFormat.rtf
                Return g.Replace(sfind, Environment.NewLine)
            Case Else
                Return g.Replace(sfind, Environment.NewLine)
        End Select
    End Function

    ''' <summary>
    ''' Identical to ReplaceFormatRbc, but reads INI_5_DefFormatRAC.
    ''' </summary>
    Public Shared Function ReplaceFormatRac(g As String, SaveAsNameBlank As String, myExtension As myFormat, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return g
        End If
        For i As Integer = 0 To mySettings.INI_5_DefFormatRAC.Count - 1
            If Not mySettings.INI_5_DefFormatRAC(i) Is Nothing Then
                Dim a As String() = mySettings.INI_5_DefFormatRAC(i).Split(";")

                Dim bFORMfound As Boolean = False
                Select Case myExtension
                    Case myFormat.htm
                        If a(1).ToLower = "htm" Then
                            bFORMfound = True
                        End If
                    Case myFormat.rtf
                        If a(1).ToLower = "rtf" Then
                            bFORMfound = True
                        End If
                    Case Else
                        If a(1).ToLower = "txt" Then
                            bFORMfound = True
                        End If
                End Select
                If bFORMfound = True Then
                    Dim bRun As Boolean = False
                    If a(4).ToLower.StartsWith("$user=") Then
                        Dim myTXTuser As String = a(4).Substring(6)
                        If Debugmode = True Then Log.Debug("ReplaceFormatRac User compare with: " & myTXTuser.ToLower)
                        If myTXTuser.Contains("@") Then
                            If cUser.Mail.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceFormatRac User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)

                                bRun = True
                            End If
                        Else
                            If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                                If Debugmode = True Then Log.Debug("ReplaceFormatRac User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                                bRun = True
                            End If
                        End If
                    ElseIf FoundUserInGroup(a(4), cUser, mySettings) Then
                        bRun = True
                    End If
                    If bRun = True Then
                        a(0) = ReplaceTxTVariable(a(0), cUser, mySettings)
                        a(2) = a(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        a(3) = a(3).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        If a(0).StartsWith("*") And a(0).EndsWith("*") Then
                            If SaveAsNameBlank.ToLower.IndexOf(a(0).ToLower.Replace("*", "")) > -1 Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        ElseIf a(0).StartsWith("*") Then
                            If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower.Replace("*", "")) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        ElseIf a(0).EndsWith("*") Then
                            If SaveAsNameBlank.ToLower.StartsWith(a(0).ToLower.Replace("*", "")) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        Else
                            If SaveAsNameBlank.ToLower.EndsWith(a(0).ToLower) Then
                                g = ReplaceWithLineBreak(g, a(2), a(3), myExtension)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Tests whether the user belongs to SearchGroup by comparing it case-insensitively with each
    ''' MemberOf entry. With settings present, * matches every user. A leading * asks for an
    ''' ends-with test. Entries starting with cn= are compared by their CN value, and other entries
    ''' by their whole name. Any exception, such as a missing MemberOf list, is logged and yields
    ''' False.
    ''' </summary>
    Public Shared Function FoundUserInGroup(SearchGroup As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As Boolean
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!")
            Return False
        End If
        Dim bRet As Boolean = False
        SearchGroup = SearchGroup

        If Debugmode = True Then Log.Trace("Search Usergroup " & SearchGroup)
        Try
            If SearchGroup = "*" Then
                If Debugmode = True Then Log.Trace("* for Group. Is also TRUE: " & SearchGroup)
                Return True
            End If

            Dim UserGroup As List(Of String) = cUser.MemberOf
            Dim sxData2 As String = cUser(2)

            ' When INI_AddxData2x1ToMemberOf is on, the second ;-separated field of cUser(2) is
            ' added in lower case to the list searched, so x;Sales;y adds sales. ReDim Preserve
            ' pads the split to three fields and the loop turns the padding into empty strings, so
            ' a value with fewer fields adds nothing.
            If mySettings.INI_AddxData2x1ToMemberOf = True Then
                Dim strx2() As String = sxData2.Split(";")
                ReDim Preserve strx2(2)
                For i As Integer = 0 To strx2.Length - 1
                    If strx2(i) Is Nothing Then
                        strx2(i) = String.Empty
                    End If
                Next
                If Not String.IsNullOrEmpty(strx2(1)) Then
                    UserGroup.Add(strx2(1).ToLower)
                End If
            End If

            For i5 As Integer = 0 To UserGroup.Count - 1
                Dim sBefore, sAfter As String
                sBefore = String.Empty
                sAfter = String.Empty
                ' Entries starting with cn= are treated as distinguished names. The search is
                ' wrapped as cn=name, with the comma added only if the entry has one, so that only
                ' a complete CN value matches.
                If UserGroup(i5).ToLower.StartsWith("cn=") Then
                    sBefore = "cn="
                    If UserGroup(i5).ToLower.Contains(",") Then
                        sAfter = ","
                    End If
                End If
                Dim sSearchGroup As String = String.Concat(sBefore, SearchGroup, sAfter)
                ' Plain entry: *x is an ends-with test, and anything else must equal the entry.
                If String.IsNullOrEmpty(sBefore) Then
                    If sSearchGroup.StartsWith("*") Then
                        sSearchGroup = sSearchGroup.Substring(1)
                        If UserGroup(i5).ToLower.EndsWith(sSearchGroup.ToLower) Then
                            bRet = True
                            Exit For
                        End If
                    Else
                        If UserGroup(i5).ToLower = sSearchGroup.ToLower Then
                            bRet = True
                            Exit For
                        End If
                    End If
                ElseIf sSearchGroup.StartsWith(String.Concat(sBefore, "*")) Then
                    Dim aUserGroup() As String = New String() {UserGroup(i5)}
                    If Not String.IsNullOrEmpty(sAfter) Then
                        aUserGroup = UserGroup(i5).Split(CChar(sAfter))
                    End If
                    sSearchGroup = sSearchGroup.Substring(sBefore.Length + 1, sSearchGroup.Length - sBefore.Length - 1 - sAfter.Length)
                    aUserGroup(0) = aUserGroup(0).Substring(sBefore.Length)
                    If aUserGroup(0).ToLower.EndsWith(sSearchGroup.ToLower) Then
                        bRet = True
                        Exit For
                    End If
                ElseIf UserGroup(i5).ToLower.IndexOf(sSearchGroup.ToLower) <> -1 Then
                    bRet = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            Log.Error("FoundUserInGroup error: " & ex.ToString)
        End Try
        Return bRet
    End Function

    Public Shared Function ReplaceTxTVariable(s As String, cUser As CIUser, ByVal mySettings As clsCISignSettings) As String
        Dim sRet As String = s
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceByMemberOrOU Settings are nothing!", EventLogEntryType.Error)
            Return sRet
        End If
        If sRet Is Nothing Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(sRet.Trim) Then
            Return sRet
        End If
        'my variables
        '##ov1 <> @@ov1
        If mySettings.INI_DefmyOwnValues(0) = "" Then
            sRet = sRet.Replace("@@ov1 ", mySettings.INI_DefmyOwnValues(0))
            sRet = ReplaceInTXT(sRet, "##ov1")
        End If
        sRet = sRet.Replace("@@ov1", mySettings.INI_DefmyOwnValues(0))
        sRet = sRet.Replace("##ov1", mySettings.INI_DefmyOwnValues(0))
        If mySettings.INI_DefmyOwnValues(1) = "" Then
            sRet = sRet.Replace("@@ov2 ", mySettings.INI_DefmyOwnValues(1))
            sRet = ReplaceInTXT(sRet, "##ov2")
        End If
        sRet = sRet.Replace("@@ov2", mySettings.INI_DefmyOwnValues(1))
        sRet = sRet.Replace("##ov2", mySettings.INI_DefmyOwnValues(1))
        If mySettings.INI_DefmyOwnValues(2) = "" Then
            sRet = sRet.Replace("@@ov3 ", mySettings.INI_DefmyOwnValues(2))
            sRet = ReplaceInTXT(sRet, "##ov3")
        End If
        sRet = sRet.Replace("@@ov3", mySettings.INI_DefmyOwnValues(2))
        sRet = sRet.Replace("##ov3", mySettings.INI_DefmyOwnValues(2))
        If mySettings.INI_DefmyOwnValues(3) = "" Then
            sRet = sRet.Replace("@@ov4 ", mySettings.INI_DefmyOwnValues(3))
            sRet = ReplaceInTXT(sRet, "##ov4")
        End If
        sRet = sRet.Replace("@@ov4", mySettings.INI_DefmyOwnValues(3))
        sRet = sRet.Replace("##ov4", mySettings.INI_DefmyOwnValues(3))
        If mySettings.INI_DefmyOwnValues(4) = "" Then
            sRet = sRet.Replace("@@ov5 ", mySettings.INI_DefmyOwnValues(4))
            sRet = ReplaceInTXT(sRet, "##ov5")
        End If
        sRet = sRet.Replace("@@ov5", mySettings.INI_DefmyOwnValues(4))
        sRet = sRet.Replace("##ov5", mySettings.INI_DefmyOwnValues(4))
        If mySettings.INI_DefmyOwnValues(5) = "" Then
            sRet = sRet.Replace("@@ov6 ", mySettings.INI_DefmyOwnValues(5))
            sRet = ReplaceInTXT(sRet, "##ov6")
        End If
        sRet = sRet.Replace("@@ov6", mySettings.INI_DefmyOwnValues(5))
        sRet = sRet.Replace("##ov6", mySettings.INI_DefmyOwnValues(5))
        If mySettings.INI_DefmyOwnValues(6) = "" Then
            sRet = sRet.Replace("@@ov7 ", mySettings.INI_DefmyOwnValues(6))
            sRet = ReplaceInTXT(sRet, "##ov7")
        End If
        sRet = sRet.Replace("@@ov7", mySettings.INI_DefmyOwnValues(6))
        sRet = sRet.Replace("##ov7", mySettings.INI_DefmyOwnValues(6))
        If mySettings.INI_DefmyOwnValues(7) = "" Then
            sRet = sRet.Replace("@@ov8 ", mySettings.INI_DefmyOwnValues(7))
            sRet = ReplaceInTXT(sRet, "##ov8")
        End If
        sRet = sRet.Replace("@@ov8", mySettings.INI_DefmyOwnValues(7))
        sRet = sRet.Replace("##ov8", mySettings.INI_DefmyOwnValues(7))
        If mySettings.INI_DefmyOwnValues(8) = "" Then
            sRet = sRet.Replace("@@ov9 ", mySettings.INI_DefmyOwnValues(8))
            sRet = ReplaceInTXT(sRet, "##ov9")
        End If
        sRet = sRet.Replace("@@ov9", mySettings.INI_DefmyOwnValues(8))
        sRet = sRet.Replace("##ov9", mySettings.INI_DefmyOwnValues(8))

        ' In VB a Nothing string equals "", so an unset attribute takes the empty path too.
        If cUser.givenName = "" Then
            sRet = sRet.Replace("@@givenName ", cUser.givenName)
            sRet = ReplaceInTXT(sRet, "##givenName")
        End If
        sRet = sRet.Replace("@@givenName", cUser.givenName)
        sRet = sRet.Replace("##givenName", cUser.givenName)

        ' firstchargivenname is derived from givenName and written back into cUser before it is
        ' expanded, so GetValue sees the same first letter after this call.
        If cUser.givenName = "" Then
            cUser.firstchargivenname = ""
        Else
            cUser.firstchargivenname = cUser.givenName.Substring(0, 1)
        End If

        If cUser.firstchargivenname = "" Then
            sRet = sRet.Replace("@@firstchargivenName ", cUser.firstchargivenname)
            sRet = ReplaceInTXT(sRet, "##firstchargivenName")
        End If
        sRet = sRet.Replace("@@firstchargivenName", cUser.firstchargivenname)
        sRet = sRet.Replace("##firstchargivenName", cUser.firstchargivenname)


        If cUser.initials = "" Then
            sRet = sRet.Replace("@@initials ", cUser.initials)
            sRet = ReplaceInTXT(sRet, "##initials")
        End If
        sRet = sRet.Replace("@@initials", cUser.initials)
        sRet = sRet.Replace("##initials", cUser.initials)

        If cUser.middleName = "" Then
            sRet = sRet.Replace("@@middleName ", cUser.middleName)
            sRet = ReplaceInTXT(sRet, "##middleName")
        End If
        sRet = sRet.Replace("@@middleName", cUser.middleName)
        sRet = sRet.Replace("##middleName", cUser.middleName)

        If cUser.division = "" Then
            sRet = sRet.Replace("@@division ", cUser.division)
            sRet = ReplaceInTXT(sRet, "##division")
        End If
        sRet = sRet.Replace("@@division", cUser.division)
        sRet = sRet.Replace("##division", cUser.division)

        If cUser.sn = "" Then
            sRet = sRet.Replace("@@sn ", cUser.sn)
            sRet = ReplaceInTXT(sRet, "##sn")
        End If
        sRet = sRet.Replace("@@sn", cUser.sn)
        sRet = sRet.Replace("##sn", cUser.sn)

        If cUser.DisplayName = "" Then
            sRet = sRet.Replace("@@displayName ", cUser.DisplayName)
            sRet = ReplaceInTXT(sRet, "##displayName")
        End If
        sRet = sRet.Replace("@@displayName", cUser.DisplayName)
        sRet = sRet.Replace("##displayName", cUser.DisplayName)

        If cUser.Description = "" Then
            sRet = sRet.Replace("@@description ", cUser.Description)
            sRet = ReplaceInTXT(sRet, "##description")
        End If
        sRet = sRet.Replace("@@description", cUser.Description)
        sRet = sRet.Replace("##description", cUser.Description)

        If cUser.PhysicalDeliveryOfficeName = "" Then
            sRet = sRet.Replace("@@PhysicalDeliveryOfficeName ", cUser.PhysicalDeliveryOfficeName)
            sRet = ReplaceInTXT(sRet, "##PhysicalDeliveryOfficeName")
        End If
        sRet = sRet.Replace("@@PhysicalDeliveryOfficeName", cUser.PhysicalDeliveryOfficeName)
        sRet = sRet.Replace("##PhysicalDeliveryOfficeName", cUser.PhysicalDeliveryOfficeName)

        If cUser.TelephoneNumber = "" Then
            sRet = sRet.Replace("@@telephoneNumber ", cUser.TelephoneNumber)
            sRet = ReplaceInTXT(sRet, "##telephoneNumber")
        End If
        sRet = sRet.Replace("@@telephoneNumber", cUser.TelephoneNumber)
        sRet = sRet.Replace("##telephoneNumber", cUser.TelephoneNumber)

        If cUser.otherTelephone = "" Then
            sRet = sRet.Replace("@@otherTelephone ", cUser.otherTelephone)
            sRet = ReplaceInTXT(sRet, "##otherTelephone")
        End If
        sRet = sRet.Replace("@@otherTelephone", cUser.otherTelephone)
        sRet = sRet.Replace("##otherTelephone", cUser.otherTelephone)

        ' Order matters wherever one placeholder is a prefix of another. mailNickname is replaced
        ' before mail, streetAdress before st, logonWorkstations before l, departmentNumber before
        ' department, and company and cn before c; otherwise the shorter name would consume the
        ' start of the longer one.
        If cUser.MailNickName = "" Then
            sRet = sRet.Replace("@@mailNickname ", cUser.MailNickName)
            sRet = ReplaceInTXT(sRet, "##mailNickname")
        End If
        sRet = sRet.Replace("@@mailNickname", cUser.MailNickName)
        sRet = sRet.Replace("##mailNickname", cUser.MailNickName)

        If cUser.Mail = "" Then
            sRet = sRet.Replace("@@mail ", cUser.Mail)
            sRet = ReplaceInTXT(sRet, "##mail")
        End If
        sRet = sRet.Replace("@@mail", cUser.Mail)
        sRet = sRet.Replace("##mail", cUser.Mail)

        If cUser.wWWHomepage = "" Then
            sRet = sRet.Replace("@@wWWHomepage ", cUser.wWWHomepage)
            sRet = ReplaceInTXT(sRet, "##wWWHomepage")
        End If
        sRet = sRet.Replace("@@wWWHomepage", cUser.wWWHomepage)
        sRet = sRet.Replace("##wWWHomepage", cUser.wWWHomepage)

        If cUser.url = "" Then
            sRet = sRet.Replace("@@url ", cUser.url)
            sRet = ReplaceInTXT(sRet, "##url")
        End If
        sRet = sRet.Replace("@@url", cUser.url)
        sRet = sRet.Replace("##url", cUser.url)

        If cUser.streetAdress = "" Then
            sRet = sRet.Replace("@@streetAdress ", cUser.streetAdress)
            sRet = ReplaceInTXT(sRet, "##streetAdress")
        End If
        sRet = sRet.Replace("@@streetAdress", cUser.streetAdress)
        sRet = sRet.Replace("##streetAdress", cUser.streetAdress)

        If cUser.postOfficeBox = "" Then
            sRet = sRet.Replace("@@postOfficeBox ", cUser.postOfficeBox)
            sRet = ReplaceInTXT(sRet, "##postOfficeBox")
        End If
        sRet = sRet.Replace("@@postOfficeBox", cUser.postOfficeBox)
        sRet = sRet.Replace("##postOfficeBox", cUser.postOfficeBox)

        If cUser.st = "" Then
            sRet = sRet.Replace("@@st ", cUser.st)
            sRet = ReplaceInTXT(sRet, "##st")
        End If
        sRet = sRet.Replace("@@st", cUser.st)
        sRet = sRet.Replace("##st", cUser.st)

        If cUser.postalCode = "" Then
            sRet = sRet.Replace("@@postalCode ", cUser.postalCode)
            sRet = ReplaceInTXT(sRet, "##postalCode")
        End If
        sRet = sRet.Replace("@@postalCode", cUser.postalCode)
        sRet = sRet.Replace("##postalCode", cUser.postalCode)

        If cUser.CO = "" Then
            sRet = sRet.Replace("@@CO ", cUser.CO)
            sRet = ReplaceInTXT(sRet, "##CO")
        End If
        sRet = sRet.Replace("@@CO", cUser.CO)
        sRet = sRet.Replace("##CO", cUser.CO)

        If cUser.UserPrincipalName = "" Then
            sRet = sRet.Replace("@@UserPrincipalName ", cUser.UserPrincipalName)
            sRet = ReplaceInTXT(sRet, "##UserPrincipalName")
        End If
        sRet = sRet.Replace("@@UserPrincipalName", cUser.UserPrincipalName)
        sRet = sRet.Replace("##UserPrincipalName", cUser.UserPrincipalName)

        If cUser.sAMAccountName = "" Then
            sRet = sRet.Replace("@@sAMAccountName ", cUser.sAMAccountName)
            sRet = ReplaceInTXT(sRet, "##sAMAccountName")
        End If
        sRet = sRet.Replace("@@sAMAccountName", cUser.sAMAccountName)
        sRet = sRet.Replace("##sAMAccountName", cUser.sAMAccountName)

        If cUser.logonWorkstations = "" Then
            sRet = sRet.Replace("@@logonWorkstations ", cUser.logonWorkstations)
            sRet = ReplaceInTXT(sRet, "##logonWorkstations")
        End If
        sRet = sRet.Replace("@@logonWorkstations", cUser.logonWorkstations)
        sRet = sRet.Replace("##logonWorkstations", cUser.logonWorkstations)

        If cUser.l = "" Then
            sRet = sRet.Replace("@@l ", cUser.l)
            sRet = ReplaceInTXT(sRet, "##l")
        End If
        sRet = sRet.Replace("@@l", cUser.l)
        sRet = sRet.Replace("##l", cUser.l)

        If cUser.profilePath = "" Then
            sRet = sRet.Replace("@@profilePath ", cUser.profilePath)
            sRet = ReplaceInTXT(sRet, "##profilePath")
        End If
        sRet = sRet.Replace("@@profilePath", cUser.profilePath)
        sRet = sRet.Replace("##profilePath", cUser.profilePath)

        If cUser.scriptPath = "" Then
            sRet = sRet.Replace("@@scriptPath ", cUser.scriptPath)
            sRet = ReplaceInTXT(sRet, "##scriptPath")
        End If
        sRet = sRet.Replace("@@scriptPath", cUser.scriptPath)
        sRet = sRet.Replace("##scriptPath", cUser.scriptPath)

        If cUser.homeDirectory = "" Then
            sRet = sRet.Replace("@@homeDirectory ", cUser.homeDirectory)
            sRet = ReplaceInTXT(sRet, "##homeDirectory")
        End If
        sRet = sRet.Replace("@@homeDirectory", cUser.homeDirectory)
        sRet = sRet.Replace("##homeDirectory", cUser.homeDirectory)

        If cUser.homeDrive = "" Then
            sRet = sRet.Replace("@@homeDrive ", cUser.homeDrive)
            sRet = ReplaceInTXT(sRet, "##homeDrive")
        End If
        sRet = sRet.Replace("@@homeDrive", cUser.homeDrive)
        sRet = sRet.Replace("##homeDrive", cUser.homeDrive)

        If cUser.homePhone = "" Then
            sRet = sRet.Replace("@@homePhone ", cUser.homePhone)
            sRet = ReplaceInTXT(sRet, "##homePhone")
        End If
        sRet = sRet.Replace("@@homePhone", cUser.homePhone)
        sRet = sRet.Replace("##homePhone", cUser.homePhone)

        If cUser.otherHomePhone = "" Then
            sRet = sRet.Replace("@@otherHomePhone ", cUser.otherHomePhone)
            sRet = ReplaceInTXT(sRet, "##otherHomePhone")
        End If
        sRet = sRet.Replace("@@otherHomePhone", cUser.otherHomePhone)
        sRet = sRet.Replace("##otherHomePhone", cUser.otherHomePhone)

        If cUser.pager = "" Then
            sRet = sRet.Replace("@@pager ", cUser.pager)
            sRet = ReplaceInTXT(sRet, "##pager")
        End If
        sRet = sRet.Replace("@@pager", cUser.pager)
        sRet = sRet.Replace("##pager", cUser.pager)

        If cUser.otherPager = "" Then
            sRet = sRet.Replace("@@otherPager ", cUser.otherPager)
            sRet = ReplaceInTXT(sRet, "##otherPager")
        End If
        sRet = sRet.Replace("@@otherPager", cUser.otherPager)
        sRet = sRet.Replace("##otherPager", cUser.otherPager)

        If cUser.mobile = "" Then
            sRet = sRet.Replace("@@mobile ", cUser.mobile)
            sRet = ReplaceInTXT(sRet, "##mobile")
        End If
        sRet = sRet.Replace("@@mobile", cUser.mobile)
        sRet = sRet.Replace("##mobile", cUser.mobile)

        If cUser.otherMobile = "" Then
            sRet = sRet.Replace("@@otherMobile ", cUser.otherMobile)
            sRet = ReplaceInTXT(sRet, "##otherMobile")
        End If
        sRet = sRet.Replace("@@otherMobile", cUser.otherMobile)
        sRet = sRet.Replace("##otherMobile", cUser.otherMobile)

        If cUser.FacsimileTelephoneNumber = "" Then
            sRet = sRet.Replace("@@facsimileTelephoneNumber ", cUser.FacsimileTelephoneNumber)
            sRet = ReplaceInTXT(sRet, "##facsimileTelephoneNumber")
        End If
        sRet = sRet.Replace("@@facsimileTelephoneNumber", cUser.FacsimileTelephoneNumber)
        sRet = sRet.Replace("##facsimileTelephoneNumber", cUser.FacsimileTelephoneNumber)

        If cUser.otherFacsimileTelephoneNumber = "" Then
            sRet = sRet.Replace("@@otherFacsimileTelephoneNumber ", cUser.otherFacsimileTelephoneNumber)
            sRet = ReplaceInTXT(sRet, "##otherFacsimileTelephoneNumber")
        End If
        sRet = sRet.Replace("@@otherFacsimileTelephoneNumber", cUser.otherFacsimileTelephoneNumber)
        sRet = sRet.Replace("##otherFacsimileTelephoneNumber", cUser.otherFacsimileTelephoneNumber)

        If cUser.ipPhone = "" Then
            sRet = sRet.Replace("@@ipPhone ", cUser.ipPhone)
            sRet = ReplaceInTXT(sRet, "##ipPhone")
        End If
        sRet = sRet.Replace("@@ipPhone", cUser.ipPhone)
        sRet = sRet.Replace("##ipPhone", cUser.ipPhone)

        If cUser.otherIpPhone = "" Then
            sRet = sRet.Replace("@@otherIpPhone ", cUser.otherIpPhone)
            sRet = ReplaceInTXT(sRet, "##otherIpPhone")
        End If
        sRet = sRet.Replace("@@otherIpPhone", cUser.otherIpPhone)
        sRet = sRet.Replace("##otherIpPhone", cUser.otherIpPhone)

        If cUser.info = "" Then
            sRet = sRet.Replace("@@info ", cUser.info)
            sRet = ReplaceInTXT(sRet, "##info")
        End If
        sRet = sRet.Replace("@@info", cUser.info)
        sRet = sRet.Replace("##info", cUser.info)

        If cUser.title = "" Then
            sRet = sRet.Replace("@@title ", cUser.title)
            sRet = ReplaceInTXT(sRet, "##title")
        End If
        sRet = sRet.Replace("@@title", cUser.title)
        sRet = sRet.Replace("##title", cUser.title)

        If cUser.preferredLanguage = "" Then
            sRet = sRet.Replace("@@preferredLanguage ", cUser.preferredLanguage)
            sRet = ReplaceInTXT(sRet, "##preferredLanguage")
        End If
        sRet = sRet.Replace("@@preferredLanguage", cUser.preferredLanguage)
        sRet = sRet.Replace("##preferredLanguage", cUser.preferredLanguage)

        If cUser.departmentNumber = "" Then
            sRet = sRet.Replace("@@departmentNumber ", cUser.departmentNumber)
            sRet = ReplaceInTXT(sRet, "##departmentNumber")
        End If
        sRet = sRet.Replace("@@departmentNumber", cUser.departmentNumber)
        sRet = sRet.Replace("##departmentNumber", cUser.departmentNumber)

        If cUser.destinationIndicator = "" Then
            sRet = sRet.Replace("@@destinationIndicator ", cUser.destinationIndicator)
            sRet = ReplaceInTXT(sRet, "##destinationIndicator")
        End If
        sRet = sRet.Replace("@@destinationIndicator", cUser.destinationIndicator)
        sRet = sRet.Replace("##destinationIndicator", cUser.destinationIndicator)

        If cUser.department = "" Then
            sRet = sRet.Replace("@@department ", cUser.department)
            sRet = ReplaceInTXT(sRet, "##department")
        End If
        sRet = sRet.Replace("@@department", cUser.department)
        sRet = sRet.Replace("##department", cUser.department)

        If cUser.company = "" Then
            sRet = sRet.Replace("@@company ", cUser.company)
            sRet = ReplaceInTXT(sRet, "##company")
        End If
        sRet = sRet.Replace("@@company", cUser.company)
        sRet = sRet.Replace("##company", cUser.company)

        If cUser.manager = "" Then
            sRet = sRet.Replace("@@manager ", cUser.manager)
            sRet = ReplaceInTXT(sRet, "##manager")
        End If
        sRet = sRet.Replace("@@manager", cUser.manager)
        sRet = sRet.Replace("##manager", cUser.manager)

        If cUser.cn = "" Then
            sRet = sRet.Replace("@@cn ", cUser.cn)
            sRet = ReplaceInTXT(sRet, "##cn")
        End If
        sRet = sRet.Replace("@@cn", cUser.cn)
        sRet = sRet.Replace("##cn", cUser.cn)

        ' The inline form is @@c in lower case, while the line form is ##C in upper case.
        If cUser.C = "" Then
            sRet = sRet.Replace("@@c ", cUser.C)
            sRet = ReplaceInTXT(sRet, "##C")
        End If
        sRet = sRet.Replace("@@c", cUser.C)
        sRet = sRet.Replace("##C", cUser.C)

        If cUser.DistinguishedName = "" Then
            sRet = sRet.Replace("@@distinguishedName ", cUser.DistinguishedName)
            sRet = ReplaceInTXT(sRet, "##distinguishedName")
        End If
        sRet = sRet.Replace("@@distinguishedName", cUser.DistinguishedName)
        sRet = sRet.Replace("##distinguishedName", cUser.DistinguishedName)

        If cUser.personalTitle = "" Then
            sRet = sRet.Replace("@@personalTitle ", cUser.personalTitle)
            sRet = ReplaceInTXT(sRet, "##personalTitle")
        End If
        sRet = sRet.Replace("@@personalTitle", cUser.personalTitle)
        sRet = sRet.Replace("##personalTitle", cUser.personalTitle)


        If cUser.extensionName = "" Then
            sRet = sRet.Replace("@@extensionName ", cUser.extensionName)
            sRet = ReplaceInTXT(sRet, "##extensionName")
        End If
        sRet = sRet.Replace("@@extensionName", cUser.extensionName)
        sRet = sRet.Replace("##extensionName", cUser.extensionName)



        ' Runs from 30 down to 1, so xData1 is handled after xData10 to xData19 and cannot consume
        ' their first characters. For the same reason, the x0 to x2 sub-fields of slots 2 to 5 are
        ' handled before the plain slot name.
        For xDataI As Integer = 30 To 1 Step -1

            ' When the slot is empty, its placeholders are cleared: @@xDataN with a trailing space
            ' loses the space, lines holding ##xDataN are removed, and ReplaceHashNumber drops
            ' #1xDataN or #2xDataN together with the word or words before it.
            If cUser(xDataI) = "" Then
                Select Case xDataI
                    Case 2 To 5
                        ' Slots 2 to 5 can hold three ;-separated sub-fields, addressed as
                        ' xDataNx0 to xDataNx2. ReDim Preserve pads the split to three entries,
                        ' and the loop below turns the padding into empty strings.
                        Dim myxDataValue() As String = cUser(xDataI).Split(";")
                        ReDim Preserve myxDataValue(2)
                        For i As Integer = 0 To myxDataValue.Length - 1
                            If myxDataValue(i) Is Nothing Then
                                myxDataValue(i) = String.Empty
                            End If
                        Next

                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x2 ", myxDataValue(2))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x2")
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x2", mySettings)
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x2", myxDataValue(2))

                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x1 ", myxDataValue(1))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x1")
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x1", mySettings)
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x1", myxDataValue(1))

                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x0 ", myxDataValue(0))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x0")
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x0", mySettings)
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x0", myxDataValue(0))


                End Select
                sRet = sRet.Replace("@@xData" & xDataI.ToString & " ", cUser(xDataI))
                sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString)
                If Not sRet Is Nothing Then
                    sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString, mySettings)
                End If
            End If
            ' This part runs whether or not the slot is empty. Each empty sub-field loses its
            ' spaced @@ form and the lines holding its ## form, ReplaceHashNumber is applied to
            ' each sub-field token, and the @@ form is filled with the sub-field value. For xData3
            ' = a;;c, lines with ##xData3x1 are removed, while @@xData3x0 and @@xData3x2 become a
            ' and c.
            Select Case xDataI
                Case 2 To 5
                    Dim myxDataValue() As String = cUser(xDataI).Split(";")
                    ReDim Preserve myxDataValue(2)
                    For i As Integer = 0 To myxDataValue.Length - 1
                        If myxDataValue(i) Is Nothing Then
                            myxDataValue(i) = String.Empty
                        End If
                    Next

                    If String.IsNullOrEmpty(myxDataValue(2)) Then
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x2 ", myxDataValue(2))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x2")
                    End If

                    If Not sRet Is Nothing Then
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x2", mySettings)
                    End If
                    sRet = sRet.Replace("@@xData" & xDataI.ToString & "x2", myxDataValue(2))

                    If String.IsNullOrEmpty(myxDataValue(1)) Then
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x1 ", myxDataValue(1))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x1")
                    End If
                    If Not sRet Is Nothing Then
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x1", mySettings)
                    End If
                    sRet = sRet.Replace("@@xData" & xDataI.ToString & "x1", myxDataValue(1))

                    If String.IsNullOrEmpty(myxDataValue(0)) Then
                        sRet = sRet.Replace("@@xData" & xDataI.ToString & "x0 ", myxDataValue(0))
                        sRet = ReplaceInTXT(sRet, "##xData" & xDataI.ToString & "x0")
                    End If
                    If Not sRet Is Nothing Then
                        sRet = ReplaceHashNumber(sRet, "xData" & xDataI.ToString & "x0", mySettings)
                    End If
                    sRet = sRet.Replace("@@xData" & xDataI.ToString & "x0", myxDataValue(0))

            End Select

            ' The remaining @@xDataN and ##xDataN forms, and any #1 and #2 forms that
            ' ReplaceHashNumber did not remove, are filled with the slot's value.
            sRet = sRet.Replace("@@xData" & xDataI.ToString, cUser(xDataI))
            sRet = sRet.Replace("##xData" & xDataI.ToString, cUser(xDataI))
            sRet = sRet.Replace("#1xData" & xDataI.ToString, cUser(xDataI))
            sRet = sRet.Replace("#2xData" & xDataI.ToString, cUser(xDataI))
        Next

        ' Ensures callers always receive a string rather than Nothing.
        If sRet Is Nothing Then sRet = ""
        Return sRet
    End Function

    ''' <summary>
    ''' Removes every line of plain text that contains str_Var, together with one adjacent line
    ''' break, and loops until the token no longer occurs. Text without a system newline is returned
    ''' as it is, so a single-line value never loses its only line. Lines are split at CR LF. For
    ''' the three lines A, B ##x C and D with token ##x, the result is the two lines A and D.
    ''' </summary>
    Public Shared Function ReplaceInTXT(str_Source As String, str_Var As String) As String
        Const sReplaceEnd As String = Chr(13) & Chr(10)
        Try
            If FreeDemo = True Then
                Return str_Source
            ElseIf str_Source Is Nothing Then
                Return str_Source
            ElseIf str_Source.IndexOf(System.Environment.NewLine) = -1 Then
                Return str_Source
            End If
            Do While InStr(str_Source, str_Var) > 0
                Dim i1, i2 As Integer
                Dim str1 As String
                ' i1 is the zero-based offset of the token. i2 is the one-based position of the CR
                ' LF that ends its line, or one past the end when the token is on the last line.
                i1 = InStr(str_Source, str_Var) - 1
                If i1 = 0 Then
                    i2 = InStr(1, str_Source, sReplaceEnd)
                Else
                    i2 = InStr(i1, str_Source, sReplaceEnd)
                End If
                If i2 = 0 Then i2 = Len(str_Source) + 1

                str1 = str_Source
                str_Source = Left(str1, i1)
                'check if in same line
                Dim i4 As Integer
                ' Reversing the text before the token and searching for LF CR finds the line break
                ' that starts the token's line; i4 is its distance back.
                Dim s2 As String = StrReverse(str_Source)

                i4 = InStr(s2, "" & vbLf & vbCr)

                ' No earlier break means the token is on the first line, so everything up to and
                ' including the break after it is dropped.
                If i4 = 0 Then
                    'Delete Line only
                    str_Source = Mid(str1, i2 + 2)
                Else
                    ' Otherwise the cut starts at the CR of the preceding break and resumes at the
                    ' break that ends the line, so one break remains between the neighbours.
                    ' Tracing A CR LF B ##x C CR LF D gives i1 5, i2 11 and i4 3, so the cut
                    ' starts at 1 and the result is A CR LF D.
                    i1 = i1 - i4 - 1
                    str_Source = Left(str1, i1) & "" & Mid(str1, i2 + 0)
                End If

            Loop
            Return str_Source

        Catch ex As Exception
            Return str_Source
        End Try

    End Function

    ''' <summary>
    ''' Removes the first #1str_Var token together with the one word before it, and the first
    ''' #2str_Var token with the two words before it; words are counted by single spaces. For Call
    ''' Mobile: #1xData7 the result is Call followed by a space. When INI_Replace2 is set,
    ''' ReplaceHashNumberToSearchValue cuts back to a configured divider instead. Tokens left over
    ''' are later filled with the value by ReplaceTxTVariable.
    ''' </summary>
    Public Shared Function ReplaceHashNumber(str_Source As String, str_Var As String, ByVal mySettings As clsCISignSettings) As String
        Try
            If String.IsNullOrEmpty(str_Source) Then
                Return str_Source
            End If
            If String.IsNullOrEmpty(str_Var) Then
                If Debugmode = True Then Log.Debug("ReplaceHashNumberInHTM Exit while str_var is empty")
                Return str_Source
            End If

            If Not mySettings Is Nothing Then
                If Not String.IsNullOrEmpty(mySettings.INI_Replace2) Then
                    Return ReplaceHashNumberToSearchValue(str_Source, str_Var, mySettings)
                End If
            End If

            Try
                ' The early exit tests for the bare name, so text holding xData7 but no #1 or #2
                ' token still enters the loop below, which then finds nothing.
                If str_Source.IndexOf(str_Var, StringComparison.Ordinal) = -1 Then
                    Return str_Source
                End If
            Catch ex As Exception
                If Debugmode = True Then
                    Log.Debug("ReplaceHashNumberInHTM ex: " & ex.ToString & Environment.NewLine & "<" & str_Source & "><" & str_Var & ">")
                End If
                Return str_Source
            End Try

            If Debugmode = True Then Log.Debug("ReplaceHashNumberInHTM Var found: " & str_Var)
            Dim str1, str2 As String
            str1 = String.Empty
            str2 = String.Empty
            Dim idivide As Integer
            idivide = 0
            For i As Integer = 1 To 2

                Dim sSearchStr As String = "#" & i.ToString & str_Var
                Dim ipos As Integer = str_Source.IndexOf(sSearchStr, StringComparison.Ordinal)

                If ipos > -1 Then
                    str1 = str_Source.Substring(0, ipos)
                    str2 = str_Source.Substring(ipos)

                    Dim ilengthofLeft As Integer
                    Dim iCutPos As Integer = 0
                    idivide = 0

                    ' Walking back from the token, the (i+1)-th space marks the cut. The space
                    ' right before the token is the first, so #1 removes one word and #2 removes
                    ' two. With fewer spaces, iCutPos stays 0 and all text before the token is
                    ' removed, across lines too.
                    For i2 As Integer = str1.Length - 1 To 0 Step -1
                        If str1.Substring(i2, 1) = " " Then
                            idivide += 1
                            If idivide = i + 1 Then
                                iCutPos = i2 + 1
                                Exit For
                            End If
                        End If
                    Next

                    ilengthofLeft = ipos - iCutPos

                    ' ipos - ilengthofLeft equals iCutPos, so str1 keeps the text up to the cut,
                    ' and str2 resumes right after the token.
                    str1 = str1.Substring(0, ipos - ilengthofLeft)
                    str2 = str2.Substring(sSearchStr.Length)
                    str_Source = str1 & str2

                End If
            Next


            Return str_Source
        Catch ex As Exception
            Try
                Log.Debug("ReplaceHashNumberInHTM ERROR: " & ex.Message & Environment.NewLine & Environment.NewLine & str_Var & Environment.NewLine & Environment.NewLine & str_Source, EventLogEntryType.Error)
                Return str_Source
            Catch ex2 As Exception
                Log.Debug("ReplaceHashNumberInHTM ERROR EX1: " & ex2.Message, EventLogEntryType.Error)
                Return str_Source
            End Try

        End Try
    End Function

    ''' <summary>
    ''' Variant of ReplaceHashNumber used when INI_Replace2 is set. For #1 and #2 alike, it removes
    ''' the token and everything back to and including the nearest INI_Replace2 character before it.
    ''' With | as divider, Fax|Mobile: #1xData7 end becomes Fax end. The divider is compared one
    ''' character at a time, so only a one-character setting can match; with no match, all text
    ''' before the token is removed.
    ''' </summary>
    Private Shared Function ReplaceHashNumberToSearchValue(str_Source As String, str_Var As String, ByVal mySettings As clsCISignSettings) As String
        If mySettings Is Nothing Then
            If Debugmode = True Then Log.Debug("ReplaceHashNumberToSearchValue Settings are nothing!", EventLogEntryType.Error)
            Return str_Source
        End If
        Try
            If str_Source.IndexOf(str_Var, StringComparison.Ordinal) = -1 Then
                If Debugmode = True Then Log.Debug("ReplaceHashNumberToSearchValue Var not found: " & str_Var)
                Return str_Source
            End If

            Dim str1, str2 As String
            str1 = String.Empty
            str2 = String.Empty
            Dim idivide As Integer
            idivide = 0
            For i As Integer = 1 To 2

                Dim sSearchStr As String = "#" & i.ToString & str_Var
                Dim ipos As Integer = str_Source.IndexOf(sSearchStr, StringComparison.Ordinal)

                If ipos > -1 Then
                    str1 = str_Source.Substring(0, ipos)
                    str2 = str_Source.Substring(ipos)

                    Dim ilengthofLeft As Integer
                    Dim iCutPos As Integer = 0
                    idivide = 0

                    For i2 As Integer = str1.Length - 1 To 0 Step -1
                        If str1.Substring(i2, 1) = mySettings.INI_Replace2 Then
                            idivide += 1
                            If idivide = 1 Then
                                iCutPos = i2
                                Exit For
                            End If
                        End If
                    Next

                    ilengthofLeft = ipos - iCutPos

                    str1 = str1.Substring(0, ipos - ilengthofLeft)
                    str2 = str2.Substring(sSearchStr.Length)
                    str_Source = str1 & str2

                End If
            Next
            Return str_Source
        Catch ex As Exception
            Log.Debug("ReplaceHashNumberToSearchValue ERROR: " & ex.Message, EventLogEntryType.Error)
            Return str_Source

        End Try
    End Function

    Public Shared Function ReplaceFillVarInTXT(str_Source As String) As String
        Try
            Do While InStr(str_Source, "@@Fill(") > 0
                Dim i1, i2, i3 As Integer, str1, str2 As String
                i1 = InStr(str_Source, "@@Fill(")
                i2 = InStr(i1, str_Source, ")")
                Dim MyADHmi As Integer = System.Convert.ToInt32(Mid(str_Source, i1 + 7, i2 - i1 - 7))
                str1 = str_Source
                str_Source = Left(str1, i1 - 1)
                'check if in same line
                i3 = InStr(StrReverse(str_Source), vbLf & vbCr)
                If i3 = 0 Then
                    i3 = i1
                End If
                str2 = Left(str1, i1 - 1)
                For i4 As Integer = i3 To MyADHmi
                    str2 = str2 & " "
                Next
                str2 = str2 & Mid(str1, i2 + 1)
                str_Source = str2
            Loop
            Return str_Source
        Catch ex As Exception
            Return str_Source
        End Try
    End Function


    ''' <summary>
    ''' Selects the line-removal routine that matches the format of str_source.
    ''' </summary>
    Public Shared Function ReplaceByType(ByVal myExtension As myFormat, str_source As String, str_Var As String) As String
        Select Case myExtension
            Case myFormat.htm
                Return ReplaceInHTM(str_source, str_Var)
            Case myFormat.rtf
                Return ReplaceInRTF(str_source, str_Var)
            Case myFormat.txt
                Return ReplaceInTXT(str_source, str_Var)
            Case Else
                Return str_source
        End Select
    End Function

    ''' <summary>
    ''' Removes the visual line of HTML that contains str_Var, from the &lt;br&gt; or &lt;hr&gt;
    ''' before it to the &lt;br&gt; after it, keeping one break. For A&lt;br&gt;Tel ##x&lt;br&gt;B
    ''' the result is A&lt;br /&gt;B. The variants &lt;br /&gt; and &lt;br/&gt; are normalised to
    ''' &lt;br&gt; for searching, and after a removal every &lt;br&gt; is written back as &lt;br
    ''' /&gt;. A nearer &lt;hr&gt; ahead is kept rather than removed. Loops until the token is gone.
    ''' </summary>
    Public Shared Function ReplaceInHTM(str_Source As String, str_Var As String) As String

        Try
            If FreeDemo = True Then
                Return str_Source
            End If
            Do While InStr(str_Source, str_Var) > 0
                Dim i1, i2, i3, i4, iT As Integer, str1, str2, str3 As String
                'Make alternate <br> possible
                str_Source = str_Source.Replace("<br />", "<br>")
                str_Source = str_Source.Replace("<br/>", "<br>")

                i1 = InStr(str_Source, str_Var) - 1
                If i1 = -1 Then
                    If Debugmode = True Then Log.Debug("ReplaceInHTM Not found - EXIT " & str_Var)
                    Return str_Source
                End If
                i2 = InStr(i1, str_Source, "<br>")
                iT = InStr(i1, str_Source, "<hr>")
                If iT > 0 Then
                    If iT < i2 Then
                        i2 = iT
                        i2 = i2 - 4
                    End If
                End If
                If i2 > 0 Then
                    i2 = i2 + 4
                End If

                ' Table cells bound the removal: the cut stops before a following </td>, and if a
                ' <td opening is nearer behind than the previous break, nothing before the token
                ' is removed. Any text containing <!-- <br in lower case turns both limits off.
                Dim bNotRemoveTD As Boolean = False
                If str_Source.ToLower.IndexOf("<!-- <br") > -1 Then
                    bNotRemoveTD = True
                End If

                If bNotRemoveTD = False Then
                    'Dont delete while insert in <td>
                    iT = InStr(i1, str_Source, "</td>")
                    If iT > 0 Then
                        If iT < i2 Then
                            i2 = iT
                            i2 = i2 + 0
                        End If
                    End If
                End If

                str1 = str_Source
                str_Source = Left(str1, i1)
                str2 = StrReverse(str_Source)
                i3 = InStr(str2, ">rb<")
                i4 = InStr(str2, ">rh<")
                If i4 > 0 Then
                    If i4 < i3 Then
                        i3 = i4
                    End If
                End If
                If bNotRemoveTD = False Then
                    'Dont delete while insert in <td>
                    iT = InStr(str2, "dt<")
                    If iT > 0 Then
                        If iT <= i3 Then
                            i3 = 0
                        End If
                    End If
                End If

                ' With no break ahead, the tail starts right after the token, so only the token is
                ' removed on that side.
                If i2 = 0 Then i2 = i1 + Len(str_Var) + 1
                If i3 = 0 Then
                    str2 = Mid(str1, i2)
                    str_Source = str_Source & str2
                    str_Source = str_Source.Replace("<br>", "<br />")
                Else
                    ' i1 - i3 + 1 ends the kept head just after the preceding <br>, and the tail
                    ' starts after the following <br>, so one break separates the neighbours. In
                    ' the example, i1 9, i2 17 and i3 5 keep A<br> and resume at B.
                    i1 = i1 - i3 + 1
                    str2 = Left(str1, i1)
                    str3 = Mid(str1, i2)
                    str2 = str2 & str3
                    str2 = str2.Replace("<br>", "<br />")
                    str_Source = str2
                End If
            Loop
            Return str_Source
        Catch ex As Exception
            Return str_Source

        End Try
    End Function

    ''' <summary>
    ''' Same idea for RTF: removes the text from the \line before str_Var up to the \line after it,
    ''' which is kept, so A\line X ##v\line B becomes A\line B. A \cell ahead that is nearer than
    ''' the next \line bounds the cut, and an \intbl nearer behind than the previous \line keeps the
    ''' text before the token. The loop stops after 19 removals, logs an error and returns what it
    ''' has.
    ''' </summary>
    Public Shared Function ReplaceInRTF(str_Source As String, str_Var As String) As String
        Try
            Dim str_newLine As String = "\line"
            If FreeDemo = True Then
                Return str_Source
            End If
            Dim str2, str3 As String
            Dim ii As Integer = 0
            Do
                ii = ii + 1
                If ii = 20 Then
                    Log.Debug("ReplaceInRTF ERROR EXIT after 20 LOOPS: " & str_Var, EventLogEntryType.Error)
                    Return str_Source
                End If
                If InStr(str_Source, str_Var) <= 0 Then
                    Exit Do
                End If
                Dim i1, i2, i3, i4 As Integer

                i1 = InStr(str_Source, str_Var) - 1

                i2 = InStr(i1, str_Source, str_newLine)
                i4 = InStr(i1, str_Source, "\cell")
                If i4 > 0 Then
                    If i4 < i2 Then
                        i2 = i4
                        i2 = i2
                    End If
                End If
                Dim str1 As String
                str1 = str_Source
                str_Source = Left(str1, i1)
                str2 = StrReverse(str_Source)
                i3 = InStr(str2, StrReverse(str_newLine))
                Dim iNotDeleteIMG = InStr(str2, "lbtni\")
                If iNotDeleteIMG > 0 Then
                    If iNotDeleteIMG <= i3 Then
                        i3 = 0
                    End If
                End If

                ' No previous \line in reach: the head before the token is kept, and the tail
                ' starts after the following five-character \line or \cell. With neither ahead,
                ' the default i2 makes Mid start right after the token.
                If i3 = 0 Then
                    If i2 = 0 Then i2 = i1 + Len(str_Var) + 1 - str_newLine.Length
                    str3 = Mid(str1, i2 + str_newLine.Length)

                    str3 = str_Source & str3
                    str_Source = str3
                Else
                    If i2 = 0 Then i2 = i1 + Len(str_Var) + 1
                    ' i1 - i3 - 4 ends the head just before the previous \line. In the example, i1
                    ' 9, i2 13 and i3 4 give 1, keeping A and resuming at \line B.
                    i1 = i1 - i3 - 4
                    str3 = Left(str1, i1)
                    str3 = str3 & Mid(str1, i2)
                    str_Source = str3
                End If
            Loop
            Return str_Source
        Catch ex As Exception
            Return str_Source

        End Try
    End Function
    ''' <summary>
    ''' Adds groups to cUser.MemberOf from INI_4_DefAutoGroup entries. Field 0 is the condition,
    ''' field 1 holds search values joined by |, field 2 is the group added when any value matches,
    ''' field 3 the group added when none does, and field 4 an optional selector that must hold
    ''' (default *, with a &lt;&gt; prefix negating it). A group already present, compared
    ''' case-insensitively, is not added again. Any exception, such as an entry with fewer than four
    ''' fields, is logged and ends the pass with the user as modified so far.
    ''' </summary>
    Public Shared Function AutoAddGroupAtRuntime(cUser As CIUser, ByVal mySettings As clsCISignSettings) As CIUser
        Try
            Dim myUsergroup As List(Of String) = cUser.MemberOf
            ' The lower-cased copy is taken once, before the loop, so a group added by one entry
            ' is not seen by the duplicate check of a later entry in the same call.
            Dim myUsergroupChanged As List(Of String) = myUsergroup.ConvertAll(Function(low As String) low.ToLowerInvariant)
            For i As Integer = 0 To mySettings.INI_4_DefAutoGroup.Count - 1
                If Not mySettings.INI_4_DefAutoGroup(i) Is Nothing Then
                    Dim a As String() = mySettings.INI_4_DefAutoGroup(i).Split(";")
                    If a.Length > 4 Then
                        If String.IsNullOrEmpty(a(4)) Then
                            a(4) = "*"
                        End If
                    End If
                    If Not String.IsNullOrEmpty(a(0)) Then
                        Dim sSearchValue As String() = a(1).Split("|")

                        Dim isSearchedValue As Boolean = False
                        ' bNext is only ever True, so every search value is tested and one match
                        ' is enough.
                        Dim bNext As Boolean = True
                        For i2 As Integer = 0 To sSearchValue.Length - 1
                            If bNext = False Then
                                isSearchedValue = False
                                Exit For
                            End If
                            sSearchValue(i2) = sSearchValue(i2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                            sSearchValue(i2) = ReplaceTxTVariable(sSearchValue(i2), cUser, mySettings)
                            sSearchValue(i2) = ClearPathVariables(sSearchValue(i2))
                            ' Each value is decoded and expanded with user placeholders and path
                            ' variables first, so a FileExist= condition can name a path built
                            ' from %appdata%. For FileExist= and FileNotExist=, the text after =
                            ' is ignored and the path comes from field 1; both prefixes are
                            ' case-sensitive. Any other condition is a variable name, checked by
                            ' DidValueHaveSearchValue.
                            If a(0).StartsWith("FileExist=") Then
                                If IO.File.Exists(sSearchValue(i2)) Then
                                    isSearchedValue = True
                                End If
                            ElseIf a(0).StartsWith("FileNotExist=") Then
                                If IO.File.Exists(sSearchValue(i2)) = False Then
                                    isSearchedValue = True
                                End If
                            Else
                                If DidValueHaveSearchValue(a(0), sSearchValue(i2), cUser) Then
                                    isSearchedValue = True
                                End If
                            End If
                            If Debugmode = True Then Log.Trace("AutoAddGroupAtRuntime IsSearchedValue: " & isSearchedValue.ToString & " --- " & a(0) & " --- " & sSearchValue(i2))
                        Next

                        If isSearchedValue = True Then
                            Dim bUserisInGroup As Boolean = True
                            ' Without a fifth field, the selector check is skipped and the group
                            ' is added.
                            If Not a.Length <= 4 Then
                                If Not String.IsNullOrEmpty(a(4)) Then
                                    If a(4).StartsWith("<>") Then
                                        bUserisInGroup = FoundUserInGroup(a(4).Substring(2), cUser, mySettings)
                                        If bUserisInGroup = True Then
                                            bUserisInGroup = False
                                        Else
                                            bUserisInGroup = True
                                        End If
                                    Else
                                        bUserisInGroup = FoundUserInGroup(a(4), cUser, mySettings)
                                    End If
                                End If
                            End If
                            If bUserisInGroup = True Then
                                If Not String.IsNullOrEmpty(a(2)) Then
                                    If Not myUsergroupChanged.Contains(a(2).ToLower) Then
                                        cUser.MemberOf.Add(a(2))
                                        If Debugmode = True Then Log.Debug("AutoAddGroupAtRuntime UserGroup added (FOUND): " & a(2), EventLogEntryType.Information)
                                    Else
                                        If Debugmode = True Then Log.Debug("AutoAddGroupAtRuntime UserGroup - User was already in Group (FOUND): " & a(2), EventLogEntryType.Information)
                                    End If
                                End If
                            Else
                                If Debugmode = True Then Log.Trace("AutoAddGroupAtRuntime UserGroup NOT added while User not in given Group." & a(4))
                            End If
                        Else
                            If Not String.IsNullOrEmpty(a(3)) Then
                                Dim bUserisInGroup As Boolean = True
                                If a.Length > 4 Then
                                    If Not String.IsNullOrEmpty(a(4)) Then
                                        If a(4).StartsWith("<>") Then
                                            bUserisInGroup = Not FoundUserInGroup(a(4).Substring(2), cUser, mySettings)
                                        Else
                                            bUserisInGroup = FoundUserInGroup(a(4), cUser, mySettings)
                                        End If
                                    End If
                                End If
                                If bUserisInGroup = True Then
                                    If Not myUsergroupChanged.Contains(a(3).ToLower) Then
                                        cUser.MemberOf.Add(a(3))
                                        If Debugmode = True Then Log.Debug("AutoAddGroupAtRuntime UserGroup added (NOTFOUND): " & a(3), EventLogEntryType.Information)
                                    Else
                                        If Debugmode = True Then Log.Debug("AutoAddGroupAtRuntime UserGroup - User was already in Group (NOTFOUND): " & a(3), EventLogEntryType.Information)
                                    End If
                                Else
                                    If Debugmode = True Then Log.Trace("AutoAddGroupAtRuntime UserGroup NOT added while User not in given Group." & a(4))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Return cUser
        Catch ex As Exception
            Log.Error("ERROR AutoAddGroupAtRuntime: " & ex.ToString)
            Return cUser
        End Try

    End Function

    ''' <summary>
    ''' Expands a fixed set of lower-case %name% tokens to folders and environment values. Matching
    ''' is case-sensitive, so %AppData% stays as written. An undefined environment variable expands
    ''' to an empty string.
    ''' </summary>
    Public Shared Function ClearPathVariables(sVal As String) As String
        sVal = sVal.Replace("%localappdata%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData))
        sVal = sVal.Replace("%appdata%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData))
        ' The slash conversion is chained onto the whole string, so every backslash present at
        ' this point becomes /, whether or not %appdataweb% occurred. Tokens expanded afterwards
        ' still insert backslashes.
        sVal = sVal.Replace("%appdataweb%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)).Replace("\", "/")
        sVal = sVal.Replace("%logonserver%", Environ("logonserver"))
        sVal = sVal.Replace("%temp%", Environ("temp"))
        sVal = sVal.Replace("%programfiles(x86)%", Environ("programfiles(x86)"))
        sVal = sVal.Replace("%programfiles%", Environ("programfiles"))
        Return sVal
    End Function

    ''' <summary>
    ''' $hasvalue and $hasnovalue test whether the variable is non-blank or blank after trimming.
    ''' Any other value is a case-insensitive substring test, so an empty search value matches every
    ''' variable. Unknown names read as empty.
    ''' </summary>
    Private Shared Function DidValueHaveSearchValue(VarName As String, VarValue As String, cUser As CIUser) As Boolean
        Dim myVarValue As String = GetValue(VarName, cUser, String.Empty)
        If VarValue.ToLower = "$hasvalue" Then
            If myVarValue.Trim.Length > 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf VarValue.ToLower = "$hasnovalue" Then
            If myVarValue.Trim.Length = 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf myVarValue.ToLower.Contains(VarValue.ToLower) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Rewrites user attributes from INI_5_DefReplaceInVariables entries. Field 0 is a variable
    ''' name as GetValue knows it, field 1 the search text or a command, field 2 the replacement,
    ''' and field 3 the selector, where empty means *. Field 1 is expanded with placeholders before
    ''' it is compared with [tolower], [toupper], [fillvariable] and [firstchartoupper]. Otherwise
    ''' field 2 must be non-empty and is either regex(pattern,replacement) or a plain replacement.
    ''' Entries apply in order, so later entries see earlier changes.
    ''' </summary>
    Public Shared Function ReplaceInVariable(cUser As CIUser, ByVal mySettings As clsCISignSettings) As CIUser
        For i As Integer = 0 To mySettings.INI_5_DefReplaceInVariables.Count - 1
            If Not mySettings.INI_5_DefReplaceInVariables(i) Is Nothing Then
                Dim a As String() = mySettings.INI_5_DefReplaceInVariables(i).Split(";")
                Dim myVar As String = a(0)
                ' Only [space] is decoded here, not [semicolon].
                Dim sFor As String = a(1).Replace("[space]", " ")
                Dim sTo As String = a(2).Replace("[space]", " ")
                If String.IsNullOrEmpty(a(3)) Then
                    a(3) = "*"
                End If
                Dim bUserisInGroup As Boolean = False
                If a(3).ToLower.StartsWith("$user=") Then
                    Dim myTXTuser As String = a(3).Substring(6)
                    If Debugmode = True Then Log.Debug("ReplaceInVariable User compare with: " & myTXTuser.ToLower, EventLogEntryType.Information)
                    If myTXTuser.Contains("@") Then
                        If cUser.Mail.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceInVariable User match: " & myTXTuser & " --- " & cUser.Mail.ToLower)

                            bUserisInGroup = True
                        End If
                    Else
                        If cUser.sAMAccountName.ToLower = myTXTuser.ToLower Then
                            If Debugmode = True Then Log.Debug("ReplaceInVariable User match: " & myTXTuser & " --- " & cUser.sAMAccountName.ToLower)
                            bUserisInGroup = True
                        End If
                    End If
                ElseIf FoundUserInGroup(a(3), cUser, mySettings) Then
                    bUserisInGroup = True
                End If
                If bUserisInGroup = True Then
                    Dim bCorrect As Boolean = True
                    If String.IsNullOrEmpty(myVar) Then
                        bCorrect = False
                    End If
                    If String.IsNullOrEmpty(sFor) Then
                        bCorrect = False
                    End If
                    sFor = ReplaceTxTVariable(sFor, cUser, mySettings)
                    If sFor.ToLower = "[tolower]" Then
                        'Change all to lower
                        cUser = ReplaceValueToLower(myVar, cUser)
                    ElseIf sFor.ToLower = "[toupper]" Then
                        cUser = ReplaceValueToUpper(myVar, cUser)
                    Else
                        ' [fillvariable] sets the variable to field 2 after placeholder expansion,
                        ' so it can combine other attributes, for example ##givenName ##sn.
                        If sFor.ToLower = "[fillvariable]" Then
                            sTo = ReplaceTxTVariable(sTo, cUser, mySettings)
                            cUser = ReplaceValueInVariable(myVar, "", sTo, cUser)
                        ElseIf sFor.ToLower = "[firstchartoupper]" Then
                            Try
                                cUser = ReplaceValueFirstCharToUpper(myVar, cUser)
                            Catch ex As Exception
                                Log.Error(String.Format("ERROR ReplaceValueFirstCharToUpper - {0}", ex.Message))
                            End Try
                        ElseIf String.IsNullOrEmpty(sTo) = True Then
                            bCorrect = False
                        End If
                        ' The [fillvariable] and [firstchartoupper] branches also reach this
                        ' check, so the plain replacement at the end then runs with the command
                        ' text as its search text.
                        If bCorrect = False Then
                            Log.Error(String.Format("ERROR ReplaceInVariable - myVar: {0} sFor {1} sTo {2}", myVar, sFor, sTo))
                        ElseIf sTo.ToLower.StartsWith("regex(") = True Then
                            Try
                                ' The text between regex( and the final character is split at its
                                ' last comma: for regex(a,b|c,x) the pattern is a,b|c and the
                                ' replacement is x. The pattern may therefore contain commas, but
                                ' the replacement may not. The last character is dropped as the
                                ' closing parenthesis.
                                Dim vars As String = sTo.Substring(6)
                                vars = vars.Substring(0, vars.Length - 1)
                                Dim Pattern As String = String.Empty
                                Pattern = vars.Substring(0, vars.LastIndexOf(","))
                                Dim Replacement As String = vars.Substring(vars.LastIndexOf(",") + 1)
                                Dim _Pattern As String = Pattern
                                Dim _Replacement As String = Replacement
                                If Debugmode = True Then Log.Debug(String.Format("ReplacebyRegexInVariable - myVar: {0} Pattern {1} Replacement {2}", myVar, _Pattern, _Replacement), EventLogEntryType.Information)
                                cUser = ReplacebyRegexInVariable(myVar, _Pattern, _Replacement, cUser)
                            Catch ex As Exception
                                If Debugmode = True Then Log.Debug(String.Format("Regex ex:" & ex.Message), EventLogEntryType.Information)
                            End Try
                        Else
                            If Debugmode = True Then Log.Debug(String.Format("ReplaceInVariable - myVar: {0} sFor {1} sTo {2}", myVar, sFor, sTo), EventLogEntryType.Information)
                            cUser = ReplaceValueInVariable(myVar, sFor, sTo, cUser)
                        End If
                    End If
                End If
            End If
        Next
        Return cUser
    End Function

    ''' <summary>
    ''' An invalid pattern throws inside Regex.Replace; the error is logged and the attribute keeps
    ''' its value.
    ''' </summary>
    Private Shared Function ReplacebyRegexInVariable(VarName As String, Pattern As String, Replacement As String, cUser As CIUser) As CIUser
        Try
            Dim myUserValue As String = GetValue(VarName, cUser, String.Empty)
            SetValue(VarName, Regex.Replace(myUserValue, Pattern, Replacement), cUser)
        Catch ex As Exception
            [Log].Error("Error in ReplacebyRegexInVariable: " & ex.Message)
        End Try
        Return cUser
    End Function
    ''' <summary>
    ''' An empty sFor sets the variable to STo outright, which is the path [fillvariable] takes.
    ''' Otherwise every ordinal, case-sensitive occurrence of sFor in the current value is replaced.
    ''' </summary>
    Private Shared Function ReplaceValueInVariable(VarName As String, sFor As String, STo As String, cUser As CIUser) As CIUser
        Try
            If Not [String].IsNullOrEmpty(sFor) Then
                Dim myUserValue As String = GetValue(VarName, cUser, String.Empty)
                SetValue(VarName, myUserValue.Replace(sFor, STo), cUser)
            Else
                GetValue(VarName, cUser, String.Empty)
                SetValue(VarName, STo, cUser)
            End If
        Catch ex As Exception
            [Log].Error("Error in ReplacValueInVariable: " & ex.Message)
        End Try
        Return cUser
    End Function

    ''' <summary>
    ''' ToUpper uses the current culture.
    ''' </summary>
    Private Shared Function ReplaceValueToUpper(VarName As String, cUser As CIUser) As CIUser
        Dim myUserValue As String = GetValue(VarName, cUser, String.Empty)
        SetValue(VarName, myUserValue.ToUpper, cUser)
        Return cUser
    End Function

    Private Shared Function ReplaceValueFirstCharToUpper(VarName As String, cUser As CIUser) As CIUser
        Dim myUserValue As String = GetValue(VarName, cUser, String.Empty)
        SetValue(VarName, UpFirstChar(myUserValue), cUser)
        Return cUser
    End Function

    ''' <summary>
    ''' ToLower uses the current culture.
    ''' </summary>
    Private Shared Function ReplaceValueToLower(VarName As String, cUser As CIUser) As CIUser
        Dim myUserValue As String = GetValue(VarName, cUser, String.Empty)
        SetValue(VarName, myUserValue.ToLower, cUser)
        Return cUser
    End Function

    ''' <summary>
    ''' Only the first character changes and the rest keeps its case, so mcDonald becomes McDonald.
    ''' </summary>
    Private Shared Function UpFirstChar(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        ElseIf value.Length > 1 Then
            Return value.Substring(0, 1).ToUpper & value.Substring(1)
        Else
            Return value.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Maps a variable name, matched exactly and case-sensitively, to a user property, an InfoArr
    ''' slot, an indexed xData slot or one of its sub-fields. An empty value, like a missing one, is
    ''' replaced by defaultValueIfNull, because a VB string comparison with Nothing is also true for
    ''' an empty string; without a default, the result is then Nothing. Unknown names are logged and
    ''' also get the default.
    ''' </summary>
    Public Shared Function GetValue(VarName As String, cUser As CIUser, Optional defaultValueIfNull As String = Nothing) As String
        Dim varValue As String = String.Empty
        Select Case VarName
            Case "givenName"
                varValue = cUser.givenName
            Case "firstchargivenName"
                varValue = cUser.firstchargivenname
            Case "initials"
                varValue = cUser.initials
            Case "middleName"
                varValue = cUser.middleName
            Case "division"
                varValue = cUser.division
            Case "sn"
                varValue = cUser.sn
            Case "displayName"
                varValue = cUser.DisplayName
            Case "description"
                varValue = cUser.Description
            Case "PhysicalDeliveryOfficeName"
                varValue = cUser.PhysicalDeliveryOfficeName
            Case "telephoneNumber"
                varValue = cUser.TelephoneNumber
            Case "otherTelephone"
                varValue = cUser.otherTelephone
            Case "mail"
                varValue = cUser.Mail
            Case "mailNickname"
                varValue = cUser.MailNickName
            Case "wWWHomepage"
                varValue = cUser.wWWHomepage
            Case "url"
                varValue = cUser.url
            Case "streetAdress"
                varValue = cUser.streetAdress
            Case "postOfficeBox"
                varValue = cUser.postOfficeBox
            Case "l"
                varValue = cUser.l
            Case "st"
                varValue = cUser.st
            Case "postalCode"
                varValue = cUser.postalCode
            Case "c"
                varValue = cUser.C
            Case "CO"
                varValue = cUser.CO
            Case "UserPrincipalName"
                varValue = cUser.UserPrincipalName
            Case "sAMAccountName"
                varValue = cUser.sAMAccountName


            Case "logonWorkstations"
                varValue = cUser.logonWorkstations
            Case "profilePath"
                varValue = cUser.profilePath
            Case "scriptPath"
                varValue = cUser.scriptPath
            Case "homeDirectory"
                varValue = cUser.homeDirectory
            Case "homeDrive"
                varValue = cUser.homeDrive
            Case "homePhone"
                varValue = cUser.homePhone
            Case "otherHomePhone"
                varValue = cUser.otherHomePhone
            Case "pager"
                varValue = cUser.pager
            Case "otherPager"
                varValue = cUser.otherPager
            Case "mobile"
                varValue = cUser.mobile
            Case "otherMobile"
                varValue = cUser.otherMobile
            Case "facsimileTelephoneNumber"
                varValue = cUser.FacsimileTelephoneNumber
            Case "otherFacsimileTelephoneNumber"
                varValue = cUser.otherFacsimileTelephoneNumber
            Case "ipPhone"
                varValue = cUser.ipPhone
            Case "otherIpPhone"
                varValue = cUser.otherIpPhone
            Case "info"
                varValue = cUser.info
            Case "title"
                varValue = cUser.title
            Case "preferredLanguage"
                varValue = cUser.preferredLanguage
            Case "department"
                varValue = cUser.department
            Case "departmentNumber"
                varValue = cUser.departmentNumber
            Case "msExchHomeServerName"
                varValue = cUser.msExchHomeServerName
            Case "company"
                varValue = cUser.company
            Case "manager"
                varValue = cUser.manager
            Case "cn"
                varValue = cUser.cn
            Case "distinguishedName"
                varValue = cUser.DistinguishedName
            Case "employeeType"
                varValue = cUser.employeeType
            Case "msExchAssistantName"
                varValue = cUser.msExchAssistantName
            Case "personalTitle"
                varValue = cUser.personalTitle
            Case "extensionName"
                varValue = cUser.extensionName
            Case "info00"
                varValue = cUser.InfoArr(0)
            Case "info01"
                varValue = cUser.InfoArr(1)
            Case "info02"
                varValue = cUser.InfoArr(2)
            Case "info03"
                varValue = cUser.InfoArr(3)
            Case "info04"
                varValue = cUser.InfoArr(4)
            Case "info05"
                varValue = cUser.InfoArr(5)
            Case "info06"
                varValue = cUser.InfoArr(6)
            Case "info07"
                varValue = cUser.InfoArr(7)
            Case "info08"
                varValue = cUser.InfoArr(8)
            Case "info09"
                varValue = cUser.InfoArr(9)
            ' Only xData1 to xData15 are reachable by name here, while ReplaceTxTVariable expands
            ' slots up to xData30.
            Case "xData1"
                varValue = cUser(1)
            Case "xData2"
                varValue = cUser(2)
            Case "xData3"
                varValue = cUser(3)
            Case "xData4"
                varValue = cUser(4)
            Case "xData5"
                varValue = cUser(5)
            Case "xData6"
                varValue = cUser(6)
            Case "xData7"
                varValue = cUser(7)
            Case "xData8"
                varValue = cUser(8)
            Case "xData9"
                varValue = cUser(9)
            Case "xData10"
                varValue = cUser(10)
            Case "xData11"
                varValue = cUser(11)
            Case "xData12"
                varValue = cUser(12)
            Case "xData13"
                varValue = cUser(13)
            Case "xData14"
                varValue = cUser(14)
            Case "xData15"
                varValue = cUser(15)


            ' The _x0 to _x2 names read one ;-separated field of xData2 to xData9 through
            ' GetIndexedValue.
            Case "xData2_x0"
                varValue = GetIndexedValue(cUser(2), 0)
            Case "xData2_x1"
                varValue = GetIndexedValue(cUser(2), 1)
            Case "xData2_x2"
                varValue = GetIndexedValue(cUser(2), 2)
            Case "xData3_x0"
                varValue = GetIndexedValue(cUser(3), 0)
            Case "xData3_x1"
                varValue = GetIndexedValue(cUser(3), 1)
            Case "xData3_x2"
                varValue = GetIndexedValue(cUser(3), 2)
            Case "xData4_x0"
                varValue = GetIndexedValue(cUser(4), 0)
            Case "xData4_x1"
                varValue = GetIndexedValue(cUser(4), 1)
            Case "xData4_x2"
                varValue = GetIndexedValue(cUser(4), 2)
            Case "xData5_x0"
                varValue = GetIndexedValue(cUser(5), 0)
            Case "xData5_x1"
                varValue = GetIndexedValue(cUser(5), 1)
            Case "xData5_x2"
                varValue = GetIndexedValue(cUser(5), 2)
            Case "xData6_x0"
                varValue = GetIndexedValue(cUser(6), 0)
            Case "xData6_x1"
                varValue = GetIndexedValue(cUser(6), 1)
            Case "xData6_x2"
                varValue = GetIndexedValue(cUser(6), 2)
            Case "xData7_x0"
                varValue = GetIndexedValue(cUser(7), 0)
            Case "xData7_x1"
                varValue = GetIndexedValue(cUser(7), 1)
            Case "xData7_x2"
                varValue = GetIndexedValue(cUser(7), 2)
            Case "xData8_x0"
                varValue = GetIndexedValue(cUser(8), 0)
            Case "xData8_x1"
                varValue = GetIndexedValue(cUser(8), 1)
            Case "xData8_x2"
                varValue = GetIndexedValue(cUser(8), 2)
            Case "xData9_x0"
                varValue = GetIndexedValue(cUser(9), 0)
            Case "xData9_x1"
                varValue = GetIndexedValue(cUser(9), 1)
            Case "xData9_x2"
                varValue = GetIndexedValue(cUser(9), 2)

            Case Else
                Log.Debug(String.Format("Unknown variable {0}", VarName))
        End Select
        If varValue = Nothing Then
            varValue = defaultValueIfNull
        End If
        Return varValue
    End Function

    ''' <summary>
    ''' A missing field, or an empty source, gives an empty string rather than an error: for a;b,
    ''' index 2 is empty.
    ''' </summary>
    Private Shared Function GetIndexedValue(value As String, index As Integer, Optional separator As String = ";") As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Dim [aS]() As String = value.Split(New String() {separator}, StringSplitOptions.None)
        If [aS].Length > index Then
            Return [aS](index)
        Else
            Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' Mirror of GetValue for writing. The sub-field names such as xData2_x0 have no case here, so
    ''' writing one is only logged and changes nothing; a sub-field cannot be written back through
    ''' this method.
    ''' </summary>
    Public Shared Sub SetValue(VarName As String, value As String, cUser As CIUser)
        Select Case VarName
            Case "givenName"
                cUser.givenName = value
            Case "firstchargivenName"
                cUser.firstchargivenname = value
            Case "initials"
                cUser.initials = value
            Case "middleName"
                cUser.middleName = value
            Case "division"
                cUser.division = value
            Case "sn"
                cUser.sn = value
            Case "displayName"
                cUser.DisplayName = value
            Case "description"
                cUser.Description = value
            Case "PhysicalDeliveryOfficeName"
                cUser.PhysicalDeliveryOfficeName = value
            Case "telephoneNumber"
                cUser.TelephoneNumber = value
            Case "otherTelephone"
                cUser.otherTelephone = value
            Case "mail"
                cUser.Mail = value
            Case "mailNickname"
                cUser.MailNickName = value
            Case "wWWHomepage"
                cUser.wWWHomepage = value
            Case "url"
                cUser.url = value
            Case "streetAdress"
                cUser.streetAdress = value
            Case "postOfficeBox"
                cUser.postOfficeBox = value
            Case "l"
                cUser.l = value
            Case "st"
                cUser.st = value
            Case "postalCode"
                cUser.postalCode = value
            Case "c"
                cUser.C = value
            Case "CO"
                cUser.CO = value
            Case "UserPrincipalName"
                cUser.UserPrincipalName = value
            Case "sAMAccountName"
                cUser.sAMAccountName = value


            Case "logonWorkstations"
                cUser.logonWorkstations = value
            Case "profilePath"
                cUser.profilePath = value
            Case "scriptPath"
                cUser.scriptPath = value
            Case "homeDirectory"
                cUser.homeDirectory = value
            Case "homeDrive"
                cUser.homeDrive = value
            Case "homePhone"
                cUser.homePhone = value
            Case "otherHomePhone"
                cUser.otherHomePhone = value
            Case "pager"
                cUser.pager = value
            Case "otherPager"
                cUser.otherPager = value
            Case "mobile"
                cUser.mobile = value
            Case "otherMobile"
                cUser.otherMobile = value
            Case "facsimileTelephoneNumber"
                cUser.FacsimileTelephoneNumber = value
            Case "otherFacsimileTelephoneNumber"
                cUser.otherFacsimileTelephoneNumber = value
            Case "ipPhone"
                cUser.ipPhone = value
            Case "otherIpPhone"
                cUser.otherIpPhone = value
            Case "info"
                cUser.info = value
            Case "title"
                cUser.title = value
            Case "preferredLanguage"
                cUser.preferredLanguage = value
            Case "department"
                cUser.department = value
            Case "departmentNumber"
                cUser.departmentNumber = value
            Case "msExchHomeServerName"
                cUser.msExchHomeServerName = value
            Case "company"
                cUser.company = value
            Case "manager"
                cUser.manager = value
            Case "cn"
                cUser.cn = value
            Case "distinguishedName"
                cUser.DistinguishedName = value
            Case "employeeType"
                cUser.employeeType = value
            Case "msExchAssistantName"
                cUser.msExchAssistantName = value
            Case "personalTitle"
                cUser.personalTitle = value
            Case "extensionName"
                cUser.extensionName = value
            Case "info00"
                cUser.InfoArr(0) = value
            Case "info01"
                cUser.InfoArr(1) = value
            Case "info02"
                cUser.InfoArr(2) = value
            Case "info03"
                cUser.InfoArr(3) = value
            Case "info04"
                cUser.InfoArr(4) = value
            Case "info05"
                cUser.InfoArr(5) = value
            Case "info06"
                cUser.InfoArr(6) = value
            Case "info07"
                cUser.InfoArr(7) = value
            Case "info08"
                cUser.InfoArr(8) = value
            Case "info09"
                cUser.InfoArr(9) = value
            Case "xData1"
                cUser(1) = value
            Case "xData2"
                cUser(2) = value
            Case "xData3"
                cUser(3) = value
            Case "xData4"
                cUser(4) = value
            Case "xData5"
                cUser(5) = value
            Case "xData6"
                cUser(6) = value
            Case "xData7"
                cUser(7) = value
            Case "xData8"
                cUser(8) = value
            Case "xData9"
                cUser(9) = value
            Case "xData10"
                cUser(10) = value
            Case "xData11"
                cUser(11) = value
            Case "xData12"
                cUser(12) = value
            Case "xData13"
                cUser(13) = value
            Case "xData14"
                cUser(14) = value
            Case "xData15"
                cUser(15) = value

            Case Else
                Log.Debug(String.Format("Unknown variable {0}", VarName))
        End Select
    End Sub

End Class
