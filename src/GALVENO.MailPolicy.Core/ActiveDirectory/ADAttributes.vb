' Holds Active Directory attribute names as string constants, so code that reads or writes
' directory properties uses one spelling per attribute. The class has no instance members and
' cannot be created, so every value is reached through the class name.
Namespace ActiveDirectory
    Public Class ADAttributes


        Public Const PREFERRED_LANGUAGE As String = "preferredLanguage"
        Public Const DEPARTMENT_NUMBER As String = "departmentNumber"
        Public Const LOGON_WORKSTATION As String = "logonWorkstation"
        Public Const MAIL_NICKNAME As String = "mailNickname"
        Public Const USER_PRINCIPAL_NAME As String = "userPrincipalName"
        Public Const HOME_DRIVE As String = "homeDrive"
        Public Const HOME_DIRECTORY As String = "homeDirectory"
        Public Const PROFILE_PATH As String = "profilePath"
        Public Const SCRIPT_PATH As String = "scriptPath"
        Public Const CN As String = "cn"
        Public Const MANAGER As String = "manager"
        ''' <summary>
        ''' The constant name differs from the attribute it names: NOTE holds info.
        ''' </summary>
        Public Const NOTE As String = "info"
        Public Const STATE As String = "st"
        Public Const COMPANY As String = "company"
        ''' <summary>
        ''' COUNTRY holds CO and COUNTRY_NAME holds c; these are two separate attributes, so the two
        ''' constants must not be used interchangeably.
        ''' </summary>
        Public Const COUNTRY As String = "CO"
        Public Const COUNTRY_NAME As String = "c"
        ''' <summary>
        ''' Several constants hold short directory names rather than spelled-out words: LOCATION is
        ''' l, SUR_NAME is sn and JOB_TITLE is title.
        ''' </summary>
        Public Const LOCATION As String = "l"
        Public Const POSTAL_CODE As String = "postalCode"
        Public Const POST_OFFICE_BOX As String = "postOfficeBox"
        Public Const DESCRIPTION As String = "Description"
        Public Const INITIALS As String = "initials"
        Public Const STREET_ADDRESS As String = "streetAddress"
        Public Const DELIVER_AND_REDIRECT As String = "deliverAndRedirect"
        Public Const ALT_RECIPIENT As String = "altRecipient"
        Public Const LEGASY_EXCHANGE_DN As String = "legacyExchangeDN"
        Public Const DISPLAY_NAME As String = "displayName"
        Public Const PROXY_ADDRESSES As String = "proxyAddresses"
        Public Const MAIL As String = "mail"
        Public Const SAM_ACCOUNT_NAME As String = "sAMAccountName"
        Public Const PHYSICAL_DELIVERY_OFFICE_NAME As String = "physicalDeliveryOfficeName"
        Public Const TELEPHONE_NUMBER As String = "telephoneNumber"

        Public Const OTHER_TELEPHONE_NUMBER As String = "otherTelephone"
        Public Const WWW_HOME_PAGE As String = "wWWHomePage"
        ''' <summary>
        ''' OTHER_WWW_HOME_PAGE names the url attribute, not a name built from wWWHomePage.
        ''' </summary>
        Public Const OTHER_WWW_HOME_PAGE As String = "url"
        Public Const HOME_PHONE As String = "homePhone"
        Public Const HOME_MDB As String = "homeMDB"
        Public Const OTHER_HOME_PHONE As String = "otherHomePhone"
        Public Const PAGER As String = "pager"
        Public Const OTHER_PAGER As String = "otherPager"
        Public Const MOBILE As String = "mobile"
        Public Const OTHER_MOBILE As String = "otherMobile"
        Public Const FACSIMILE_TELEPHONE_NUMBER As String = "facsimileTelephoneNumber"
        Public Const OTHER_FACSIMILE_TELEPHONE_NUMBER As String = "otherFacsimileTelephoneNumber"
        Public Const IP_PHONE As String = "ipPhone"
        Public Const OTHER_IP_PHONE As String = "otherIpPhone"

        Public Const DEPARTMENT As String = "department"
        ''' <summary>
        ''' Casing is not uniform across the constants (givenname and middlename here, Description
        ''' and OriginatingServer elsewhere). Directory attribute names are matched without regard
        ''' to case, so lookups still resolve.
        ''' </summary>
        Public Const GIVEN_NAME As String = "givenname"
        Public Const MIDDLE_NAME As String = "middlename"
        Public Const DIVISION As String = "division"
        Public Const SUR_NAME As String = "sn"
        Public Const JOB_TITLE As String = "title"
        Public Const NAME As String = "name"
        Public Const PATH As String = "path"
        Public Const WHEN_CHANGED As String = "whenChanged"
        Public Const OBJECT_GUID As String = "objectGUID"
        Public Const SERIALNUMBER As String = "serialNumber"
        Public Const MSExchTransportPickupDirectoryPath As String = "msExchTransportPickupDirectoryPath"
        Public Const MSExchSmtpPickupDirectory As String = "msExchSmtpPickupDirectory"
        Public Const MSExchSmtpFullyQualifiedDomainName As String = "msExchSmtpFullyQualifiedDomainName"
        Public Const MSExchHomeServerName As String = "msExchHomeServerName"
        Public Const MSExchAssistantName As String = "msExchAssistantName"

        Public Const EMPLOYEE_TYPE As String = "employeeType"
        Public Const PERSONAL_TITLE As String = "personalTitle"
        Public Const MemberOf As String = "memberOf"

        ''' <summary>
        ''' MEMBER has no As clause, so its type is inferred from the literal as String. Unlike the
        ''' other constants, its value is all upper case.
        ''' </summary>
        Public Const MEMBER = "MEMBER"


        Public Const OBJECTCLASS As String = "objectClass"
        Public Const DISTINGUISHED_NAME As String = "distinguishedName"
        ''' <summary>
        ''' EXTENSION_ATTRIBUTE holds the bare prefix with no number after it, so on its own it
        ''' names no single attribute.
        ''' </summary>
        Public Const EXTENSION_ATTRIBUTE As String = "extensionAttribute"

        Public Const EXTENSION_NAME As String = "extensionName"
        Public Const DESTINATION_INDICATOR As String = "destinationIndicator"

        Public Const OriginatingServer As String = "OriginatingServer"

        ''' <summary>
        ''' The private constructor stops instances from being made, so the class serves only as a
        ''' holder of shared constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
