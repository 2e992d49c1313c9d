Imports System.Xml
Imports GALVENO.MailPolicy.Core
Imports System.Text

''' <summary>
''' Keeps every setting in public module-level fields that any code can read and change.
''' cisXMLWriter saves them all to an XML file, and cisXMLReader loads such a file back into the
''' same fields. A load clears the list fields first, overwrites each scalar the file names and
''' leaves the others as they were, then turns entries of older file versions into the current list
''' form.
''' </summary>
Public Module ModXML
    ''' <summary>
    ''' cisXMLWriter and cisXMLReader each take a parameter of the same name, which hides this field
    ''' inside them, so both work only on the path they are given.
    ''' </summary>
    Public IniFile As String
    Public EWSModeIsOKToRELEASE As Boolean = True
    ''' <summary>
    ''' Set by cisXMLReader from the IniVersion attribute and checked after the read: 4 or lower
    ''' migrates AccountName entries, 5 or lower migrates the MailServer values. A file with no
    ''' IniVersion leaves the value from before the read (6 on a first load), so such a file is
    ''' treated as current.
    ''' </summary>
    Public INI_Version As Integer = 6

    ''' <summary>
    ''' ViewMode and the switches down to DisallowUserChange each map to an Option attribute with
    ''' the field's name minus INI_, except INI_Allacounts, which is stored as AllAccounts.
    ''' </summary>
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
    ''' Account entries in list order. cisXMLWriter numbers them AccountData1, AccountData2 and so
    ''' on, and cisXMLReader appends them in file order, so the order survives a save and load. A
    ''' file of version 4 or lower gets one more entry per AccountName at the end of the read.
    ''' </summary>
    Public INI_3_DefAccountData As New List(Of String)

    ''' <summary>
    ''' LDAP user, password, authentication and key are written as plain attribute values and read
    ''' back unchanged under LdapUser, LdapPass, LdapAuth and LdapKey.
    ''' </summary>
    Public INI_LdapUser As String = String.Empty
    Public INI_LdapPass As String = String.Empty
    Public INI_LdapAuth As String = String.Empty
    Public INI_LdapKey As String = String.Empty

    ''' <summary>
    ''' Stored like the LDAP values, under SQLConnection and SQLPass.
    ''' </summary>
    Public INI_SQLConnection As String = String.Empty
    Public INI_SQLPass As String = String.Empty
    'in Version 3 are the accounts saved in variables
    Private INI_Version4_strAccountName() As String
    ''' <summary>
    ''' Resized together with the account-name array on every AccountNameN attribute, so one index
    ''' holds one account's name, signature name and third name for the migration.
    ''' </summary>
    Private INI_Version4_strSignatureName() As String
    Private INI_Version4_strSignatureRFName() As String

    ''' <summary>
    ''' These six private fields are assigned only by cisXMLReader, from attributes cisXMLWriter
    ''' does not write. Only the version-5 migration reads them, joining them into one
    ''' DefmyMailServers entry.
    ''' </summary>
    Private INI_MailServer As String = ""
    Private INI_MailUser As String = ""
    Private INI_MailPass As String = ""
    Private INI_MailTo As String = ""
    Private INI_MailFrom As String = ""
    Private INI_MailSubject As String = ""
    Public INI_DeploySubFolders As Boolean = True
    ''' <summary>
    ''' License values stored as UserName, Quantity, Serial, MaintenanceDate and
    ''' MaintenanceDuration.
    ''' </summary>
    Public INI_Username As String = "Trial User"
    Public INI_Quantity As Integer = 10
    Public INI_Serial As String = String.Empty
    ''' <summary>
    ''' Held as text and written and read without parsing, so whatever format the file holds comes
    ''' back unchanged.
    ''' </summary>
    Public INI_MaintenanceDate As String = "01.01.2006"
    Public INI_MaintenanceDuration As Integer = 1
    ''' <summary>
    ''' Stored as QRImageZize, spelled the same in writer and reader; renaming either side alone
    ''' would lose the value.
    ''' </summary>
    Public INI_QRImageZize As Integer = 8

    ''' <summary>
    ''' Stored as AddSignatureVersion, AddSignatureVText and AddSignatureVComputername.
    ''' </summary>
    Public INI_AddSignatureVersion As Boolean = True
    Public INI_AddSignatureVText As String = "1.0"
    Public INI_AddSignatureVComputername As Boolean = False
    Public INI_SetOWA As Boolean = False
    Public INI_ExitIfExchangehaveWrongVersion As Boolean = False

    ''' <summary>
    ''' Protocol, ExchangeServer, UseAutoDiscover and AutoDiscoverUrl are stored as separate
    ''' attributes; nothing in this module joins them.
    ''' </summary>
    Public INI_ExchangeServer As String = String.Empty
    Public INI_UseAutoDiscover As Boolean = False
    Public INI_AutoDiscoverUrl As String = String.Empty
    ''' <summary>
    ''' Proxy server, port and protocol are all text, so a port is stored exactly as written,
    ''' without range checks.
    ''' </summary>
    Public INI_ProxyServer As String = String.Empty
    Public INI_ProxyPort As String = ""
    Public INI_Protocol As String = ""
    Public INI_ProxyProtocol As String = ""

    Public INI_ComputerAsUsername As Boolean = False
    Public INI_Language As String = "Deutsch"

    ''' <summary>
    ''' Text rather than a number; written and read as given.
    ''' </summary>
    Public INI_autoaddsignature As String = "1"

    Public INI_SetFonts As Boolean = False

    ''' <summary>
    ''' Stored without the 4 in their names: UpdateOoF, UseTxtforOOF, UpdateOoFHeader,
    ''' CreateMacInfoFile, SetContact.
    ''' </summary>
    Public INI_4_UpdateOoF As Boolean = False
    Public INI_4_UseTxtforOOF As Boolean = False
    Public INI_4_UpdateOoFHeader As String = String.Empty
    Public INI_4_CreateMacInfoFile As Boolean = False
    Public INI_4_SetContact As Boolean = False

    ''' <summary>
    ''' OWASetFonts and the four compose-font values are stored under their own names, the four
    ''' values as text.
    ''' </summary>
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

    Public INI_UserExchangeAccount As String = "@@mail"
    Public INI_ExchangeLanguage As String = "1031"
    ''' <summary>
    ''' Read back with two substitutions, "2008" to "2007" and "2011" to "2010"; every other value
    ''' is kept.
    ''' </summary>
    Public INI_ExchangeServerVersion As String = "2013"
    ''' <summary>
    ''' Exchange server credentials, stored as ExchangeServerUser, ExchangeServerPass and
    ''' ExchangeServerDomain beside AuthenticationMode.
    ''' </summary>
    Public INI_ExchangeServerUser As String = ""
    Public INI_ExchangeServerPass As String = ""
    Public INI_ExchangeServerDomain As String = ""
    Public INI_AuthenticationMode As String = "NTLM"
    Public INI_ExchangeImpersonate As Boolean = True
    Public INI_ExchangeFixVersion As String = ""
    Public INI_TemplatePath As String = "C:\Vorlagen"

    ''' <summary>
    ''' Switches stored under their own names without INI_; MailStatisticOverMail alone is stored
    ''' under a different name, MailStatisticByMail.
    ''' </summary>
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

    ''' <summary>
    ''' UseUnicode is not written or read by this module; the three debug switches after it are
    ''' stored as Nosplash, Debug and DebugOnlyErrors.
    ''' </summary>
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

    ''' <summary>
    ''' The BB values and the DefRacbB list belong together in the file: the numbered DefRacbB
    ''' entries are written right after BBJustForGroup.
    ''' </summary>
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
    Public INI_OSDTime As String = "10"
    Public INI_DBPath As String = String.Empty

    ''' <summary>
    ''' Stored as UseTxtforOWAStartTag and UseTxtforOWAEndTag; an empty value in a file replaces
    ''' these declared tags with empty text.
    ''' </summary>
    Public INI_UseTxtforOWAStartTag As String = "<font face=""Arial""; size=""2"">"
    Public INI_UseTxtforOWAEndTag As String = "</font>"

    ''' <summary>
    ''' Ten elements, indices 0 to 9. They are always written in full as DefmyADAttribute1 to
    ''' DefmyADAttribute10 and read back by number, DefmyADAttributeN into index N-1.
    ''' </summary>
    Public INI_DefmyADAttribute(9) As String
    Public str_def(9) As String
    ''' <summary>
    ''' Nine elements, indices 0 to 8, stored the same way as DefmyOwnValues1 to DefmyOwnValues9.
    ''' </summary>
    Public INI_DefmyOwnValues(8) As String

    ''' <summary>
    ''' Stored without the 5: NotSaveThumnail and NotSavejpegPhoto.
    ''' </summary>
    Public INI_5_NotSaveThumnail As Boolean = False
    Public INI_5_NotSavejpegPhoto As Boolean = False
    ''' <summary>
    ''' Numbered lists, each written as Name1, Name2 and so on after the scalar options and rebuilt
    ''' by appending on read. DefmyDeleteIfEmpty, DefReplaceInVariables, DefReplaceByDate and
    ''' DefDomainValues drop empty values when read; the other lists keep them.
    ''' </summary>
    Public INI_3_DefmyDeleteIfEmpty As New List(Of String)
    Public INI_3_DefReplaceByMemberOrOU As New List(Of String)
    Public INI_5_DefReplaceByDate As New List(Of String)
    Public INI_5_DefReplaceInVariables As New List(Of String)
    Public INI_4_DefAutoGroup As New List(Of String)
    Public INI_PathForMultiUserSignatures As String = String.Empty
    Public INI_3_DefDomainValues As New List(Of String)
    ''' <summary>
    ''' Stored under the prefixes DefRbcf and DefRacf, without the trailing G of the field names.
    ''' </summary>
    Public INI_3_DefRbcfG As New List(Of String)
    Public INI_3_DefRacfG As New List(Of String)
    ''' <summary>
    ''' Stored under the prefixes DefFormatRbc and DefFormatRac.
    ''' </summary>
    Public INI_5_DefFormatRBC As New List(Of String)
    Public INI_5_DefFormatRAC As New List(Of String)
    Public INI_5_DefCopyFiles As New List(Of String)
    ''' <summary>
    ''' A file of version 5 or lower also gets one entry built from its MailServer attributes, after
    ''' the numbered entries.
    ''' </summary>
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
    ''' <summary>
    ''' Separator texts. A value read from a file is never empty: an empty SepStart, SepMidS,
    ''' SepMidE or SepEnd becomes "-", an empty SepArray ";".
    ''' </summary>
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
    ''' Stored as Rtftag.
    ''' </summary>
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

    ''' <summary>
    ''' Delete_NewStationery, Delete_NewTheme and the RegFontKey list are stored without the 3 in
    ''' their names.
    ''' </summary>
    Public INI_3_Delete_NewStationery As Boolean = False
    Public INI_3_Delete_NewTheme As Boolean = False
    Public INI_3_RegFontKey As New List(Of String)

