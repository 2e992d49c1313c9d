' Adapts directory data for the mail policy code. GetObjectGuid returns a Guid that stays the same
' for a given DirectoryEntry, even where the runtime cannot supply one. ToCIUser copies an ADUser
' into a new CIUser and, as a side effect, empties string slots in the settings object it is
' given. Group-parsing failures are logged at debug level through the module-wide logger.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging

Namespace ActiveDirectory
    Public Module ActiveDirectoryExtensions
        ''' <summary>
        ''' A single logger, shared by every call in the module.
        ''' </summary>
        Private Log As GALVENO.MailPolicy.Core.Logging.ILogger = GALVENO.MailPolicy.Core.Logging.LogManager.GetLogger("ActiveDirectoryExtensions")
        ''' <summary>
        ''' The entry's GUID. Mono's DirectoryEntry.Guid throws NotImplementedException, so there it is read
        ''' from objectGUID (bytes or text), or made from the distinguished name when that is missing.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function GetObjectGuid(de As DirectoryServices.DirectoryEntry) As Guid
            If Not ADController.OnMono Then Return de.Guid
            Dim value As Object = de.Properties("objectGUID").Value
            ' The Guid constructor accepts a binary objectGUID only if it is exactly 16 bytes
            ' long.
            If TypeOf value Is Byte() Then Return New Guid(DirectCast(value, Byte()))
            Dim result As Guid
            If value IsNot Nothing AndAlso Guid.TryParse(value.ToString(), result) Then Return result
            Using md5 As New Security.Cryptography.MD5CryptoServiceProvider
                ' Last resort: an MD5 hash is 16 bytes, exactly the size of a Guid. Lower-casing
                ' the distinguished name first (or the entry path when the name is missing) means
                ' the same entry always yields the same Guid, however its case is written.
                Return New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(CStr(If(de.Properties("distinguishedName").Value, de.Path)).ToLowerInvariant())))
            End Using
        End Function

        ''' <summary>
        ''' Builds a CIUser field by field. Multi-valued attributes arrive through the source's
        ''' combined String properties, and destinationIndicator, extensionName, thumbnailPhoto and
        ''' jpegPhoto are always set empty.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function ToCIUser(source As ADUser, ByVal mySettings As clsCISignSettings) As CIUser
            Dim user = New CIUser(source.Login)

            user.givenName = source.GivenName
            user.initials = source.Initials
            user.middleName = source.MiddleName
            user.division = source.Division
            user.sn = source.SurName
            user.DisplayName = source.DisplayName
            user.Description = source.Description
            user.PhysicalDeliveryOfficeName = source.PhysicalDeliveryOfficeName
            user.TelephoneNumber = source.TelephoneNumber
            user.otherTelephone = source.OtherTelephoneNumberString

            user.Mail = source.Mail
            user.MailNickName = source.MailNickName
            user.wWWHomepage = source.WWWHomePage
            user.url = source.OtherWWWHomePageString

            user.streetAdress = source.StreetAddress
            user.postOfficeBox = source.PostOfficeBox
            user.l = source.Location
            user.st = source.State
            user.postalCode = source.PostalCode
            user.C = source.CountryName
            user.CO = source.Country


            user.UserPrincipalName = source.UserPrincipalName
            ' An empty login falls back to the mail address. The result overwrites both Login and
            ' sAMAccountName, replacing the value passed to the constructor.
            Dim login As String = source.Login
            If String.IsNullOrEmpty(login) Then
                login = source.Mail
            End If
            user.Login = login

            user.sAMAccountName = login ' we need to update this now !!!
            user.logonWorkstations = source.LogonWorkstationString
            user.profilePath = source.ProfilePath
            user.scriptPath = source.ScriptPath
            user.homeDirectory = source.HomeDirectory
            user.homeDrive = source.HomeDrive
            user.homePhone = source.HomePhone
            user.otherHomePhone = source.OtherHomePhoneString
            user.pager = source.Pager
            user.otherPager = source.OtherPagerString
            user.mobile = source.Mobile
            user.otherMobile = source.OtherMobileString
            user.FacsimileTelephoneNumber = source.FacsimileTelephoneNumber
            user.otherFacsimileTelephoneNumber = source.OtherFacsimileTelephoneNumberString
            user.ipPhone = source.IpPhone
            user.otherIpPhone = source.OtherIpPhoneString
            user.info = source.Comment
            ' The comment is split into lines and forced to exactly ten entries. For example, two
            ' lines give two elements; ReDim Preserve grows the array to ten, and slots 2 to 9 are
            ' then filled with empty strings. Any lines past the tenth are dropped.
            user.InfoArr = Split(user.info, Environment.NewLine)
            ReDim Preserve user.InfoArr(9)
            For loop1 As Integer = 0 To 9
                If user.InfoArr(loop1) Is Nothing Then user.InfoArr(loop1) = String.Empty
            Next

            user.title = source.Title
            user.preferredLanguage = source.PreferredLanguage
            user.department = source.Department
            user.departmentNumber = source.DepartmentNumber
            user.destinationIndicator = String.Empty
            user.msExchHomeServerName = source.ExchangeHomeServerName
            user.company = source.Company
            user.manager = source.Manager
            user.cn = source.CN
            user.DistinguishedName = source.DistinguishedName
            user.personalTitle = source.PersonalTitle
            user.extensionName = String.Empty
            user.employeeType = source.EmployeeType
            user.msExchAssistantName = source.ExchangeAssistantName

            user.thumbnailPhoto = String.Empty
            user.jpegPhoto = String.Empty

            ' Clear the array. We need it cleared for adding the extension attributes later
            For addCount As Integer = 0 To mySettings.AdAttributeLength - 1
                ' This writes into the caller's settings object, so every str_def slot below
                ' AdAttributeLength is empty after the call.
                mySettings.str_def(addCount) = String.Empty
            Next

            For loop1 As Integer = 0 To mySettings.AdAttributeLength - 1

            Next

            For loop1 As Integer = 1 To 15
                Try
                    ' Slots 1 to 15 are copied one at a time. If reading or writing a slot throws,
                    ' that slot becomes empty and copying carries on.
                    user.Item(loop1) = source.xData(loop1)
                Catch ex As Exception
                    user.Item(loop1) = String.Empty
                End Try
            Next


            ' clear existing
            user.publicDelegates.Clear()
            ' Each memberOf entry is reduced to the value of its first name component. Example:
            ' CN=Sales\, EU,OU=Groups becomes CN=Sales--ci-placeholder-- EU,OU=Groups. The text
            ' between the first = and the first comma is Sales--ci-placeholder-- EU, and restoring
            ' the comma gives Sales, EU.
            For loop1 As Integer = 0 To source.MemberOf.Count - 1
                Dim m As String = source.MemberOf(loop1)
                ' escaped commas in the string would break the code below.
                If m.IndexOf("\,") > -1 Then
                    m = m.Replace("\,", "--ci-placeholder--")
                End If

                Dim equalPos As Integer = m.IndexOf("=", 1)
                Dim commaPos As Integer = m.IndexOf(",", 1)

                Dim grpString As String = String.Empty

                If equalPos > -1 Then
                    Try
                        ' When there is no comma (for example CN=Sales), the length is negative
                        ' and Substring throws, so the catch keeps the whole entry.
                        grpString = m.Substring(equalPos + 1, commaPos - equalPos - 1)
                        If grpString.IndexOf("--ci-placeholder--") > -1 Then
                            grpString = grpString.Replace("--ci-placeholder--", ",")
                        End If
                    Catch ex As Exception
                        grpString = m
                        Log.Debug("Exception in Group: " & m)
                    End Try
                Else
                    grpString = m ' In a case we couldn't find a equalPos > -1 it's probably
                    ' just a SEC DL or something not directly in AD. 
                    ' So we set grpString to be that group.
                End If

                ' The replacement is repeated here because the catch and the no-equals branch keep
                ' the raw entry, which may still hold the placeholder. Empty results are not
                ' added.
                grpString = grpString.Replace("--ci-placeholder--", ",")
                If Not String.IsNullOrEmpty(grpString) Then user.MemberOf.Add(grpString)
            Next
            Return user

        End Function
    End Module
End Namespace
