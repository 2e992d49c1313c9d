''' <summary>
''' Fills a MacroStringBuilder with one macro per directory attribute of a CIUser, so templates can
''' refer to a sender's details by attribute name. Every macro name is macroPrefix followed by the
''' attribute name. With the default "" the names are bare, such as "givenName". A prefix such as
''' "x" gives "xgivenName", so one builder can hold several users' values side by side. The class
''' cannot be constructed; it exposes only the shared method.
''' </summary>
Public Class MacroHelper

#Region "Macro helpers"

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Most macro names match the property they read. One differs: "sAMAccountName" takes its value
  ''' from user.Login.
  ''' </summary>
  Public Shared Sub AppendSenderMacros(builder As MacroStringBuilder, user As CIUser, Optional macroPrefix As String = "")
    builder.SetMacro(macroPrefix & "givenName", user.givenName)
    builder.SetMacro(macroPrefix & "firstchargivenName", user.firstchargivenname)
    builder.SetMacro(macroPrefix & "initials", user.initials)
    builder.SetMacro(macroPrefix & "division", user.division)

    builder.SetMacro(macroPrefix & "sn", user.sn)
    builder.SetMacro(macroPrefix & "displayName", user.DisplayName)
    builder.SetMacro(macroPrefix & "description", user.Description)
    builder.SetMacro(macroPrefix & "cn", user.cn)
    builder.SetMacro(macroPrefix & "distinguishedName", user.DistinguishedName)

    builder.SetMacro(macroPrefix & "PhysicalDeliveryOfficeName", user.PhysicalDeliveryOfficeName)
    builder.SetMacro(macroPrefix & "telephoneNumber", user.TelephoneNumber)
    ' Multi-valued attributes become a single ", "-separated string. For example, {"1","2"}
    ' becomes "1, 2".
    builder.SetMacro(macroPrefix & "otherTelephone", String.Join(", ", user.otherTelephone))

    builder.SetMacro(macroPrefix & "mail", user.Mail)

    builder.SetMacro(macroPrefix & "wWWHomepage", user.wWWHomepage)

    builder.SetMacro(macroPrefix & "streetAdress", user.streetAdress)
    builder.SetMacro(macroPrefix & "postOfficeBox", user.postOfficeBox)
    builder.SetMacro(macroPrefix & "st", user.st)
    builder.SetMacro(macroPrefix & "postalCode", user.postalCode)

    builder.SetMacro(macroPrefix & "UserPrincipalName", user.UserPrincipalName)
    builder.SetMacro(macroPrefix & "sAMAccountName", user.Login)

    builder.SetMacro(macroPrefix & "l", user.l)

    builder.SetMacro(macroPrefix & "profilePath", user.profilePath)
    builder.SetMacro(macroPrefix & "scriptPath", user.scriptPath)
    builder.SetMacro(macroPrefix & "homeDirectory", user.homeDirectory)
    builder.SetMacro(macroPrefix & "homeDrive", user.homeDrive)

    builder.SetMacro(macroPrefix & "homePhone", user.homePhone)
    builder.SetMacro(macroPrefix & "otherHomePhone", String.Join(", ", user.otherHomePhone))
    builder.SetMacro(macroPrefix & "pager", user.pager)
    builder.SetMacro(macroPrefix & "otherPager", String.Join(", ", user.otherPager))
    builder.SetMacro(macroPrefix & "mobile", user.mobile)
    builder.SetMacro(macroPrefix & "otherMobile", String.Join(", ", user.otherMobile))
    builder.SetMacro(macroPrefix & "facsimileTelephoneNumber", user.FacsimileTelephoneNumber)
    builder.SetMacro(macroPrefix & "otherFacsimileTelephoneNumber", String.Join(", ", user.otherFacsimileTelephoneNumber))
    builder.SetMacro(macroPrefix & "ipPhone", user.ipPhone)
    builder.SetMacro(macroPrefix & "otherIpPhone", String.Join(", ", user.otherIpPhone))

    builder.SetMacro(macroPrefix & "info", user.info)
    builder.SetMacro(macroPrefix & "title", user.title)
    builder.SetMacro(macroPrefix & "department", user.department)
    builder.SetMacro(macroPrefix & "company", user.company)

    builder.SetMacro(macroPrefix & "CO", user.CO)
    builder.SetMacro(macroPrefix & "manager", user.manager)

    builder.SetMacro(macroPrefix & "c", user.C)
    builder.SetMacro(macroPrefix & "personalTitle", user.personalTitle)

    ' Adds xData1 through xData15 from the user's default indexer. Str returns a positive number
    ' with a leading space, so Str(3) is " 3". Trim makes it "3", which gives the name "xData3"
    ' rather than "xData 3".
    For i As Integer = 1 To 15
      builder.SetMacro(macroPrefix & "xData" & Str(i).Trim(), user(i))
    Next
  End Sub

#End Region
End Class