#Region "Cloud"
    ''' <summary>
    ''' Cloud options, stored as SetCloud, CloudHostName and so on; CloudPass is a plain attribute
    ''' value.
    ''' </summary>
    Public INI_SetCloud As Boolean = False
    Public INI_CloudHostName As String = String.Empty
    Public INI_CloudUserExchangeAccount As String = "@@mail"
    Public INI_CloudDomain As String = String.Empty
    Public INI_CloudJustForGroup As String = String.Empty
    Public INI_CloudAutoDiscover As Boolean = True
    Public INI_CloudImpersonate As Boolean = True
    Public INI_CloudUser As String = String.Empty
    Public INI_CloudPass As String = String.Empty
#End Region

#Region "GMail"
    ''' <summary>
    ''' GMail options, stored as SetGMail, GMailAccount, GMailDomain, GMailJustForGroup, GMailUser
    ''' and GMailPass.
    ''' </summary>
    Public INI_SetGMail As Boolean = False
    Public INI_GMailAccount As String = "@@mail"
    Public INI_GMailDomain As String = String.Empty
    Public INI_GMailJustForGroup As String = String.Empty

    Public INI_GMailUser As String = String.Empty
    Public INI_GMailPass As String = String.Empty
#End Region

    ''' <summary>
    ''' -1 is both the declared value and what a FixExchangeVersion that is not an integer reads as.
    ''' </summary>
    Public INI_FixExchangeVersion As Integer = -1
    ''' <summary>
    ''' MainForm.UpdateEWSState shows this as the checked state of its EWS check box.
    ''' </summary>
    Public INI_EWSWhileUserNotinAD As Boolean = False
    ''' <summary>
    ''' MainForm.UpdateEWSState enables that check box only when this is True.
    ''' </summary>
    Public INI_EWSIsConfigured As Boolean = False
    Public INI_EWSSyncUsers As Boolean = True

    Public INI_EWSXML As Boolean = False
    Public INI_EWSOUser As Boolean = False

    ''' <summary>
    ''' Semicolon-separated text kept as one string; a read takes the attribute unchanged.
    ''' </summary>
    Public INI_GALDisplay As String = "16;12;12;0;0;12;12;12"
    ''' <summary>
    ''' Held as text and never parsed in this module.
    ''' </summary>
    Public INI_AD2ContactLastSyncDate As String = "01.01.2000"
    Public INI_AdController As String = String.Empty

    ''' <summary>
    ''' EWS connection values, stored as EWSMail, EWSServerUrl, EWSUseSSL, EWSuser, EWSpassword,
    ''' EWSdomain, EWSJustForGroup and EWSSettingsUrl.
    ''' </summary>
    Public INI_EWSMail As String = String.Empty
    Public INI_EWSServerUrl As String = String.Empty
    Public INI_EWSUseSSL As Boolean = True
    Public INI_EWSuser As String = String.Empty
    Public INI_EWSpassword As String = String.Empty
    Public INI_EWSdomain As String = String.Empty
    Public INI_EWSJustForGroup As String = String.Empty
    Public INI_EWSSettingsUrl As String = String.Empty
    ''' <summary>
    ''' Written as EWSDefLocalToADAccount1, 2 and so on after the other options and rebuilt by
    ''' appending on read, empty values included.
    ''' </summary>
    Public INI_EWSDefLocalToADAccount As New List(Of String)

    ''' <summary>
    ''' Writes every setting as its own Option element with a single attribute under the root
    ''' Optionen: scalars first, then the numbered entries of each list and array. cisXMLReader does
    ''' not rely on this order, except that the entries of one list come back in document order.
    ''' </summary>
    Public Sub cisXMLWriter(ByVal IniFile As String)
        Dim xmlW As XmlTextWriter = Nothing
        Try
            ' An XmlTextWriter given a path creates or overwrites the file; Encoding.Unicode
            ' writes UTF-16 with a byte order mark.
            xmlW = New XmlTextWriter(IniFile, System.Text.Encoding.Unicode)
            With xmlW
                ' Each Option goes on its own line, four spaces in. The whitespace this adds has
                ' no branch in cisXMLReader's node switch, so it is skipped on reading.
                .Formatting = Formatting.Indented : .Indentation = 4

                ' Writes the XML declaration, which carries the encoding.
                .WriteStartDocument()

                ' cisXMLReader looks only at attributes of elements named option, in any case, so
                ' the root's name does not matter to it.
                .WriteStartElement("Optionen")

