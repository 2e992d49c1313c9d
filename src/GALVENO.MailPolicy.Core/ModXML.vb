' Holds the program's settings as module-level fields, each starting at a built-in default until
' other code assigns it. Because the module is Public and its members are Shared by language rule,
' every field is one process-wide value that any code in the project can read or overwrite by
' name, without creating an instance. The initializers run once, when the module is first touched,
' so the defaults are what the first read sees. After that, every later reader sees whatever was
' assigned last, since nothing here copies values or takes a lock. Lists and fixed-size arrays are
' allocated here, while a few fields start as Nothing.
Partial Public Module ModXML
    ''' <summary>
    ''' Has no initializer, so it is Nothing rather than an empty string until assigned;
    ''' String.IsNullOrEmpty treats both the same, but a direct IniFile.Length before assignment
    ''' throws NullReferenceException.
    ''' </summary>
    Public IniFile As String
   
    ''' <summary>
    ''' Kept as an Integer, so comparisons are numeric: 10 is greater than 6 here, whereas comparing
    ''' the texts "10" and "6" would put "10" first.
    ''' </summary>
    Public INI_Version As Integer = 6
    Public INI_ViewMode As Integer = 0
    ''' <summary>
    ''' Booleans initialized to False would be False anyway by VB defaults; the ones set to True,
    ''' such as INI_UseActiveDirectory and INI_Allacounts, are the defaults that actually differ
    ''' from an unset field.
    ''' </summary>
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
    ''' Each List(Of String) in this module is created by its initializer, so it is never Nothing at
    ''' start and callers can Add without a null check; since the field is shared, all callers add
    ''' into the same single instance, entries keep insertion order, and duplicates are allowed.
    ''' </summary>
    Public INI_3_DefAccountData As New List(Of String)
    Public INI_LdapUser As String = String.Empty
    Public INI_LdapPass As String = String.Empty
    Public INI_LdapAuth As String = String.Empty
    Public INI_LdapKey As String = String.Empty
    Public INI_SQLConnection As String = String.Empty
    Public INI_SQLPass As String = String.Empty

    ''' <summary>
    ''' These mail fields are Private, so only members of this module can read or change them; they
    ''' start empty, which compares equal to String.Empty.
    ''' </summary>
    Private INI_MailServer As String = ""
    Private INI_MailUser As String = ""
    Private INI_MailPass As String = ""
    Private INI_MailTo As String = ""
    Private INI_MailFrom As String = ""
    Private INI_MailSubject As String = ""

    Public INI_DeploySubFolders As Boolean = True
    Public INI_Username As String = "Trial User"
    Public INI_Quantity As Integer = 10
    Public INI_Serial As String = String.Empty
    ''' <summary>
    ''' Held as a String, not a Date, so assigning any text is accepted; whether it works as a date
    ''' depends entirely on how reading code parses it.
    ''' </summary>
    Public INI_MaintenanceDate As String = "01.01.2006"
    Public INI_MaintenanceDuration As Integer = 1
    Public INI_QRImageZize As Integer = 8
    Public INI_AddSignatureVersion As Boolean = True
    Public INI_AddSignatureVText As String = "1.0"
    Public INI_AddSignatureVComputername As Boolean = False
    Public INI_SetOWA As Boolean = False
    Public INI_ExitIfExchangehaveWrongVersion As Boolean = False
    Public INI_ExchangeServer As String = String.Empty
    Public INI_UseAutoDiscover As Boolean = False
    Public INI_AutoDiscoverUrl As String = String.Empty
    Public INI_ProxyServer As String = String.Empty
    ''' <summary>
    ''' The port is text rather than a number, so it can be empty, and numeric use needs a
    ''' conversion such as Integer.TryParse first.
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
    Public INI_OWASetFonts As Boolean = False
    Public INI_DeleteRegKeySendPicturesWithDocument As Boolean = True
    Public INI_Office2013SendPicturesWithDocument As Boolean = True
    Public INI_HandleImageProblem2016 As Boolean = True
    Public INI_OWAcomposefontname As String = String.Empty
    Public INI_OWAcomposefontsize As String = String.Empty
    Public INI_OWAcomposefontcolor As String = String.Empty
    Public INI_OWAcomposefontflag As String = String.Empty
    Public INI_AllowUserData As Boolean = False
    Public INI_UserDataPath As String = String.Empty
    ''' <summary>
    ''' Starts with the same text as INI_CloudUserExchangeAccount and INI_GMailAccount, but each is
    ''' a separate field, so changing one leaves the other two as they were.
    ''' </summary>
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


    Public INI_SetBB As Boolean = False
    Public INI_BBHeader As String = String.Empty
    Public INI_BBExecutable As String = String.Empty
    Public INI_BBServer As String = String.Empty
    Public INI_BBUser As String = String.Empty
    Public INI_BBPass As String = String.Empty
    Public INI_BBAccount As String = String.Empty
    Public INI_BBJustForGroup As String = String.Empty
    Public INI_3_DefRacbB As New List(Of String)
    Public INI_OnScreenDebug As Boolean = False
    ''' <summary>
    ''' A numeric-looking value kept as text; arithmetic needs a conversion, and ordinal string
    ''' comparison would place "9" after "10".
    ''' </summary>
    Public INI_OSDTime As String = "10"

    Public INI_DBPath As String = String.Empty
    ''' <summary>
    ''' Each doubled quote is a VB escape for one quote character, so the stored text is &lt;font
    ''' face="Arial"; size="2"&gt;; the matching closing text is held in INI_UseTxtforOWAEndTag.
    ''' </summary>
    Public INI_UseTxtforOWAStartTag As String = "<font face=""Arial""; size=""2"">"
    Public INI_UseTxtforOWAEndTag As String = "</font>"

    ''' <summary>
    ''' Upper bound 9 gives ten elements, indices 0 to 9, each Nothing until set rather than empty;
    ''' index 10 raises IndexOutOfRangeException.
    ''' </summary>
    Public INI_DefmyADAttribute(9) As String
    ''' <summary>
    ''' Also ten slots, indices 0 to 9, all Nothing at start, so it can be indexed in step with
    ''' INI_DefmyADAttribute.
    ''' </summary>
    Public str_def(9) As String
    ''' <summary>
    ''' Upper bound 8 gives nine elements, indices 0 to 8, one fewer than the two arrays above, so a
    ''' loop bound taken from those arrays does not fit this one.
    ''' </summary>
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


    Public INI_RtfTag As String = "\line"
    Public INI_GroupName As String = "ci-Mg_"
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
    Public INI_SetCloud As Boolean = False
    Public INI_CloudHostName As String = String.Empty
    Public INI_CloudUserExchangeAccount As String = "@@mail"
    Public INI_CloudDomain As String = String.Empty
    Public INI_CloudJustForGroup As String = String.Empty
    Public INI_CloudAutoDiscover As Boolean = True
    Public INI_CloudImpersonate As Boolean = True
    Public INI_CloudUser As String = String.Empty
    Public INI_CloudPass As String = String.Empty

    Public INI_SetGMail As Boolean = False
    Public INI_GMailAccount As String = "@@mail"
    Public INI_GMailDomain As String = String.Empty
    Public INI_GMailJustForGroup As String = String.Empty
    Public INI_GMailUser As String = String.Empty
    Public INI_GMailPass As String = String.Empty
    ''' <summary>
    ''' An Integer starting at -1, separate from the String INI_ExchangeFixVersion; nothing here
    ''' ties the two together, so setting one leaves the other unchanged.
    ''' </summary>
    Public INI_FixExchangeVersion As Integer = -1
    Public INI_EWSWhileUserNotinAD As Boolean = False
    Public INI_EWSIsConfigured As Boolean = False
    Public INI_EWSSyncUsers As Boolean = True

    Public INI_EWSXML As Boolean = False
    Public INI_EWSOUser As Boolean = False
    Public INI_EWSSettingsUrl As String = String.Empty
    ''' <summary>
    ''' Starts as eight semicolon-separated numbers: Split(";"c) yields eight elements, indices 0 to
    ''' 7, with values 16, 12, 12, 0, 0, 12, 12, 12.
    ''' </summary>
    Public INI_GALDisplay As String = "16;12;12;0;0;12;12;12"
    ''' <summary>
    ''' Another date kept as plain text, so no Date validation happens on assignment.
    ''' </summary>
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
    ''' Declared without a size, so these three arrays are Nothing until this module sets them with
    ''' ReDim or an assignment; reading Length or an element before then throws
    ''' NullReferenceException, and being Private, no code outside the module can set them.
    ''' </summary>
    Private INI_Version4_strAccountName() As String
    Private INI_Version4_strSignatureName() As String
    Private INI_Version4_strSignatureRFName() As String
End Module
