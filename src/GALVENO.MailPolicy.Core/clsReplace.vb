' Rewrites mail or signature text for one directory user. It substitutes @@name and ##name
' placeholders with the user's attributes, deletes lines or words tied to empty attributes, and
' applies configured search-and-replace rules. Each rule is a semicolon-separated entry in a
' ModXML list, gated by login, group, organizational unit, mail direction, save-as name, output
' format or calendar date. Most rule methods take the text, apply each matching entry in list
' order through Strings.Replace and return the result, so later entries see what earlier ones
' produced. ReplaceInVariable instead edits the ADUser's own attribute values in place, so its
' edits appear only in substitutions made after it runs. Group checks go through FoundUserInGroup,
' date rules through GetDate, and removal of a marked line through ReplaceByType for HTML, RTF or
' plain text.
#Region "Imports"
#End Region

''' <summary>
''' Instances hold only the two simulation fields below. Everything else comes from the arguments,
''' the ModXML lists and the ADUser passed in, and several methods change that ADUser's values.
''' </summary>
Public Class clsReplace
    ''' <summary>
    ''' Shared by all instances, so every debug message of this class goes through one logger
    ''' registered under the name clsReplace.
    ''' </summary>
    Shared Log As Global.GALVENO.MailPolicy.Core.Logging.ILogger = Global.GALVENO.MailPolicy.Core.Logging.LogManager.GetLogger("clsReplace")

#Region "Parameters"

    ''' <summary>
    ''' ReplaceInRTF treats this marker as the RTF line boundary. It uses the marker's length to
    ''' step past a following tag, and a fixed offset of four, which fits this five-character value,
    ''' to step back over a preceding one.
    ''' </summary>
    Private RtfTag As String = "\line"
#End Region
#Region "simulation"
    ''' <summary>
    ''' When this string is non-empty, replaceByDate evaluates date rules against
    ''' date_mySimulateOnDate instead of Today. Only its emptiness is tested; its content is never
    ''' parsed.
    ''' </summary>
    Dim str_mySimulateOnDate As String = String.Empty
    ''' <summary>
    ''' replaceByDate uses this date while the string above is non-empty. GetDate adds the current
    ''' clock time to it when it checks an hour window, so any time of day it already carries shifts
    ''' that window.
    ''' </summary>
    Dim date_mySimulateOnDate As Date = Nothing
#End Region

#Region "ReplaceString"

    ''' <summary>
    ''' Replace the defined string by Member of or OU and Maildirection
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="cUser"></param>
    ''' <param name="lValue"></param>
    ''' <param name="Direction"></param>
    ''' <remarks></remarks>
    Public Function replaceByMemberOrOUandDirection(ByVal g As String, ByVal myExtension As myFormat, ByVal cUser As ActiveDirectory.ADUser, ByVal lValue As List(Of String), ByVal Direction As MessageDirection) As String
        ' Each entry of lValue is a semicolon list. Field 0 is the condition: a $oub=, $ouc=,
        ' $oue=, $oux= or $user= prefix, or else a group name. Field 1 is the text to find in g,
        ' field 2 the text used when the condition holds, field 3 the text used when it does not,
        ' and field 4 the mail directions the entry applies to. Entries run in list order, and
        ' each works on the g left by the ones before.
        For i = 0 To lValue.Count - 1
            ' Nothing entries are skipped. An empty string is padded below and then does nothing,
            ' because its find field is empty.
            If Not lValue(i) Is Nothing Then
                Dim blnontdirectionmatch As Boolean = False
                ' Pads the entry to at least five fields so that indexes 2 to 4 exist. For
                ' example, "sales;##x;A" becomes "sales;##x;A;;". The padded text is written back
                ' into the caller's list, so the caller sees the extra semicolons afterwards.
                While Split(lValue(i), ";").Count < 5
                    lValue(i) += ";"
                End While
                ' From here on, all fields are read from the padded text.
                Dim iData As String() = Split(lValue(i), ";")
                ' An empty direction field means every direction.
                If (String.IsNullOrEmpty(iData(4))) Then
                    iData(4) = "*"
                End If
                ' A field containing * anywhere applies to every direction. Otherwise the field
                ' lists the codes ints, intr, exts and extr, matched as lowercase substrings, so
                ' any separator between them works. The code for the current Direction must
                ' appear. Example: field "ints|extr" with ExternallySent contains no "exts", so
                ' the mismatch flag is set.
                If Not iData(4).ToLower.Contains("*") Then
                    ' Direction values other than these four leave the flag False, so the entry is
                    ' treated as matching.
                    Select Case Direction
                        Case MessageDirection.InternallySent
                            ' When the code is present, the jump skips the assignment, leaving the
                            ' mismatch flag False.
                            If iData(4).ToLower.Contains("ints") Then GoTo skipdirection
                            blnontdirectionmatch = True
                        Case MessageDirection.InternallyReceived
                            If iData(4).ToLower.Contains("intr") Then GoTo skipdirection
                            blnontdirectionmatch = True
                        Case MessageDirection.ExternallySent
                            If iData(4).ToLower.Contains("exts") Then GoTo skipdirection
                            blnontdirectionmatch = True
                        Case MessageDirection.ExternallyReceived
                            If iData(4).ToLower.Contains("extr") Then GoTo skipdirection
                            blnontdirectionmatch = True
                    End Select
                End If