#Region "Basic"
                .WriteStartElement("Option")
                ' The literal 6 is written, whatever INI_Version holds. A file from here therefore
                ' reads back with version 6 and skips both migrations at the end of cisXMLReader.
                .WriteAttributeString("IniVersion", "6")
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Boolean.ToString gives "True" or "False", which Convert.ToBoolean reads back;
                ' the same holds for every Boolean option below.
                .WriteAttributeString("ModeAuto", INI_ModeAuto.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ViewMode", INI_ViewMode.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("UseActiveDirectory", INI_UseActiveDirectory.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("OnlyDefaultProfile", INI_OnlyDefaultProfile.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("DeleteOtherSignatures", INI_DeleteOtherSignatures.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SignaturesReadonly", INI_SignaturesReadonly.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("DetectAccountAutomatic", INI_DetectAccountAutomatic.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AllAccounts", INI_Allacounts.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AddxData2x1ToMemberOf", INI_AddxData2x1ToMemberOf.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("DisallowUserChange", INI_DisallowUserChange.ToString)
                .WriteEndElement() 'atr

                ' One attribute per entry, numbered from 1. An empty list writes none, and a later
                ' read leaves the list empty after clearing it.
                For i = 0 To INI_3_DefAccountData.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("AccountData" & i + 1, INI_3_DefAccountData(i))
                    .WriteEndElement() 'atr
                Next


                .WriteStartElement("Option")
                .WriteAttributeString("DeploySubFolders", INI_DeploySubFolders.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Text values are written as held; cisXMLReader copies them back without
                ' conversion.
                .WriteAttributeString("UserName", INI_Username)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Quantity and MaintenanceDuration must come back as integers, because
                ' cisXMLReader parses them without a fallback.
                .WriteAttributeString("Quantity", INI_Quantity.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("Serial", INI_Serial)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' The maintenance date is written exactly as held, with no date formatting.
                .WriteAttributeString("MaintenanceDate", INI_MaintenanceDate)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("MaintenanceDuration", INI_MaintenanceDuration.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("QRImageZize", INI_QRImageZize.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVersion", INI_AddSignatureVersion.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVText", INI_AddSignatureVText)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVComputername", INI_AddSignatureVComputername.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("SetOWA", INI_SetOWA.ToString)
                .WriteEndElement() 'atr


                .WriteStartElement("Option")
                .WriteAttributeString("ExitIfExchangehaveWrongVersion", INI_ExitIfExchangehaveWrongVersion.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                ' Protocol and ExchangeServer are kept as separate attributes; neither is checked
                ' here.
                .WriteAttributeString("Protocol", INI_Protocol)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServer", INI_ExchangeServer)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("UseAutoDiscover", INI_UseAutoDiscover.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AutoDiscoverUrl", INI_AutoDiscoverUrl)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AutoAddSignature", INI_autoaddsignature)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyProtocol", INI_ProxyProtocol)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ProxyServer", INI_ProxyServer)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ProxyPort", INI_ProxyPort)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ComputerAsUsername", INI_ComputerAsUsername.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Language", INI_Language)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("SetFonts", INI_SetFonts.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("NotSaveThumnail", INI_5_NotSaveThumnail.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("NotSavejpegPhoto", INI_5_NotSavejpegPhoto.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UpdateOoF", INI_4_UpdateOoF.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOOF", INI_4_UseTxtforOOF.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UpdateOoFHeader", INI_4_UpdateOoFHeader)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMacInfoFile", INI_4_CreateMacInfoFile.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SetContact", INI_4_SetContact.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("SetBB", INI_SetBB.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBHeader ", INI_BBHeader)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBExecutable ", INI_BBExecutable)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBServer ", INI_BBServer)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBUser", INI_BBUser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBPass", INI_BBPass)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBAccount", INI_BBAccount)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("BBJustForGroup", INI_BBJustForGroup)
                .WriteEndElement() 'atr

                ' The DefRacbB entries are written here among the BB options rather than with the
                ' other lists below; their position does not matter on reading.
                For i = 0 To INI_3_DefRacbB.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefRacbB" & i + 1, INI_3_DefRacbB(i))
                    .WriteEndElement() 'atr
                Next

                .WriteStartElement("Option")
                .WriteAttributeString("Delete_NewStationery", INI_3_Delete_NewStationery.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("Delete_NewTheme", INI_3_Delete_NewTheme.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("DeleteRegKeySendPicturesWithDocument ", INI_DeleteRegKeySendPicturesWithDocument.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("cbOffice2013SendPicturesWithDocument ", INI_Office2013SendPicturesWithDocument.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("HandleImageProblem2016 ", INI_HandleImageProblem2016.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("LdapUser", INI_LdapUser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("LdapPass", INI_LdapPass)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("LdapAuth", INI_LdapAuth)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("LdapKey", INI_LdapKey)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("SQLConnection", INI_SQLConnection)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SQLPass", INI_SQLPass)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("OWASetFonts", INI_OWASetFonts.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontcolor", INI_OWAcomposefontcolor)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontname", INI_OWAcomposefontname)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontsize", INI_OWAcomposefontsize)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontflag", INI_OWAcomposefontflag)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                ' Written as held; cisXMLReader replaces two of the possible values on reading.
                .WriteAttributeString("ExchangeServerVersion", INI_ExchangeServerVersion)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeFixVersion ", INI_ExchangeFixVersion)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeImpersonate", INI_ExchangeImpersonate.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerUser ", INI_ExchangeServerUser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerPass", INI_ExchangeServerPass)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerDomain", INI_ExchangeServerDomain)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AuthenticationMode", INI_AuthenticationMode)
                .WriteEndElement() 'atr


#Region "Cloud"
                .WriteStartElement("Option")
                .WriteAttributeString("SetCloud", INI_SetCloud.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudAutoDiscover", INI_CloudAutoDiscover.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudHostName", INI_CloudHostName)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudUserExchangeAccount", INI_CloudUserExchangeAccount)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudDomain", INI_CloudDomain)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudJustForGroup", INI_CloudJustForGroup)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudImpersonate", INI_CloudImpersonate.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudUser", INI_CloudUser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CloudPass", INI_CloudPass)
                .WriteEndElement() 'atr
#End Region

                .WriteStartElement("Option")
                .WriteAttributeString("SetGMail", INI_SetGMail.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("GMailAccount", INI_GMailAccount)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("GMailDomain", INI_GMailDomain)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("GMailJustForGroup", INI_GMailJustForGroup)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("GMailUser", INI_GMailUser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("GMailPass", INI_GMailPass)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                ' -1 is written as "-1", which Convert.ToInt32 reads back.
                .WriteAttributeString("FixExchangeVersion", INI_FixExchangeVersion.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("AllowUserData", INI_AllowUserData.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("UserDataPath", INI_UserDataPath)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UserExchangeAccount", INI_UserExchangeAccount)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeLanguage", INI_ExchangeLanguage)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("TemplatePath", INI_TemplatePath)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("OnlyIfInGroup", INI_OnlyIfInGroup.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("JustDeploySignatures", INI_JustDeploySignatures.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("MailLogsOverMail", INI_MailLogsOverMail.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Stored under MailStatisticByMail, the name cisXMLReader also uses for this
                ' field.
                .WriteAttributeString("MailStatisticByMail", INI_MailStatisticOverMail.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("MailOnlyOnError", INI_MailOnlyOnError.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseMail", INI_LowerCaseMail.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseSignature", INI_LowerCaseSignature.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SetReg", INI_SetReg.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Ioc", INI_Ioc.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("NoAdExit", INI_NoAdExit.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("NoExchAdd", INI_NoExchAdd.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("UseExchHSN", INI_UseExchHSN.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Nosplash", INI_Nosplash.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("Debug", INI_Debug.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("DebugOnlyErrors", INI_DebugOnlyErrors.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("RemovePictureInOwa", INI_RemovePictureInOwa.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("DoNotDeleteOWASig", INI_DoNotDeleteOWASig.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplateForOwaOnly", INI_LSSTemplateForOwaOnly.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWA", INI_UseTxtforOWA.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWAStartTag", INI_UseTxtforOWAStartTag)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWAEndTag", INI_UseTxtforOWAEndTag)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplate", INI_LSSTemplate)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("OWAJustForGroup", INI_OWAJustForGroup)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("OnScreenDebug", INI_OnScreenDebug.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Written as text; on reading it is parsed with CInt and written back as text.
                .WriteAttributeString("OSDTime", INI_OSDTime)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("DBPath", INI_DBPath)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Replace2", INI_Replace2)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("PathForMultiUserSignatures", INI_PathForMultiUserSignatures)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("NoLog", INI_NoLog.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesStartsWith", INI_CreateMultiFilesStartsWith)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesContains", INI_CreateMultiFilesContains)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("CreateFilesInMultipleLanguage", INI_CreateFilesInMultipleLanguage)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("MFSCreate", INI_MFSCreate.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("MFCCreate", INI_MFCCreate.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("MFECreate", INI_MFECreate.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                ' Separators are written as held; an empty one comes back as "-", or ";" for
                ' SepArray.
                .WriteAttributeString("SepStart", INI_SepStart)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SepMidS", INI_SepMidS)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SepMidE", INI_SepMidE)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SepEnd", INI_SepEnd)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("SepArray", INI_SepArray)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("RacFTT", INI_RacFTT)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("RbcFTT", INI_RbcFTT)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Rbc", INI_Rbc)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("Rac", INI_Rac)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("Racf", INI_Racf)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                ' Rtftag is spelled the same in cisXMLReader.
                .WriteAttributeString("Rtftag", INI_RtfTag)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("GroupName", INI_GroupName)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Logfile", INI_Logfile)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("OtherDomain", INI_OtherDomain)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ExternalPicturePath", INI_ExternalPicturePath)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Intern", INI_Intern)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Osp", INI_Osp)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("RenameTo", INI_RenameTo)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("Addb", INI_Addb.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("CreateRtfFromHtm", INI_CreateRtfFromHtm.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("ProcessBaseUser", INI_ProcessBaseUser.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("EWSWhileUserNotinAD", INI_EWSWhileUserNotinAD.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("EWSIsConfigured", INI_EWSIsConfigured.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSSyncUsers", INI_EWSSyncUsers.ToString)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("EWSXML", INI_EWSXML.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("AD2ContactLastSyncDate", INI_AD2ContactLastSyncDate)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("AdController", INI_AdController)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMail", INI_EWSMail)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSServerUrl", INI_EWSServerUrl)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSUseSSL", INI_EWSUseSSL.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSuser", INI_EWSuser)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSpassword", INI_EWSpassword)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSdomain", INI_EWSdomain)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSJustForGroup", INI_EWSJustForGroup)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSOUser", INI_EWSOUser.ToString)
                .WriteEndElement() 'atr
                .WriteStartElement("Option")
                .WriteAttributeString("EWSSettingsUrl", INI_EWSSettingsUrl)
                .WriteEndElement() 'atr

                .WriteStartElement("Option")
                .WriteAttributeString("GALDisplay", INI_GALDisplay)
                .WriteEndElement() 'atr
#End Region
                ' Numbered from 1: two entries give EWSDefLocalToADAccount1 and
                ' EWSDefLocalToADAccount2.
                For i As Integer = 0 To INI_EWSDefLocalToADAccount.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("EWSDefLocalToADAccount" & i + 1, INI_EWSDefLocalToADAccount(i))
                    .WriteEndElement() 'atr
                Next


                ' All ten elements are written whether or not they are set, so the suffixes 1 to
                ' 10 always match indices 0 to 9 on reading.
                For i As Integer = 0 To INI_DefmyADAttribute.Length - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyADAttribute" & i + 1, INI_DefmyADAttribute(i))
                    .WriteEndElement() 'atr
                Next
                ' All nine elements, suffixes 1 to 9.
                For i As Integer = 0 To INI_DefmyOwnValues.Length - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyOwnValues" & i + 1, INI_DefmyOwnValues(i))
                    .WriteEndElement() 'atr
                Next

                ' Suffixes follow the list positions, e.g. a two-entry list gives
                ' DefmyDeleteIfEmpty1 and DefmyDeleteIfEmpty2. An empty entry is still written,
                ' but cisXMLReader drops it for this list.
                For i As Integer = 0 To INI_3_DefmyDeleteIfEmpty.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyDeleteIfEmpty" & i + 1, INI_3_DefmyDeleteIfEmpty(i))
                    .WriteEndElement() 'atr
                Next

                ' Empty entries of this list and of DefReplaceByDate are also dropped when read
                ' back.
                For i As Integer = 0 To INI_5_DefReplaceInVariables.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceInVariables" & i + 1, INI_5_DefReplaceInVariables(i))
                    .WriteEndElement() 'atr
                Next


                For i As Integer = 0 To INI_5_DefReplaceByDate.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByDate" & i + 1, INI_5_DefReplaceByDate(i))
                    .WriteEndElement() 'atr
                Next

                ' Empty DefDomainValues entries are dropped when read back; the lists written
                ' after this one keep theirs.
                For i As Integer = 0 To INI_3_DefDomainValues.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefDomainValues" & i + 1, INI_3_DefDomainValues(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_3_DefReplaceByMemberOrOU.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByMemberOrOU" & i + 1, INI_3_DefReplaceByMemberOrOU(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_4_DefAutoGroup.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefAutoGroup" & i + 1, INI_4_DefAutoGroup(i))
                    .WriteEndElement() 'atr
                Next

                ' The field INI_3_DefRacfG is stored under the prefix DefRacf, which cisXMLReader
                ' maps back to the same list.
                For i As Integer = 0 To INI_3_DefRacfG.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefRacf" & i + 1, INI_3_DefRacfG(i))
                    .WriteEndElement() 'atr
                Next

                ' INI_3_DefRbcfG is stored under the prefix DefRbcf.
                For i As Integer = 0 To INI_3_DefRbcfG.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefRbcf" & i + 1, INI_3_DefRbcfG(i))
                    .WriteEndElement() 'atr
                Next

                ' Stored under DefFormatRbc; the next loop stores INI_5_DefFormatRAC under
                ' DefFormatRac.
                For i As Integer = 0 To INI_5_DefFormatRBC.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefFormatRbc" & i + 1, INI_5_DefFormatRBC(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_5_DefFormatRAC.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefFormatRac" & i + 1, INI_5_DefFormatRAC(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_5_DefCopyFiles.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefCopyFiles" & i + 1, INI_5_DefCopyFiles(i))
                    .WriteEndElement() 'atr
                Next

                ' Entries written here come back first on reading; a version-5 migration would
                ' append after them.
                For i As Integer = 0 To INI_3_DefmyMailServers.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyMailServers" & i + 1, INI_3_DefmyMailServers(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_3_RegFontKey.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("RegFontKey" & i + 1, INI_3_RegFontKey(i))
                    .WriteEndElement() 'atr
                Next

                For i As Integer = 0 To INI_3_DefExceptions.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefExceptions" & i + 1, INI_3_DefExceptions(i))
                    .WriteEndElement() 'atr
                Next


                ' Closes the root element.
                .WriteEndElement()
                .Close()
            End With

        Finally
            ' Closes the writer even when an exception stops the writing; the exception then goes
            ' on to the caller.
            If xmlW IsNot Nothing Then xmlW.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Loads a settings file into the module fields. Lists are cleared first, scalars change only
    ''' when the file names them, and unknown attributes are ignored. After a complete read, entries
    ''' of older file versions are turned into the current list form.
    ''' </summary>
    Public Sub cisXMLReader(ByVal IniFile As String)
        ' All lists are cleared before the file is opened, so a missing or broken file still
        ' leaves them empty while the scalars keep their values.
        INI_3_DefAccountData.Clear()
        INI_3_DefmyDeleteIfEmpty.Clear()
        INI_5_DefReplaceInVariables.Clear()
        INI_5_DefReplaceByDate.Clear()
        INI_3_DefReplaceByMemberOrOU.Clear()
        INI_4_DefAutoGroup.Clear()
        INI_3_DefDomainValues.Clear()
        INI_3_DefRacfG.Clear()
        INI_3_DefRacbB.Clear()
        INI_3_DefRbcfG.Clear()
        INI_5_DefCopyFiles.Clear()
        INI_3_DefmyMailServers.Clear()
        INI_3_DefExceptions.Clear()
        INI_5_DefFormatRAC.Clear()
        INI_5_DefFormatRBC.Clear()
        INI_3_RegFontKey.Clear()
        INI_EWSDefLocalToADAccount.Clear()

        ' An XmlTextReader given a path opens the file at the first Read. A missing file throws
        ' there, inside the Try, and leaves through the Finally.
        Dim textReader As New XmlTextReader(IniFile)
        ' With no resolver, external resources the file refers to, such as a DTD, are not fetched.
        textReader.XmlResolver = Nothing
        Dim Importfile As XmlReader = textReader
        Dim elementname As String
        ' Attribute values are strings, so each conversion below works on the attribute text.
        Dim ElementText As Object
        Dim elementnode As String

        ' Only a Finally: any exception from reading or from an unguarded conversion leaves
        ' cisXMLReader with the options read so far set, and skips the migrations after End Try.
        Try
        With Importfile
            'Durchläuft die gesamte Datei sequentiell
            While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        elementnode = .Name
                        'Abfrage der Attribute - in der vorliegenden Form ist es nicht erforderlich, aber für die Allgemeinheit praktisch
                        If .AttributeCount > 0 Then
                            'Im aktuellen Element alle Attribute einlesen
                            Do While .MoveToNextAttribute
                                elementname = .Name
                                ElementText = .Value
                                ' Lower-cased, so Option, OPTION and option all count; attributes
                                ' of any other element, such as the root, are skipped. An element
                                ' may carry several attributes; each is handled.
                                Select Case elementnode.ToLower
                                    Case "option"
#Region "XML Reading"
                                        ' Names not listed here fall to the prefix checks under
                                        ' Case Else, and names matching none of those are ignored.
                                        Select Case elementname
                                            ' Convert.ToInt32 must succeed here. Text such as
                                            ' "six" or "6.0" fails, and the Catch sets 7, above
                                            ' both migration limits, so such a file is read as
                                            ' current.
                                            Case "IniVersion"
                                                Try
                                                    INI_Version = Convert.ToInt32(ElementText)
                                                Catch ex As Exception
                                                    INI_Version = 7
                                                End Try
                                            Case "ModeAuto"
                                                Try
                                                    INI_ModeAuto = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' A value that Convert.ToBoolean rejects, such as
                                                    ' "1", "yes" or an empty string, gives True here,
                                                    ' though the declared value is False.
                                                    INI_ModeAuto = True
                                                End Try
                                            Case "ViewMode"
                                                Try
                                                    ' Convert.ToInt32 allows surrounding spaces and a
                                                    ' sign, so " 2 " gives 2; "2.0" or an empty value
                                                    ' fails and gives 0.
                                                    INI_ViewMode = Convert.ToInt32(ElementText)
                                                Catch ex As Exception
                                                    INI_ViewMode = 0
                                                End Try
                                            Case "UseActiveDirectory"
                                                Try
                                                    INI_UseActiveDirectory = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_UseActiveDirectory = True
                                                End Try
                                            Case "OnlyDefaultProfile"
                                                Try
                                                    INI_OnlyDefaultProfile = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' A value that does not parse gives True, the
                                                    ' opposite of the declared value.
                                                    INI_OnlyDefaultProfile = True
                                                End Try
                                            Case "DeleteOtherSignatures"
                                                Try
                                                    INI_DeleteOtherSignatures = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DeleteOtherSignatures = False
                                                End Try
                                            Case "SignaturesReadonly"
                                                Try
                                                    INI_SignaturesReadonly = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SignaturesReadonly = False
                                                End Try
                                            Case "DetectAccountAutomatic"
                                                Try
                                                    INI_DetectAccountAutomatic = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DetectAccountAutomatic = False
                                                End Try
                                            ' AllAccounts fills INI_Allacounts; a value that does
                                            ' not parse gives True, as declared.
                                            Case "AllAccounts"
                                                Try
                                                    INI_Allacounts = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Allacounts = True
                                                End Try
                                            Case "AddxData2x1ToMemberOf"
                                                Try
                                                    INI_AddxData2x1ToMemberOf = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to True, while the declared value is
                                                    ' False.
                                                    INI_AddxData2x1ToMemberOf = True
                                                End Try
                                            Case "DisallowUserChange"
                                                Try
                                                    INI_DisallowUserChange = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DisallowUserChange = False
                                                End Try
                                            Case "DeploySubFolders"
                                                Try
                                                    INI_DeploySubFolders = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to False, while the declared value is
                                                    ' True.
                                                    INI_DeploySubFolders = False
                                                End Try
                                            Case "SetOWA"
                                                Try
                                                    INI_SetOWA = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetOWA = False
                                                End Try
                                            Case "ExitIfExchangehaveWrongVersion"
                                                Try
                                                    INI_ExitIfExchangehaveWrongVersion = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_ExitIfExchangehaveWrongVersion = False
                                                End Try
                                            Case "Protocol"
                                                Try
                                                    INI_Protocol = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Protocol = "http://"
                                                End Try
                                            Case "ExchangeServer"
                                                Try
                                                    INI_ExchangeServer = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeServer = ""
                                                End Try
                                            Case "UseAutoDiscover"
                                                Try
                                                    INI_UseAutoDiscover = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_UseAutoDiscover = False
                                                End Try

                                            Case "AutoDiscoverUrl"
                                                Try
                                                    INI_AutoDiscoverUrl = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_AutoDiscoverUrl = ""
                                                End Try
                                            ' Taken as text without checking that it is a number,
                                            ' so "2" or "x" is stored as given.
                                            Case "AutoAddSignature"
                                                Try
                                                    INI_autoaddsignature = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_autoaddsignature = "0"
                                                End Try
                                            Case "ProxyProtocol"
                                                Try
                                                    INI_ProxyProtocol = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ProxyProtocol = "http://"
                                                End Try
                                            Case "ProxyServer"
                                                Try
                                                    INI_ProxyServer = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ProxyServer = ""
                                                End Try
                                            Case "ProxyPort"
                                                Try
                                                    INI_ProxyPort = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ProxyPort = ""
                                                End Try
                                            ' UseFBA and MixedMode are recognised but change
                                            ' nothing, so they do not reach the prefix checks
                                            ' under Case Else.
                                            Case "UseFBA"

                                            Case "MixedMode"

                                            Case "ComputerAsUsername"
                                                Try
                                                    INI_ComputerAsUsername = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_ComputerAsUsername = False
                                                End Try
                                            ' Copied as text; the Serial and MaintenanceDate below
                                            ' are copied the same way.
                                            Case "UserName"
                                                INI_Username = Convert.ToString(ElementText)
                                            ' Quantity has no Try. A value such as "ten" throws
                                            ' out of cisXMLReader through the Finally, leaving the
                                            ' options read so far set, the rest unread and both
                                            ' migrations skipped.
                                            Case "Quantity"
                                                INI_Quantity = Convert.ToInt32(ElementText)
                                            Case "Serial"
                                                INI_Serial = Convert.ToString(ElementText)
                                            Case "MaintenanceDate"
                                                Try
                                                    ' Kept as the attribute text; no date parsing
                                                    ' happens here, so any format passes.
                                                    INI_MaintenanceDate = ElementText.ToString
                                                Catch ex As Exception
                                                End Try
                                            Case "MaintenanceDuration"
                                                ' Like Quantity, converted without a Try, so only
                                                ' integer text may stand here.
                                                INI_MaintenanceDuration = Convert.ToInt32(ElementText)
                                            ' Taken as text; the declared language stays only when
                                            ' the file has no Language attribute.
                                            Case "Language"
                                                Try
                                                    INI_Language = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Language = "English"
                                                End Try
                                            Case "QRImageZize"
                                                Try
                                                    ' Must be an integer: "8px" fails, and the Catch
                                                    ' restores 8, the declared value.
                                                    INI_QRImageZize = Convert.ToInt32(ElementText)
                                                Catch ex As Exception
                                                    INI_QRImageZize = 8
                                                End Try
                                            Case "AddSignatureVersion"
                                                Try
                                                    INI_AddSignatureVersion = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_AddSignatureVersion = True
                                                End Try
                                            Case "AddSignatureVText"
                                                Try
                                                    INI_AddSignatureVText = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_AddSignatureVText = "1.0"
                                                End Try
                                            Case "AddSignatureVComputername"
                                                Try
                                                    INI_AddSignatureVComputername = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_AddSignatureVComputername = False
                                                End Try
                                            Case "SetFonts"
                                                Try
                                                    INI_SetFonts = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetFonts = False
                                                End Try
                                            ' Fills INI_5_NotSaveThumnail; the 5 in the field name
                                            ' is not part of the attribute.
                                            Case "NotSaveThumnail"
                                                Try
                                                    INI_5_NotSaveThumnail = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_5_NotSaveThumnail = False
                                                End Try
                                            Case "NotSavejpegPhoto"
                                                Try
                                                    INI_5_NotSavejpegPhoto = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_5_NotSavejpegPhoto = False
                                                End Try
                                            ' UpdateOoF and the four options after it fill the
                                            ' fields marked 4; their attribute names carry no
                                            ' number.
                                            Case "UpdateOoF"
                                                Try
                                                    INI_4_UpdateOoF = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_4_UpdateOoF = False
                                                End Try
                                            Case "UseTxtforOOF"
                                                Try
                                                    INI_4_UseTxtforOOF = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_4_UseTxtforOOF = False
                                                End Try
                                            Case "UpdateOoFHeader"
                                                Try
                                                    INI_4_UpdateOoFHeader = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_4_UpdateOoFHeader = ""
                                                End Try
                                            Case "CreateMacInfoFile"
                                                Try
                                                    INI_4_CreateMacInfoFile = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_4_CreateMacInfoFile = False
                                                End Try
                                            Case "SetContact"
                                                Try
                                                    INI_4_SetContact = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_4_SetContact = False
                                                End Try
                                            ' SetBB and the BB values after it fill the INI_BB
                                            ' fields; the DefRacbB list of the same block is read
                                            ' under Case Else.
                                            Case "SetBB"
                                                Try
                                                    INI_SetBB = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetBB = False
                                                End Try
                                            Case "BBHeader"
                                                Try
                                                    INI_BBHeader = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBHeader = ""
                                                End Try
                                            Case "BBExecutable"
                                                Try
                                                    INI_BBExecutable = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBExecutable = ""
                                                End Try
                                            Case "BBServer"
                                                Try
                                                    INI_BBServer = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBServer = ""
                                                End Try
                                            Case "BBUser"
                                                Try
                                                    INI_BBUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBUser = ""
                                                End Try
                                            Case "BBPass"
                                                Try
                                                    INI_BBPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBPass = ""
                                                End Try
                                            Case "BBAccount"
                                                Try
                                                    INI_BBAccount = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBAccount = ""
                                                End Try
                                            Case "BBJustForGroup"
                                                Try
                                                    INI_BBJustForGroup = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_BBJustForGroup = ""
                                                End Try
                                            ' Delete_NewStationery and Delete_NewTheme fill the
                                            ' fields marked 3.
                                            Case "Delete_NewStationery"
                                                Try
                                                    INI_3_Delete_NewStationery = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_3_Delete_NewStationery = False
                                                End Try
                                            Case "Delete_NewTheme"
                                                Try
                                                    INI_3_Delete_NewTheme = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_3_Delete_NewTheme = False
                                                End Try
                                            Case "DeleteRegKeySendPicturesWithDocument"
                                                Try
                                                    INI_DeleteRegKeySendPicturesWithDocument = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DeleteRegKeySendPicturesWithDocument = True
                                                End Try
                                            Case "cbOffice2013SendPicturesWithDocument"
                                                Try
                                                    INI_Office2013SendPicturesWithDocument = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Office2013SendPicturesWithDocument = True
                                                End Try
                                            Case "HandleImageProblem2016"
                                                Try
                                                    INI_HandleImageProblem2016 = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_HandleImageProblem2016 = True
                                                End Try
                                            ' LDAP values are copied as text without any decoding.
                                            Case "LdapUser"
                                                Try
                                                    INI_LdapUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_LdapUser = ""
                                                End Try
                                            Case "LdapPass"
                                                Try
                                                    INI_LdapPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_LdapPass = ""
                                                End Try
                                            Case "LdapAuth"
                                                Try
                                                    INI_LdapAuth = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_LdapAuth = ""
                                                End Try
                                            Case "LdapKey"
                                                Try
                                                    INI_LdapKey = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_LdapKey = ""
                                                End Try

                                            ' Copied whole; nothing here splits the connection
                                            ' text.
                                            Case "SQLConnection"
                                                Try
                                                    INI_SQLConnection = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_SQLConnection = ""
                                                End Try
                                            Case "SQLPass"
                                                Try
                                                    INI_SQLPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_SQLPass = ""
                                                End Try

                                            ' OWASetFonts falls back to False, as declared.
                                            Case "OWASetFonts"
                                                Try
                                                    INI_OWASetFonts = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_OWASetFonts = False
                                                End Try
                                            ' The four compose-font values are copied as text,
                                            ' with no check of colour, name, size or flag.
                                            Case "OWAcomposefontcolor"
                                                Try
                                                    INI_OWAcomposefontcolor = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OWAcomposefontcolor = ""
                                                End Try
                                            Case "OWAcomposefontname"
                                                Try
                                                    INI_OWAcomposefontname = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OWAcomposefontname = ""
                                                End Try
                                            Case "OWAcomposefontsize"
                                                Try
                                                    INI_OWAcomposefontsize = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OWAcomposefontsize = ""
                                                End Try
                                            Case "OWAcomposefontflag"
                                                Try
                                                    INI_OWAcomposefontflag = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OWAcomposefontflag = ""
                                                End Try
                                            Case "ExchangeServerVersion"
                                                Try
                                                    INI_ExchangeServerVersion = Convert.ToString(ElementText)
                                                    ' Any other text, e.g. "2016", stays as read.
                                                    If INI_ExchangeServerVersion = "2008" Then
                                                        INI_ExchangeServerVersion = "2007"
                                                    End If
                                                    If INI_ExchangeServerVersion = "2011" Then
                                                        INI_ExchangeServerVersion = "2010"
                                                    End If
                                                Catch ex As Exception
                                                    INI_ExchangeServerVersion = "2003"
                                                End Try
                                            Case "ExchangeImpersonate"
                                                Try
                                                    INI_ExchangeImpersonate = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to False, though the declared value is
                                                    ' True.
                                                    INI_ExchangeImpersonate = False
                                                End Try
                                            Case "ExchangeFixVersion"
                                                Try
                                                    INI_ExchangeFixVersion = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeFixVersion = ""
                                                End Try
                                            Case "ExchangeServerUser"
                                                Try
                                                    INI_ExchangeServerUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeServerUser = ""
                                                End Try
                                            Case "ExchangeServerPass"
                                                Try
                                                    INI_ExchangeServerPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeServerPass = ""
                                                End Try
                                            Case "ExchangeServerDomain"
                                                Try
                                                    INI_ExchangeServerDomain = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeServerDomain = ""
                                                End Try
                                            ' Taken as text; the declared value stays only when
                                            ' the attribute is absent.
                                            Case "AuthenticationMode"
                                                Try
                                                    INI_AuthenticationMode = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_AuthenticationMode = "NTLM"
                                                End Try
#Region "Cloud"
                                            ' SetCloud falls back to False, as declared.
                                            Case "SetCloud"
                                                Try
                                                    INI_SetCloud = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetCloud = False
                                                End Try
                                            Case "CloudAutoDiscover"
                                                Try
                                                    INI_CloudAutoDiscover = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to True, matching the declared value.
                                                    INI_CloudAutoDiscover = True
                                                End Try
                                            Case "CloudHostName"
                                                Try
                                                    INI_CloudHostName = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudHostName = ""
                                                End Try
                                            Case "CloudUserExchangeAccount"
                                                Try
                                                    INI_CloudUserExchangeAccount = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudUserExchangeAccount = ""
                                                End Try
                                            Case "CloudDomain"
                                                Try
                                                    INI_CloudDomain = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudDomain = ""
                                                End Try
                                            Case "CloudJustForGroup"
                                                Try
                                                    INI_CloudJustForGroup = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudJustForGroup = ""
                                                End Try
                                            Case "CloudImpersonate"
                                                Try
                                                    INI_CloudImpersonate = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to False, though the declared value is
                                                    ' True.
                                                    INI_CloudImpersonate = False
                                                End Try
                                            Case "CloudUser"
                                                Try
                                                    INI_CloudUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudUser = ""
                                                End Try
                                            Case "CloudPass"
                                                Try
                                                    INI_CloudPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CloudPass = ""
                                                End Try
#End Region

                                            ' SetGMail falls back to False, as declared.
                                            Case "SetGMail"
                                                Try
                                                    INI_SetGMail = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetGMail = False
                                                End Try
                                            Case "GMailAccount"
                                                Try
                                                    INI_GMailAccount = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GMailAccount = ""
                                                End Try
                                            Case "GMailDomain"
                                                Try
                                                    INI_GMailDomain = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GMailDomain = ""
                                                End Try
                                            Case "GMailJustForGroup"
                                                Try
                                                    INI_GMailJustForGroup = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GMailJustForGroup = ""
                                                End Try
                                            Case "GMailUser"
                                                Try
                                                    INI_GMailUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GMailUser = ""
                                                End Try
                                            Case "GMailPass"
                                                Try
                                                    INI_GMailPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GMailPass = ""
                                                End Try

                                            Case "FixExchangeVersion"
                                                Try
                                                    ' "-1" reads back as -1 because Convert.ToInt32
                                                    ' accepts a leading sign; text that is not an
                                                    ' integer also gives -1.
                                                    INI_FixExchangeVersion = Convert.ToInt32(ElementText)
                                                Catch ex As Exception
                                                    INI_FixExchangeVersion = -1
                                                End Try
                                            ' AllowUserData falls back to False, as declared.
                                            Case "AllowUserData"
                                                Try
                                                    INI_AllowUserData = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_AllowUserData = False
                                                End Try
                                            Case "UserDataPath"
                                                Try
                                                    INI_UserDataPath = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_UserDataPath = ""
                                                End Try
                                            Case "UserExchangeAccount"
                                                Try
                                                    INI_UserExchangeAccount = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_UserExchangeAccount = ""
                                                End Try
                                            Case "ExchangeLanguage"
                                                Try
                                                    INI_ExchangeLanguage = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExchangeLanguage = "1031"
                                                End Try
                                            Case "TemplatePath"
                                                Try
                                                    INI_TemplatePath = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_TemplatePath = ""
                                                End Try
                                            ' OnlyIfInGroup, JustDeploySignatures and the
                                            ' mail-report switches after it all fall back to
                                            ' False, as declared.
                                            Case "OnlyIfInGroup"
                                                Try
                                                    INI_OnlyIfInGroup = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_OnlyIfInGroup = False
                                                End Try
                                            Case "JustDeploySignatures"
                                                Try
                                                    INI_JustDeploySignatures = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_JustDeploySignatures = False
                                                End Try
                                            Case "MailLogsOverMail"
                                                Try
                                                    INI_MailLogsOverMail = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MailLogsOverMail = False
                                                End Try
                                            Case "MailOnlyOnError"
                                                Try
                                                    INI_MailOnlyOnError = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MailOnlyOnError = False
                                                End Try
                                            ' Read under MailStatisticByMail, the name
                                            ' cisXMLWriter uses, into INI_MailStatisticOverMail.
                                            Case "MailStatisticByMail"
                                                Try
                                                    INI_MailStatisticOverMail = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MailStatisticOverMail = False
                                                End Try
                                            ' MailServer and the next five attributes fill private
                                            ' fields read only by the version-5 migration after
                                            ' the loop. cisXMLWriter writes none of them, so they
                                            ' come only from files written elsewhere.
                                            Case "MailServer"
                                                Try
                                                    INI_MailServer = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailServer = ""
                                                End Try
                                            Case "MailUser"
                                                Try
                                                    INI_MailUser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailUser = ""
                                                End Try
                                            Case "MailPass"
                                                Try
                                                    INI_MailPass = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailPass = ""
                                                End Try
                                            Case "MailFrom"
                                                Try
                                                    INI_MailFrom = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailFrom = ""
                                                End Try
                                            Case "MailTo"
                                                Try
                                                    INI_MailTo = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailTo = ""
                                                End Try
                                            Case "MailSubject"
                                                Try
                                                    INI_MailSubject = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_MailSubject = ""
                                                End Try
                                            ' LowerCaseMail and LowerCaseSignature fall back to
                                            ' False, as declared.
                                            Case "LowerCaseMail"
                                                Try
                                                    INI_LowerCaseMail = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_LowerCaseMail = False
                                                End Try
                                            Case "LowerCaseSignature"
                                                Try
                                                    INI_LowerCaseSignature = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_LowerCaseSignature = False
                                                End Try
                                            ' Falls back to True, matching the declared value.
                                            Case "SetReg"
                                                Try
                                                    INI_SetReg = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_SetReg = True
                                                End Try
                                            Case "Ioc"
                                                Try
                                                    INI_Ioc = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Ioc = False
                                                End Try
                                            ' Falls back to True, matching the declared value.
                                            Case "NoAdExit"
                                                Try
                                                    INI_NoAdExit = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_NoAdExit = True
                                                End Try
                                            Case "NoExchAdd"
                                                Try
                                                    INI_NoExchAdd = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_NoExchAdd = False
                                                End Try
                                            ' UseExchHSN falls back to False, as declared.
                                            Case "UseExchHSN"
                                                Try
                                                    INI_UseExchHSN = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_UseExchHSN = False
                                                End Try
                                            Case "Nosplash"
                                                Try
                                                    INI_Nosplash = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Nosplash = False
                                                End Try
                                            ' Debug and DebugOnlyErrors fall back to False, as
                                            ' declared.
                                            Case "Debug"
                                                Try
                                                    INI_Debug = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Debug = False
                                                End Try
                                            Case "DebugOnlyErrors"
                                                Try
                                                    INI_DebugOnlyErrors = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DebugOnlyErrors = False
                                                End Try
                                            Case "RemovePictureInOwa"
                                                Try
                                                    INI_RemovePictureInOwa = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_RemovePictureInOwa = False
                                                End Try
                                            Case "DoNotDeleteOWASig"
                                                Try
                                                    INI_DoNotDeleteOWASig = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_DoNotDeleteOWASig = False
                                                End Try
                                            ' A Boolean; the LSSTemplate case below holds the text
                                            ' that goes with it.
                                            Case "LSSTemplateForOwaOnly"
                                                Try
                                                    INI_LSSTemplateForOwaOnly = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_LSSTemplateForOwaOnly = False
                                                End Try
                                            Case "LSSTemplate"
                                                Try
                                                    INI_LSSTemplate = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_LSSTemplate = ""
                                                End Try
                                            Case "OWAJustForGroup"
                                                Try
                                                    INI_OWAJustForGroup = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OWAJustForGroup = ""
                                                End Try
                                            Case "OnScreenDebug"
                                                Try
                                                    INI_OnScreenDebug = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_OnScreenDebug = False
                                                End Try
                                            ' UseTxtforOWA falls back to False, as declared.
                                            Case "UseTxtforOWA"
                                                Try
                                                    INI_UseTxtforOWA = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_UseTxtforOWA = False
                                                End Try


                                            Case "UseTxtforOWAStartTag"
                                                Try
                                                    ' An empty attribute replaces the declared font tag
                                                    ' with empty text.
                                                    INI_UseTxtforOWAStartTag = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_UseTxtforOWAStartTag = ""
                                                End Try

                                                If String.IsNullOrEmpty(INI_UseTxtforOWAStartTag) Then INI_UseTxtforOWAStartTag = ""

                                            Case "UseTxtforOWAEndTag"
                                                Try
                                                    ' An empty attribute likewise replaces the declared
                                                    ' end tag.
                                                    INI_UseTxtforOWAEndTag = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_UseTxtforOWAEndTag = ""
                                                End Try
                                                If String.IsNullOrEmpty(INI_UseTxtforOWAEndTag) Then INI_UseTxtforOWAEndTag = ""


                                            Case "OSDTime"
                                                Try
                                                    ' Parsed with CInt and turned back into text, so
                                                    ' "007" is stored as "7".
                                                    INI_OSDTime = Convert.ToString(CInt(Convert.ToString(ElementText)))
                                                Catch ex As Exception
                                                    ' Text that CInt cannot convert, e.g. "ten",
                                                    ' restores "10".
                                                    INI_OSDTime = "10"
                                                End Try
                                            Case "DBPath"
                                                Try
                                                    INI_DBPath = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_DBPath = ""
                                                End Try
                                            Case "Replace2"
                                                Try
                                                    INI_Replace2 = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Replace2 = ""
                                                End Try

                                            Case "PathForMultiUserSignatures"
                                                Try
                                                    INI_PathForMultiUserSignatures = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_PathForMultiUserSignatures = ""
                                                End Try
                                            ' NoLog falls back to False, as declared.
                                            Case "NoLog"
                                                Try
                                                    INI_NoLog = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_NoLog = False
                                                End Try
                                            Case "CreateMultiFilesStartsWith"
                                                Try
                                                    INI_CreateMultiFilesStartsWith = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CreateMultiFilesStartsWith = ""
                                                End Try
                                            Case "CreateMultiFilesContains"
                                                Try
                                                    INI_CreateMultiFilesContains = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CreateMultiFilesContains = ""
                                                End Try
                                            Case "CreateFilesInMultipleLanguage"
                                                Try
                                                    INI_CreateFilesInMultipleLanguage = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_CreateFilesInMultipleLanguage = ""
                                                End Try
                                            ' MFSCreate, MFCCreate and MFECreate fall back to
                                            ' False, as declared.
                                            Case "MFSCreate"
                                                Try
                                                    INI_MFSCreate = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MFSCreate = False
                                                End Try
                                            Case "MFCCreate"
                                                Try
                                                    INI_MFCCreate = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MFCCreate = False
                                                End Try
                                            Case "MFECreate"
                                                Try
                                                    INI_MFECreate = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_MFECreate = False
                                                End Try
                                            Case "SepStart"
                                                Try
                                                    INI_SepStart = Convert.ToString(ElementText)
                                                    ' Only an empty value is replaced; any other text,
                                                    ' even a single space, is kept.
                                                    If (String.IsNullOrEmpty(INI_SepStart)) Then INI_SepStart = "-"
                                                Catch ex As Exception
                                                    INI_SepStart = "-"
                                                End Try
                                            Case "SepMidS"
                                                Try
                                                    INI_SepMidS = Convert.ToString(ElementText)
                                                    If (String.IsNullOrEmpty(INI_SepMidS)) Then INI_SepMidS = "-"
                                                Catch ex As Exception
                                                    INI_SepMidS = "-"
                                                End Try
                                            Case "SepMidE"
                                                Try
                                                    INI_SepMidE = Convert.ToString(ElementText)
                                                    If (String.IsNullOrEmpty(INI_SepMidE)) Then INI_SepMidE = "-"
                                                Catch ex As Exception
                                                    INI_SepMidE = "-"
                                                End Try
                                            Case "SepEnd"
                                                Try
                                                    INI_SepEnd = Convert.ToString(ElementText)
                                                    If (String.IsNullOrEmpty(INI_SepEnd)) Then INI_SepEnd = "-"
                                                Catch ex As Exception
                                                    INI_SepEnd = "-"
                                                End Try
                                            Case "SepArray"
                                                Try
                                                    INI_SepArray = Convert.ToString(ElementText)
                                                    ' SepArray falls back to ";" when empty, unlike the
                                                    ' other separators.
                                                    If (String.IsNullOrEmpty(INI_SepArray)) Then INI_SepArray = ";"
                                                Catch ex As Exception
                                                    INI_SepArray = ";"
                                                End Try
                                            Case "RacFTT"
                                                Try
                                                    INI_RacFTT = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_RacFTT = ""
                                                End Try
                                            Case "RbcFTT"
                                                Try
                                                    INI_RbcFTT = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_RbcFTT = ""
                                                End Try
                                            Case "Rbc"
                                                Try
                                                    INI_Rbc = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Rbc = ""
                                                End Try
                                            Case "Rac"
                                                Try
                                                    INI_Rac = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Rac = ""
                                                End Try
                                            Case "Racf"
                                                Try
                                                    INI_Racf = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Racf = ""
                                                End Try
                                            ' Read under Rtftag, the spelling cisXMLWriter uses.
                                            Case "Rtftag"
                                                Try
                                                    INI_RtfTag = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_RtfTag = ""
                                                End Try
                                            Case "GroupName"
                                                Try
                                                    INI_GroupName = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GroupName = ""
                                                End Try
                                            Case "Logfile"
                                                Try
                                                    INI_Logfile = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Logfile = ""
                                                End Try
                                            Case "OtherDomain"
                                                Try
                                                    INI_OtherDomain = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_OtherDomain = ""
                                                End Try
                                            Case "ExternalPicturePath"
                                                Try
                                                    INI_ExternalPicturePath = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_ExternalPicturePath = ""
                                                End Try

                                            Case "Intern"
                                                Try
                                                    INI_Intern = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Intern = ""
                                                End Try
                                            Case "Osp"
                                                Try
                                                    INI_Osp = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_Osp = ""
                                                End Try
                                            Case "RenameTo"
                                                Try
                                                    INI_RenameTo = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_RenameTo = ""
                                                End Try
                                            ' Addb falls back to False, as declared.
                                            Case "Addb"
                                                Try
                                                    INI_Addb = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_Addb = False
                                                End Try
                                            Case "CreateRtfFromHtm"
                                                Try
                                                    INI_CreateRtfFromHtm = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    ' Falls back to False, though the declared value is
                                                    ' True.
                                                    INI_CreateRtfFromHtm = False
                                                End Try
                                            ' ProcessBaseUser falls back to False, as declared.
                                            Case "ProcessBaseUser"
                                                Try
                                                    INI_ProcessBaseUser = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_ProcessBaseUser = False
                                                End Try
                                            Case "EWSWhileUserNotinAD"
                                                Try
                                                    ' After a value that does not parse, this or
                                                    ' EWSIsConfigured becomes False, and UpdateEWSState
                                                    ' then shows the EWS check box unchecked or
                                                    ' disabled.
                                                    INI_EWSWhileUserNotinAD = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSWhileUserNotinAD = False
                                                End Try
                                            Case "EWSIsConfigured"
                                                Try
                                                    INI_EWSIsConfigured = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSIsConfigured = False
                                                End Try
                                            Case "EWSSyncUsers"
                                                Try
                                                    ' Falls back to True, matching the declared value.
                                                    INI_EWSSyncUsers = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSSyncUsers = True
                                                End Try
                                            ' EWSXML falls back to False, as declared.
                                            Case "EWSXML"
                                                Try
                                                    INI_EWSXML = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSXML = False
                                                End Try
                                            ' Kept as text; never parsed here.
                                            Case "AD2ContactLastSyncDate"
                                                Try
                                                    INI_AD2ContactLastSyncDate = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_AD2ContactLastSyncDate = ""
                                                End Try
                                            Case "AdController"
                                                Try
                                                    INI_AdController = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_AdController = ""
                                                End Try

                                            Case "EWSMail"
                                                Try
                                                    INI_EWSMail = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSMail = ""
                                                End Try
                                            Case "EWSServerUrl"
                                                Try
                                                    INI_EWSServerUrl = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSServerUrl = ""
                                                End Try
                                            Case "EWSUseSSL"
                                                Try
                                                    ' Falls back to True, matching the declared value.
                                                    INI_EWSUseSSL = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSUseSSL = True
                                                End Try
                                            Case "EWSuser"
                                                Try
                                                    INI_EWSuser = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSuser = ""
                                                End Try
                                            Case "EWSpassword"
                                                Try
                                                    INI_EWSpassword = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSpassword = ""
                                                End Try
                                            Case "EWSdomain"
                                                Try
                                                    INI_EWSdomain = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSdomain = ""
                                                End Try
                                            Case "EWSJustForGroup"
                                                Try
                                                    INI_EWSJustForGroup = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSJustForGroup = ""
                                                End Try
                                            ' EWSOUser falls back to False, as declared.
                                            Case "EWSOUser"
                                                Try
                                                    INI_EWSOUser = Convert.ToBoolean(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSOUser = False
                                                End Try
                                            Case "EWSSettingsUrl"
                                                Try
                                                    INI_EWSSettingsUrl = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_EWSSettingsUrl = String.Empty
                                                End Try
                                            ' Kept as one string, separators included.
                                            Case "GALDisplay"
                                                Try
                                                    INI_GALDisplay = Convert.ToString(ElementText)
                                                Catch ex As Exception
                                                    INI_GALDisplay = "16;12;12;0;0;12;12;12"
                                                End Try
                                            ' Other names are checked against the numbered
                                            ' prefixes below, ignoring case; the first matching
                                            ' prefix takes the attribute. What follows the prefix
                                            ' must convert with CInt, and that conversion stands
                                            ' outside each Try, so a name like AccountDataX or a
                                            ' bare AccountData ends the read with an exception.
                                            Case Else
                                                If elementname.ToLower.StartsWith("AccountName".ToLower) Then
                                                    ' "accountname" has 11 characters, so "AccountName3"
                                                    ' leaves "3" and Temp is 3.
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("accountname")))
                                                    Try
                                                        ' Each AccountName resizes all three arrays to
                                                        ' exactly Temp elements, keeping existing values.
                                                        ' AccountName1, AccountName2 and AccountName3 in
                                                        ' that order grow them to 3; a later AccountName2
                                                        ' would shrink them back to 2.
                                                        ReDim Preserve INI_Version4_strAccountName(Temp - 1)
                                                        ReDim Preserve INI_Version4_strSignatureName(Temp - 1)
                                                        ReDim Preserve INI_Version4_strSignatureRFName(Temp - 1)
                                                        ' The name goes to index Temp-1, so AccountName1
                                                        ' fills element 0.
                                                        INI_Version4_strAccountName(Temp - 1) = Convert.ToString(ElementText)
                                                    Catch ex As Exception
                                                        INI_Version4_strAccountName(Temp - 1) = ""
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("SignatureName".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("SignatureName")))
                                                    Try
                                                        ' Writes into the array as last sized by an
                                                        ' AccountName, so SignatureNameN needs an
                                                        ' AccountNameM with M at least N earlier in the
                                                        ' file.
                                                        INI_Version4_strSignatureName(Temp - 1) = Convert.ToString(ElementText)
                                                    Catch ex As Exception
                                                        INI_Version4_strSignatureName(Temp - 1) = ""
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("SignatureRFName".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("SignatureRFName")))
                                                    Try
                                                        ' Follows the same rule as SignatureName and
                                                        ' supplies the third part of the migrated entry.
                                                        INI_Version4_strSignatureRFName(Temp - 1) = Convert.ToString(ElementText)
                                                    Catch ex As Exception
                                                        INI_Version4_strSignatureRFName(Temp - 1) = ""
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("AccountData".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("AccountData")))
                                                    Try
                                                        ' The number is parsed but does not pick the
                                                        ' position. The value is appended, so the list
                                                        ' follows the attribute order in the file, which is
                                                        ' ascending in a file from cisXMLWriter.
                                                        INI_3_DefAccountData.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try


                                                ElseIf elementname.ToLower.StartsWith("DefmyADAttribute".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefmyADAttribute")))
                                                    Try
                                                        ' DefmyADAttributeN fills index N-1 of the
                                                        ' ten-element array, so suffixes 1 to 10 are usable;
                                                        ' DefmyADAttribute10 fills element 9.
                                                        INI_DefmyADAttribute(Temp - 1) = Convert.ToString(ElementText)
                                                    Catch ex As Exception
                                                        INI_DefmyADAttribute(Temp - 1) = ""
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefmyOwnValues".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefmyOwnValues")))
                                                    Try
                                                        ' DefmyOwnValuesN fills index N-1 of the
                                                        ' nine-element array, suffixes 1 to 9.
                                                        INI_DefmyOwnValues(Temp - 1) = Convert.ToString(ElementText)
                                                    Catch ex As Exception
                                                        INI_DefmyOwnValues(Temp - 1) = ""
                                                    End Try


                                                ElseIf elementname.ToLower.StartsWith("DefmyDeleteIfEmpty".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefmyDeleteIfEmpty")))
                                                    Try
                                                        ' Empty values are dropped. DefmyDeleteIfEmpty1="a",
                                                        ' DefmyDeleteIfEmpty2="" and DefmyDeleteIfEmpty3="b"
                                                        ' give the two-item list a, b, and a later save
                                                        ' numbers b as 2.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(ElementText)) Then
                                                            INI_3_DefmyDeleteIfEmpty.Add(Convert.ToString(ElementText))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefReplaceInVariables".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefReplaceInVariables")))
                                                    Try
                                                        ' Empty values are dropped here too.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(ElementText)) Then
                                                            INI_5_DefReplaceInVariables.Add(Convert.ToString(ElementText))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("DefReplaceByDate".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefReplaceByDate")))
                                                    Try
                                                        ' Empty values are dropped here too.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(ElementText)) Then
                                                            INI_5_DefReplaceByDate.Add(Convert.ToString(ElementText))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefDomainValues".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefDomainValues")))
                                                    Try
                                                        ' Empty values are dropped, the last list that does
                                                        ' so.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(ElementText)) Then
                                                            INI_3_DefDomainValues.Add(Convert.ToString(ElementText))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefReplaceByMemberOrOU".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefReplaceByMemberOrOU")))
                                                    Try
                                                        ' Kept even when empty, so positions after a read
                                                        ' match the numbers in a file from cisXMLWriter.
                                                        INI_3_DefReplaceByMemberOrOU.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("DefAutoGroup".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefAutoGroup")))
                                                    Try
                                                        ' Kept even when empty.
                                                        INI_4_DefAutoGroup.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("DefRacbB".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefRacbB")))
                                                    Try
                                                        ' Appended wherever these attributes stand in the
                                                        ' file; cisXMLWriter places them among the BB
                                                        ' options.
                                                        INI_3_DefRacbB.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("DefRacf".ToLower) Then
                                                    ' Goes to INI_3_DefRacfG. The prefixes defracbb and
                                                    ' defracf part after defrac, so neither takes the
                                                    ' other's attributes.
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefRacf")))
                                                    Try
                                                        INI_3_DefRacfG.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefRbcf".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefRbcf")))
                                                    Try
                                                        ' Goes to INI_3_DefRbcfG.
                                                        INI_3_DefRbcfG.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefFormatRbc".ToLower) Then
                                                    ' The string measured here has 12 characters, as
                                                    ' many as the prefix DefFormatRbc, so DefFormatRbc4
                                                    ' leaves "4" for CInt.
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefRbcFormat")))
                                                    Try
                                                        INI_5_DefFormatRBC.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefFormatRac".ToLower) Then
                                                    ' Likewise 12 characters, matching the prefix
                                                    ' DefFormatRac.
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefRacFormat")))
                                                    Try
                                                        INI_5_DefFormatRAC.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try

                                                ElseIf elementname.ToLower.StartsWith("DefCopyFiles".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefCopyFiles")))
                                                    Try
                                                        INI_5_DefCopyFiles.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefmyMailServers".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefmyMailServers")))
                                                    Try
                                                        ' Appended before the version-5 migration adds its
                                                        ' entry at the end.
                                                        INI_3_DefmyMailServers.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("RegFontKey".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("RegFontKey")))
                                                    Try
                                                        ' Registry font keys are kept in file order, empty
                                                        ' values included.
                                                        INI_3_RegFontKey.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("DefExceptions".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("DefExceptions")))
                                                    Try
                                                        INI_3_DefExceptions.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf elementname.ToLower.StartsWith("EWSDefLocalToADAccount".ToLower) Then
                                                    Dim Temp As Integer = CInt(elementname.Substring(Len("EWSDefLocalToADAccount")))
                                                    Try
                                                        ' Kept in file order, empty values included.
                                                        INI_EWSDefLocalToADAccount.Add(Convert.ToString(ElementText))
                                                    Catch ex As Exception
                                                    End Try
                                                End If
#End Region
                                        End Select ' Options
                                End Select
                            Loop
                        End If
                    ' Option elements from cisXMLWriter are empty, so text nodes occur only in
                    ' files written elsewhere; they are printed and otherwise ignored.
                    Case XmlNodeType.Text 'Fall: Knoten ist ein Textknoten
                        Console.WriteLine("Es folgt ein Text: " & .Value)
                    ' Comments are printed the same way and do not affect any setting.
                    Case XmlNodeType.Comment 'Fall: Knoten ist ein Kommentar
                        Console.WriteLine("Es folgt ein Kommentar: " & .Value)
                End Select
            End While
            ' Importfile and textReader are the same reader; the Finally closes it as well when
            ' reading throws.
            .Close()
        End With
        Finally
            textReader.Close()
        End Try

        ' Runs only after the whole file was read without an exception, for version 4 or lower,
        ' and only when some AccountName attribute has sized the arrays.
        If INI_Version <= 4 AndAlso INI_Version4_strAccountName IsNot Nothing Then
            For i As Integer = 0 To INI_Version4_strAccountName.Length - 1
                ' Accounts with an empty name are skipped, and their signature names with them.
                If Not String.IsNullOrEmpty(INI_Version4_strAccountName(i)) Then
                    ' Joined with ";" and appended after any AccountData entries from the file:
                    ' account Work, signature Std and third name Re give "Work;Std;Re".
                    INI_3_DefAccountData.Add(INI_Version4_strAccountName(i) & ";" & INI_Version4_strSignatureName(i) & ";" & INI_Version4_strSignatureRFName(i))
                End If
            Next
        End If
        If INI_Version <= 5 Then
            If Not String.IsNullOrEmpty(INI_MailServer) Then
                ' The six private mail values become one entry with "*" in front, in the order
                ' server, user, password, sender, recipient, subject: m, u, p, f, t, s give
                ' "*;m;u;p;f;t;s". It is appended after the numbered entries read from the file.
                INI_3_DefmyMailServers.Add("*;" & INI_MailServer & ";" & INI_MailUser & ";" & INI_MailPass & ";" & INI_MailFrom & ";" & INI_MailTo & ";" & INI_MailSubject)
            End If


        End If
    End Sub
End Module
