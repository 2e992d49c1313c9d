' Instance form of ModXML's INI_* settings, read and written per rule set by clsCISignXML.
<Serializable>
Public Class clsCISignSettings
    ''' <summary>
    ''' Every field is public and mutable, and its initializer sets its default, so a new instance
    ''' keeps these defaults until a reader overwrites them. Because the class is Serializable and
    ''' no field is marked NonSerialized, all fields travel with a serialized instance, including
    ''' the user, pass and key strings below.
    ''' </summary>
    Public INI_Version As Integer = 6
    Public INI_ViewMode As Integer = 0
    Public INI_ModeAuto As Boolean = False
    Public INI_UseActiveDirectory As Boolean = True
    Public INI_OnlyDefaultProfile As Boolean = False
    Public INI_DeleteOtherSignatures As Boolean = False
    Public INI_Allacounts As Boolean = True
    Public INI_SignaturesReadonly As Boolean = False
    Public INI_DetectAccountAutomatic As Boolean = False
    Public INI_AddxData2x1ToMemberOf As Boolean = False
    Public INI_DisallowUserChange As Boolean = False
    ''' <summary>
    ''' The initializer gives each instance its own empty list, so changing one settings object's
    ''' list never shows in another's. The same holds for every New List field below.
    ''' </summary>
    Public INI_3_DefAccountData As New List(Of String)
    Public INI_LdapUser As String = String.Empty
    Public INI_LdapPass As String = String.Empty
    Public INI_LdapAuth As String = String.Empty
    Public INI_LdapKey As String = String.Empty
    Public INI_SQLConnection As String = String.Empty
    Public INI_SQLPass As String = String.Empty

    Public INI_MailServer As String = ""
    Public INI_MailUser As String = ""
    Public INI_MailPass As String = ""
    Public INI_MailTo As String = ""
    Public INI_MailFrom As String = ""
    Public INI_MailSubject As String = ""

    Public INI_DeploySubFolders As Boolean = True
    Public INI_Username As String = "Trial User"
    Public INI_Quantity As Integer = 10
    Public INI_Serial As String = String.Empty
    ''' <summary>
    ''' Dates are kept as dotted text rather than as Date, here and in INI_AD2ContactLastSyncDate.
    ''' Any code that compares or parses them has to use a matching format and culture.
    ''' </summary>
    Public INI_MaintenanceDate As String = "01.01.2006"
    Public INI_MaintenanceDuration As Integer = 1
    Public INI_QRImageZize As Integer = 8
    Public INI_AddSignatureVersion As Boolean = True
    Public INI_AddSignatureVText As String = "1.0"
    Public INI_AddSignatureVComputername As Boolean = False
    Public INI_SetOWA As Boolean = False
    Public INI_ExchangeServer As String = String.Empty
    Public INI_UseAutoDiscover As Boolean = False
    Public INI_AutoDiscoverUrl As String = String.Empty
    Public INI_ProxyServer As String = String.Empty
    ''' <summary>
    ''' Several values that look numeric are strings here, such as this port, INI_OSDTime and the
    ''' INI_Picx fields. An empty value such as this port's default does not parse as an integer, so
    ''' readers have to handle that case.
    ''' </summary>
    Public INI_ProxyPort As String = ""
    Public INI_Protocol As String = ""
    Public INI_ProxyProtocol As String = ""
    Public INI_ComputerAsUsername As Boolean = False
    Public INI_Language As String = "Deutsch"
    Public INI_autoaddsignature As String = "1"

    Public INI_SetFonts As Boolean = False
    Public INI_4_UpdateOoF As Boolean = False
    Public INI_4_UseTxtforOOF As Boolean = False
    Public INI_4_UpdateOoFHeader As String = String.Empty
    Public INI_4_CreateMacInfoFile As Boolean = False
    Public INI_4_SetContact As Boolean = False
    Public INI_DeleteRegKeySendPicturesWithDocument As Boolean = True
    Public INI_Office2013SendPicturesWithDocument As Boolean = True
    Public INI_AllowUserData As Boolean = False
    Public INI_UserDataPath As String = String.Empty
    Public INI_UserExchangeAccount As String = "@@mail"
    Public INI_ExchangeLanguage As String = "1031"
    Public INI_ExchangeServerVersion As String = "2013"
    Public INI_ExchangeServerUser As String = ""
    Public INI_ExchangeServerPass As String = ""
    Public INI_ExchangeServerDomain As String = ""
    Public INI_AuthenticationMode As String = "NTLM"
    Public INI_ExchangeImpersonate As Boolean = True
    Public INI_ExchangeFixVersion As String = ""
    Public INI_TemplatePath As String = "C:\Vorlagen"
    Public INI_OnlyIfInGroup As Boolean = False
    Public INI_JustDeploySignatures As Boolean = False
    Public INI_MailLogsOverMail As Boolean = False
    Public INI_MailStatisticOverMail As Boolean = False
    Public INI_MailOnlyOnError As Boolean = False
    Public INI_SetReg As Boolean = True
    Public INI_LowerCaseMail As Boolean = False
    Public INI_LowerCaseSignature As Boolean = False
    Public INI_Ioc As Boolean = False
    Public INI_NoAdExit As Boolean = True
    Public INI_NoExchAdd As Boolean = False
    Public INI_UseExchHSN As Boolean = False
    Public INI_UseUnicode As Boolean = True
    Public INI_Nosplash As Boolean = False
    Public INI_Debug As Boolean = False
    Public INI_DebugOnlyErrors As Boolean = False
    Public INI_LSSTemplate As String = String.Empty
    Public INI_RemovePictureInOwa As Boolean = False
    Public INI_LSSTemplateForOwaOnly As Boolean = False
    Public INI_UseTxtforOWA As Boolean = False
    Public INI_OWAJustForGroup As String = String.Empty
    Public INI_DoNotDeleteOWASig As Boolean = False

    Public INI_OnScreenDebug As Boolean = False
    Public INI_OSDTime As String = "10"

    Public INI_DBPath As String = String.Empty
    ''' <summary>
    ''' The doubled quotes are VB escapes, so the stored value holds single double-quote characters
    ''' around Arial and 2. The end tag on the next field is stored separately and is not paired
    ''' with this one by the class.
    ''' </summary>
    Public INI_UseTxtforOWAStartTag As String = "<font face=""Arial""; size=""2"">"
    Public INI_UseTxtforOWAEndTag As String = "</font>"

    ''' <summary>
    ''' VB array bounds are upper indexes, so this field and str_def each hold ten elements (0 to
    ''' 9), while INI_DefmyOwnValues(8) holds nine. Every element starts as Nothing, not as an empty
    ''' string.
    ''' </summary>
    Public INI_DefmyADAttribute(9) As String
    Public str_def(9) As String
    Public INI_DefmyOwnValues(8) As String

    Public INI_5_NotSaveThumnail As Boolean = False
    Public INI_5_NotSavejpegPhoto As Boolean = False

    Public INI_3_DefmyDeleteIfEmpty As New List(Of String)
    Public INI_3_DefReplaceByMemberOrOU As New List(Of String)
    Public INI_5_DefReplaceByDate As New List(Of String)
    Public INI_5_DefReplaceInVariables As New List(Of String)
    Public INI_4_DefAutoGroup As New List(Of String)

    Public INI_PathForMultiUserSignatures As String = String.Empty

    Public INI_3_DefDomainValues As New List(Of String)

    Public INI_3_DefRbcfG As New List(Of String) 'Replace By According Field Group
    Public INI_3_DefRacfG As New List(Of String) 'Replace According Field Group

    Public INI_5_DefFormatRBC As New List(Of String) 'Replace By According Field Group
    Public INI_5_DefFormatRAC As New List(Of String) 'Replace According Field Group

    Public INI_5_DefCopyFiles As New List(Of String) ' in this ini -> folder in extern folder -> source in online -> destination pc

    Public INI_3_DefmyMailServers As New List(Of String)
    Public INI_3_DefExceptions As New List(Of String)
    Public INI_Replace2 As String = ""
    Public INI_NoLog As Boolean = False
    Public INI_CreateMultiFilesStartsWith As String = String.Empty
    Public INI_CreateMultiFilesContains As String = String.Empty
    Public INI_CreateFilesInMultipleLanguage As String = String.Empty
    Public INI_MFSCreate As Boolean = False
    Public INI_MFCCreate As Boolean = False
    Public INI_MFECreate As Boolean = False

    Public INI_SepStart As String = "-"
    Public INI_SepMidS As String = "-"
    Public INI_SepMidE As String = "-"
    Public INI_SepEnd As String = "-"
    Public INI_SepArray As String = ";"
    Public INI_RacFTT As String = String.Empty
    Public INI_RbcFTT As String = String.Empty

    Public INI_Rbc As String = String.Empty
    Public INI_Rac As String = String.Empty
    Public INI_Racf As String = String.Empty

    ''' <summary>
    ''' \line is the RTF control word for a line break. VB strings have no backslash escapes, so the
    ''' value is exactly the five characters written.
    ''' </summary>
    Public INI_RtfTag As String = "\line"
    Public INI_Logfile As String = String.Empty
    Public INI_OtherDomain As String = String.Empty
    Public INI_ExternalPicturePath As String = String.Empty
    Public INI_Intern As String = String.Empty
    Public INI_Osp As String = String.Empty
    Public INI_RenameTo As String = String.Empty
    Public INI_Addb As Boolean = False

    Public INI_CreateRtfFromHtm As Boolean = True
    Public INI_ProcessBaseUser As Boolean = False
    Public INI_3_Delete_NewStationery As Boolean = False
    Public INI_3_Delete_NewTheme As Boolean = False
    Public INI_3_RegFontKey As New List(Of String)

    ''' <summary>
    ''' This Integer defaults to -1. The String field INI_ExchangeFixVersion above is separate, and
    ''' nothing in this class keeps the two in step.
    ''' </summary>
    Public INI_FixExchangeVersion As Integer = -1
    Public INI_EWSWhileUserNotinAD As Boolean = False
    Public INI_EWSIsConfigured As Boolean = False
    Public INI_EWSSyncUsers As Boolean = True

    Public INI_EWSXML As Boolean = False
    Public INI_EWSOUser As Boolean = False
    Public INI_EWSSettingsUrl As String = String.Empty
    ''' <summary>
    ''' The string holds eight semicolon-separated numbers. The class never splits or checks it, so
    ''' the count and format are kept only by the code that reads the field.
    ''' </summary>
    Public INI_GALDisplay As String = "16;12;12;0;0;12;12;12"
    Public INI_AD2ContactLastSyncDate As String = "01.01.2000"
    Public INI_AdController As String = String.Empty

    Public INI_EWSMail As String = String.Empty
    Public INI_EWSServerUrl As String = String.Empty
    Public INI_EWSUseSSL As Boolean = True
    Public INI_EWSuser As String = String.Empty
    Public INI_EWSpassword As String = String.Empty
    Public INI_EWSdomain As String = String.Empty
    Public INI_EWSJustForGroup As String = String.Empty
    Public INI_EWSDefLocalToADAccount As New List(Of String)

    ''' <summary>
    ''' Unlike the fixed-size arrays above, these three arrays have no initializer and stay Nothing
    ''' until assigned. Readers must check for Nothing before indexing them or reading Length.
    ''' </summary>
    Public INI_Version4_strAccountName() As String
    Public INI_Version4_strSignatureName() As String
    Public INI_Version4_strSignatureRFName() As String

    ''' <summary>
    ''' These are plain fields, not constants. They match the element counts of INI_DefmyADAttribute
    ''' (10) and INI_DefmyOwnValues (9) only through their defaults, and changing them does not
    ''' resize those arrays.
    ''' </summary>
    Public AdAttributeLength As Integer = 10
    Public OwnVariablesLength As Integer = 9
    Public INI_SaveDateTimeUTC As String = String.Empty
    Public INI_DetectSendASotherUsers As Boolean = False
    Public INI_LicenceFromCICloudPortal As Boolean = False
    Public INI_UserFromCICloudPortal As Boolean = False
    Public INI_IsCIPVerified As Boolean = False
    Public INI_CustomerID As String = String.Empty
    Public INI_WebCode As String = String.Empty
    Public INI_TerminalServer As String = String.Empty
    Public INI_AutoAddSignatureOnReply As Boolean = True
    Public INI_UseUnicodeManually As Boolean = True
    Public INI_ExitEWSifAD As Boolean = False
    Public INI_EWSMailboxUser As String = ""
    Public INI_EWSMailboxPassword As String = ""
    Public INI_PicFromSig As String = ""
    ''' <summary>
    ''' Like the other numeric-looking strings, these picture values must be parsed by whoever reads
    ''' them. Nothing here limits them to a range.
    ''' </summary>
    Public INI_PicxTop As String = "0"
    Public INI_PicxLeft As String = "0"
    Public INI_PicxWidth As String = "600"
    Public INI_PicxHeight As String = "250"
    Public INI_PicxQuality As String = "250"
End Class