' Reached both by the jumps and by falling through; only the flag decides what happens next.
skipdirection:
                ' A direction mismatch returns g at once. This entry and every later entry in
                ' lValue are then not applied, while replacements made by earlier entries stay in
                ' the returned text.
                If blnontdirectionmatch Then
                    Log.Debug("replaceByMemberOrOUandDirection Direction not match: " + iData(4) + " - " + Direction.ToString)
                    Return g
                Else
                    Log.Debug("replaceByMemberOrOUandDirection Direction match: " + iData(4) + " - " + Direction.ToString)
                End If

                ' Prefix tests ignore case because the entry is lowercased first. Only the first
                ' matching branch runs, and an entry with none of these prefixes is handled as a
                ' group name.
                If lValue(i).ToLower.StartsWith("$oub=") Then
                    ''Member of OU, before Value
                    Dim iOUData As String() = Split(lValue(i), ";")
                    ' Strips the prefix and lowercases the OU name so it can be compared with the
                    ' lowercased DN parts below.
                    iOUData(0) = iOUData(0).ToLower.Replace("$oub=", "")
                    Dim sOU As String = cUser.DistinguishedName
                    ' The DN is split on every comma without trimming. A part written with a blank
                    ' after the comma therefore does not start with "ou=" and is skipped.
                    Dim MemberOf As String() = Split(sOU, ",")
                    Dim blnFound As Boolean = False
                    ' $oub matches only the first OU part of the DN, the one directly holding the
                    ' user. The loop leaves at the first "ou=" part whether it matches or not.
                    ' Example: DN "CN=U1,OU=Sales,OU=Hub,DC=x" matches "$oub=sales" but not
                    ' "$oub=hub".
                    For int_i = 0 To MemberOf.Length - 1
                        If MemberOf(int_i).ToLower.StartsWith("ou=") Then
                            ' Replace removes every "ou=" in the part, not only the leading one.
                            Dim sCurOU As String = MemberOf(int_i).ToLower.Replace("ou=", "")
                            If sCurOU <> iOUData(0) Then
                                Exit For
                            Else
                                blnFound = True
                                Exit For
                            End If
                        End If
                    Next
                    ' An empty find field disables the entry, whatever the condition gives.
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            ' For HTML and RTF output the chosen text is escaped by
                            ' CheckForUnicode, which also trims trailing whitespace. A replacement
                            ' made only of blanks therefore becomes empty there and is skipped,
                            ' while txt output uses it as is.
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            ' An empty replacement leaves g unchanged, so these rules cannot
                            ' replace found text with nothing.
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                ' Strings.Replace replaces every occurrence and, with its default
                                ' binary compare, matches case-sensitively.
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$ouc=") Then
                    ''Member of OU, before Value
                    Dim iOUData As String() = Split(lValue(i), ";")
                    ' Same prefix strip as for $oub; only the loop below differs.
                    iOUData(0) = iOUData(0).ToLower.Replace("$ouc=", "")
                    Dim sOU As String = cUser.DistinguishedName
                    Dim MemberOf As String() = Split(sOU, ",")
                    Dim blnFound As Boolean = False
                    ' $ouc accepts the OU anywhere in the DN: every "ou=" part is tried until one
                    ' equals the configured name. With DN "CN=U1,OU=Sales,OU=Hub,DC=x", both
                    ' "$ouc=sales" and "$ouc=hub" match.
                    For int_i = 0 To MemberOf.Length - 1
                        If MemberOf(int_i).ToLower.StartsWith("ou=") Then
                            Dim sCurOU As String = MemberOf(int_i).ToLower.Replace("ou=", "")
                            If sCurOU = iOUData(0) Then
                                blnFound = True
                                Exit For
                            End If
                        End If
                    Next
                    ' Same outcome handling as the $oub branch: field 2 when found, field 3
                    ' otherwise, escaped for non-txt output.
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$oue=") Then
                    'exact user location
                    Dim iOUData As String() = Split(lValue(i), ";")
                    ' Mid is one-based, so starting at position 6 drops the five characters
                    ' "$oue="; the rest is the full OU path to compare.
                    Dim sOU As String = Mid(iOUData(0).ToLower, 6)
                    ' The DN is lowercased before cutting, so the comparison below ignores case on
                    ' both sides.
                    Dim sNewOU As String = cUser.DistinguishedName.ToLower
                    ' Drops the user's own RDN by cutting up to the first ",ou=", so
                    ' "cn=u1,ou=sales,ou=hub,dc=x" becomes "ou=sales,ou=hub,dc=x". If the DN has
                    ' no ",ou=", IndexOf gives -1, the cut starts at 0 and the whole DN is
                    ' compared.
                    sNewOU = sNewOU.Substring(sNewOU.IndexOf(",ou=") + 1)
                    Dim blnFound As Boolean = False
                    Log.Debug("replaceByMemberOrOUandDirection OUe compare with: " + sNewOU.ToLower)
                    ' $oue needs the whole remaining path to be equal. "$oue=OU=Sales,OU=Hub,DC=x"
                    ' matches the user above but not a user in a sub-OU of Sales.
                    If sNewOU.ToLower = sOU.ToLower Then
                        Log.Debug("replaceByMemberOrOUandDirection OUe match: " + sOU + " --- " + sNewOU.ToLower)
                        blnFound = True
                    End If
                    ' The find field is checked only after the location test, so the debug lines
                    ' above are written even for disabled entries.
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$oux=") Then
                    'user location inside
                    Dim iOUData As String() = Split(lValue(i), ";")
                    ' Same five-character prefix cut as in the $oue branch.
                    Dim sOU As String = Mid(iOUData(0).ToLower, 6)
                    Dim sNewOU As String = cUser.DistinguishedName
                    Dim blnFound As Boolean = False
                    Log.Debug("replaceByMemberOrOUandDirection OUx inside: " + sNewOU.ToLower)
                    ' $oux is a plain substring test on the lowercased DN. "$oux=ou=hub" matches
                    ' users anywhere below that OU, and also any DN that merely contains the same
                    ' characters.
                    If sNewOU.ToLower.Contains(sOU.ToLower) Then
                        Log.Debug("replaceByMemberOrOUandDirection OUx contains: " + sOU + " --- " + sNewOU.ToLower)
                        blnFound = True
                    End If
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$user=") Then
                    ''Member of OU, before Value
                    Dim iUserData As String() = Split(lValue(i), ";")
                    ' Starting at position 7 drops the six characters "$user=".
                    Dim sName As String = Mid(iUserData(0).ToLower, 7)
                    Dim blnFound As Boolean = False
                    Log.Debug("replaceByMemberOrOUandDirection User compare with: " + sName.ToLower)
                    ' Compares with the user's Login, ignoring case. No group or OU is consulted
                    ' for $user entries.
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("replaceByMemberOrOUandDirection User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnFound = True
                    End If
                    ' As in the other branches, an empty find field means no replacement for
                    ' either outcome.
                    If Not String.IsNullOrEmpty(iUserData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iUserData(2) = CheckForUnicode(iUserData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iUserData(2)) Then
                                g = Replace(g, iUserData(1), iUserData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iUserData(3) = CheckForUnicode(iUserData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iUserData(3)) Then
                                g = Replace(g, iUserData(1), iUserData(3))
                            End If
                        End If
                    End If
                Else
                    Log.Debug("replaceByMemberOrOUandDirection Memberof query")
                    ' When the user has no MemberOf list, the entry is skipped, even a "*" entry
                    ' that FoundUserInGroup would accept.
                    If Not cUser.MemberOf Is Nothing Then
                        If Not String.IsNullOrEmpty(lValue(i)) Then
                            ' Splits the padded entry again; fields 1 to 3 are guaranteed to exist
                            ' here because of the padding above.
                            Dim iMemberOfData As String() = Split(lValue(i), ";")
                            If Not String.IsNullOrEmpty(iMemberOfData(1)) Then
                                ' Field 0 is a group name, matched by prefix against the user's
                                ' groups; "*" always counts as found.
                                If FoundUserInGroup(iMemberOfData(0).ToLower, cUser) Then
                                    If myExtension <> myFormat.txt Then
                                        iMemberOfData(2) = CheckForUnicode(iMemberOfData(2), myExtension)
                                    End If
                                    If Not String.IsNullOrEmpty(iMemberOfData(2)) Then
                                        g = Replace(g, iMemberOfData(1), iMemberOfData(2))
                                    End If
                                Else
                                    If myExtension <> myFormat.txt Then
                                        iMemberOfData(3) = CheckForUnicode(iMemberOfData(3), myExtension)
                                    End If
                                    If Not String.IsNullOrEmpty(iMemberOfData(3)) Then
                                        g = Replace(g, iMemberOfData(1), iMemberOfData(3))
                                    End If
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
    ''' Replace the defined string by Member of or OU
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="cUser"></param>
    ''' <param name="lValue"></param>
    ''' <remarks></remarks>
    Public Function replaceByMemberOrOU(ByVal g As String, ByVal myExtension As myFormat, ByVal cUser As ActiveDirectory.ADUser, ByVal lValue As List(Of String)) As String
        ' Same rule format and branch logic as replaceByMemberOrOUandDirection, without the
        ' direction field and without padding. Entries are split as they stand, so each needs at
        ' least four semicolon fields for the indexes read below. No entry ends processing early
        ' here: all entries are always visited.
        For i = 0 To lValue.Count - 1
            If Not lValue(i) Is Nothing Then
                ' The lowercase prefix test makes "$OUB=" and "$oub=" equivalent.
                If lValue(i).ToLower.StartsWith("$oub=") Then
                    ''Member of OU, before Value
                    Dim iOUData As String() = Split(lValue(i), ";")
                    iOUData(0) = iOUData(0).ToLower.Replace("$oub=", "")
                    Dim sOU As String = cUser.DistinguishedName
                    Dim MemberOf As String() = Split(sOU, ",")
                    Dim blnFound As Boolean = False
                    For int_i = 0 To MemberOf.Length - 1
                        If MemberOf(int_i).ToLower.StartsWith("ou=") Then
                            Dim sCurOU As String = MemberOf(int_i).ToLower.Replace("ou=", "")
                            ' Example: with DN "CN=U1,OU=Team,OU=Sales,DC=x" and "$oub=sales", the
                            ' first OU part is "team". The loop ends there without a hit, so field
                            ' 3 is used.
                            If sCurOU <> iOUData(0) Then
                                Exit For
                            Else
                                blnFound = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$ouc=") Then
                    ''Member of OU, before Value
                    Dim iOUData As String() = Split(lValue(i), ";")
                    iOUData(0) = iOUData(0).ToLower.Replace("$ouc=", "")
                    Dim sOU As String = cUser.DistinguishedName
                    Dim MemberOf As String() = Split(sOU, ",")
                    Dim blnFound As Boolean = False
                    For int_i = 0 To MemberOf.Length - 1
                        If MemberOf(int_i).ToLower.StartsWith("ou=") Then
                            Dim sCurOU As String = MemberOf(int_i).ToLower.Replace("ou=", "")
                            ' With the same DN, "$ouc=sales" is found at the second OU part, so
                            ' field 2 is used.
                            If sCurOU = iOUData(0) Then
                                blnFound = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$oue=") Then
                    'exact user location
                    Dim iOUData As String() = Split(lValue(i), ";")
                    Dim sOU As String = Mid(iOUData(0).ToLower, 6)
                    Dim sNewOU As String = cUser.DistinguishedName.ToLower
                    ' Example: DN "cn=u1,cn=users,dc=x" has no ",ou=". The whole DN is kept, so a
                    ' $oue value would have to equal the entire DN, including cn=u1.
                    sNewOU = sNewOU.Substring(sNewOU.IndexOf(",ou=") + 1)
                    Dim blnFound As Boolean = False
                    Log.Debug("ReplaceByMemberOrOU OUe compare with: " + sNewOU.ToLower)
                    If sNewOU.ToLower = sOU.ToLower Then
                        Log.Debug("ReplaceByMemberOrOU OUe match: " + sOU + " --- " + sNewOU.ToLower)
                        blnFound = True
                    End If
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$oux=") Then
                    'user location inside
                    Dim iOUData As String() = Split(lValue(i), ";")
                    Dim sOU As String = Mid(iOUData(0).ToLower, 6)
                    Dim sNewOU As String = cUser.DistinguishedName
                    Dim blnFound As Boolean = False
                    Log.Debug("ReplaceByMemberOrOU OUx inside: " + sNewOU.ToLower)
                    ' Because this is a Contains test, "$oux=ou=sales" also matches a DN holding
                    ' "OU=Sales2".
                    If sNewOU.ToLower.Contains(sOU.ToLower) Then
                        Log.Debug("ReplaceByMemberOrOU OUx contains: " + sOU + " --- " + sNewOU.ToLower)
                        blnFound = True
                    End If
                    If Not String.IsNullOrEmpty(iOUData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iOUData(2) = CheckForUnicode(iOUData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(2)) Then
                                g = Replace(g, iOUData(1), iOUData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iOUData(3) = CheckForUnicode(iOUData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iOUData(3)) Then
                                g = Replace(g, iOUData(1), iOUData(3))
                            End If
                        End If
                    End If
                ElseIf lValue(i).ToLower.StartsWith("$user=") Then
                    ''Member of OU, before Value
                    Dim iUserData As String() = Split(lValue(i), ";")
                    Dim sName As String = Mid(iUserData(0).ToLower, 7)
                    Dim blnFound As Boolean = False
                    Log.Debug("ReplaceByMemberOrOU User compare with: " + sName.ToLower)
                    ' Login comparison ignores case; a Nothing Login would throw here, and this
                    ' method has no Try.
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("ReplaceByMemberOrOU User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnFound = True
                    End If
                    If Not String.IsNullOrEmpty(iUserData(1)) Then
                        If blnFound Then
                            If myExtension <> myFormat.txt Then
                                iUserData(2) = CheckForUnicode(iUserData(2), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iUserData(2)) Then
                                g = Replace(g, iUserData(1), iUserData(2))
                            End If
                        Else
                            If myExtension <> myFormat.txt Then
                                iUserData(3) = CheckForUnicode(iUserData(3), myExtension)
                            End If
                            If Not String.IsNullOrEmpty(iUserData(3)) Then
                                g = Replace(g, iUserData(1), iUserData(3))
                            End If
                        End If
                    End If
                Else
                    ' Without a MemberOf list no group rule applies, so neither field 2 nor field
                    ' 3 is written for such an entry.
                    If Not cUser.MemberOf Is Nothing Then
                        If Not String.IsNullOrEmpty(lValue(i)) Then
                            Dim iMemberOfData As String() = Split(lValue(i), ";")
                            If Not String.IsNullOrEmpty(iMemberOfData(1)) Then
                                ' The group name is lowercased here and again inside
                                ' FoundUserInGroup; prefix matching applies as there.
                                If FoundUserInGroup(iMemberOfData(0).ToLower, cUser) Then
                                    If myExtension <> myFormat.txt Then
                                        iMemberOfData(2) = CheckForUnicode(iMemberOfData(2), myExtension)
                                    End If
                                    If Not String.IsNullOrEmpty(iMemberOfData(2)) Then
                                        g = Replace(g, iMemberOfData(1), iMemberOfData(2))
                                    End If
                                Else
                                    If myExtension <> myFormat.txt Then
                                        iMemberOfData(3) = CheckForUnicode(iMemberOfData(3), myExtension)
                                    End If
                                    If Not String.IsNullOrEmpty(iMemberOfData(3)) Then
                                        g = Replace(g, iMemberOfData(1), iMemberOfData(3))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function
    Private Function CheckForUnicode(ByVal s As String, ByVal myExtension As myFormat) As String
        ' Nothing and empty both come back as String.Empty, so the callers' IsNullOrEmpty checks
        ' then skip the replacement.
        If String.IsNullOrEmpty(s) Then
            Return String.Empty
        End If
        Try

            Dim retString As String = String.Empty
            ' The plain "{0}" pattern would write the bare decimal code. The callers in this class
            ' call this only for non-txt formats.
            Dim unicodeString As String = "{0}"
            If myExtension = myFormat.htm Then
                unicodeString = "&#{0};"
            End If
            If myExtension = myFormat.rtf Then
                unicodeString = "\u{0}F"
            End If
            ' Declared As Object, so Append and ToString are bound at run time; any failure there
            ' ends in the Catch below.
            Dim builder As Object = New System.Text.StringBuilder()

            For Each c As Char In s
                ' AscW gives the UTF-16 code of the character, so the threshold is code 255, not a
                ' byte count.
                If (AscW(c) > 255) Then
                    builder.Append(String.Format(unicodeString, AscW(c)))
                Else
                    builder.Append(c)
                End If
            Next
            retString = builder.ToString()
            ' Trailing whitespace is trimmed only on this success path; the Catch returns s
            ' untrimmed.
            Return retString.TrimEnd()
        Catch ex As Exception
            Return s
        End Try
    End Function
#End Region

#Region "FoundUserInGroup"

    ''' <summary>
    ''' compares if the user is member of a specific groups
    ''' </summary>
    ''' <param name="SearchGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FoundUserInGroup(ByVal SearchGroup As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        ' Matching is by prefix on each MemberOf entry after "cn=", ignoring case. "sales" is
        ' found in "CN=Sales,OU=Groups,DC=x" and also in "CN=SalesTeam,OU=Groups,DC=x". The
        ' function returns True on the first hit and False when nothing matches. An exception, for
        ' example when MemberOf is Nothing, is logged, and the function ends without a Return,
        ' which gives False.
        SearchGroup = SearchGroup.ToLower
        Log.Debug("Search Usergroup " & SearchGroup)
        Try
            'option for all Groups
            If SearchGroup = "*" Then
                Log.Debug("* for Group. Is also TRUE: " & SearchGroup)
                Return True
            End If
            ' MemberOf holds group DNs as text; only their start is examined.
            Dim MemberOf As IEnumerable(Of String) = cUser.MemberOf
            Dim blnFoundUserInGroup As Boolean = False
            For iCount = 0 To MemberOf.Count - 1
                Log.Debug("Check if user in group: " & SearchGroup & " current: " & MemberOf.ElementAtOrDefault(iCount).ToLower)
                ' An empty search name gives the prefix "cn=", which any group DN starting with
                ' cn= satisfies. Every user with at least one group therefore passes.
                If (MemberOf.ElementAtOrDefault(iCount).ToLower.StartsWith("cn=" + SearchGroup.ToLower)) Then
                    Log.Debug("Found User in Group TRUE: " & SearchGroup)
                    blnFoundUserInGroup = True
                    Exit For
                Else
                    Log.Debug("User not found in Group: " & SearchGroup)
                End If
            Next
            ' Reached only after the loop; the flag is True only if the loop exited on a match.
            Return blnFoundUserInGroup
        Catch ex As Exception
            Log.Debug("FoundUserInGroup error: " & ex.ToString)
        End Try
    End Function

#End Region

#Region "Signatur"
    ''' <summary>
    ''' Applies the rules in ModXML.INI_3_DefRbcfG to g when the save-as name fits. Field 0 holds
    ''' save-as name patterns joined by "|", field 1 the text to find, field 2 the replacement, and
    ''' field 3 logins or groups joined by "|" (empty means "*"). Every pattern is tried with every
    ''' login or group, and each matching pair runs the replacement, in list order.
    ''' </summary>
    Public Function ReplaceByRbCfG(ByVal g As String, ByVal SaveAsNameBlank As String, ByVal cUser As ActiveDirectory.ADUser) As String
        For i = 0 To ModXML.INI_3_DefRbcfG.Count - 1
            If Not ModXML.INI_3_DefRbcfG(i) Is Nothing Then
                ' Split without padding, so each entry needs at least four fields.
                Dim iData As String() = ModXML.INI_3_DefRbcfG(i).Split(";")
                Dim SaveAsNames As String() = iData(0).Split("|")
                If (String.IsNullOrEmpty(iData(3))) Then
                    iData(3) = "*"
                End If
                ' A single "*" group covers every user whose group check reaches FoundUserInGroup.
                Dim iUserGroups As String() = iData(3).Split("|")
                For int_i = 0 To SaveAsNames.Length - 1
                    For int_j = 0 To iUserGroups.Length - 1
                        Dim blnFound As Boolean = False
                        ' Fields 0 and 3 are overwritten with the current pattern and group. The
                        ' full lists were split out above, so nothing is lost.
                        iData(0) = SaveAsNames(int_i)
                        ' Decodes escape tokens, since a literal ";" would break the split:
                        ' "[semicolon]" or "[semikolon]" gives ";", and "[space]" gives a blank.
                        ' The same fields are decoded again on every inner pass.
                        iData(1) = iData(1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        iData(2) = iData(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        iData(3) = iUserGroups(int_j)
                        ' A $user= entry compares the rest with Login, ignoring case. Anything
                        ' else goes to FoundUserInGroup, where "*" always passes.
                        If iData(3).ToLower.StartsWith("$user=") Then
                            Dim sName As String = iData(3).Substring(6)
                            Log.Debug("ReplaceByRbCfG User compare with: " + sName.ToLower)
                            If cUser.Login.ToLower = sName.ToLower Then
                                Log.Debug("ReplaceByRbCfG User match: " + sName + " --- " + cUser.Login.ToLower)
                                blnFound = True
                            End If
                        ElseIf FoundUserInGroup(iData(3), cUser) Then
                            blnFound = True
                        End If
                        If blnFound Then
                            ' Placeholders in the pattern are resolved from the user first, so a
                            ' pattern can include, for example, @@sn.
                            iData(0) = ReplaceTxTVariable(iData(0), cUser)
                            ' Wildcard test on SaveAsNameBlank, ignoring case, with every "*"
                            ' removed from the pattern. "*x*" needs x anywhere, "*x" a suffix and
                            ' "x*" a prefix, and a bare "x" also needs only a suffix. A lone "*"
                            ' reduces to the empty string, which IndexOf finds at 0, so it matches
                            ' every name. Example: name "Sales_Sig" matches "sales*", "*sig" and
                            ' "sig".
                            If iData(0).StartsWith("*") And iData(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.IndexOf(iData(0).ToLower.Replace("*", "")) > -1 Then
                                    ' The replacement runs once for each matching pattern and
                                    ' login or group pair; later runs see the text the earlier
                                    ' ones left.
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            ElseIf iData(0).StartsWith("*") Then
                                If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower.Replace("*", "")) Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            ElseIf iData(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.StartsWith(iData(0).ToLower.Replace("*", "")) Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            Else
                                If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower) Then
                                    g = Replace(g, iData(1), iData(2))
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
    ''' read the Ini File for Signature Definitons and replace in Mailtext
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="SaveAsNameBlank"></param>
    ''' <remarks></remarks>
    Public Function ReplaceByRACfG(ByVal g As String, ByVal SaveAsNameBlank As String, ByVal cUser As ActiveDirectory.ADUser) As String
        ' Same field layout and wildcard rules as ReplaceByRbCfG, over ModXML.INI_3_DefRacfG. The
        ' difference is that the find and replacement texts also pass through ReplaceTxTVariable,
        ' so they may contain @@ or ## placeholders resolved from the current user.
        For i = 0 To ModXML.INI_3_DefRacfG.Count - 1
            If Not ModXML.INI_3_DefRacfG(i) Is Nothing Then
                ' At least four fields are needed, as indexes up to 3 are read without padding.
                Dim iData As String() = ModXML.INI_3_DefRacfG(i).Split(";")
                Dim SaveAsNames As String() = iData(0).Split("|")
                If (String.IsNullOrEmpty(iData(3))) Then
                    iData(3) = "*"
                End If
                Dim iUserGroups As String() = iData(3).Split("|")
                For int_i = 0 To SaveAsNames.Length - 1
                    For int_j = 0 To iUserGroups.Length - 1
                        Dim blnFound As Boolean = False
                        iData(0) = SaveAsNames(int_i)
                        iData(1) = iData(1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        iData(2) = iData(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        ' Placeholders are resolved before the login or group test. A placeholder
                        ' whose attribute is empty is removed, and with ## the whole line of the
                        ' find or replacement text that holds it is removed too, through
                        ' ReplaceInTXT.
                        iData(1) = ReplaceTxTVariable(iData(1), cUser)
                        iData(2) = ReplaceTxTVariable(iData(2), cUser)
                        iData(3) = iUserGroups(int_j)
                        If iData(3).ToLower.StartsWith("$user=") Then
                            Dim sName As String = iData(3).Substring(6)
                            Log.Debug("ReplaceByRACfG User compare with: " + sName.ToLower)
                            If cUser.Login.ToLower = sName.ToLower Then
                                Log.Debug("ReplaceByRACfG User match: " + sName + " --- " + cUser.Login.ToLower)
                                blnFound = True
                            End If
                        ElseIf FoundUserInGroup(iData(3), cUser) Then
                            blnFound = True
                        End If
                        If blnFound Then
                            ' The pattern is resolved as well, so both the match against
                            ' SaveAsNameBlank and the texts depend on the user's attributes.
                            iData(0) = ReplaceTxTVariable(iData(0), cUser)
                            If iData(0).StartsWith("*") And iData(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.IndexOf(iData(0).ToLower.Replace("*", "")) > -1 Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            ElseIf iData(0).StartsWith("*") Then
                                If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower.Replace("*", "")) Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            ElseIf iData(0).EndsWith("*") Then
                                If SaveAsNameBlank.ToLower.StartsWith(iData(0).ToLower.Replace("*", "")) Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            Else
                                If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower) Then
                                    g = Replace(g, iData(1), iData(2))
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Next
        Return g
    End Function
#End Region

#Region "DeleteIfEmpty"

    ''' <summary>
    ''' read the Ini File and delete for defined variables and empty strings
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Public Function DeleteIfEmpty(ByVal g As String, ByVal cUser As ActiveDirectory.ADUser) As String
        ' Entries in ModXML.INI_3_DefmyDeleteIfEmpty list one or more attribute names, then the
        ' text to find, then its replacement, which are always the last two fields. The
        ' replacement runs only when every named attribute is empty. Example:
        ' "mobile;otherMobile;Mobile: ;" removes "Mobile: " from g when both mobile attributes are
        ' empty.
        For i = 0 To ModXML.INI_3_DefmyDeleteIfEmpty.Count - 1
            If Not ModXML.INI_3_DefmyDeleteIfEmpty(i) Is Nothing Then
                Dim iData As String() = ModXML.INI_3_DefmyDeleteIfEmpty(i).Split(";")
                ' An entry whose first field is empty is ignored.
                If Not String.IsNullOrEmpty(iData(0)) Then
                    Dim blnFoundValue As Boolean
                    ' Checks the names at indexes 0 to Length-3 and stops at the first attribute
                    ' that has a value, leaving the flag False.
                    For int_i = 0 To iData.Length - 3
                        Dim sVarName As String = iData(int_i)
                        blnFoundValue = isVarEmpty(sVarName, cUser)
                        If Not blnFoundValue Then
                            Exit For
                        End If
                    Next
                    If blnFoundValue Then
                        'clean up delete string, like blank
                        iData(iData.Length - 2) = iData(iData.Length - 2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        iData(iData.Length - 1) = iData(iData.Length - 1).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                        ' Strings.Replace changes every occurrence. Unlike the rule methods above,
                        ' the replacement here may be empty, which is how text is deleted.
                        g = Replace(g, iData(iData.Length - 2), iData(iData.Length - 1))
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Maps a configured attribute name to the user's value and reports whether that value is
    ''' Nothing or empty. Multi-valued attributes are joined with newlines first, so they count as
    ''' empty when the list is Nothing or its join is empty. A name that matches no case leaves
    ''' CheckValue empty and is reported as empty.
    ''' </summary>
    Private Function isVarEmpty(ByVal VarName As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Dim CheckValue As String = String.Empty
        Select Case VarName
            Case "givenName"
                CheckValue = cUser.GivenName
            Case "firstchargivenName"
                ' Take(1) yields the first character or nothing, so an empty GivenName gives an
                ' empty string.
                CheckValue = New String(cUser.GivenName.Take(1).ToArray())
            Case "initials"
                CheckValue = cUser.Initials
            Case "middleName"
                CheckValue = cUser.MiddleName
            Case "division"
                CheckValue = cUser.Division
            Case "sn"
                CheckValue = cUser.SurName
            Case "displayName"
                CheckValue = cUser.DisplayName
            Case "description"
                CheckValue = cUser.Description
            Case "PhysicalDeliveryOfficeName"
                CheckValue = cUser.PhysicalDeliveryOfficeName
            Case "telephoneNumber"
                CheckValue = cUser.TelephoneNumber
            Case "otherTelephone"
                ' The Nothing check avoids joining a missing list; a missing list counts as empty.
                CheckValue = If(Not cUser.OtherTelephoneNumber Is Nothing, String.Join(Environment.NewLine, cUser.OtherTelephoneNumber), "")
            Case "mail"
                CheckValue = cUser.Mail
            Case "mailNickname"
                CheckValue = cUser.MailNickName
            Case "wWWHomepage"
                CheckValue = cUser.WWWHomePage
            Case "url"
                CheckValue = If(Not cUser.OtherWWWHomePage Is Nothing, String.Join(Environment.NewLine, cUser.OtherWWWHomePage), "")
            Case "streetAdress"
                CheckValue = cUser.StreetAddress
            Case "postOfficeBox"
                CheckValue = cUser.PostOfficeBox
            Case "l"
                CheckValue = cUser.Location
            Case "st"
                CheckValue = cUser.State
            Case "postalCode"
                CheckValue = cUser.PostalCode
            Case "c"
                CheckValue = cUser.CountryName
            Case "CO"
                CheckValue = cUser.Country
            Case "UserPrincipalName"
                CheckValue = cUser.UserPrincipalName
            Case "sAMAccountName"
                CheckValue = cUser.Login
            Case "logonWorkstations"
                ' Workstation data is turned into text with FormatHexString before it is tested.
                CheckValue = If(Not cUser.logonWorkstation Is Nothing, ActiveDirectory.ADObject.FormatHexString(cUser.logonWorkstation), "")
            Case "profilePath"
                CheckValue = cUser.ProfilePath
            Case "scriptPath"
                CheckValue = cUser.ScriptPath
            Case "homeDirectory"
                CheckValue = cUser.HomeDirectory
            Case "homeDrive"
                CheckValue = cUser.HomeDrive
            Case "homePhone"
                CheckValue = cUser.HomePhone
            Case "otherHomePhone"
                CheckValue = If(Not cUser.OtherHomePhone Is Nothing, String.Join(Environment.NewLine, cUser.OtherHomePhone), "")
            Case "pager"
                CheckValue = cUser.Pager
            Case "otherPager"
                CheckValue = If(Not cUser.OtherPager Is Nothing, String.Join(Environment.NewLine, cUser.OtherPager), "")
            Case "mobile"
                CheckValue = cUser.Mobile
            Case "otherMobile"
                CheckValue = If(Not cUser.OtherMobile Is Nothing, String.Join(Environment.NewLine, cUser.OtherMobile), "")
            Case "facsimileTelephoneNumber"
                CheckValue = cUser.FacsimileTelephoneNumber
            Case "otherFacsimileTelephoneNumber"
                CheckValue = If(Not cUser.OtherFacsimileTelephoneNumber Is Nothing, String.Join(Environment.NewLine, cUser.OtherFacsimileTelephoneNumber), "")
            Case "ipPhone"
                CheckValue = cUser.IpPhone
            Case "otherIpPhone"
                CheckValue = String.Join(Environment.NewLine, cUser.OtherIpPhone)
            Case "info"
                CheckValue = cUser.Comment
            Case "title"
                CheckValue = cUser.Title
            Case "department"
                CheckValue = cUser.Department
            Case "departmentNumber"
                CheckValue = cUser.DepartmentNumber
            Case "msExchHomeServerName"
                CheckValue = cUser.ExchangeHomeServerName
            Case "company"
                CheckValue = cUser.Company
            Case "manager"
                CheckValue = cUser.Manager
            Case "cn"
                CheckValue = cUser.CN
            Case "distinguishedName"
                CheckValue = cUser.DistinguishedName
            Case "employeeType"
                CheckValue = cUser.EmployeeType
            Case "msExchAssistantName"
                CheckValue = cUser.ExchangeAssistantName
            Case "personalTitle"
                CheckValue = cUser.PersonalTitle
            ' xData1 to xData15 map to the indexed values cUser(1) to cUser(15).
            Case "xData1"
                CheckValue = cUser(1)
            Case "xData2"
                CheckValue = cUser(2)
            Case "xData3"
                CheckValue = cUser(3)
            Case "xData4"
                CheckValue = cUser(4)
            Case "xData5"
                CheckValue = cUser(5)
            Case "xData6"
                CheckValue = cUser(6)
            Case "xData7"
                CheckValue = cUser(7)
            Case "xData8"
                CheckValue = cUser(8)
            Case "xData9"
                CheckValue = cUser(9)
            Case "xData10"
                CheckValue = cUser(10)
            Case "xData11"
                CheckValue = cUser(11)
            Case "xData12"
                CheckValue = cUser(12)
            Case "xData13"
                CheckValue = cUser(13)
            Case "xData14"
                CheckValue = cUser(14)
            Case "xData15"
                CheckValue = cUser(15)
        End Select
        ' IsNullOrEmpty treats a value of only blanks as present, so such an attribute does not
        ' count as empty.
        If String.IsNullOrEmpty(CheckValue) Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region "ReadFromString_ReplaceByDate_Extern"
    ''' <summary>
    ''' Entries in ModXML.INI_5_DefReplaceByDate hold eight fields. Fields 0 to 3 are the calendar
    ''' rule read by GetDate (week word, day word, hour window, date or date range). Field 4 is the
    ''' text to find, field 5 the replacement while the rule holds, field 6 the replacement
    ''' otherwise, and field 7 a login or group (empty means "*"). Entries are applied in list order
    ''' to the same g.
    ''' </summary>
    Public Function replaceByDate(ByVal g As String, ByVal cUser As ActiveDirectory.ADUser) As String
        For int_i = 0 To ModXML.INI_5_DefReplaceByDate.Count - 1
            If Not ModXML.INI_5_DefReplaceByDate(int_i) Is Nothing Then
                ' Indexes up to 7 are read without padding, so every entry needs at least eight
                ' fields.
                Dim IniData As String() = ModXML.INI_5_DefReplaceByDate(int_i).Split(";")
                Dim blnUserGroupFound As Boolean = False
                If (String.IsNullOrEmpty(IniData(7))) Then
                    IniData(7) = "*"
                End If
                ' A $user= entry compares the rest with Login; anything else is a group name for
                ' FoundUserInGroup.
                If IniData(7).ToLower.StartsWith("$user=") Then
                    Dim sName As String = IniData(7).Substring(6)
                    Log.Debug("ReplaceByDate User compare with: " + sName.ToLower)
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("ReplaceByDate User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnUserGroupFound = True
                    End If
                ElseIf FoundUserInGroup(IniData(7), cUser) Then
                    blnUserGroupFound = True
                End If
                ' A user outside the entry's login or group returns g at once. This entry and
                ' every later entry are skipped, while earlier replacements stay.
                If Not blnUserGroupFound Then
                    Return g
                End If
                Dim blnassamble As Boolean = False
                ' With a simulation string set, the stored date stands in for Today. Either way
                ' GetDate receives a date whose hour window is checked against the current clock.
                If Not String.IsNullOrEmpty((str_mySimulateOnDate)) Then
                    Log.Debug("ReplaceByDate: " + date_mySimulateOnDate.ToString + " Value: " + ModXML.INI_5_DefReplaceByDate(int_i))
                    ' GetDate reads only fields 0 to 3 of the array, so passing the whole entry is
                    ' enough.
                    blnassamble = GetDate(date_mySimulateOnDate, IniData)
                Else
                    Log.Debug("ReplaceByDate: " + Today.ToString + " Value: " + ModXML.INI_5_DefReplaceByDate(int_i))
                    blnassamble = GetDate(Today, IniData)
                End If
                If blnassamble Then
                    Log.Debug("ReplaceByDate b Value Return: " + blnassamble.ToString)
                    ' An empty replacement field means no change for that outcome. A rule can
                    ' therefore act only on matching days, or only on the others.
                    If Not String.IsNullOrEmpty(IniData(5)) Then
                        g = Replace(g, IniData(4), IniData(5))
                        Log.Debug("ReplaceByDate " & IniData(4) & " by " & IniData(5))
                    Else
                        Log.Debug("ReplaceByDate NOTHINGreplaced, because Value 5 is empty")
                    End If
                Else
                    Log.Debug("ReplaceByDate b Value Return: " + blnassamble.ToString)
                    If Not String.IsNullOrEmpty(IniData(6)) Then
                        g = Replace(g, IniData(4), IniData(6))
                        Log.Debug("ReplaceByDate " & IniData(4) & " by " & IniData(6))
                    Else
                        Log.Debug("ReplaceByDate NOTHINGreplaced, because Value 6 is empty")
                    End If
                End If
            End If
        Next
        Return g
    End Function
#End Region

#Region "GetDate"
    ''' <summary>
    ''' Decides whether dt satisfies a calendar rule. The hour window in field 2 is tested first and
    ''' ends the check with False when it fails. A date or date range in field 3 then decides on its
    ''' own; otherwise the week and weekday words in fields 0 and 1 decide. dt is expected at
    ''' midnight, as Today is, because the hour window is built by adding hours to it.
    ''' </summary>
    Public Function GetDate(ByVal dt As Date, ByVal sDefinition As String()) As Boolean
        Dim iWeek As Integer
        Dim iDayofWeek As Integer
        Dim sTimerString() As String
        Dim StartDate As Date
        Dim checkdate As Date
        Dim OFDate As Date
        Dim OFDay As DayOfWeek
        Dim OfCulture As Globalization.CultureInfo
        Dim ofWeekday As String

        Dim blnGenericCheck As Boolean = False

        ' Field 0 is a week word (Every, First, Second, Third, Fourth, Last) and field 1 a day
        ' word (Day or an English weekday name), both matched ignoring case.
        Dim sWhichWeek As String = sDefinition(0)
        Dim sWhichDay As String = sDefinition(1)
        Dim sTimerValue As String = sDefinition(2)
        Dim sWhichMonth As String = sDefinition(3)

        Dim sGenericDefinition() As String
        Dim sGenericDay1 As Date
        Dim sGenericDay2 As Date

        Dim BeginHour As Integer ' integer for time Char B [0-9]
        Dim EndHour As Integer ' integer for time Char E [0-9]

        ''convert inside
        blnGenericCheck = False

        ' No window, or one without "-", means the whole day.
        If String.IsNullOrEmpty(sTimerValue) Then
            sTimerValue = "24Hours"
        End If


        'default 00:00-23:59
        If sTimerValue.IndexOf("-") = -1 Then
            sTimerValue = "24Hours"
        End If

        ' The window "B-E" is in whole hours. CInt fails on non-numeric parts, and that exception
        ' is not caught here, so it reaches the caller.
        If sTimerValue.ToLower <> "24Hours".ToLower Then
            sTimerString = Split(sTimerValue, "-")
            'get Integer Value for [B]
            BeginHour = CInt(sTimerString(0))
            'get Integer Value for [E]
            EndHour = CInt(sTimerString(1))
            'compare Timestamp with BeginHour and EndHour
            StartDate = dt.AddHours(Now.Hour).AddMinutes(Now.Minute).AddSeconds(Now.Second)
            ' The current clock time is added to dt, and the result must lie strictly inside the
            ' window. With "8-17", 09:30 gives dt+9.5h, which is after dt+8h and before dt+17h, so
            ' it passes; exactly 08:00:00 or 17:00:00 fails. A window such as "22-2" can never
            ' pass, because its end lies before its start.
            If StartDate > dt.AddHours(BeginHour) And StartDate < dt.AddHours(EndHour) Then
                blnGenericCheck = True
            End If
            'quit function if nothing is found!
            If Not blnGenericCheck Then
                Return False
            End If
        End If


        ' An empty date field means no date restriction, and the week and day words are used.
        If String.IsNullOrEmpty(sWhichMonth) Then
            sWhichMonth = "Month"
        End If

        blnGenericCheck = False
        ''convert the month information [C]
        If sWhichMonth.ToLower <> "Month".ToLower Then
            'Pattern for Specific date with list
            Try
                ' Splits on every "-". Two or more parts are read as an inclusive range from the
                ' first to the second date, and one part as a single date; further parts are
                ' ignored. Dates are parsed with CDate in the current culture, so they must not
                ' contain "-" themselves.
                sGenericDefinition = sWhichMonth.Split("-")

                If sGenericDefinition.Length > 1 Then
                    sGenericDay1 = CDate(sGenericDefinition(0))
                    sGenericDay2 = CDate(sGenericDefinition(1))
                    ' Both bounds are inclusive. Because dt is midnight and CDate of a date-only
                    ' text is midnight too, the last day of the range still counts.
                    If dt >= sGenericDay1 And dt <= sGenericDay2 Then
                        blnGenericCheck = True
                    End If
                Else
                    ' A single date must equal dt exactly, so it matches only if it carries no
                    ' time of day.
                    checkdate = CDate(sWhichMonth)
                    If checkdate = dt Then
                        blnGenericCheck = True
                    End If
                End If
            Catch ex As Exception
                ' An unparsable date makes the rule false instead of failing the caller.
                blnGenericCheck = False
            End Try
            ' Returning here means a date field overrides the week and day words entirely.
            Return blnGenericCheck
        End If

        'Pattern for Week and DayofWeek
        iWeek = 0
        ' Unknown week words keep iWeek at 0, the same as "Every".
        Select Case sWhichWeek.ToLower
            Case "Every".ToLower : iWeek = 0
            Case "First".ToLower : iWeek = 1
            Case "Second".ToLower : iWeek = 2
            Case "Third".ToLower : iWeek = 3
            Case "Fourth".ToLower : iWeek = 4
            Case "Last".ToLower : iWeek = 5
        End Select

        ' The default of 1 means an unrecognised or empty day word acts as Monday; "Day" sets -1
        ' to mean any day.
        iDayofWeek = 1
        OFDate = dt
        Select Case sWhichDay.ToLower
            Case "Day".ToLower : iDayofWeek = -1
            Case "Sunday".ToLower : iDayofWeek = 0
            Case "Monday".ToLower : iDayofWeek = 1
            Case "Tuesday".ToLower : iDayofWeek = 2
            Case "Wednesday".ToLower : iDayofWeek = 3
            Case "Thursday".ToLower : iDayofWeek = 4
            Case "Friday".ToLower : iDayofWeek = 5
            Case "Saturday".ToLower : iDayofWeek = 6
        End Select

        ' An ordinal week with a weekday asks for the n-th such weekday of dt's month.
        ' "Second;Tuesday" is true only on the month's second Tuesday, and "Last" picks the fifth
        ' occurrence or, in a month without one, the fourth.
        If iWeek > 0 Then
            If iDayofWeek >= 0 Then
                OFDate = GetNthDayOfNthWeek(dt, iDayofWeek, iWeek)
                If OFDate = dt Then
                    blnGenericCheck = True
                End If
            Else
                'Day pattern for Month and Day
                Select Case sWhichWeek.ToLower
                    ' An ordinal with "Day" means a day of the month: "First;Day" is the 1st,
                    ' "Fourth;Day" the 4th, and "Last;Day" the month's last day.
                    Case "First".ToLower : If dt.Day = 1 Then blnGenericCheck = True
                    Case "Second".ToLower : If dt.Day = 2 Then blnGenericCheck = True
                    Case "Third".ToLower : If dt.Day = 3 Then blnGenericCheck = True
                    Case "Fourth".ToLower : If dt.Day = 4 Then blnGenericCheck = True
                    Case "Last".ToLower : If dt.Day = LastDayOfMonth(dt).Day Then blnGenericCheck = True
                End Select
            End If
        ElseIf sWhichMonth.ToLower = "Month".ToLower And sWhichDay.ToLower = "day" And sWhichWeek.ToLower = "every" Then
            'Month Pattern for day
            blnGenericCheck = True
        Else
            'Day Pattern for ALL DAYS
            OfCulture = Globalization.CultureInfo.CurrentCulture
            ' For "Every" or an unknown week word with a weekday, the rule is true on each
            ' matching weekday; for example, "Every;Friday" holds on all Fridays. DayOfWeek counts
            ' Sunday as 0, matching the numbers assigned above. With "Day" here, iDayofWeek is -1
            ' and nothing matches, so only the exact pair "Every;Day" passes on every day.
            OFDay = OfCulture.Calendar.GetDayOfWeek(dt)
            ofWeekday = OfCulture.DateTimeFormat.GetDayName(OFDay)
            If OFDay = iDayofWeek Then blnGenericCheck = True
        End If
        Return blnGenericCheck
    End Function

    ''' <summary>
    ''' Finds the WhichWeek-th occurrence of weekday DayofWeek (0 = Sunday) in dt's month. The first
    ''' occurrence is the 1st plus 6 minus the weekday of the date DayofWeek+1 days earlier, which
    ''' lands on the wanted weekday within the first seven days. Example: in a month starting on a
    ''' Wednesday, with Friday wanted, six days earlier is a Thursday (4), so 6-4 = 2 days are
    ''' added, giving the 3rd.
    ''' </summary>
    Private Function GetNthDayOfNthWeek(ByVal dt As Date, ByVal DayofWeek As Integer, ByVal WhichWeek As Integer) As System.DateTime

        Dim FirstOfMonth As Date
        Dim SearchDate As Date
        ' DateSerial builds the 1st of dt's month; the time of day of dt plays no part in the
        ' result.
        FirstOfMonth = DateSerial(dt.Year, dt.Month, 1)

        'Jump to the right day of week
        SearchDate = FirstOfMonth.AddDays(6 - CInt(FirstOfMonth.AddDays(-(DayofWeek + 1)).DayOfWeek))

        'Jump to the right week
        SearchDate = SearchDate.AddDays((WhichWeek - 1) * 7)

        ' Only WhichWeek 5 can run past the month: a first occurrence falls by the 7th, and three
        ' more weeks reach the 28th at most. Stepping back one week then gives the last
        ' occurrence. Example: if the first Friday is the 3rd, the fifth would be the 31st; in a
        ' 30-day month the result becomes the 24th.
        If SearchDate >= FirstOfMonth.AddMonths(1) Then ' Went to next month
            SearchDate = SearchDate.AddDays(-7)
        End If

        GetNthDayOfNthWeek = SearchDate
    End Function


    'Purpose : Calculates the last day of a month for a given date.
    'Inputs  : aDate The date for which we want to know the last day of the month
    'Returns : Date The last day of the month
    Private Function LastDayOfMonth(ByVal aDate As Date) As Date
        '// Return the last day of the month
        Return New DateTime(aDate.Year, aDate.Month, DateTime.DaysInMonth(aDate.Year, aDate.Month))
    End Function
#End Region

#Region "Variablen je Variante anzeigen"

    Public Function ParseCSV(ByVal Filepath As String, ByVal HTML As Boolean, ByVal intReadOvFromCol As Integer, ByVal intReadNvFromCol As Integer, ByVal SplitByTab As Boolean) As List(Of Replacement)
    End Function
    Public Function ParseCSVForFindCol(ByVal Filepath As String, ByVal HTML As Boolean, ByVal intReadOvFromCol As Integer, ByVal sReadNvFromCol As String) As Integer
    End Function
#End Region

#Region "Signatur"

#Region "RBC"
    ''' <summary>
    ''' read the Ini File for Signature Definitons and replace in Mailtext
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="SaveAsNameBlank"></param>
    ''' <remarks></remarks>
    Public Function ReplaceFormatRbc(ByVal g As String, ByVal SaveAsNameBlank As String, ByVal myExtension As myFormat, ByVal cUser As ActiveDirectory.ADUser) As String
        ' Entries in ModXML.INI_5_DefFormatRBC have five fields: 0 a save-as name pattern, 1 the
        ' output format "htm", "rtf" or "txt", 2 the text to find, 3 the replacement or the token
        ' "[linebreak]", and 4 a login or group. Only entries whose format equals myExtension
        ' apply. The save-as test uses the same wildcard logic as ReplaceByRbCfG, with a single
        ' pattern per entry.
        For i = 0 To ModXML.INI_5_DefFormatRBC.Count - 1 'Eintrage im Inifile auslesen  
            If Not ModXML.INI_5_DefFormatRBC(i) Is Nothing Then
                Dim iData As String() = ModXML.INI_5_DefFormatRBC(i).Split(";")
                Dim FileformatFound As Boolean = False
                ' The format field is compared in lowercase, so "HTM" and "htm" are the same.
                Select Case myExtension
                    Case myFormat.htm
                        If iData(1).ToLower = "htm" Then FileformatFound = True
                    Case myFormat.rtf
                        If iData(1).ToLower = "rtf" Then FileformatFound = True
                    ' Any myExtension other than htm and rtf is treated as txt.
                    Case Else
                        If iData(1).ToLower = "txt" Then FileformatFound = True
                End Select
                If Not FileformatFound Then
                    ' Entries for other formats are skipped before any user check or logging.
                    Continue For
                End If
                Dim blnFound As Boolean = False
                ' Field 4 gets no "*" default here. An empty value reaches FoundUserInGroup as "",
                ' whose prefix "cn=" matches any user with at least one group and fails for a user
                ' with none.
                If iData(4).ToLower.StartsWith("$user=") Then
                    Dim sName As String = iData(4).Substring(6)
                    Log.Debug("ReplaceByRbCfG User compare with: " + sName.ToLower)
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("ReplaceByRbCfG User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnFound = True
                    End If
                ElseIf FoundUserInGroup(iData(4), cUser) Then
                    blnFound = True
                End If
                If blnFound Then
                    ' Only the pattern passes through placeholder resolution; the find and
                    ' replacement texts are used literally apart from the token decoding below.
                    iData(0) = ReplaceTxTVariable(iData(0), cUser)
                    'clean up delete string, like blank
                    iData(2) = iData(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                    iData(3) = iData(3).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                    If iData(0).StartsWith("*") And iData(0).EndsWith("*") Then
                        If SaveAsNameBlank.ToLower.IndexOf(iData(0).ToLower.Replace("*", "")) > -1 Then
                            ' ReplaceWithLineBreak turns a "[linebreak]" replacement into the line
                            ' break of the format.
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    ElseIf iData(0).StartsWith("*") Then
                        If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower.Replace("*", "")) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    ElseIf iData(0).EndsWith("*") Then
                        If SaveAsNameBlank.ToLower.StartsWith(iData(0).ToLower.Replace("*", "")) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    Else
                        If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function

    ''' <summary>
    ''' Chooses the literal replacement or, when it is "[linebreak]" in any case, the line-break
    ''' form for myExtension.
    ''' </summary>
    Private Function ReplaceWithLineBreak(ByVal g As String, ByVal sfind As String, ByVal sreplace As String, ByVal myExtension As myFormat) As String
        If sreplace.ToLower = "[linebreak]" Then
            Return ReplaceWithLineBreak(g, sfind, True, myExtension)
        End If
        ' An empty sreplace passes through here and, through Strings.Replace, deletes the found
        ' text.
        Return Replace(g, sfind, sreplace)
    End Function

    ''' <summary>
    ''' The Boolean only selects this overload; its value is not read. Example: a find text "|" in
    ''' htm becomes "&lt;br&gt;", in rtf "\line", and in txt Environment.NewLine.
    ''' </summary>
    Private Function ReplaceWithLineBreak(ByVal g As String, ByVal sfind As String, ByVal InsertLineBreak As Boolean, ByVal myExtension As myFormat) As String
        Select Case myExtension
            Case myFormat.htm
                Return Replace(g, sfind, "<br>")
            Case myFormat.rtf
                Return Replace(g, sfind, "\line")
            Case Else
                Return Replace(g, sfind, Environment.NewLine)
        End Select
    End Function
#End Region
#Region "RAC"

    ''' <summary>
    ''' read the Ini File for Signature Definitons and replace in Mailtext
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="SaveAsNameBlank"></param>
    ''' <remarks></remarks>
    Public Function ReplaceFormatRac(ByVal g As String, ByVal SaveAsNameBlank As String, ByVal myExtension As myFormat, ByVal cUser As ActiveDirectory.ADUser) As String
        ' Same field layout, format filter and wildcard test as ReplaceFormatRbc, applied to
        ' ModXML.INI_5_DefFormatRAC. Unlike ReplaceByRACfG, the find and replacement texts here do
        ' not pass through ReplaceTxTVariable; only the pattern does.
        For i = 0 To ModXML.INI_5_DefFormatRAC.Count - 1
            If Not ModXML.INI_5_DefFormatRAC(i) Is Nothing Then
                Dim iData As String() = ModXML.INI_5_DefFormatRAC(i).Split(";")
                Dim FileformatFound As Boolean = False
                Select Case myExtension
                    Case myFormat.htm
                        If iData(1).ToLower = "htm" Then FileformatFound = True
                    Case myFormat.rtf
                        If iData(1).ToLower = "rtf" Then FileformatFound = True
                    Case Else
                        If iData(1).ToLower = "txt" Then FileformatFound = True
                End Select
                If Not FileformatFound Then
                    Continue For
                End If
                Dim blnFound As Boolean = False
                ' Field 4 has no "*" default here either; an empty value behaves as described for
                ' ReplaceFormatRbc.
                If iData(4).ToLower.StartsWith("$user=") Then
                    Dim sName As String = iData(4).Substring(6)
                    Log.Debug("ReplaceByRbCfG User compare with: " + sName.ToLower)
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("ReplaceByRbCfG User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnFound = True
                    End If
                ElseIf FoundUserInGroup(iData(4), cUser) Then
                    blnFound = True
                End If
                If blnFound Then
                    iData(0) = ReplaceTxTVariable(iData(0), cUser)
                    'clean up delete string, like blank
                    iData(2) = iData(2).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                    iData(3) = iData(3).Replace("[semicolon]", ";").Replace("[semikolon]", ";").Replace("[space]", " ")
                    If iData(0).StartsWith("*") And iData(0).EndsWith("*") Then
                        If SaveAsNameBlank.ToLower.IndexOf(iData(0).ToLower.Replace("*", "")) > -1 Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    ElseIf iData(0).StartsWith("*") Then
                        If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower.Replace("*", "")) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    ElseIf iData(0).EndsWith("*") Then
                        If SaveAsNameBlank.ToLower.StartsWith(iData(0).ToLower.Replace("*", "")) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    Else
                        If SaveAsNameBlank.ToLower.EndsWith(iData(0).ToLower) Then
                            g = ReplaceWithLineBreak(g, iData(2), iData(3), myExtension)
                        End If
                    End If
                End If
            End If
        Next
        Return g
    End Function
#End Region

#Region "Replace for Signatur"
    ''' <summary>
    ''' replace in sString Variables which found with a valid value for replace
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplaceTxTVariable(ByVal s As String, ByVal cUser As ActiveDirectory.ADUser) As String
        ' Substitutes every known attribute of cUser for its @@name and ##name placeholders in s.
        ' When an attribute is empty, "@@name" together with its following blank is removed first,
        ' and every line holding "##name" is deleted through ReplaceInTXT. ## therefore marks
        ' lines that should vanish, and @@ marks inline values. Example: with an empty mobile, the
        ' line "Mobile ##mobile" disappears and "@@mobile x" becomes "x".
        Dim g As String = s
        ' Nothing becomes an empty string; text of only blanks is returned unchanged.
        If g Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(g.Trim) Then Return g

        ' In Visual Basic string comparison an attribute that is Nothing also equals "", so it is
        ' handled as empty.
        If cUser.GivenName = "" Then
            g = Replace(g, "@@givenName ", cUser.GivenName)
            g = ReplaceInTXT(g, "##givenName")
        End If
        ' Both placeholder forms get the plain value. Strings.Replace matches case-sensitively by
        ' default, so "@@GivenName" is not replaced.
        g = Replace(g, "@@givenName", cUser.GivenName)
        g = Replace(g, "##givenName", cUser.GivenName)

        If cUser.FirstCharGivenName = "" Then
            g = Replace(g, "@@firstchargivenName ", cUser.FirstCharGivenName)
            g = ReplaceInTXT(g, "##firstchargivenName")
        End If
        g = Replace(g, "@@firstchargivenName", cUser.FirstCharGivenName)
        g = Replace(g, "##firstchargivenName", cUser.FirstCharGivenName)

        If cUser.Initials = "" Then
            g = Replace(g, "@@initials ", cUser.Initials)
            g = ReplaceInTXT(g, "##initials")
        End If
        g = Replace(g, "@@initials", cUser.Initials)
        g = Replace(g, "##initials", cUser.Initials)

        If cUser.MiddleName = "" Then
            g = Replace(g, "@@middleName ", cUser.MiddleName)
            g = ReplaceInTXT(g, "##middleName")
        End If
        g = Replace(g, "@@middleName", cUser.MiddleName)
        g = Replace(g, "##middleName", cUser.MiddleName)

        If cUser.Division = "" Then
            g = Replace(g, "@@division ", cUser.Division)
            g = ReplaceInTXT(g, "##division")
        End If
        g = Replace(g, "@@division", cUser.Division)
        g = Replace(g, "##division", cUser.Division)

        If cUser.SurName = "" Then
            g = Replace(g, "@@sn ", cUser.SurName)
            g = ReplaceInTXT(g, "##sn")
        End If
        g = Replace(g, "@@sn", cUser.SurName)
        g = Replace(g, "##sn", cUser.SurName)

        If cUser.DisplayName = "" Then
            g = Replace(g, "@@displayName ", cUser.DisplayName)
            g = ReplaceInTXT(g, "##displayName")
        End If
        g = Replace(g, "@@displayName", cUser.DisplayName)
        g = Replace(g, "##displayName", cUser.DisplayName)

        If cUser.Description = "" Then
            g = Replace(g, "@@description ", cUser.Description)
            g = ReplaceInTXT(g, "##description")
        End If
        g = Replace(g, "@@description", cUser.Description)
        g = Replace(g, "##description", cUser.Description)

        If cUser.PhysicalDeliveryOfficeName = "" Then
            g = Replace(g, "@@PhysicalDeliveryOfficeName ", cUser.PhysicalDeliveryOfficeName)
            g = ReplaceInTXT(g, "##PhysicalDeliveryOfficeName")
        End If
        g = Replace(g, "@@PhysicalDeliveryOfficeName", cUser.PhysicalDeliveryOfficeName)
        g = Replace(g, "##PhysicalDeliveryOfficeName", cUser.PhysicalDeliveryOfficeName)

        If cUser.TelephoneNumber = "" Then
            g = Replace(g, "@@telephoneNumber ", cUser.TelephoneNumber)
            g = ReplaceInTXT(g, "##telephoneNumber")
        End If
        g = Replace(g, "@@telephoneNumber", cUser.TelephoneNumber)
        g = Replace(g, "##telephoneNumber", cUser.TelephoneNumber)

        ' Multi-valued attributes are inserted through their ...String properties, not joined
        ' here.
        If cUser.OtherTelephoneNumberString = "" Then
            g = Replace(g, "@@otherTelephone ", cUser.OtherTelephoneNumberString)
            g = ReplaceInTXT(g, "##otherTelephone")
        End If
        g = Replace(g, "@@otherTelephone", cUser.OtherTelephoneNumberString)
        g = Replace(g, "##otherTelephone", cUser.OtherTelephoneNumberString)

        ' mailNickname is handled before mail because "@@mail" and "##mail" are prefixes of its
        ' tokens; the reverse order would leave "Nickname" behind.
        If cUser.MailNickName = "" Then
            g = Replace(g, "@@mailNickname ", cUser.MailNickName)
            g = ReplaceInTXT(g, "##mailNickname")
        End If
        g = Replace(g, "@@mailNickname", cUser.MailNickName)
        g = Replace(g, "##mailNickname", cUser.MailNickName)

        If cUser.Mail = "" Then
            g = Replace(g, "@@mail ", cUser.Mail)
            g = ReplaceInTXT(g, "##mail")
        End If
        g = Replace(g, "@@mail", cUser.Mail)
        g = Replace(g, "##mail", cUser.Mail)

        If cUser.WWWHomePage = "" Then
            g = Replace(g, "@@wWWHomepage ", cUser.WWWHomePage)
            g = ReplaceInTXT(g, "##wWWHomepage")
        End If
        g = Replace(g, "@@wWWHomepage", cUser.WWWHomePage)
        g = Replace(g, "##wWWHomepage", cUser.WWWHomePage)

        If cUser.OtherWWWHomePageString = "" Then
            g = Replace(g, "@@url ", cUser.OtherWWWHomePageString)
            g = ReplaceInTXT(g, "##url")
        End If
        g = Replace(g, "@@url", cUser.OtherWWWHomePageString)
        g = Replace(g, "##url", cUser.OtherWWWHomePageString)

        ' streetAdress comes before st, whose "@@st" and "##st" are prefixes of its tokens.
        If cUser.StreetAddress = "" Then
            g = Replace(g, "@@streetAdress ", cUser.StreetAddress)
            g = ReplaceInTXT(g, "##streetAdress")
        End If
        g = Replace(g, "@@streetAdress", cUser.StreetAddress)
        g = Replace(g, "##streetAdress", cUser.StreetAddress)

        If cUser.PostOfficeBox = "" Then
            g = Replace(g, "@@postOfficeBox ", cUser.PostOfficeBox)
            g = ReplaceInTXT(g, "##postOfficeBox")
        End If
        g = Replace(g, "@@postOfficeBox", cUser.PostOfficeBox)
        g = Replace(g, "##postOfficeBox", cUser.PostOfficeBox)

        ' Runs after streetAdress for the reason above; any other remaining text that begins with
        ' "@@st" or "##st" is also consumed here.
        If cUser.State = "" Then
            g = Replace(g, "@@st ", cUser.State)
            g = ReplaceInTXT(g, "##st")
        End If
        g = Replace(g, "@@st", cUser.State)
        g = Replace(g, "##st", cUser.State)

        If cUser.PostalCode = "" Then
            g = Replace(g, "@@postalCode ", cUser.PostalCode)
            g = ReplaceInTXT(g, "##postalCode")
        End If
        g = Replace(g, "@@postalCode", cUser.PostalCode)
        g = Replace(g, "##postalCode", cUser.PostalCode)

        ' CO (country) runs well before C (country name), since "##C" would otherwise eat the
        ' start of "##CO". Replace compares case-sensitively, so "@@c" does not touch "@@CO".
        If cUser.Country = "" Then
            g = Replace(g, "@@CO ", cUser.Country)
            g = ReplaceInTXT(g, "##CO")
        End If
        g = Replace(g, "@@CO", cUser.Country)
        g = Replace(g, "##CO", cUser.Country)

        If cUser.UserPrincipalName = "" Then
            g = Replace(g, "@@UserPrincipalName ", cUser.UserPrincipalName)
            g = ReplaceInTXT(g, "##UserPrincipalName")
        End If
        g = Replace(g, "@@UserPrincipalName", cUser.UserPrincipalName)
        g = Replace(g, "##UserPrincipalName", cUser.UserPrincipalName)

        If cUser.Login = "" Then
            g = Replace(g, "@@sAMAccountName ", cUser.Login)
            g = ReplaceInTXT(g, "##sAMAccountName")
        End If
        g = Replace(g, "@@sAMAccountName", cUser.Login)
        g = Replace(g, "##sAMAccountName", cUser.Login)

        ' logonWorkstations comes before l, whose "@@l" and "##l" are prefixes of its tokens.
        If cUser.LogonWorkstationString = "" Then
            g = Replace(g, "@@logonWorkstations ", cUser.LogonWorkstationString)
            g = ReplaceInTXT(g, "##logonWorkstations")
        End If
        g = Replace(g, "@@logonWorkstations", cUser.LogonWorkstationString)
        g = Replace(g, "##logonWorkstations", cUser.LogonWorkstationString)

        ' As one-letter tokens, "@@l" and "##l" replace the start of any remaining token that
        ' begins with l, so they must stay after the longer l-names.
        If cUser.Location = "" Then
            g = Replace(g, "@@l ", cUser.Location)
            g = ReplaceInTXT(g, "##l")
        End If
        g = Replace(g, "@@l", cUser.Location)
        g = Replace(g, "##l", cUser.Location)

        If cUser.ProfilePath = "" Then
            g = Replace(g, "@@profilePath ", cUser.ProfilePath)
            g = ReplaceInTXT(g, "##profilePath")
        End If
        g = Replace(g, "@@profilePath", cUser.ProfilePath)
        g = Replace(g, "##profilePath", cUser.ProfilePath)

        If cUser.ScriptPath = "" Then
            g = Replace(g, "@@scriptPath ", cUser.ScriptPath)
            g = ReplaceInTXT(g, "##scriptPath")
        End If
        g = Replace(g, "@@scriptPath", cUser.ScriptPath)
        g = Replace(g, "##scriptPath", cUser.ScriptPath)

        If cUser.HomeDirectory = "" Then
            g = Replace(g, "@@homeDirectory ", cUser.HomeDirectory)
            g = ReplaceInTXT(g, "##homeDirectory")
        End If
        g = Replace(g, "@@homeDirectory", cUser.HomeDirectory)
        g = Replace(g, "##homeDirectory", cUser.HomeDirectory)

        If cUser.HomeDrive = "" Then
            g = Replace(g, "@@homeDrive ", cUser.HomeDrive)
            g = ReplaceInTXT(g, "##homeDrive")
        End If
        g = Replace(g, "@@homeDrive", cUser.HomeDrive)
        g = Replace(g, "##homeDrive", cUser.HomeDrive)

        If cUser.HomePhone = "" Then
            g = Replace(g, "@@homePhone ", cUser.HomePhone)
            g = ReplaceInTXT(g, "##homePhone")
        End If
        g = Replace(g, "@@homePhone", cUser.HomePhone)
        g = Replace(g, "##homePhone", cUser.HomePhone)

        If cUser.OtherHomePhoneString = "" Then
            g = Replace(g, "@@otherHomePhone ", cUser.OtherHomePhoneString)
            g = ReplaceInTXT(g, "##otherHomePhone")
        End If
        g = Replace(g, "@@otherHomePhone", cUser.OtherHomePhoneString)
        g = Replace(g, "##otherHomePhone", cUser.OtherHomePhoneString)

        If cUser.Pager = "" Then
            g = Replace(g, "@@pager ", cUser.Pager)
            g = ReplaceInTXT(g, "##pager")
        End If
        g = Replace(g, "@@pager", cUser.Pager)
        g = Replace(g, "##pager", cUser.Pager)

        If cUser.OtherPagerString = "" Then
            g = Replace(g, "@@otherPager ", cUser.OtherPagerString)
            g = ReplaceInTXT(g, "##otherPager")
        End If
        g = Replace(g, "@@otherPager", cUser.OtherPagerString)
        g = Replace(g, "##otherPager", cUser.OtherPagerString)

        If cUser.Mobile = "" Then
            g = Replace(g, "@@mobile ", cUser.Mobile)
            g = ReplaceInTXT(g, "##mobile")
        End If
        g = Replace(g, "@@mobile", cUser.Mobile)
        g = Replace(g, "##mobile", cUser.Mobile)

        If cUser.OtherMobileString = "" Then
            g = Replace(g, "@@otherMobile ", cUser.OtherMobileString)
            g = ReplaceInTXT(g, "##otherMobile")
        End If
        g = Replace(g, "@@otherMobile", cUser.OtherMobileString)
        g = Replace(g, "##otherMobile", cUser.OtherMobileString)

        If cUser.FacsimileTelephoneNumber = "" Then
            g = Replace(g, "@@facsimileTelephoneNumber ", cUser.FacsimileTelephoneNumber)
            g = ReplaceInTXT(g, "##facsimileTelephoneNumber")
        End If
        g = Replace(g, "@@facsimileTelephoneNumber", cUser.FacsimileTelephoneNumber)
        g = Replace(g, "##facsimileTelephoneNumber", cUser.FacsimileTelephoneNumber)

        If cUser.OtherFacsimileTelephoneNumberString = "" Then
            g = Replace(g, "@@otherFacsimileTelephoneNumber ", cUser.OtherFacsimileTelephoneNumberString)
            g = ReplaceInTXT(g, "##otherFacsimileTelephoneNumber")
        End If
        g = Replace(g, "@@otherFacsimileTelephoneNumber", cUser.OtherFacsimileTelephoneNumberString)
        g = Replace(g, "##otherFacsimileTelephoneNumber", cUser.OtherFacsimileTelephoneNumberString)

        If cUser.IpPhone = "" Then
            g = Replace(g, "@@ipPhone ", cUser.IpPhone)
            g = ReplaceInTXT(g, "##ipPhone")
        End If
        g = Replace(g, "@@ipPhone", cUser.IpPhone)
        g = Replace(g, "##ipPhone", cUser.IpPhone)

        If cUser.OtherIpPhoneString = "" Then
            g = Replace(g, "@@otherIpPhone ", cUser.OtherIpPhoneString)
            g = ReplaceInTXT(g, "##otherIpPhone")
        End If
        g = Replace(g, "@@otherIpPhone", cUser.OtherIpPhoneString)
        g = Replace(g, "##otherIpPhone", cUser.OtherIpPhoneString)

        If cUser.Comment = "" Then
            g = Replace(g, "@@info ", cUser.Comment)
            g = ReplaceInTXT(g, "##info")
        End If
        g = Replace(g, "@@info", cUser.Comment)
        g = Replace(g, "##info", cUser.Comment)

        If cUser.Title = "" Then
            g = Replace(g, "@@title ", cUser.Title)
            g = ReplaceInTXT(g, "##title")
        End If
        g = Replace(g, "@@title", cUser.Title)
        g = Replace(g, "##title", cUser.Title)

        ' departmentNumber is handled before department, whose tokens are its prefixes.
        If cUser.DepartmentNumber = "" Then
            g = Replace(g, "@@departmentNumber ", cUser.DepartmentNumber)
            g = ReplaceInTXT(g, "##departmentNumber")
        End If
        g = Replace(g, "@@departmentNumber", cUser.DepartmentNumber)
        g = Replace(g, "##departmentNumber", cUser.DepartmentNumber)

        If cUser.Department = "" Then
            g = Replace(g, "@@department ", cUser.Department)
            g = ReplaceInTXT(g, "##department")
        End If
        g = Replace(g, "@@department", cUser.Department)
        g = Replace(g, "##department", cUser.Department)

        If cUser.Company = "" Then
            g = Replace(g, "@@company ", cUser.Company)
            g = ReplaceInTXT(g, "##company")
        End If
        g = Replace(g, "@@company", cUser.Company)
        g = Replace(g, "##company", cUser.Company)

        If cUser.Manager = "" Then
            g = Replace(g, "@@manager ", cUser.Manager)
            g = ReplaceInTXT(g, "##manager")
        End If
        g = Replace(g, "@@manager", cUser.Manager)
        g = Replace(g, "##manager", cUser.Manager)

        If cUser.CN = "" Then
            g = Replace(g, "@@cn ", cUser.CN)
            g = ReplaceInTXT(g, "##cn")
        End If
        g = Replace(g, "@@cn", cUser.CN)
        g = Replace(g, "##cn", cUser.CN)

        ' Runs after company and cn because "@@c" is a prefix of "@@company" and "@@cn". Here the
        ' hash token is spelled "##C" in capitals while the at token is "@@c".
        If cUser.CountryName = "" Then
            g = Replace(g, "@@c ", cUser.CountryName)
            g = ReplaceInTXT(g, "##C")
        End If
        g = Replace(g, "@@c", cUser.CountryName)
        g = Replace(g, "##C", cUser.CountryName)

        If cUser.DistinguishedName = "" Then
            g = Replace(g, "@@distinguishedName ", cUser.DistinguishedName)
            g = ReplaceInTXT(g, "##distinguishedName")
        End If
        g = Replace(g, "@@distinguishedName", cUser.DistinguishedName)
        g = Replace(g, "##distinguishedName", cUser.DistinguishedName)


        ' Personal title has no prefix relation with "@@title" because the two tokens start
        ' differently.
        If cUser.PersonalTitle = "" Then
            g = Replace(g, "@@personalTitle ", cUser.PersonalTitle)
            g = ReplaceInTXT(g, "##personalTitle")
        End If
        g = Replace(g, "@@personalTitle", cUser.PersonalTitle)
        g = Replace(g, "##personalTitle", cUser.PersonalTitle)

        ' Counts down from 15 so that "@@xData10" to "@@xData15" are replaced before "@@xData1",
        ' which is their prefix.
        For i = 15 To 1 Step -1
            If cUser(i) = "" Then
                g = Replace(g, "@@xData" & i.ToString & " ", cUser(i))
                g = ReplaceInTXT(g, "##xData" & i.ToString)
            End If
            g = Replace(g, "@@xData" & i.ToString, cUser(i))
            g = Replace(g, "##xData" & i.ToString, cUser(i))
        Next
        ' Strings.Replace returns Nothing for empty input, so a text emptied along the way ends as
        ' Nothing; this restores an empty string.
        If g Is Nothing Then g = ""
        Return g
    End Function
#End Region

#Region "ReplaceHashNumber in TXT"
    ''' <summary>
    ''' Function which replaced text in HTM while markierung tag <##> or <hash> with source
    ''' Used to replace TEXT in HTML and RTF
    ''' </summary>
    ''' <param name="str_Source">full htmltext with replacing tags</param>
    ''' <param name="str_Var">variable for replacing tags</param>
    ''' <returns>full htmlstring</returns>
    ''' <remarks></remarks>
    Public Function ReplaceInTXT(ByVal str_Source As String, ByVal str_Var As String) As String
        ' Deletes every CRLF-delimited line that contains str_Var, repeating until no occurrence
        ' is left. Each pass keeps the text before the line break preceding the match and the text
        ' from the line break following it, so the line's own break goes with it. Example:
        ' "A"+CRLF+"Tel ##m"+CRLF+"B" with "##m" gives "A"+CRLF+"B".
        Try

            Dim g As String

            ' Every pass removes the occurrence it found, so the loop ends once no occurrence
            ' remains.
            While InStr(str_Source, str_Var) > 0
                Dim m_Text As String
                Dim p_Start As Integer
                Dim p_End As Integer
                Dim p_Temp As String
                Dim p_Left As Integer

                ' p_Start is the zero-based index of the match, which is also the number of
                ' characters before it.
                p_Start = InStr(str_Source, str_Var) - 1
                ' InStr does not accept a start position of 0, so a match at the very start
                ' searches from position 1.
                If p_Start = 0 Then
                    p_End = InStr(1, str_Source, vbCrLf)
                Else
                    ' As a one-based start, p_Start lies one character before the match, so the
                    ' search for the next CRLF starts there.
                    p_End = InStr(p_Start, str_Source, vbCrLf)
                End If
                ' No following CRLF means the line runs to the end of the text.
                If p_End = 0 Then p_End = Len(str_Source) + 1

                m_Text = str_Source
                str_Source = Left(m_Text, p_Start)
                p_Temp = StrReverse(str_Source)
                ' CRLF reversed reads LF then CR, so this finds the nearest break before the
                ' match; p_Left is its distance back from the match.
                p_Left = InStr(p_Temp, vbLf & vbCr)
                If p_Left = 0 Then
                    ' The match is on the first line: everything up to and including the following
                    ' CRLF goes, keeping only what comes after it. With no following CRLF the
                    ' whole text becomes empty.
                    g = Mid(m_Text, p_End + 2)
                    str_Source = g
                Else
                    ' Steps back over the line content and the two break characters so that only
                    ' the text before the preceding break is kept. Joining it with the text from
                    ' the following CR leaves exactly one break between the neighbours. On the
                    ' last line, "A"+CRLF+"Tel ##m" gives "A".
                    p_Start = p_Start - p_Left - 1
                    g = Left(m_Text, p_Start)
                    g = g + Mid(m_Text, p_End)
                    str_Source = g
                End If
            End While
            Return str_Source

        Catch ex As Exception
            ' On an exception, the text as processed so far is returned.
            Return str_Source
        End Try
    End Function
#End Region

#Region "ReplaceHashNumber in HTM"

    ''' <summary>
    ''' Function which replaced text in HTM while markierung tag <##> or <hash> with source
    ''' Used to replace TEXT in HTML and RTF
    ''' </summary>
    ''' <param name="str_Source">full htmltext with replacing tags</param>
    ''' <param name="str_Var">variable for replacing tags</param>
    ''' <returns>full htmlstring</returns>
    ''' <remarks></remarks>
    Public Function ReplaceHashNumber(ByVal str_Source As String, ByVal str_Var As String) As String

        ' Removes the marker "#1"+str_Var or "#2"+str_Var together with the one or two words
        ' before it. At most the first occurrence of each marker is handled per call. When
        ' ModXML.INI_Replace2 is set, the work goes to ReplaceHashNumberToSearchValue instead.
        Try
            If String.IsNullOrEmpty(str_Source) Then
                Log.Debug("ReplaceHashNumberInHTM Exit while str_source is empty")
                Return str_Source
            End If
            If String.IsNullOrEmpty(str_Var) Then
                Log.Debug("ReplaceHashNumberInHTM Exit while str_var is empty")
                Return str_Source
            End If

            ' A non-empty INI_Replace2 switches from counting blanks to cutting back to that
            ' separator character.
            If Not String.IsNullOrEmpty(ModXML.INI_Replace2) Then
                Return ReplaceHashNumberToSearchValue(str_Source, str_Var)
            End If
            Try
                ' Ordinal search, so case and culture do not affect the match.
                If str_Source.IndexOf(str_Var, StringComparison.Ordinal) = -1 Then
                    Return str_Source
                End If
            Catch ex As Exception
                Log.Debug("ReplaceHashNumberInHTM ex: " + ex.ToString + Environment.NewLine +
                    "<" + str_Source + "><" + str_Var + ">")
                Return str_Source
            End Try
            Log.Debug("ReplaceHashNumberInHTM Var found: " + str_Var)
            Dim p_Left As String = String.Empty
            Dim p_Right As String = String.Empty
            Dim counter As Integer = 0
            Dim iPos As Integer
            Dim iEndPos As Integer
            ' "#1" is handled before "#2"; the second search sees the text already shortened by
            ' the first.
            For i = 1 To 2
                Dim sSearch As String = "#" + i.ToString + str_Var
                iPos = str_Source.IndexOf(sSearch, StringComparison.Ordinal)
                If iPos > -1 Then
                    p_Left = str_Source.Substring(0, iPos)
                    p_Right = str_Source.Substring(iPos)
                    counter = 0
                    iEndPos = 0
                    ' Counts blanks backwards from the marker, with the blank directly before it
                    ' as the first. "#1" stops at the second blank and "#2" at the third, removing
                    ' one or two words. Example with str_Var "X": "a b c #1X d" becomes "a b  d".
                    For w = p_Left.Length - 1 To 0 Step -1
                        Dim b As String = p_Left.Substring(w, 1)
                        If b = " " Then
                            counter += 1
                            If counter = i + 1 Then
                                iEndPos = w + 1
                                Exit For
                            End If
                        End If
                    Next
                    ' With fewer blanks than needed, iEndPos stays 0 and everything before the
                    ' marker is removed; for example, "c #1X d" becomes " d".
                    Dim iLen As Integer = iPos - iEndPos
                    ' iPos - iLen equals iEndPos, so this keeps the text up to and including the
                    ' stopping blank.
                    p_Left = p_Left.Substring(0, iPos - iLen)
                    ' Drops the marker itself; the text after it, including its leading blank, is
                    ' kept.
                    p_Right = p_Right.Substring(sSearch.Length)
                    str_Source = p_Left + p_Right
                End If
            Next
            Return str_Source

        Catch ex As Exception
            ' The logging is itself guarded, so even a failing log call still returns the text as
            ' it stood.
            Try
                Log.Debug("ReplaceHashNumberInHTM ERROR: " + ex.Message + Environment.NewLine + Environment.NewLine +
                    str_Var + Environment.NewLine + Environment.NewLine + str_Source)
                Return str_Source
            Catch ex1 As Exception
                Log.Debug("ReplaceHashNumberInHTM ERROR EX1: " + ex1.Message)
                Return str_Source
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Replacement of #1 #2 by searching for ModXML.INI_Replace2
    ''' </summary>
    ''' <param name="str_Source"></param>
    ''' <param name="str_Var"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplaceHashNumberToSearchValue(ByVal str_Source As String, ByVal str_Var As String) As String
        ' Variant of ReplaceHashNumber that cuts back to a separator character from
        ' ModXML.INI_Replace2 instead of counting blanks. The separator itself is removed, along
        ' with the text between it and the marker. Example with separator "|" and str_Var "X":
        ' "a|b c#1X d" becomes "a d".
        Try
            ' Ordinal presence check on str_Var alone; without it, nothing below runs.
            If str_Source.IndexOf(str_Var, StringComparison.Ordinal) = -1 Then
                Log.Debug("ReplaceHashNumberToSearchValue Var not found: " + str_Var)
                Return str_Source
            End If
            Dim p_Left As String = String.Empty
            Dim p_Right As String = String.Empty
            Dim counter As Integer = 0
            Dim iPos As Integer
            Dim iEndPos As Integer
            For i = 1 To 2
                Dim sSearch As String = "#" + i.ToString + str_Var
                iPos = str_Source.IndexOf(sSearch, StringComparison.Ordinal)
                If iPos > -1 Then
                    p_Left = str_Source.Substring(0, iPos)
                    p_Right = str_Source.Substring(iPos)
                    For w = p_Left.Length - 1 To 0 Step -1
                        Dim b As String = p_Left.Substring(w, 1)
                        ' b is a single character, so only a one-character ModXML.INI_Replace2 can
                        ' ever match.
                        If b = ModXML.INI_Replace2 Then
                            counter += 1
                            If counter = 1 Then
                                iEndPos = w
                                Exit For
                            End If
                        End If
                    Next
                    Dim iLen As Integer = iPos - iEndPos
                    ' iPos - iLen equals iEndPos, the index of the separator, so the separator is
                    ' cut off along with the words.
                    p_Left = p_Left.Substring(0, iPos - iLen)
                    p_Right = p_Right.Substring(sSearch.Length)
                    str_Source = p_Left + p_Right
                End If
            Next
            Return str_Source
        Catch ex As Exception
            Log.Debug("ReplaceHashNumberToSearchValue ERROR: " + ex.Message)
            Return str_Source
        End Try
    End Function

#End Region

#Region "ReplaceFillVar"
    ''' <summary>
    ''' Function for replace the <Fill(x)> to Fill x Blanks
    ''' </summary>
    ''' <param name="str_Source">Htmtext</param>
    ''' <returns>HTMTEXT</returns>
    ''' <remarks></remarks>
    Public Function ReplaceFillVarInTXT(ByVal str_Source As String) As String
        ' Replaces each "@@Fill(n)" with enough blanks to pad the current line to n characters, so
        ' the text after the marker starts in column n+1. Example: "Tel:@@Fill(10)123" becomes
        ' "Tel:", six blanks and "123". A line that already has n characters or more before the
        ' marker gets no blanks.
        Try

            Dim g As String

            ' The search is case-sensitive; "@@fill(" is not expanded.
            While InStr(str_Source, "@@Fill(") > 0
                Dim m_Text As String
                Dim i As Integer
                Dim p_Start As Integer
                Dim p_End As Integer
                Dim p_Temp As String
                Dim p_Number As String
                Dim p_Left As Integer

                p_Start = InStr(str_Source, "@@Fill(")
                ' The first ")" after the marker closes it; the number is the text between "(" and
                ' that parenthesis.
                p_End = InStr(p_Start, str_Source, ")")

                ' The marker is seven characters long, so the number starts seven positions after
                ' it.
                p_Number = Mid(str_Source, p_Start + 7, p_End - p_Start - 7)

                ' A non-numeric number or a missing ")" raises an exception. The Catch then
                ' returns the text with this marker and any later ones still in place.
                i = Convert.ToInt32(p_Number)

                m_Text = str_Source
                str_Source = Left(m_Text, p_Start - 1)
                p_Temp = StrReverse(str_Source)
                ' p_Left is the one-based column of the marker: the distance back to the preceding
                ' line break or, on the first line, p_Start itself.
                p_Left = InStr(p_Temp, vbLf & vbCr)
                If p_Left = 0 Then p_Left = p_Start
                g = Left(m_Text, p_Start - 1)
                ' Loops from the column to n, adding n - column + 1 blanks; when the column
                ' exceeds n, the loop does not run.
                For k As Integer = p_Left To i
                    g = g + " "
                Next
                ' Everything after the closing parenthesis is kept unchanged.
                g = g + Mid(m_Text, p_End + 1)
                str_Source = g
            End While
            Return str_Source
        Catch ex As Exception
            Return str_Source
        End Try
    End Function

#End Region
#End Region


#Region "RichTextBox"
    ''' <summary>
    ''' Wrapper fuction to replace string inside HTM or RTF with other string
    ''' used for replace text inside text
    ''' HTM, CONVERT to text manualy before replace
    ''' </summary>
    ''' <param name="str_source">htmlstring</param>
    ''' <param name="str_Var">variable which will be replaced in htmlstring</param>
    ''' <returns>htmlstring without replaced text</returns>
    ''' <remarks></remarks>
    Public Function ReplaceByType(ByVal myExtension As myFormat, ByVal str_source As String, ByVal str_Var As String) As String
        ' Chooses the line-removal routine for the output format: HTML lines bounded by <br> or
        ' <hr>, RTF lines bounded by \line, and text lines bounded by CRLF. A format outside the
        ' three returns the text unchanged.
        Select Case myExtension
            Case myFormat.htm
                Return Replace_InHTM(str_source, str_Var)
            Case myFormat.rtf
                Return ReplaceInRTF(str_source, str_Var)
            Case myFormat.txt
                Return ReplaceInTXT(str_source, str_Var)
        End Select
        Return str_source
    End Function
#Region "Functions"
    ''' <summary>
    ''' Function which replaced text in HTM while markierung tag <br /> with other source from family
    ''' Used to replace TEXT in HTML
    ''' </summary>
    ''' <param name="str_Source">full htmltext with replacing tags</param>
    ''' <param name="str_Var">variable for replacing tags</param>
    ''' <returns>full htmlstring</returns>
    ''' <remarks></remarks>
    Public Function Replace_InHTM(ByVal str_Source As String, ByVal str_Var As String) As String
        ' Removes the HTML line that contains str_Var, repeating until none is left. The cut runs
        ' from just after the preceding <br> or <hr> through the following <br>, or up to a
        ' following <hr>, which is kept. With no preceding tag, only the part from str_Var onward
        ' goes. Every "<br>" in the result is written as "<br />", including ones that were "<br>"
        ' originally.
        Try
            Dim g, f As String
            Dim m_Text As String
            Dim p_Start As Integer
            Dim p_End As Integer
            Dim p_Temp As String
            Dim p_Left As Integer

            While InStr(str_Source, str_Var) > 0
                ' Self-closing breaks are made uniform first, so one four-character tag can be
                ' searched for.
                str_Source = str_Source.Replace("<br />", "<br>")
                ' Zero-based index of the match, used as a one-based start for the InStr calls
                ' below.
                p_Start = InStr(str_Source, str_Var) - 1
                p_End = InStr(p_Start, str_Source, "<br>")
                Dim p_end2 As Integer = InStr(p_Start, str_Source, "<hr>")
                ' When an <hr> comes before the next <br>, p_End is set four short, so that adding
                ' four below lands on the <hr> itself and keeps it.
                If p_end2 > 0 AndAlso p_end2 < p_End Then
                    p_End = p_end2   '            <hr>
                    p_End = p_End - 4    '            <hr />
                End If
                If p_End > 0 Then
                    ' Moves past the four characters of "<br>", so that tag is removed along with
                    ' the line.
                    p_End = p_End + 4
                End If

                m_Text = str_Source
                str_Source = Left(m_Text, p_Start)
                p_Temp = StrReverse(str_Source)
                ' ">rb<" and ">rh<" are the tags reversed; the nearer of the two before the match
                ' marks where the line starts.
                p_Left = InStr(p_Temp, ">rb<")
                Dim p_Left2 As Integer = InStr(p_Temp, ">rh<")
                If p_Left2 > 0 AndAlso p_Left2 < p_Left Then
                    p_Left = p_Left2
                End If
                If p_Left = 0 Then
                    ' No tag before the match: the text before str_Var stays, and only str_Var
                    ' through the end of the line is cut.
                    g = Mid(m_Text, p_End)
                    g = str_Source + g
                    g = g.Replace("<br>", "<br />")
                    str_Source = g
                Else
                    ' p_Start becomes the position just after the ">" of the preceding tag, so
                    ' that tag is kept. Example with str_Var "X": "A<br>Tel X<br>B" gives "A<br
                    ' />B".
                    p_Start = p_Start - p_Left + 1
                    f = Left(m_Text, p_Start)
                    g = Mid(m_Text, p_End)
                    f = f + g
                    f = f.Replace("<br>", "<br />")
                    str_Source = f
                End If
            End While
            Return str_Source

        Catch ex As Exception
            Return str_Source
        End Try
    End Function

    ''' <summary>
    ''' Function which replaced text in RTF while markierung tag <\line> with other source from family
    ''' Used to replace TEXT in HTML
    ''' </summary>
    ''' <param name="str_Source">full rtftext with replacing tags</param>
    ''' <param name="str_Var">variable for replacing tags</param>
    ''' <returns>full rtfstring</returns>
    ''' <remarks></remarks>
    Public Function ReplaceInRTF(ByVal str_Source As String, ByVal str_Var As String) As String
        ' Removes the RTF line containing str_Var, bounded by RtfTag: the preceding \line and the
        ' line content go, and the following \line is kept. Example: "A\line Tel X\line B" with
        ' "X" gives "A\line B". With no preceding \line, the text before str_Var stays, and
        ' str_Var through the following \line is removed.
        Try
            Dim g, f As String
            Dim m_Text As String
            Dim p_Start As Integer
            Dim p_End As Integer
            Dim p_Temp As String
            Dim p_Left As Integer

            Dim Loop1 As Integer = 0
            Do
                Loop1 += 1
                ' Caps the loop: on the twentieth pass it logs and returns the text as it stands,
                ' so at most nineteen occurrences are removed per call.
                If Loop1 = 20 Then
                    Log.Debug("ERROR ReplaceInRTF EXIT after 5 LOOPS:" + str_Var)
                    Return str_Source
                End If
                ' Normal exit: no occurrence is left.
                If InStr(str_Source, str_Var) <= 0 Then Exit Do
                p_Start = InStr(str_Source, str_Var) - 1
                p_End = InStr(p_Start, str_Source, RtfTag)
                m_Text = str_Source
                str_Source = Left(m_Text, p_Start)
                p_Temp = StrReverse(str_Source)
                ' Searching for the reversed tag in the reversed prefix finds the nearest \line
                ' before the match.
                p_Left = InStr(p_Temp, StrReverse(RtfTag))
                If p_Left = 0 Then
                    ' p_End is the one-based start of the following tag; adding its length skips
                    ' past it, so that tag goes too.
                    f = Mid(m_Text, p_End + RtfTag.Length)
                    f = str_Source + f
                    str_Source = f
                Else
                    ' Moves back over the match distance and four more characters to the backslash
                    ' of the preceding tag, so Left keeps only the text before that tag.
                    p_Start = p_Start - p_Left - 4 '</h1> - 2 FOR BACKSTRING
                    g = Left(m_Text, p_Start)
                    ' Starts at the following tag, which is therefore kept.
                    g = g + Mid(m_Text, p_End)
                    str_Source = g
                End If
            Loop
            Return str_Source

        Catch ex As Exception
            Return str_Source
        End Try

    End Function

#End Region
#End Region

#Region "Replace Variable in Var"
    ''' <summary>
    ''' Rewrites attributes of cUser in place from ModXML.INI_5_DefReplaceInVariables, so the edits
    ''' appear in all later placeholder substitutions for this user object. Field 0 is the attribute
    ''' name, field 1 the text to find or "[tolower]"/"[toupper]", field 2 the replacement or
    ''' "regex(pattern,replacement)", and field 3 a login or group (empty means "*"). Entries apply
    ''' in list order, each seeing earlier edits.
    ''' </summary>
    Public Sub ReplaceInVariable(ByVal cUser As ActiveDirectory.ADUser)
        For i = 0 To ModXML.INI_5_DefReplaceInVariables.Count - 1 'Eintrage im Inifile auslesen 
            If Not ModXML.INI_5_DefReplaceInVariables(i) Is Nothing Then
                ' At least four fields are needed, since index 3 is read without padding.
                Dim iData As String() = ModXML.INI_5_DefReplaceInVariables(i).Split(";")
                Dim myVar As String = iData(0)
                ' Only [space] is decoded here; the [semicolon] tokens used by the other rule
                ' lists stay literal.
                Dim sFor As String = iData(1).Replace("[space]", " ")
                Dim sTo As String = iData(2).Replace("[space]", " ")
                If String.IsNullOrEmpty(iData(3)) Then
                    iData(3) = "*"
                End If
                Dim blnFound As Boolean = False
                ' A $user= entry compares the rest with Login, ignoring case; anything else goes
                ' to FoundUserInGroup.
                If iData(3).ToLower.StartsWith("$user=") Then
                    Dim sName As String = iData(3).Substring(6)
                    Log.Debug("ReplaceInVariable User compare with: " + sName.ToLower)
                    If cUser.Login.ToLower = sName.ToLower Then
                        Log.Debug("ReplaceInVariable User match: " + sName + " --- " + cUser.Login.ToLower)
                        blnFound = True
                    End If
                ElseIf FoundUserInGroup(iData(3), cUser) Then
                    blnFound = True
                End If
                If blnFound Then
                    Dim blnReplaceValue As Boolean = True
                    ' The attribute name and find text are tested for emptiness before
                    ' placeholders are resolved.
                    If String.IsNullOrEmpty(myVar) Then blnReplaceValue = False
                    If String.IsNullOrEmpty(sFor) Then blnReplaceValue = False
                    ' The find text may contain @@ or ## placeholders of other attributes, which
                    ' are resolved from the user's current values.
                    sFor = ReplaceTxTVariable(sFor, cUser)
                    ' Case changes ignore field 2 and the emptiness flag.
                    If sFor.ToLower = "[tolower]" Then
                        ReplaceValueToLower(myVar, cUser)
                    ElseIf sFor.ToLower = "[toupper]" Then
                        ReplaceValueToUpper(myVar, cUser)
                    Else
                        ' The replacement must be non-empty as well; a failed check is only
                        ' logged, and the user stays unchanged.
                        If String.IsNullOrEmpty(sTo) Then blnReplaceValue = False
                        If Not blnReplaceValue Then
                            Log.Debug(String.Format("ERROR ReplaceInVariable - myVar: {0} sFor {1} sTo {2}", myVar, sFor, sTo))
                        Else
                            ' The regex form ignores the find text. "regex(" is cut off, then the
                            ' last character is dropped, and the rest is split at every comma, so
                            ' the pattern cannot contain a comma and only the first two parts are
                            ' used. Example: "regex(\s+,_)" gives pattern "\s+" and replacement
                            ' "_".
                            If sTo.ToLower.StartsWith("regex(") Then
                                Dim sPart As String = sTo.Substring(6)
                                sPart = sPart.Substring(0, sPart.Length - 1)
                                Dim iPart As String() = sPart.Split(",")
                                Dim sPattern As String = iPart(0)
                                Dim sReplacement As String = iPart(1)
                                Log.Debug(String.Format(" ReplacebyRegexInVariable - myVar: {0} Pattern {1} Replacement {2}", myVar, sPattern, sReplacement))
                                ReplacebyRegexInVariable(myVar, sPattern, sReplacement, cUser)
                            Else
                                Log.Debug(String.Format(" ReplaceInVariable - myVar: {0} sFor {1} sTo {2}", myVar, sFor, sTo))
                                ReplaceValueInVariable(myVar, sFor, sTo, cUser)
                            End If
                        End If
                    End If
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Applies Regex.Replace to the named attribute and stores the result back. Names without a
    ''' case here, among them sAMAccountName, cn, distinguishedName, firstchargivenName and the
    ''' multi-valued ones, change nothing. An invalid pattern or a Nothing attribute throws inside
    ''' the Try and is only logged. Callers ignore the Boolean result.
    ''' </summary>
    Private Function ReplacebyRegexInVariable(ByVal VarName As String, ByVal Pattern As String, ByVal Replacement As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Try
            Select Case VarName
                Case "givenName"
                    cUser.GivenName = System.Text.RegularExpressions.Regex.Replace(cUser.GivenName, Pattern, Replacement)
                Case "initials"
                    cUser.Initials = System.Text.RegularExpressions.Regex.Replace(cUser.Initials, Pattern, Replacement)
                Case "middleName"
                    cUser.MiddleName = System.Text.RegularExpressions.Regex.Replace(cUser.MiddleName, Pattern, Replacement)
                Case "division"
                    cUser.Division = System.Text.RegularExpressions.Regex.Replace(cUser.Division, Pattern, Replacement)
                Case "sn"
                    cUser.SurName = System.Text.RegularExpressions.Regex.Replace(cUser.SurName, Pattern, Replacement)
                Case "displayName"
                    cUser.DisplayName = System.Text.RegularExpressions.Regex.Replace(cUser.DisplayName, Pattern, Replacement)
                Case "description"
                    cUser.Description = System.Text.RegularExpressions.Regex.Replace(cUser.Description, Pattern, Replacement)
                Case "PhysicalDeliveryOfficeName"
                    cUser.PhysicalDeliveryOfficeName = System.Text.RegularExpressions.Regex.Replace(cUser.PhysicalDeliveryOfficeName, Pattern, Replacement)
                Case "telephoneNumber"
                    cUser.TelephoneNumber = System.Text.RegularExpressions.Regex.Replace(cUser.TelephoneNumber, Pattern, Replacement)
                Case "mail"
                    cUser.Mail = System.Text.RegularExpressions.Regex.Replace(cUser.Mail, Pattern, Replacement)
                Case "mailNickname"
                    cUser.MailNickName = System.Text.RegularExpressions.Regex.Replace(cUser.MailNickName, Pattern, Replacement)
                Case "wWWHomepage"
                    cUser.WWWHomePage = System.Text.RegularExpressions.Regex.Replace(cUser.WWWHomePage, Pattern, Replacement)
                Case "streetAdress"
                    cUser.StreetAddress = System.Text.RegularExpressions.Regex.Replace(cUser.StreetAddress, Pattern, Replacement)
                Case "postOfficeBox"
                    cUser.PostOfficeBox = System.Text.RegularExpressions.Regex.Replace(cUser.PostOfficeBox, Pattern, Replacement)
                Case "l"
                    cUser.Location = System.Text.RegularExpressions.Regex.Replace(cUser.Location, Pattern, Replacement)
                Case "st"
                    cUser.State = System.Text.RegularExpressions.Regex.Replace(cUser.State, Pattern, Replacement)
                Case "postalCode"
                    cUser.PostalCode = System.Text.RegularExpressions.Regex.Replace(cUser.PostalCode, Pattern, Replacement)
                Case "c"
                    cUser.CountryName = System.Text.RegularExpressions.Regex.Replace(cUser.CountryName, Pattern, Replacement)
                Case "CO"
                    cUser.Country = System.Text.RegularExpressions.Regex.Replace(cUser.Country, Pattern, Replacement)
                Case "UserPrincipalName"
                    cUser.UserPrincipalName = System.Text.RegularExpressions.Regex.Replace(cUser.UserPrincipalName, Pattern, Replacement)
                Case "profilePath"
                    cUser.ProfilePath = System.Text.RegularExpressions.Regex.Replace(cUser.ProfilePath, Pattern, Replacement)
                Case "scriptPath"
                    cUser.ScriptPath = System.Text.RegularExpressions.Regex.Replace(cUser.ScriptPath, Pattern, Replacement)
                Case "homeDirectory"
                    cUser.HomeDirectory = System.Text.RegularExpressions.Regex.Replace(cUser.HomeDirectory, Pattern, Replacement)
                Case "homeDrive"
                    cUser.HomeDrive = System.Text.RegularExpressions.Regex.Replace(cUser.HomeDrive, Pattern, Replacement)
                Case "homePhone"
                    cUser.HomePhone = System.Text.RegularExpressions.Regex.Replace(cUser.HomePhone, Pattern, Replacement)
                Case "pager"
                    cUser.Pager = System.Text.RegularExpressions.Regex.Replace(cUser.Pager, Pattern, Replacement)
                Case "mobile"
                    cUser.Mobile = System.Text.RegularExpressions.Regex.Replace(cUser.Mobile, Pattern, Replacement)
                Case "facsimileTelephoneNumber"
                    cUser.FacsimileTelephoneNumber = System.Text.RegularExpressions.Regex.Replace(cUser.FacsimileTelephoneNumber, Pattern, Replacement)
                Case "ipPhone"
                    cUser.IpPhone = System.Text.RegularExpressions.Regex.Replace(cUser.IpPhone, Pattern, Replacement)
                Case "info"
                    cUser.Comment = System.Text.RegularExpressions.Regex.Replace(cUser.Comment, Pattern, Replacement)
                Case "title"
                    cUser.Title = System.Text.RegularExpressions.Regex.Replace(cUser.Title, Pattern, Replacement)
                Case "department"
                    cUser.Department = System.Text.RegularExpressions.Regex.Replace(cUser.Department, Pattern, Replacement)
                Case "departmentNumber"
                    cUser.DepartmentNumber = System.Text.RegularExpressions.Regex.Replace(cUser.DepartmentNumber, Pattern, Replacement)
                Case "msExchHomeServerName"
                    cUser.ExchangeHomeServerName = System.Text.RegularExpressions.Regex.Replace(cUser.ExchangeHomeServerName, Pattern, Replacement)
                Case "company"
                    cUser.Company = System.Text.RegularExpressions.Regex.Replace(cUser.Company, Pattern, Replacement)
                Case "manager"
                    cUser.Manager = System.Text.RegularExpressions.Regex.Replace(cUser.Manager, Pattern, Replacement)
                Case "employeeType"
                    cUser.EmployeeType = System.Text.RegularExpressions.Regex.Replace(cUser.EmployeeType, Pattern, Replacement)
                Case "msExchAssistantName"
                    cUser.ExchangeAssistantName = System.Text.RegularExpressions.Regex.Replace(cUser.ExchangeAssistantName, Pattern, Replacement)
                Case "personalTitle"
                    cUser.PersonalTitle = System.Text.RegularExpressions.Regex.Replace(cUser.PersonalTitle, Pattern, Replacement)
                Case "xData1"
                    cUser(1) = System.Text.RegularExpressions.Regex.Replace(cUser(1), Pattern, Replacement)
                Case "xData2"
                    cUser(2) = System.Text.RegularExpressions.Regex.Replace(cUser(2), Pattern, Replacement)
                Case "xData3"
                    cUser(3) = System.Text.RegularExpressions.Regex.Replace(cUser(3), Pattern, Replacement)
                Case "xData4"
                    cUser(4) = System.Text.RegularExpressions.Regex.Replace(cUser(4), Pattern, Replacement)
                Case "xData5"
                    cUser(5) = System.Text.RegularExpressions.Regex.Replace(cUser(5), Pattern, Replacement)
                Case "xData6"
                    cUser(6) = System.Text.RegularExpressions.Regex.Replace(cUser(6), Pattern, Replacement)
                Case "xData7"
                    cUser(7) = System.Text.RegularExpressions.Regex.Replace(cUser(7), Pattern, Replacement)
                Case "xData8"
                    cUser(8) = System.Text.RegularExpressions.Regex.Replace(cUser(8), Pattern, Replacement)
                Case "xData9"
                    cUser(9) = System.Text.RegularExpressions.Regex.Replace(cUser(9), Pattern, Replacement)
                Case "xData10"
                    cUser(10) = System.Text.RegularExpressions.Regex.Replace(cUser(10), Pattern, Replacement)
                Case "xData11"
                    cUser(11) = System.Text.RegularExpressions.Regex.Replace(cUser(11), Pattern, Replacement)
                Case "xData12"
                    cUser(12) = System.Text.RegularExpressions.Regex.Replace(cUser(12), Pattern, Replacement)
                Case "xData13"
                    cUser(13) = System.Text.RegularExpressions.Regex.Replace(cUser(13), Pattern, Replacement)
                Case "xData14"
                    cUser(14) = System.Text.RegularExpressions.Regex.Replace(cUser(14), Pattern, Replacement)
                Case "xData15"
                    cUser(15) = System.Text.RegularExpressions.Regex.Replace(cUser(15), Pattern, Replacement)
            End Select
        Catch ex As Exception
            Log.Debug("Error in ReplayebyRegexInVariable: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Plain String.Replace on the named attribute: ordinal, case-sensitive, every occurrence. The
    ''' same names are supported as in the regex variant. There is no Try, so an exception, for
    ''' example from a Nothing attribute, reaches the caller of ReplaceInVariable.
    ''' </summary>
    Private Function ReplaceValueInVariable(ByVal VarName As String, ByVal sFor As String, ByVal STo As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Select Case VarName
            Case "givenName"
                cUser.GivenName = cUser.GivenName.Replace(sFor, STo)
            Case "initials"
                cUser.Initials = cUser.Initials.Replace(sFor, STo)
            Case "middleName"
                cUser.MiddleName = cUser.MiddleName.Replace(sFor, STo)
            Case "division"
                cUser.Division = cUser.Division.Replace(sFor, STo)
            Case "sn"
                cUser.SurName = cUser.SurName.Replace(sFor, STo)
            Case "displayName"
                cUser.DisplayName = cUser.DisplayName.Replace(sFor, STo)
            Case "description"
                cUser.Description = cUser.Description.Replace(sFor, STo)
            Case "PhysicalDeliveryOfficeName"
                cUser.PhysicalDeliveryOfficeName = cUser.PhysicalDeliveryOfficeName.Replace(sFor, STo)
            Case "telephoneNumber"
                cUser.TelephoneNumber = cUser.TelephoneNumber.Replace(sFor, STo)
            Case "mail"
                cUser.Mail = cUser.Mail.Replace(sFor, STo)
            Case "mailNickname"
                cUser.MailNickName = cUser.MailNickName.Replace(sFor, STo)
            Case "wWWHomepage"
                cUser.WWWHomePage = cUser.WWWHomePage.Replace(sFor, STo)
            Case "streetAdress"
                cUser.StreetAddress = cUser.StreetAddress.Replace(sFor, STo)
            Case "postOfficeBox"
                cUser.PostOfficeBox = cUser.PostOfficeBox.Replace(sFor, STo)
            Case "l"
                cUser.Location = cUser.Location.Replace(sFor, STo)
            Case "st"
                cUser.State = cUser.State.Replace(sFor, STo)
            Case "postalCode"
                cUser.PostalCode = cUser.PostalCode.Replace(sFor, STo)
            Case "c"
                cUser.CountryName = cUser.CountryName.Replace(sFor, STo)
            Case "CO"
                cUser.Country = cUser.Country.Replace(sFor, STo)
            Case "UserPrincipalName"
                cUser.UserPrincipalName = cUser.UserPrincipalName.Replace(sFor, STo)
            Case "profilePath"
                cUser.ProfilePath = cUser.ProfilePath.Replace(sFor, STo)
            Case "scriptPath"
                cUser.ScriptPath = cUser.ScriptPath.Replace(sFor, STo)
            Case "homeDirectory"
                cUser.HomeDirectory = cUser.HomeDirectory.Replace(sFor, STo)
            Case "homeDrive"
                cUser.HomeDrive = cUser.HomeDrive.Replace(sFor, STo)
            Case "homePhone"
                cUser.HomePhone = cUser.HomePhone.Replace(sFor, STo)
            Case "pager"
                cUser.Pager = cUser.Pager.Replace(sFor, STo)
            Case "mobile"
                cUser.Mobile = cUser.Mobile.Replace(sFor, STo)
            Case "facsimileTelephoneNumber"
                cUser.FacsimileTelephoneNumber = cUser.FacsimileTelephoneNumber.Replace(sFor, STo)
            Case "ipPhone"
                cUser.IpPhone = cUser.IpPhone.Replace(sFor, STo)
            Case "info"
                cUser.Comment = cUser.Comment.Replace(sFor, STo)
            Case "title"
                cUser.Title = cUser.Title.Replace(sFor, STo)
            Case "department"
                cUser.Department = cUser.Department.Replace(sFor, STo)
            Case "departmentNumber"
                cUser.DepartmentNumber = cUser.DepartmentNumber.Replace(sFor, STo)
            Case "msExchHomeServerName"
                cUser.ExchangeHomeServerName = cUser.ExchangeHomeServerName.Replace(sFor, STo)
            Case "company"
                cUser.Company = cUser.Company.Replace(sFor, STo)
            Case "manager"
                cUser.Manager = cUser.Manager.Replace(sFor, STo)
            Case "employeeType"
                cUser.EmployeeType = cUser.EmployeeType.Replace(sFor, STo)
            Case "msExchAssistantName"
                cUser.ExchangeAssistantName = cUser.ExchangeAssistantName.Replace(sFor, STo)
            Case "personalTitle"
                cUser.PersonalTitle = cUser.PersonalTitle.Replace(sFor, STo)
            Case "xData1"
                cUser(1) = cUser(1).Replace(sFor, STo)
            Case "xData2"
                cUser(2) = cUser(2).Replace(sFor, STo)
            Case "xData3"
                cUser(3) = cUser(3).Replace(sFor, STo)
            Case "xData4"
                cUser(4) = cUser(4).Replace(sFor, STo)
            Case "xData5"
                cUser(5) = cUser(5).Replace(sFor, STo)
            Case "xData6"
                cUser(6) = cUser(6).Replace(sFor, STo)
            Case "xData7"
                cUser(7) = cUser(7).Replace(sFor, STo)
            Case "xData8"
                cUser(8) = cUser(8).Replace(sFor, STo)
            Case "xData9"
                cUser(9) = cUser(9).Replace(sFor, STo)
            Case "xData10"
                cUser(10) = cUser(10).Replace(sFor, STo)
            Case "xData11"
                cUser(11) = cUser(11).Replace(sFor, STo)
            Case "xData12"
                cUser(12) = cUser(12).Replace(sFor, STo)
            Case "xData13"
                cUser(13) = cUser(13).Replace(sFor, STo)
            Case "xData14"
                cUser(14) = cUser(14).Replace(sFor, STo)
            Case "xData15"
                cUser(15) = cUser(15).Replace(sFor, STo)
        End Select
    End Function
    ''' <summary>
    ''' Upper-cases the named attribute using the rules of the current culture; names with no case
    ''' here are ignored.
    ''' </summary>
    Private Function ReplaceValueToUpper(ByVal VarName As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Select Case VarName
            Case "givenName"
                cUser.GivenName = cUser.GivenName.ToUpper
            Case "initials"
                cUser.Initials = cUser.Initials.ToUpper
            Case "middleName"
                cUser.MiddleName = cUser.MiddleName.ToUpper
            Case "division"
                cUser.Division = cUser.Division.ToUpper
            Case "sn"
                cUser.SurName = cUser.SurName.ToUpper
            Case "displayName"
                cUser.DisplayName = cUser.DisplayName.ToUpper
            Case "description"
                cUser.Description = cUser.Description.ToUpper
            Case "PhysicalDeliveryOfficeName"
                cUser.PhysicalDeliveryOfficeName = cUser.PhysicalDeliveryOfficeName.ToUpper
            Case "telephoneNumber"
                cUser.TelephoneNumber = cUser.TelephoneNumber.ToUpper
            Case "mail"
                cUser.Mail = cUser.Mail.ToUpper
            Case "mailNickname"
                cUser.MailNickName = cUser.MailNickName.ToUpper
            Case "wWWHomepage"
                cUser.WWWHomePage = cUser.WWWHomePage.ToUpper
            Case "streetAdress"
                cUser.StreetAddress = cUser.StreetAddress.ToUpper
            Case "postOfficeBox"
                cUser.PostOfficeBox = cUser.PostOfficeBox.ToUpper
            Case "l"
                cUser.Location = cUser.Location.ToUpper
            Case "st"
                cUser.State = cUser.State.ToUpper
            Case "postalCode"
                cUser.PostalCode = cUser.PostalCode.ToUpper
            Case "c"
                cUser.CountryName = cUser.CountryName.ToUpper
            Case "CO"
                cUser.Country = cUser.Country.ToUpper
            Case "UserPrincipalName"
                cUser.UserPrincipalName = cUser.UserPrincipalName.ToUpper
            Case "profilePath"
                cUser.ProfilePath = cUser.ProfilePath.ToUpper
            Case "scriptPath"
                cUser.ScriptPath = cUser.ScriptPath.ToUpper
            Case "homeDirectory"
                cUser.HomeDirectory = cUser.HomeDirectory.ToUpper
            Case "homeDrive"
                cUser.HomeDrive = cUser.HomeDrive.ToUpper
            Case "homePhone"
                cUser.HomePhone = cUser.HomePhone.ToUpper
            Case "pager"
                cUser.Pager = cUser.Pager.ToUpper
            Case "mobile"
                cUser.Mobile = cUser.Mobile.ToUpper
            Case "facsimileTelephoneNumber"
                cUser.FacsimileTelephoneNumber = cUser.FacsimileTelephoneNumber.ToUpper
            Case "ipPhone"
                cUser.IpPhone = cUser.IpPhone.ToUpper
            Case "info"
                cUser.Comment = cUser.Comment.ToUpper
            Case "title"
                cUser.Title = cUser.Title.ToUpper
            Case "department"
                cUser.Department = cUser.Department.ToUpper
            Case "departmentNumber"
                cUser.DepartmentNumber = cUser.DepartmentNumber.ToUpper
            Case "msExchHomeServerName"
                cUser.ExchangeHomeServerName = cUser.ExchangeHomeServerName.ToUpper
            Case "company"
                cUser.Company = cUser.Company.ToUpper
            Case "manager"
                cUser.Manager = cUser.Manager.ToUpper
            Case "employeeType"
                cUser.EmployeeType = cUser.EmployeeType.ToUpper
            Case "msExchAssistantName"
                cUser.ExchangeAssistantName = cUser.ExchangeAssistantName.ToUpper
            Case "personalTitle"
                cUser.PersonalTitle = cUser.PersonalTitle.ToUpper
            Case "xData1"
                cUser(1) = cUser(1).ToUpper
            Case "xData2"
                cUser(2) = cUser(2).ToUpper
            Case "xData3"
                cUser(3) = cUser(3).ToUpper
            Case "xData4"
                cUser(4) = cUser(4).ToUpper
            Case "xData5"
                cUser(5) = cUser(5).ToUpper
            Case "xData6"
                cUser(6) = cUser(6).ToUpper
            Case "xData7"
                cUser(7) = cUser(7).ToUpper
            Case "xData8"
                cUser(8) = cUser(8).ToUpper
            Case "xData9"
                cUser(9) = cUser(9).ToUpper
            Case "xData10"
                cUser(10) = cUser(10).ToUpper
            Case "xData11"
                cUser(11) = cUser(11).ToUpper
            Case "xData12"
                cUser(12) = cUser(12).ToUpper
            Case "xData13"
                cUser(13) = cUser(13).ToUpper
            Case "xData14"
                cUser(14) = cUser(14).ToUpper
            Case "xData15"
                cUser(15) = cUser(15).ToUpper
        End Select
    End Function
    ''' <summary>
    ''' Same name set as ReplaceValueToUpper, lower-casing with the current culture.
    ''' </summary>
    Private Function ReplaceValueToLower(ByVal VarName As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Select Case VarName
            Case "givenName"
                cUser.GivenName = cUser.GivenName.ToLower
            Case "initials"
                cUser.Initials = cUser.Initials.ToLower
            Case "middleName"
                cUser.MiddleName = cUser.MiddleName.ToLower
            Case "division"
                cUser.Division = cUser.Division.ToLower
            Case "sn"
                cUser.SurName = cUser.SurName.ToLower
            Case "displayName"
                cUser.DisplayName = cUser.DisplayName.ToLower
            Case "description"
                cUser.Description = cUser.Description.ToLower
            Case "PhysicalDeliveryOfficeName"
                cUser.PhysicalDeliveryOfficeName = cUser.PhysicalDeliveryOfficeName.ToLower
            Case "telephoneNumber"
                cUser.TelephoneNumber = cUser.TelephoneNumber.ToLower
            Case "mail"
                cUser.Mail = cUser.Mail.ToLower
            Case "mailNickname"
                cUser.MailNickName = cUser.MailNickName.ToLower
            Case "wWWHomepage"
                cUser.WWWHomePage = cUser.WWWHomePage.ToLower
            Case "streetAdress"
                cUser.StreetAddress = cUser.StreetAddress.ToLower
            Case "postOfficeBox"
                cUser.PostOfficeBox = cUser.PostOfficeBox.ToLower
            Case "l"
                cUser.Location = cUser.Location.ToLower
            Case "st"
                cUser.State = cUser.State.ToLower
            Case "postalCode"
                cUser.PostalCode = cUser.PostalCode.ToLower
            Case "c"
                cUser.CountryName = cUser.CountryName.ToLower
            Case "CO"
                cUser.Country = cUser.Country.ToLower
            Case "UserPrincipalName"
                cUser.UserPrincipalName = cUser.UserPrincipalName.ToLower
            Case "profilePath"
                cUser.ProfilePath = cUser.ProfilePath.ToLower
            Case "scriptPath"
                cUser.ScriptPath = cUser.ScriptPath.ToLower
            Case "homeDirectory"
                cUser.HomeDirectory = cUser.HomeDirectory.ToLower
            Case "homeDrive"
                cUser.HomeDrive = cUser.HomeDrive.ToLower
            Case "homePhone"
                cUser.HomePhone = cUser.HomePhone.ToLower
            Case "pager"
                cUser.Pager = cUser.Pager.ToLower
            Case "mobile"
                cUser.Mobile = cUser.Mobile.ToLower
            Case "facsimileTelephoneNumber"
                cUser.FacsimileTelephoneNumber = cUser.FacsimileTelephoneNumber.ToLower
            Case "ipPhone"
                cUser.IpPhone = cUser.IpPhone.ToLower
            Case "info"
                cUser.Comment = cUser.Comment.ToLower
            Case "title"
                cUser.Title = cUser.Title.ToLower
            Case "department"
                cUser.Department = cUser.Department.ToLower
            Case "departmentNumber"
                cUser.DepartmentNumber = cUser.DepartmentNumber.ToLower
            Case "msExchHomeServerName"
                cUser.ExchangeHomeServerName = cUser.ExchangeHomeServerName.ToLower
            Case "company"
                cUser.Company = cUser.Company.ToLower
            Case "manager"
                cUser.Manager = cUser.Manager.ToLower
            Case "employeeType"
                cUser.EmployeeType = cUser.EmployeeType.ToLower
            Case "msExchAssistantName"
                cUser.ExchangeAssistantName = cUser.ExchangeAssistantName.ToLower
            Case "personalTitle"
                cUser.PersonalTitle = cUser.PersonalTitle.ToLower
            Case "xData1"
                cUser(1) = cUser(1).ToLower
            Case "xData2"
                cUser(2) = cUser(2).ToLower
            Case "xData3"
                cUser(3) = cUser(3).ToLower
            Case "xData4"
                cUser(4) = cUser(4).ToLower
            Case "xData5"
                cUser(5) = cUser(5).ToLower
            Case "xData6"
                cUser(6) = cUser(6).ToLower
            Case "xData7"
                cUser(7) = cUser(7).ToLower
            Case "xData8"
                cUser(8) = cUser(8).ToLower
            Case "xData9"
                cUser(9) = cUser(9).ToLower
            Case "xData10"
                cUser(10) = cUser(10).ToLower
            Case "xData11"
                cUser(11) = cUser(11).ToLower
            Case "xData12"
                cUser(12) = cUser(12).ToLower
            Case "xData13"
                cUser(13) = cUser(13).ToLower
            Case "xData14"
                cUser(14) = cUser(14).ToLower
            Case "xData15"
                cUser(15) = cUser(15).ToLower
        End Select
    End Function
#End Region

    ''' <summary>
    ''' For each entry in ModXML.INI_4_DefAutoGroup (0 attribute name, 1 test value, 2 group when
    ''' matched, 3 group otherwise), it evaluates DidValueHaveSearchValue and logs which group field
    ''' applies. It changes no user or group data, and it returns False only when an exception was
    ''' caught.
    ''' </summary>
    Private Function AutoAddGroupAtRuntime(ByVal cUser As ActiveDirectory.ADUser) As Boolean
        Try

            For int_i = 0 To ModXML.INI_4_DefAutoGroup.Count - 1 'Eintrage im Inifile auslesen  
                If Not ModXML.INI_4_DefAutoGroup(int_i) Is Nothing Then
                    Dim IniData As String() = ModXML.INI_4_DefAutoGroup(int_i).Split(";")
                    ' An entry with an empty attribute name is skipped before any test.
                    If Not String.IsNullOrEmpty(IniData(0)) Then
                        Dim blnFound As Boolean = DidValueHaveSearchValue(IniData(0), IniData(1), cUser)
                        Log.Debug("AutoAddGroupAtRuntime IsSearchedValue: " + blnFound.ToString + " --- " + IniData(0) + " --- " + IniData(1))
                        If blnFound Then
                            If Not String.IsNullOrEmpty(IniData(2)) Then
                                Log.Debug("AutoAddGroupAtRuntime UserGroup added (FOUND): " + IniData(2))
                                'Keine Gruppen automatisch vergeben
                            End If
                        Else
                            If Not String.IsNullOrEmpty(IniData(3)) Then
                                Log.Debug("AutoAddGroupAtRuntime UserGroup added (NOTFOUND): " + IniData(3))
                                'Keine Gruppen automatisch vergeben
                            End If
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Log.Debug("ERROR AutoAddGroupAtRuntime: " + ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' check for Variable with Value inside the mailstring
    ''' search in the options for this value in mailstring
    ''' </summary>
    ''' <param name="VarName"></param>
    ''' <param name="VarValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DidValueHaveSearchValue(ByVal VarName As String, ByVal VarValue As String, ByVal cUser As ActiveDirectory.ADUser) As Boolean
        ' Reads the named attribute as text, with multi-valued attributes through their ...String
        ' properties, and tests it against VarValue. "$hasvalue" needs non-blank content after
        ' Trim, "$hasnovalue" blank content, and anything else a case-insensitive substring. An
        ' unknown name yields an empty value, so "$hasnovalue" then holds and "$hasvalue" does
        ' not.
        Dim CheckValue As String = String.Empty
        Select Case VarName
            Case "givenName"
                CheckValue = cUser.GivenName
            Case "firstchargivenName"
                CheckValue = cUser.FirstCharGivenName
            Case "initials"
                CheckValue = cUser.Initials
            Case "middleName"
                CheckValue = cUser.MiddleName
            Case "division"
                CheckValue = cUser.Division
            Case "sn"
                CheckValue = cUser.SurName
            Case "displayName"
                CheckValue = cUser.DisplayName
            Case "description"
                CheckValue = cUser.Description
            Case "PhysicalDeliveryOfficeName"
                CheckValue = cUser.PhysicalDeliveryOfficeName
            Case "telephoneNumber"
                CheckValue = cUser.TelephoneNumber
            Case "otherTelephone"
                CheckValue = cUser.OtherTelephoneNumberString
            Case "mail"
                CheckValue = cUser.Mail
            Case "mailNickname"
                CheckValue = cUser.MailNickName
            Case "wWWHomepage"
                CheckValue = cUser.WWWHomePage
            Case "url"
                CheckValue = cUser.OtherWWWHomePageString
            Case "streetAdress"
                CheckValue = cUser.StreetAddress
            Case "postOfficeBox"
                CheckValue = cUser.PostOfficeBox
            Case "l"
                CheckValue = cUser.Location
            Case "st"
                CheckValue = cUser.State
            Case "postalCode"
                CheckValue = cUser.PostalCode
            Case "c"
                CheckValue = cUser.CountryName
            Case "CO"
                CheckValue = cUser.Country
            Case "UserPrincipalName"
                CheckValue = cUser.UserPrincipalName
            Case "sAMAccountName"
                CheckValue = cUser.Login
            Case "logonWorkstations"
                CheckValue = cUser.LogonWorkstationString
            Case "profilePath"
                CheckValue = cUser.ProfilePath
            Case "scriptPath"
                CheckValue = cUser.ScriptPath
            Case "homeDirectory"
                CheckValue = cUser.HomeDirectory
            Case "homeDrive"
                CheckValue = cUser.HomeDrive
            Case "homePhone"
                CheckValue = cUser.HomePhone
            Case "otherHomePhone"
                CheckValue = cUser.OtherHomePhoneString
            Case "pager"
                CheckValue = cUser.Pager
            Case "otherPager"
                CheckValue = cUser.OtherPagerString
            Case "mobile"
                CheckValue = cUser.Mobile
            Case "otherMobile"
                CheckValue = cUser.OtherMobileString
            Case "facsimileTelephoneNumber"
                CheckValue = cUser.FacsimileTelephoneNumber
            Case "otherFacsimileTelephoneNumber"
                CheckValue = cUser.OtherFacsimileTelephoneNumberString
            Case "ipPhone"
                CheckValue = cUser.IpPhone
            Case "otherIpPhone"
                CheckValue = cUser.OtherIpPhoneString
            Case "info"
                CheckValue = cUser.Comment
            Case "title"
                CheckValue = cUser.Title
            Case "department"
                CheckValue = cUser.Department
            Case "departmentNumber"
                CheckValue = cUser.DepartmentNumber
            Case "msExchHomeServerName"
                CheckValue = cUser.ExchangeHomeServerName
            Case "company"
                CheckValue = cUser.Company
            Case "manager"
                CheckValue = cUser.Manager
            Case "cn"
                CheckValue = cUser.CN
            Case "distinguishedName"
                CheckValue = cUser.DistinguishedName
            Case "employeeType"
                CheckValue = cUser.EmployeeType
            Case "msExchAssistantName"
                CheckValue = cUser.ExchangeAssistantName
            Case "personalTitle"
                CheckValue = cUser.PersonalTitle
            Case "xData1"
                CheckValue = cUser(1)
            Case "xData2"
                CheckValue = cUser(2)
            Case "xData3"
                CheckValue = cUser(3)
            Case "xData4"
                CheckValue = cUser(4)
            Case "xData5"
                CheckValue = cUser(5)
            Case "xData6"
                CheckValue = cUser(6)
            Case "xData7"
                CheckValue = cUser(7)
            Case "xData8"
                CheckValue = cUser(8)
            Case "xData9"
                CheckValue = cUser(9)
            Case "xData10"
                CheckValue = cUser(10)
            Case "xData11"
                CheckValue = cUser(11)
            Case "xData12"
                CheckValue = cUser(12)
            Case "xData13"
                CheckValue = cUser(13)
            Case "xData14"
                CheckValue = cUser(14)
            Case "xData15"
                CheckValue = cUser(15)
        End Select
        ' The two keywords are matched ignoring case and take precedence over the substring test.
        If VarValue.ToLower = "$hasvalue" Then
            If CheckValue.Trim.Length > 0 Then
                Return True
            End If
            Return False
        ElseIf VarValue.ToLower = "$hasnovalue" Then
            If CheckValue.Trim.Length = 0 Then
                Return True
            End If
            Return False
        End If
        'find Info in VarName
        If CheckValue.ToLower.Contains(VarValue.ToLower) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Output format read by CheckForUnicode, ReplaceWithLineBreak, ReplaceByType and the format
    ''' filters. In the format filters, anything other than htm or rtf falls to the Case Else and is
    ''' handled as plain text.
    ''' </summary>
    Public Enum myFormat
        htm = 0
        rtf = 1
        txt = 2
    End Enum
    ''' <summary>
    ''' Pair of old and new text; the element type of the list ParseCSV returns.
    ''' </summary>
    Public Structure Replacement
        Dim OriginalValue As String
        Dim NewValue As String
    End Structure
End Class
