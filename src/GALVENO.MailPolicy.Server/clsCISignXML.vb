Imports System.Xml
Imports GALVENO.MailPolicy.Core
Imports System.Text

''' <summary>
''' Saves a clsCISignSettings object to an XML options file and loads one back. The file has an
''' Optionen root holding one Option element per setting, and each Option carries a single
''' attribute: the attribute name is the key and its value is the setting as text. XMLWriterCISign
''' first stamps the save time into the settings, then writes the scalar options, then the numbered
''' list entries such as AccountData1 and AccountData2. XMLReaderCISign walks every Option element
''' and converts each attribute back, with a per-key fallback when conversion fails, and appends
''' numbered entries to their lists in file order. After the loop it folds legacy single-value
''' fields from files marked IniVersion 5 or lower into the current lists.
''' </summary>
Public Class clsCISignXML

    ''' <summary>
    ''' Returns True once the whole document has been written and the writer closed, and False if
    ''' any step throws. The XmlTextWriter constructor creates or truncates the file at IniFile, so
    ''' the old contents are gone from the first step on. A False result can therefore leave a file
    ''' holding only the options written before the failure. The method also changes the caller's
    ''' object, because INI_SaveDateTimeUTC is replaced with the current time before anything else
    ''' is written.
    ''' </summary>
    Public Shared Function XMLWriterCISign(ByVal IniFile As String, ByVal settings As clsCISignSettings) As Boolean
        ' Declared before the Try and set to Nothing, so the Catch can tell whether the
        ' constructor got as far as creating a writer before it tries to close it.
        Dim writer As XmlTextWriter = Nothing
        Try
            ' Encoding.Unicode produces UTF-16 output with a byte order mark. XmlTextReader
            ' detects the encoding from the file itself, so XMLReaderCISign needs no matching
            ' setting.
            writer = New XmlTextWriter(IniFile, System.Text.Encoding.Unicode)
            With writer
                ' Indented output is only for people reading the file. The reader gets whitespace
                ' nodes between elements, but its Select Case only acts on Element, Text and
                ' Comment, so whitespace is skipped.
                .Formatting = Formatting.Indented
                .Indentation = 4

                'Write Version
                .WriteStartDocument()
                ' The root element stays open until the WriteEndElement after the last list loop.
                ' The reader never checks this name. It only acts on elements called option in any
                ' letter case, and this root has no attributes, so it is passed over.
                .WriteStartElement("Optionen")
                .WriteStartElement("Option")
                ' The literal 6 is written no matter which IniVersion was loaded. On the next load
                ' INI_Version is 6, which is above both migration thresholds (4 and 5) at the end
                ' of XMLReaderCISign. Legacy fields are therefore folded only once, and from then
                ' on they exist only inside the lists written below.
                .WriteAttributeString("IniVersion", "6")
                .WriteEndElement()

                'Write Save Date Time UTC
                Dim dtNow As System.DateTime = System.DateTime.UtcNow
                ' Builds the stamp as dd.MM.yyyy HH:mm:ss in UTC. Format with "00" pads to two
                ' digits, so a day of 5 becomes 05, and "0000" keeps a four-digit year. Each part
                ' has a fixed width, so the text is 19 characters long: 2+1+2+1+4+1+2+1+2+1+2.
                ' That matches the Substring offsets XMLReaderCISign uses: day 0, month 3, year 6,
                ' hour 11, minute 14, second 17. Changing this layout means changing those offsets
                ' as well.
                settings.INI_SaveDateTimeUTC = Format(dtNow.Day, "00") & "." & Format(dtNow.Month, "00") & "." & Format(dtNow.Year, "0000") & " " & Format(dtNow.Hour, "00") & ":" & Format(dtNow.Minute, "00") & ":" & Format(dtNow.Second, "00")

                .WriteStartElement("Option")
                ' Writes the stamp computed just above, never a value that came from a loaded
                ' file, so every save records its own time.
                .WriteAttributeString("SaveDateTimeUTC", settings.INI_SaveDateTimeUTC)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Boolean settings go out through ToString as True or False. That is exactly the
                ' text Convert.ToBoolean accepts on reading, so these values reload without
                ' triggering the per-key fallback.
                .WriteAttributeString("ModeAuto", settings.INI_ModeAuto.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Read back with Convert.ToInt32. Any text that is not a whole number falls back
                ' to 0 on loading.
                .WriteAttributeString("ViewMode", settings.INI_ViewMode.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseActiveDirectory", settings.INI_UseActiveDirectory.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnlyDefaultProfile", settings.INI_OnlyDefaultProfile.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DeleteOtherSignatures", settings.INI_DeleteOtherSignatures.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SignaturesReadonly", settings.INI_SignaturesReadonly.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DetectAccountAutomatic", settings.INI_DetectAccountAutomatic.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DetectSendASotherUsers", settings.INI_DetectSendASotherUsers.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LicenceFromCICloudPortal", settings.INI_LicenceFromCICloudPortal.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UserFromCICloudPortal", settings.INI_UserFromCICloudPortal.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("IsCIPVerified", settings.INI_IsCIPVerified.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' ToString is called on a value that the reader stores as text. If the property is
                ' Nothing at save time, this call throws, the Catch runs, and the whole save
                ' returns False rather than writing an empty attribute.
                .WriteAttributeString("CustomerID", settings.INI_CustomerID.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("WebCode", settings.INI_WebCode.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("TerminalServer", settings.INI_TerminalServer.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The attribute key AllAccounts is the name the reader matches, even though the
                ' property is spelled INI_Allacounts. Renaming the key here without changing the
                ' reader's Case would turn the value into an ignored attribute.
                .WriteAttributeString("AllAccounts", settings.INI_Allacounts.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddxData2x1ToMemberOf", settings.INI_AddxData2x1ToMemberOf.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DisallowUserChange", settings.INI_DisallowUserChange.ToString)
                .WriteEndElement()

                'Account

                For i As Integer = 0 To settings.INI_3_DefAccountData.Count - 1
                    ' Each list entry becomes its own Option, with a one-based counter after the
                    ' key: three entries give AccountData1, AccountData2 and AccountData3. An
                    ' empty list writes no AccountData option at all. The reader ignores the
                    ' counter and appends entries in document order, so the order of this loop is
                    ' what preserves list order across a save and reload.
                    .WriteStartElement("Option")
                    .WriteAttributeString("AccountData" & CStr(i + 1), settings.INI_3_DefAccountData.Item(i))
                    .WriteEndElement()
                Next

                .WriteStartElement("Option")
                ' Options after a list block are still matched by exact name when reading, so
                ' where an option sits in the file does not affect loading, except for the
                ' relative order of numbered entries.
                .WriteAttributeString("DeploySubFolders", settings.INI_DeploySubFolders.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The reader converts UserName without a surrounding Try. Any string converts, so
                ' this cannot fail, unlike the numeric Quantity and MaintenanceDuration.
                .WriteAttributeString("UserName", settings.INI_Username)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Must reload as a whole number. The reader parses Quantity with Convert.ToInt32
                ' and no Try, so text that is not an integer aborts the entire load.
                .WriteAttributeString("Quantity", settings.INI_Quantity.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Serial", settings.INI_Serial)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Written as stored. The reader copies it with attrvalue.ToString and has no
                ' fallback value, so the property keeps its initial value only if that copy
                ' throws.
                .WriteAttributeString("MaintenanceDate", settings.INI_MaintenanceDate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MaintenanceDuration", settings.INI_MaintenanceDuration.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Read back with Convert.ToInt32. When the text is not a whole number, the reader
                ' uses 8.
                .WriteAttributeString("QRImageZize", settings.INI_QRImageZize.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVersion", settings.INI_AddSignatureVersion.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Free text. If conversion fails on reading, it becomes 1.0.
                .WriteAttributeString("AddSignatureVText", settings.INI_AddSignatureVText)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVComputername", settings.INI_AddSignatureVComputername.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetOWA", settings.INI_SetOWA.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Protocol", settings.INI_Protocol)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServer", settings.INI_ExchangeServer)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseAutoDiscover", settings.INI_UseAutoDiscover.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AutoDiscoverUrl", settings.INI_AutoDiscoverUrl)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Stored and reloaded as text rather than as a Boolean, with 1 as the reader's
                ' fallback.
                .WriteAttributeString("AutoAddSignature", settings.INI_autoaddsignature)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AutoAddSignatureOnReply", settings.INI_AutoAddSignatureOnReply.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyProtocol", settings.INI_ProxyProtocol)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyServer", settings.INI_ProxyServer)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Kept as text on both sides. No numeric check is made when the file is read.
                .WriteAttributeString("ProxyPort", settings.INI_ProxyPort)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ComputerAsUsername", settings.INI_ComputerAsUsername.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Language", settings.INI_Language)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetFonts", settings.INI_SetFonts.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The property name includes the 5 marker but the key does not. The reader matches
                ' on the key NotSaveThumnail.
                .WriteAttributeString("NotSaveThumnail", settings.INI_5_NotSaveThumnail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NotSavejpegPhoto", settings.INI_5_NotSavejpegPhoto.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UpdateOoF", settings.INI_4_UpdateOoF.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOOF", settings.INI_4_UseTxtforOOF.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Text value. On reading it falls back to an empty string.
                .WriteAttributeString("UpdateOoFHeader", settings.INI_4_UpdateOoFHeader)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMacInfoFile", settings.INI_4_CreateMacInfoFile.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetContact", settings.INI_4_SetContact.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Delete_NewStationery", settings.INI_3_Delete_NewStationery.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Delete_NewTheme", settings.INI_3_Delete_NewTheme.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DeleteRegKeySendPicturesWithDocument ", settings.INI_DeleteRegKeySendPicturesWithDocument.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("cbOffice2013SendPicturesWithDocument ", settings.INI_Office2013SendPicturesWithDocument.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapUser", settings.INI_LdapUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapPass", settings.INI_LdapPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapAuth", settings.INI_LdapAuth)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapKey", settings.INI_LdapKey)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SQLConnection", settings.INI_SQLConnection)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SQLPass", settings.INI_SQLPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Written as stored. After a load it can no longer be 2008 or 2011, because
                ' XMLReaderCISign rewrites those to 2007 and 2010.
                .WriteAttributeString("ExchangeServerVersion", settings.INI_ExchangeServerVersion)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeFixVersion ", settings.INI_ExchangeFixVersion)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeImpersonate", settings.INI_ExchangeImpersonate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerUser ", settings.INI_ExchangeServerUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerPass", settings.INI_ExchangeServerPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerDomain", settings.INI_ExchangeServerDomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AuthenticationMode", settings.INI_AuthenticationMode)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Reloaded through Convert.ToInt32. When the text does not convert, the fallback
                ' is -1.
                .WriteAttributeString("FixExchangeVersion", settings.INI_FixExchangeVersion.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AllowUserData", settings.INI_AllowUserData.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UserDataPath", settings.INI_UserDataPath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UserExchangeAccount", settings.INI_UserExchangeAccount)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeLanguage", settings.INI_ExchangeLanguage)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("TemplatePath", settings.INI_TemplatePath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnlyIfInGroup", settings.INI_OnlyIfInGroup.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("JustDeploySignatures", settings.INI_JustDeploySignatures.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MailLogsOverMail", settings.INI_MailLogsOverMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The key MailStatisticByMail differs from the property name
                ' INI_MailStatisticOverMail. The reader uses the same key, so the pair stays
                ' consistent as long as both sides keep this spelling.
                .WriteAttributeString("MailStatisticByMail", settings.INI_MailStatisticOverMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MailOnlyOnError", settings.INI_MailOnlyOnError.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseMail", settings.INI_LowerCaseMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseSignature", settings.INI_LowerCaseSignature.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' On reading, SetReg falls back to True, one of the few Boolean options whose
                ' fallback is not False.
                .WriteAttributeString("SetReg", settings.INI_SetReg.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Ioc", settings.INI_Ioc.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoAdExit", settings.INI_NoAdExit.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoExchAdd", settings.INI_NoExchAdd.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseExchHSN", settings.INI_UseExchHSN.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Only the manual flag is saved. On loading, this one attribute sets both
                ' INI_UseUnicode and INI_UseUnicodeManually to the same value.
                .WriteAttributeString("UseUnicodeManually", settings.INI_UseUnicodeManually.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Nosplash", settings.INI_Nosplash.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Debug", settings.INI_Debug.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DebugOnlyErrors", settings.INI_DebugOnlyErrors.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RemovePictureInOwa", settings.INI_RemovePictureInOwa.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DoNotDeleteOWASig", settings.INI_DoNotDeleteOWASig.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplateForOwaOnly", settings.INI_LSSTemplateForOwaOnly.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWA", settings.INI_UseTxtforOWA.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Start and end tag strings. On reading, an empty or missing conversion result is
                ' normalised to an empty string, never Nothing.
                .WriteAttributeString("UseTxtforOWAStartTag", settings.INI_UseTxtforOWAStartTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWAEndTag", settings.INI_UseTxtforOWAEndTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplate", settings.INI_LSSTemplate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAJustForGroup", settings.INI_OWAJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnScreenDebug", settings.INI_OnScreenDebug.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Saved as text. The reader passes it through CInt and back to text, so only a
                ' whole number survives; anything else reloads as 10.
                .WriteAttributeString("OSDTime", settings.INI_OSDTime)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DBPath", settings.INI_DBPath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Replace2", settings.INI_Replace2)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PathForMultiUserSignatures", settings.INI_PathForMultiUserSignatures)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoLog", settings.INI_NoLog.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesStartsWith", settings.INI_CreateMultiFilesStartsWith)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesContains", settings.INI_CreateMultiFilesContains)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateFilesInMultipleLanguage", settings.INI_CreateFilesInMultipleLanguage)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFSCreate", settings.INI_MFSCreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFCCreate", settings.INI_MFCCreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFECreate", settings.INI_MFECreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The separator options SepStart, SepMidS, SepMidE and SepEnd reload as - when
                ' empty, and SepArray reloads as ; when empty. An empty separator therefore cannot
                ' survive a save and reload.
                .WriteAttributeString("SepStart", settings.INI_SepStart)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepMidS", settings.INI_SepMidS)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepMidE", settings.INI_SepMidE)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepEnd", settings.INI_SepEnd)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepArray", settings.INI_SepArray)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RacFTT", settings.INI_RacFTT)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RbcFTT", settings.INI_RbcFTT)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Rbc", settings.INI_Rbc)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Rac", settings.INI_Rac)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Racf", settings.INI_Racf)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Rtftag", settings.INI_RtfTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Logfile", settings.INI_Logfile)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OtherDomain", settings.INI_OtherDomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExternalPicturePath", settings.INI_ExternalPicturePath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Intern", settings.INI_Intern)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Osp", settings.INI_Osp)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RenameTo", settings.INI_RenameTo)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Boolean. On reading it falls back to False.
                .WriteAttributeString("Addb", settings.INI_Addb.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateRtfFromHtm", settings.INI_CreateRtfFromHtm.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProcessBaseUser", settings.INI_ProcessBaseUser.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSWhileUserNotinAD", settings.INI_EWSWhileUserNotinAD.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExitEWSifAD", settings.INI_ExitEWSifAD.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSIsConfigured", settings.INI_EWSIsConfigured.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSSyncUsers", settings.INI_EWSSyncUsers.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Boolean. On reading it falls back to False, like most EWS switches. EWSSyncUsers
                ' and EWSUseSSL are the exceptions and fall back to True.
                .WriteAttributeString("EWSXML", settings.INI_EWSXML.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AD2ContactLastSyncDate", settings.INI_AD2ContactLastSyncDate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AdController", settings.INI_AdController)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMail", settings.INI_EWSMail)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSServerUrl", settings.INI_EWSServerUrl)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSUseSSL", settings.INI_EWSUseSSL.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMailboxUser", settings.INI_EWSMailboxUser.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMailboxPassword", settings.INI_EWSMailboxPassword.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSuser", settings.INI_EWSuser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSpassword", settings.INI_EWSpassword)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSdomain", settings.INI_EWSdomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSJustForGroup", settings.INI_EWSJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSOUser", settings.INI_EWSOUser.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSSettingsUrl", settings.INI_EWSSettingsUrl)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Text value. The reader substitutes a fixed semicolon-separated default only when
                ' conversion throws.
                .WriteAttributeString("GALDisplay", settings.INI_GALDisplay)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PicFromSig", settings.INI_PicFromSig)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The four Picx geometry values and PicxQuality are stored as text. On reading
                ' they fall back to 0, 0, 600, 250 and 250, in the order written here.
                .WriteAttributeString("PicxTop", settings.INI_PicxTop)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PicxLeft", settings.INI_PicxLeft)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PicxWidth", settings.INI_PicxWidth)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PicxHeight", settings.INI_PicxHeight)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PicxQuality", settings.INI_PicxQuality)
                .WriteEndElement()

                ' Same numbered scheme as AccountData: EWSDefLocalToADAccount1,
                ' EWSDefLocalToADAccount2 and so on, reloaded by appending in file order.
                For i As Integer = 0 To settings.INI_EWSDefLocalToADAccount.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("EWSDefLocalToADAccount" & CStr(i + 1), settings.INI_EWSDefLocalToADAccount.Item(i))
                    .WriteEndElement()
                Next

                ' Unlike the list loops, this loop and the next use the fixed counts
                ' AdAttributeLength and OwnVariablesLength and read the arrays by index. Every
                ' slot is written, empty or not, and the reader puts each value back into the slot
                ' named by its number, so DefmyADAttribute4 returns to index 3.
                For i As Integer = 0 To settings.AdAttributeLength - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyADAttribute" & CStr(i + 1), settings.INI_DefmyADAttribute(i))
                    .WriteEndElement()
                Next

                ' Same fixed-count, index-addressed scheme as DefmyADAttribute. The reader writes
                ' DefmyOwnValues n back to slot n minus 1.
                For i As Integer = 0 To settings.OwnVariablesLength - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyOwnValues" & CStr(i + 1), settings.INI_DefmyOwnValues(i))
                    .WriteEndElement()
                Next

                ' Empty entries are written here but dropped on reading. The same happens for
                ' DefReplaceInVariables, DefReplaceByDate and DefDomainValues. A reloaded list can
                ' therefore be shorter than the saved one, with later entries moving up.
                For i As Integer = 0 To settings.INI_3_DefmyDeleteIfEmpty.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyDeleteIfEmpty" & CStr(i + 1), settings.INI_3_DefmyDeleteIfEmpty.Item(i))
                    .WriteEndElement()
                Next


                ' Empty entries vanish on reload, as described for DefmyDeleteIfEmpty.
                For i As Integer = 0 To settings.INI_5_DefReplaceInVariables.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceInVariables" & CStr(i + 1), settings.INI_5_DefReplaceInVariables.Item(i))
                    .WriteEndElement()
                Next


                ' Empty entries vanish on reload, as described for DefmyDeleteIfEmpty.
                For i As Integer = 0 To settings.INI_5_DefReplaceByDate.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByDate" & CStr(i + 1), settings.INI_5_DefReplaceByDate.Item(i))
                    .WriteEndElement()
                Next

                ' Empty entries vanish on reload, as described for DefmyDeleteIfEmpty.
                For i As Integer = 0 To settings.INI_3_DefDomainValues.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefDomainValues" & CStr(i + 1), settings.INI_3_DefDomainValues.Item(i))
                    .WriteEndElement()
                Next

                ' This list and every list loop after it keep empty entries on reload, so their
                ' counts survive a save and reload unchanged.
                For i As Integer = 0 To settings.INI_3_DefReplaceByMemberOrOU.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByMemberOrOU" & CStr(i + 1), settings.INI_3_DefReplaceByMemberOrOU.Item(i))
                    .WriteEndElement()
                Next

                ' The key is DefAutoGroup and the property carries the 4 marker. The reader
                ' appends these entries to INI_4_DefAutoGroup.
                For i As Integer = 0 To settings.INI_4_DefAutoGroup.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefAutoGroup" & CStr(i + 1), settings.INI_4_DefAutoGroup.Item(i))
                    .WriteEndElement()
                Next

                ' The key DefRacf is written from INI_3_DefRacfG. The reader matches the prefix
                ' DefRacf and adds to the same list, so the pairing holds in both directions.
                For i As Integer = 0 To settings.INI_3_DefRacfG.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefRacf" & CStr(i + 1), settings.INI_3_DefRacfG.Item(i))
                    .WriteEndElement()
                Next

                ' The key DefRbcf pairs with INI_3_DefRbcfG, the same way DefRacf pairs with
                ' INI_3_DefRacfG.
                For i As Integer = 0 To settings.INI_3_DefRbcfG.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefRbcf" & CStr(i + 1), settings.INI_3_DefRbcfG.Item(i))
                    .WriteEndElement()
                Next

                ' The key DefFormatRbc pairs with INI_5_DefFormatRBC. The reader compares prefixes
                ' in lower case, so the difference in letter case between key and property name
                ' does not matter.
                For i As Integer = 0 To settings.INI_5_DefFormatRBC.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefFormatRbc" & CStr(i + 1), settings.INI_5_DefFormatRBC.Item(i))
                    .WriteEndElement()
                Next

                ' The key DefFormatRac pairs with INI_5_DefFormatRAC, with the same lower-case
                ' prefix match on reading.
                For i As Integer = 0 To settings.INI_5_DefFormatRAC.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefFormatRac" & CStr(i + 1), settings.INI_5_DefFormatRAC.Item(i))
                    .WriteEndElement()
                Next

                ' The DefCopyFiles entries are written in list order and reloaded in that order.
                For i As Integer = 0 To settings.INI_5_DefCopyFiles.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefCopyFiles" & CStr(i + 1), settings.INI_5_DefCopyFiles.Item(i))
                    .WriteEndElement()
                Next

                ' This list also receives the mail server fields that the reader folds in from
                ' files marked IniVersion 5 or lower. Entries saved here therefore include any
                ' migrated entry, which needs no special handling on the next load.
                For i As Integer = 0 To settings.INI_3_DefmyMailServers.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyMailServers" & CStr(i + 1), settings.INI_3_DefmyMailServers.Item(i))
                    .WriteEndElement()
                Next

                ' RegFontKey entries reload by appending, with empty values kept.
                For i As Integer = 0 To settings.INI_3_RegFontKey.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("RegFontKey" & CStr(i + 1), settings.INI_3_RegFontKey.Item(i))
                    .WriteEndElement()
                Next

                ' Last list block. Nothing after it depends on position, and the root is closed
                ' next.
                For i As Integer = 0 To settings.INI_3_DefExceptions.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefExceptions" & CStr(i + 1), settings.INI_3_DefExceptions.Item(i))
                    .WriteEndElement()
                Next

                ' Closes the Optionen root opened at the start. Every Option above was closed
                ' right after its attribute, so the root is the only element still open here.
                .WriteEndElement()
                ' Close flushes the buffered output and releases the file. This line runs only on
                ' the success path; the Catch below closes the writer on failure.
                .Close()
            End With
        Catch ex As Exception
            ' Releases the file handle after a failure. The Nothing check is needed because the
            ' exception may have come from the constructor itself, in which case there is no
            ' writer to close.
            If writer IsNot Nothing Then writer.Close()
            ' Any exception, whether from opening the file or from converting a value, ends here
            ' as False. The exception object is discarded, so callers only learn that the save
            ' failed.
            Return False
        End Try
        ' Reached only when the whole With block completed, because the Catch returns early.
        Return True
    End Function


    ''' <summary>
    ''' Builds a new clsCISignSettings from the file at IniFile. Options missing from the file keep
    ''' whatever the new object starts with; options present but not convertible take the fallback
    ''' in their own Catch. Malformed XML, read errors and the few conversions without a Try
    ''' propagate to the caller after the Finally has closed the reader.
    ''' </summary>
    Public Shared Function XMLReaderCISign(ByVal IniFile As String) As clsCISignSettings
        ' A new object for each call. The caller owns the result, and nothing is shared between
        ' calls.
        Dim settings As New clsCISignSettings()
        ' Empties every list the loop appends to, so each list holds only entries from this file
        ' whatever the new object started with. Without this step, loaded entries would land after
        ' any initial content. The Version4 arrays and the DefmyADAttribute and DefmyOwnValues
        ' arrays are not cleared; they are written by index instead.
        settings.INI_3_DefAccountData.Clear()
        settings.INI_3_DefmyDeleteIfEmpty.Clear()
        settings.INI_5_DefReplaceInVariables.Clear()
        settings.INI_5_DefReplaceByDate.Clear()
        settings.INI_3_DefReplaceByMemberOrOU.Clear()
        settings.INI_4_DefAutoGroup.Clear()
        settings.INI_3_DefDomainValues.Clear()
        settings.INI_3_DefRacfG.Clear()
        settings.INI_3_DefRbcfG.Clear()
        settings.INI_5_DefCopyFiles.Clear()
        settings.INI_3_DefmyMailServers.Clear()
        settings.INI_3_DefExceptions.Clear()
        settings.INI_5_DefFormatRAC.Clear()
        settings.INI_5_DefFormatRBC.Clear()
        settings.INI_3_RegFontKey.Clear()
        settings.INI_EWSDefLocalToADAccount.Clear()

        ' aktelm holds the name of the current element. attrname and attrvalue hold the attribute
        ' being examined, and attrvalue receives the attribute's string Value even though it is
        ' typed Object.
        Dim aktelm As String
        Dim attrname As String
        Dim attrvalue As Object

        Dim reader As XmlReader
        ' With XmlResolver set to Nothing, external resources the file refers to, such as an
        ' external DTD, are not resolved while reading.
        reader = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}
        With reader
            Try

            ' Pull loop over every node in document order. The XML declaration, whitespace and end
            ' elements fall through the Select Case without any action.
            Do While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        aktelm = .Name
                        ' Elements without attributes, such as the Optionen root, are skipped.
                        ' MoveToNextAttribute steps through every attribute of an element, so an
                        ' Option carrying several attributes has each of them applied in turn.
                        If .AttributeCount > 0 Then
                            While .MoveToNextAttribute
                                attrname = .Name
                                attrvalue = .Value
                                ' The element name is compared in lower case, so Option and OPTION
                                ' both match. Attributes on elements with any other name are
                                ' ignored.
                                Select Case aktelm.ToLower
                                    Case "option"

                                        ' Exact-name keys are tried first. Any key not listed here
                                        ' falls to Case Else, which handles numbered keys by
                                        ' prefix and silently ignores the rest.
                                        Select Case attrname
                                            Case "IniVersion"
                                                Try
                                                    ' An IniVersion that does not parse becomes 7. That
                                                    ' is above both migration thresholds tested after
                                                    ' the loop (4 and 5), so such a file is treated as
                                                    ' current and no legacy folding runs.
                                                    settings.INI_Version = Convert.ToInt32(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Version = 7
                                                End Try
                                            Case "SaveDateTimeUTC"
                                                Try
                                                    ' The stamp is kept as text, but it is checked
                                                    ' against the 19-character layout written by
                                                    ' XMLWriterCISign before it is accepted.
                                                    settings.INI_SaveDateTimeUTC = Convert.ToString(attrvalue)
                                                    ' An empty stamp is replaced by the current UTC time
                                                    ' in the same layout the writer produces, so later
                                                    ' code never sees an empty value.
                                                    If String.IsNullOrEmpty(settings.INI_SaveDateTimeUTC) Then
                                                        Dim dtNow As System.DateTime = System.DateTime.UtcNow
                                                        Dim saveDateTimeUTCString As String = Format(dtNow.Day, "00") & "." & Format(dtNow.Month, "00") & "." & Format(dtNow.Year, "0000") & " " & Format(dtNow.Hour, "00") & ":" & Format(dtNow.Minute, "00") & ":" & Format(dtNow.Second, "00")
                                                        settings.INI_SaveDateTimeUTC = saveDateTimeUTCString
                                                    Else
                                                        Try

                                                            ' d3 is never used afterwards; this line only checks
                                                            ' the stored text. It takes the year from offset 6
                                                            ' (four digits), the month from 3, the day from 0,
                                                            ' the hour from 11, the minute from 14 and the
                                                            ' second from 17, then parses the combined value
                                                            ' with CDate. Text shorter than 19 characters or
                                                            ' with non-digit parts throws, and the Catch below
                                                            ' replaces it.
                                                            Dim d3 As Date = CDate(DateSerial(CInt(settings.INI_SaveDateTimeUTC.Substring(6, 4)), CInt(settings.INI_SaveDateTimeUTC.Substring(3, 2)), CInt(settings.INI_SaveDateTimeUTC.Substring(0, 2))) & " " & TimeSerial(CInt(settings.INI_SaveDateTimeUTC.Substring(11, 2)), CInt(settings.INI_SaveDateTimeUTC.Substring(14, 2)), CInt(settings.INI_SaveDateTimeUTC.Substring(17, 2))))
                                                        Catch ex As Exception
                                                            ' Text that fails the check is replaced by the
                                                            ' current UTC time rather than kept, so a damaged
                                                            ' stamp cannot reach later code.
                                                            Dim dtNow As System.DateTime = System.DateTime.UtcNow
                                                            Dim saveDateTimeUTCString As String = Format(dtNow.Day, "00") & "." & Format(dtNow.Month, "00") & "." & Format(dtNow.Year, "0000") & " " & Format(dtNow.Hour, "00") & ":" & Format(dtNow.Minute, "00") & ":" & Format(dtNow.Second, "00")
                                                            settings.INI_SaveDateTimeUTC = saveDateTimeUTCString
                                                        End Try
                                                    End If
                                                Catch ex As Exception
                                                    ' The outer Catch covers a failure of the conversion
                                                    ' itself and produces the same current-time stamp as
                                                    ' the inner fallbacks.
                                                    Dim dtNow As System.DateTime = System.DateTime.UtcNow
                                                    Dim saveDateTimeUTCString As String = Format(dtNow.Day, "00") & "." & Format(dtNow.Month, "00") & "." & Format(dtNow.Year, "0000") & " " & Format(dtNow.Hour, "00") & ":" & Format(dtNow.Minute, "00") & ":" & Format(dtNow.Second, "00")
                                                    settings.INI_SaveDateTimeUTC = saveDateTimeUTCString
                                                End Try
                                            Case "ModeAuto"
                                                Try
                                                    ' Boolean keys use Convert.ToBoolean, which accepts
                                                    ' True or False in any letter case with surrounding
                                                    ' spaces. Text such as 1 or yes throws, and the
                                                    ' Catch sets that key's fallback, which for ModeAuto
                                                    ' is True.
                                                    settings.INI_ModeAuto = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ModeAuto = True
                                                End Try
                                            Case "ViewMode"
                                                Try
                                                    ' Whole number expected. Empty or non-numeric text
                                                    ' throws and gives 0.
                                                    settings.INI_ViewMode = Convert.ToInt32(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ViewMode = 0
                                                End Try
                                            Case "UseActiveDirectory"
                                                Try
                                                    settings.INI_UseActiveDirectory = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseActiveDirectory = True
                                                End Try
                                            Case "OnlyDefaultProfile"
                                                Try
                                                    ' Fallbacks differ per key: OnlyDefaultProfile falls
                                                    ' back to True, DeleteOtherSignatures to False.
                                                    ' Changing a fallback affects only files whose value
                                                    ' does not convert, not files that leave the key
                                                    ' out.
                                                    settings.INI_OnlyDefaultProfile = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_OnlyDefaultProfile = True
                                                End Try
                                            Case "DeleteOtherSignatures"
                                                Try
                                                    settings.INI_DeleteOtherSignatures = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DeleteOtherSignatures = False
                                                End Try
                                            Case "SignaturesReadonly"
                                                Try
                                                    settings.INI_SignaturesReadonly = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_SignaturesReadonly = False
                                                End Try
                                            Case "DetectAccountAutomatic"
                                                Try
                                                    settings.INI_DetectAccountAutomatic = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DetectAccountAutomatic = False
                                                End Try
                                            Case "DetectSendASotherUsers"
                                                Try
                                                    settings.INI_DetectSendASotherUsers = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DetectSendASotherUsers = False
                                                End Try
                                            Case "LicenceFromCICloudPortal"
                                                Try
                                                    settings.INI_LicenceFromCICloudPortal = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LicenceFromCICloudPortal = False
                                                End Try
                                            Case "UserFromCICloudPortal"
                                                Try
                                                    settings.INI_UserFromCICloudPortal = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UserFromCICloudPortal = False
                                                End Try
                                            Case "IsCIPVerified"
                                                Try
                                                    settings.INI_IsCIPVerified = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_IsCIPVerified = False
                                                End Try
                                            Case "WebCode"
                                                Try
                                                    ' Plain text keys. Convert.ToString of the
                                                    ' attribute's text returns it unchanged, so these
                                                    ' Catch branches only cover a failed conversion, and
                                                    ' their fallback is String.Empty.
                                                    settings.INI_WebCode = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_WebCode = String.Empty
                                                End Try
                                            Case "CustomerID"
                                                Try
                                                    settings.INI_CustomerID = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_CustomerID = String.Empty
                                                End Try
                                            Case "TerminalServer"
                                                Try
                                                    ' Read as text, even though the writer produced it
                                                    ' through ToString.
                                                    settings.INI_TerminalServer = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_TerminalServer = String.Empty
                                                End Try
                                            Case "AllAccounts"
                                                Try
                                                    ' The key AllAccounts is loaded into INI_Allacounts
                                                    ' and falls back to True when the text is not a
                                                    ' Boolean.
                                                    settings.INI_Allacounts = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Allacounts = True
                                                End Try
                                            Case "AddxData2x1ToMemberOf"
                                                Try
                                                    settings.INI_AddxData2x1ToMemberOf = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AddxData2x1ToMemberOf = True
                                                End Try
                                            Case "DisallowUserChange"
                                                Try
                                                    settings.INI_DisallowUserChange = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DisallowUserChange = False
                                                End Try
                                            Case "DeploySubFolders"
                                                Try
                                                    settings.INI_DeploySubFolders = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DeploySubFolders = False
                                                End Try
                                            Case "SetOWA"
                                                Try
                                                    settings.INI_SetOWA = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_SetOWA = False
                                                End Try
                                            Case "Protocol"
                                                Try
                                                    settings.INI_Protocol = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Protocol = "http://"
                                                End Try
                                            Case "ExchangeServer"
                                                Try
                                                    settings.INI_ExchangeServer = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeServer = ""
                                                End Try
                                            Case "UseAutoDiscover"
                                                Try
                                                    settings.INI_UseAutoDiscover = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseAutoDiscover = False
                                                End Try
                                            Case "AutoDiscoverUrl"
                                                Try
                                                    settings.INI_AutoDiscoverUrl = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AutoDiscoverUrl = ""
                                                End Try
                                            Case "AutoAddSignature"
                                                Try
                                                    ' Kept as text, not as a Boolean. The fallback is 1.
                                                    settings.INI_autoaddsignature = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_autoaddsignature = "1"
                                                End Try
                                            Case "AutoAddSignatureOnReply"
                                                Try
                                                    settings.INI_AutoAddSignatureOnReply = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AutoAddSignatureOnReply = True
                                                End Try
                                            Case "ProxyProtocol"
                                                Try
                                                    settings.INI_ProxyProtocol = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ProxyProtocol = "http://"
                                                End Try
                                            Case "ProxyServer"
                                                Try
                                                    settings.INI_ProxyServer = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ProxyServer = ""
                                                End Try
                                            Case "ProxyPort"
                                                Try
                                                    settings.INI_ProxyPort = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ProxyPort = ""
                                                End Try
                                            ' UseFBA and MixedMode are recognised but their values
                                            ' are dropped. VB Case blocks do not fall through, so
                                            ' UseFBA runs neither the MixedMode nor the
                                            ' ComputerAsUsername code. XMLWriterCISign never
                                            ' writes either key, so they only come from files it
                                            ' did not produce.
                                            Case "UseFBA"
                                            Case "MixedMode"
                                            Case "ComputerAsUsername"
                                                Try
                                                    settings.INI_ComputerAsUsername = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ComputerAsUsername = False
                                                End Try
                                            Case "UserName"
                                                ' Any text converts, so UserName needs no fallback.
                                                ' An empty attribute gives an empty name.
                                                settings.INI_Username = Convert.ToString(attrvalue)
                                            Case "Quantity"
                                                ' No Try here. Empty or non-numeric text throws out
                                                ' of the loop, the Finally closes the reader, and
                                                ' the exception reaches the caller with no settings
                                                ' returned.
                                                settings.INI_Quantity = Convert.ToInt32(attrvalue)
                                            Case "Serial"
                                                settings.INI_Serial = Convert.ToString(attrvalue)
                                            Case "MaintenanceDate"
                                                Try
                                                    ' Uses attrvalue.ToString rather than
                                                    ' Convert.ToString. If the copy throws, the empty
                                                    ' Catch leaves the property as it was on the new
                                                    ' object.
                                                    settings.INI_MaintenanceDate = attrvalue.ToString
                                                Catch ex As Exception

                                                End Try
                                            Case "MaintenanceDuration"
                                                ' Parsed without a Try, like Quantity, so an invalid
                                                ' MaintenanceDuration aborts the whole load.
                                                settings.INI_MaintenanceDuration = Convert.ToInt32(attrvalue)
                                            Case "Language"
                                                Try
                                                    settings.INI_Language = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    ' Language falls back to the text English only when
                                                    ' conversion throws. An empty attribute stays empty.
                                                    settings.INI_Language = "English"
                                                End Try
                                            Case "QRImageZize"
                                                Try
                                                    ' Whole number expected. Otherwise the fallback is
                                                    ' 8.
                                                    settings.INI_QRImageZize = Convert.ToInt32(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_QRImageZize = 8
                                                End Try
                                            Case "AddSignatureVersion"
                                                Try
                                                    settings.INI_AddSignatureVersion = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AddSignatureVersion = True
                                                End Try
                                            Case "AddSignatureVText"
                                                Try
                                                    ' Free text with the fallback 1.0. No numeric check
                                                    ' is applied.
                                                    settings.INI_AddSignatureVText = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AddSignatureVText = "1.0"
                                                End Try
                                            Case "AddSignatureVComputername"
                                                Try
                                                    settings.INI_AddSignatureVComputername = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AddSignatureVComputername = False
                                                End Try
                                            Case "SetFonts"
                                                Try
                                                    settings.INI_SetFonts = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_SetFonts = False
                                                End Try
                                            Case "NotSaveThumnail"
                                                Try
                                                    settings.INI_5_NotSaveThumnail = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_5_NotSaveThumnail = False
                                                End Try
                                            Case "NotSavejpegPhoto"
                                                Try
                                                    settings.INI_5_NotSavejpegPhoto = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_5_NotSavejpegPhoto = False
                                                End Try
                                            Case "UpdateOoF"
                                                Try
                                                    settings.INI_4_UpdateOoF = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_4_UpdateOoF = False
                                                End Try
                                            Case "UseTxtforOOF"
                                                Try
                                                    settings.INI_4_UseTxtforOOF = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_4_UseTxtforOOF = False
                                                End Try
                                            Case "UpdateOoFHeader"
                                                Try
                                                    settings.INI_4_UpdateOoFHeader = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_4_UpdateOoFHeader = ""
                                                End Try
                                            Case "CreateMacInfoFile"
                                                Try
                                                    settings.INI_4_CreateMacInfoFile = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_4_CreateMacInfoFile = False
                                                End Try
                                            Case "SetContact"
                                                Try
                                                    settings.INI_4_SetContact = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_4_SetContact = False
                                                End Try
                                            Case "Delete_NewStationery"
                                                Try
                                                    settings.INI_3_Delete_NewStationery = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_3_Delete_NewStationery = False
                                                End Try
                                            Case "Delete_NewTheme"
                                                Try
                                                    settings.INI_3_Delete_NewTheme = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_3_Delete_NewTheme = False
                                                End Try
                                            Case "DeleteRegKeySendPicturesWithDocument"
                                                Try
                                                    ' Unlike most switches, this key and
                                                    ' cbOffice2013SendPicturesWithDocument fall back to
                                                    ' True when the text is not a Boolean.
                                                    settings.INI_DeleteRegKeySendPicturesWithDocument = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DeleteRegKeySendPicturesWithDocument = True
                                                End Try
                                            Case "cbOffice2013SendPicturesWithDocument"
                                                Try
                                                    settings.INI_Office2013SendPicturesWithDocument = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Office2013SendPicturesWithDocument = True
                                                End Try
                                            Case "LdapUser"
                                                Try
                                                    settings.INI_LdapUser = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LdapUser = ""
                                                End Try
                                            Case "LdapPass"
                                                Try
                                                    settings.INI_LdapPass = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LdapPass = ""
                                                End Try
                                            Case "LdapAuth"
                                                Try
                                                    settings.INI_LdapAuth = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LdapAuth = ""
                                                End Try
                                            Case "LdapKey"
                                                Try
                                                    settings.INI_LdapKey = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LdapKey = ""
                                                End Try
                                            Case "SQLConnection"
                                                Try
                                                    settings.INI_SQLConnection = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_SQLConnection = ""
                                                End Try
                                            Case "SQLPass"
                                                Try
                                                    settings.INI_SQLPass = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_SQLPass = ""
                                                End Try
                                            Case "ExchangeServerVersion"
                                                Try
                                                    ' After reading, the texts 2008 and 2011 are
                                                    ' rewritten to 2007 and 2010, so code using
                                                    ' INI_ExchangeServerVersion never sees those two
                                                    ' values. Any other text is kept as it is. The
                                                    ' fallback 2003 is used only when conversion throws,
                                                    ' not for empty text.
                                                    settings.INI_ExchangeServerVersion = Convert.ToString(attrvalue)
                                                    If (settings.INI_ExchangeServerVersion = "2008") Then
                                                        settings.INI_ExchangeServerVersion = "2007"
                                                    End If
                                                    If (settings.INI_ExchangeServerVersion = "2011") Then
                                                        settings.INI_ExchangeServerVersion = "2010"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_ExchangeServerVersion = "2003"
                                                End Try
                                            Case "ExchangeImpersonate"
                                                Try
                                                    settings.INI_ExchangeImpersonate = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeImpersonate = False
                                                End Try
                                            Case "ExchangeFixVersion"
                                                Try
                                                    settings.INI_ExchangeFixVersion = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeFixVersion = ""
                                                End Try
                                            Case "ExchangeServerUser"
                                                Try
                                                    settings.INI_ExchangeServerUser = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeServerUser = ""
                                                End Try
                                            Case "ExchangeServerPass"
                                                Try
                                                    settings.INI_ExchangeServerPass = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeServerPass = ""
                                                End Try
                                            Case "ExchangeServerDomain"
                                                Try
                                                    settings.INI_ExchangeServerDomain = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeServerDomain = ""
                                                End Try
                                            Case "AuthenticationMode"
                                                Try
                                                    ' Falls back to the text NTLM only when conversion
                                                    ' throws.
                                                    settings.INI_AuthenticationMode = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AuthenticationMode = "NTLM"
                                                End Try
                                            Case "FixExchangeVersion"
                                                Try
                                                    ' Parsed as a whole number, with -1 when the text
                                                    ' does not convert.
                                                    settings.INI_FixExchangeVersion = Convert.ToInt32(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_FixExchangeVersion = -1
                                                End Try
                                            Case "AllowUserData"
                                                Try
                                                    settings.INI_AllowUserData = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AllowUserData = False
                                                End Try
                                            Case "UserDataPath"
                                                Try
                                                    settings.INI_UserDataPath = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UserDataPath = ""
                                                End Try
                                            Case "UserExchangeAccount"
                                                Try
                                                    settings.INI_UserExchangeAccount = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UserExchangeAccount = ""
                                                End Try
                                            Case "ExchangeLanguage"
                                                Try
                                                    ' Stored as text. The fallback is the fixed text
                                                    ' 1031.
                                                    settings.INI_ExchangeLanguage = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExchangeLanguage = "1031"
                                                End Try
                                            Case "TemplatePath"
                                                Try
                                                    settings.INI_TemplatePath = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_TemplatePath = ""
                                                End Try
                                            Case "OnlyIfInGroup"
                                                Try
                                                    settings.INI_OnlyIfInGroup = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_OnlyIfInGroup = False
                                                End Try
                                            Case "JustDeploySignatures"
                                                Try
                                                    settings.INI_JustDeploySignatures = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_JustDeploySignatures = False
                                                End Try
                                            Case "MailLogsOverMail"
                                                Try
                                                    settings.INI_MailLogsOverMail = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailLogsOverMail = False
                                                End Try
                                            Case "MailOnlyOnError"
                                                Try
                                                    settings.INI_MailOnlyOnError = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailOnlyOnError = False
                                                End Try
                                            Case "MailStatisticByMail"
                                                Try
                                                    settings.INI_MailStatisticOverMail = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailStatisticOverMail = False
                                                End Try
                                            Case "MailServer"
                                                Try
                                                    ' MailServer through MailSubject are read into
                                                    ' single-value fields that XMLWriterCISign never
                                                    ' writes. After the loop, for files marked
                                                    ' IniVersion 5 or lower, they are joined into one
                                                    ' DefmyMailServers entry, so a later save keeps them
                                                    ' only inside that list.
                                                    settings.INI_MailServer = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailServer = ""
                                                End Try
                                            Case "MailUser"
                                                Try
                                                    settings.INI_MailUser = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailUser = ""
                                                End Try
                                            Case "MailPass"
                                                Try
                                                    settings.INI_MailPass = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailPass = ""
                                                End Try
                                            Case "MailFrom"
                                                Try
                                                    settings.INI_MailFrom = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailFrom = ""
                                                End Try
                                            Case "MailTo"
                                                Try
                                                    settings.INI_MailTo = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailTo = ""
                                                End Try
                                            Case "MailSubject"
                                                Try
                                                    ' MailSubject becomes the last field of the joined
                                                    ' mail server entry built after the loop.
                                                    settings.INI_MailSubject = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MailSubject = ""
                                                End Try
                                            Case "LowerCaseMail"
                                                Try
                                                    settings.INI_LowerCaseMail = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LowerCaseMail = False
                                                End Try
                                            Case "LowerCaseSignature"
                                                Try
                                                    settings.INI_LowerCaseSignature = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LowerCaseSignature = False
                                                End Try
                                            Case "SetReg"
                                                Try
                                                    settings.INI_SetReg = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    ' Falls back to True, matching the writer side,
                                                    ' where SetReg is one of the few switches whose
                                                    ' fallback is not False.
                                                    settings.INI_SetReg = True
                                                End Try
                                            Case "Ioc"
                                                Try
                                                    settings.INI_Ioc = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Ioc = False
                                                End Try
                                            Case "NoAdExit"
                                                Try
                                                    settings.INI_NoAdExit = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    ' NoAdExit falls back to True when the text is not a
                                                    ' Boolean.
                                                    settings.INI_NoAdExit = True
                                                End Try
                                            Case "NoExchAdd"
                                                Try
                                                    settings.INI_NoExchAdd = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_NoExchAdd = False
                                                End Try
                                            Case "UseExchHSN"
                                                Try
                                                    settings.INI_UseExchHSN = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseExchHSN = False
                                                End Try
                                            Case "UseUnicodeManually"
                                                Try
                                                    ' One attribute sets two properties. INI_UseUnicode
                                                    ' takes the parsed value and INI_UseUnicodeManually
                                                    ' copies it, on both the success path and the
                                                    ' fallback path, so when this key is present the two
                                                    ' end up equal.
                                                    settings.INI_UseUnicode = Convert.ToBoolean(attrvalue)
                                                    settings.INI_UseUnicodeManually = settings.INI_UseUnicode
                                                Catch ex As Exception
                                                    settings.INI_UseUnicode = False
                                                    settings.INI_UseUnicodeManually = settings.INI_UseUnicode
                                                End Try
                                            Case "Nosplash"
                                                Try
                                                    settings.INI_Nosplash = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Nosplash = False
                                                End Try
                                            Case "Debug"
                                                Try
                                                    settings.INI_Debug = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Debug = False
                                                End Try
                                            Case "DebugOnlyErrors"
                                                Try
                                                    settings.INI_DebugOnlyErrors = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DebugOnlyErrors = False
                                                End Try
                                            Case "RemovePictureInOwa"
                                                Try
                                                    settings.INI_RemovePictureInOwa = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_RemovePictureInOwa = False
                                                End Try
                                            Case "DoNotDeleteOWASig"
                                                Try
                                                    settings.INI_DoNotDeleteOWASig = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DoNotDeleteOWASig = False
                                                End Try
                                            Case "LSSTemplateForOwaOnly"
                                                Try
                                                    settings.INI_LSSTemplateForOwaOnly = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LSSTemplateForOwaOnly = False
                                                End Try
                                            Case "LSSTemplate"
                                                Try
                                                    ' Copied as text. An empty string is the fallback.
                                                    settings.INI_LSSTemplate = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_LSSTemplate = ""
                                                End Try
                                            Case "OWAJustForGroup"
                                                Try
                                                    settings.INI_OWAJustForGroup = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_OWAJustForGroup = ""
                                                End Try
                                            Case "OnScreenDebug"
                                                Try
                                                    settings.INI_OnScreenDebug = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_OnScreenDebug = False
                                                End Try
                                            Case "UseTxtforOWA"
                                                Try
                                                    settings.INI_UseTxtforOWA = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseTxtforOWA = False
                                                End Try
                                            Case "UseTxtforOWAStartTag"
                                                Try
                                                    settings.INI_UseTxtforOWAStartTag = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseTxtforOWAStartTag = ""
                                                End Try
                                                ' Turns a Nothing into an empty string, so the
                                                ' property is never Nothing after this case. An
                                                ' empty value is left empty and is not replaced by a
                                                ' default tag.
                                                If (String.IsNullOrEmpty(settings.INI_UseTxtforOWAStartTag)) Then
                                                    settings.INI_UseTxtforOWAStartTag = ""
                                                End If
                                            Case "UseTxtforOWAEndTag"
                                                Try
                                                    settings.INI_UseTxtforOWAEndTag = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_UseTxtforOWAEndTag = ""
                                                End Try
                                                ' Same rule as the start tag: the property ends as a
                                                ' string, possibly empty, never Nothing.
                                                If (String.IsNullOrEmpty(settings.INI_UseTxtforOWAEndTag)) Then
                                                    settings.INI_UseTxtforOWAEndTag = ""
                                                End If
                                            Case "OSDTime"
                                                Try
                                                    ' Passes through CInt to keep only a whole number as
                                                    ' text: 015 becomes 15, while abc or an empty
                                                    ' attribute throws and gives the fallback 10.
                                                    settings.INI_OSDTime = Convert.ToString(CInt(Convert.ToString(attrvalue)))
                                                Catch ex As Exception
                                                    settings.INI_OSDTime = "10"
                                                End Try
                                            Case "DBPath"
                                                Try
                                                    settings.INI_DBPath = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_DBPath = ""
                                                End Try
                                            Case "Replace2"
                                                Try
                                                    settings.INI_Replace2 = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Replace2 = ""
                                                End Try
                                            Case "PathForMultiUserSignatures"
                                                Try
                                                    settings.INI_PathForMultiUserSignatures = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PathForMultiUserSignatures = ""
                                                End Try
                                            Case "NoLog"
                                                Try
                                                    ' On reading, this key falls back to False when the
                                                    ' text is not a Boolean.
                                                    settings.INI_NoLog = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_NoLog = False
                                                End Try
                                            Case "CreateMultiFilesStartsWith"
                                                Try
                                                    ' The three CreateMultiFiles and
                                                    ' CreateFilesInMultipleLanguage values are copied as
                                                    ' text, with empty strings as fallbacks.
                                                    settings.INI_CreateMultiFilesStartsWith = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_CreateMultiFilesStartsWith = ""
                                                End Try
                                            Case "CreateMultiFilesContains"
                                                Try
                                                    settings.INI_CreateMultiFilesContains = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_CreateMultiFilesContains = ""
                                                End Try
                                            Case "CreateFilesInMultipleLanguage"
                                                Try
                                                    settings.INI_CreateFilesInMultipleLanguage = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_CreateFilesInMultipleLanguage = ""
                                                End Try
                                            Case "MFSCreate"
                                                Try
                                                    ' MFSCreate, MFCCreate and MFECreate are independent
                                                    ' switches, each falling back to False.
                                                    settings.INI_MFSCreate = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MFSCreate = False
                                                End Try
                                            Case "MFCCreate"
                                                Try
                                                    settings.INI_MFCCreate = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MFCCreate = False
                                                End Try
                                            Case "MFECreate"
                                                Try
                                                    settings.INI_MFECreate = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_MFECreate = False
                                                End Try
                                            Case "SepStart"
                                                Try
                                                    settings.INI_SepStart = Convert.ToString(attrvalue)
                                                    ' An empty separator becomes - both when conversion
                                                    ' fails and when the attribute is empty, unlike most
                                                    ' text keys, which keep empty text. Saving an empty
                                                    ' SepStart and reloading it therefore yields -.
                                                    If (String.IsNullOrEmpty(settings.INI_SepStart)) Then
                                                        settings.INI_SepStart = "-"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_SepStart = "-"
                                                End Try
                                            Case "SepMidS"
                                                Try
                                                    settings.INI_SepMidS = Convert.ToString(attrvalue)
                                                    ' Same empty-to-dash rule as SepStart.
                                                    If (String.IsNullOrEmpty(settings.INI_SepMidS)) Then
                                                        settings.INI_SepMidS = "-"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_SepMidS = "-"
                                                End Try
                                            Case "SepMidE"
                                                Try
                                                    settings.INI_SepMidE = Convert.ToString(attrvalue)
                                                    ' Same empty-to-dash rule as SepStart.
                                                    If (String.IsNullOrEmpty(settings.INI_SepMidE)) Then
                                                        settings.INI_SepMidE = "-"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_SepMidE = "-"
                                                End Try
                                            Case "SepEnd"
                                                Try
                                                    settings.INI_SepEnd = Convert.ToString(attrvalue)
                                                    ' Same empty-to-dash rule as SepStart.
                                                    If (String.IsNullOrEmpty(settings.INI_SepEnd)) Then
                                                        settings.INI_SepEnd = "-"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_SepEnd = "-"
                                                End Try
                                            Case "SepArray"
                                                Try
                                                    settings.INI_SepArray = Convert.ToString(attrvalue)
                                                    ' Same rule as the other separators, except that the
                                                    ' replacement for empty text is a semicolon.
                                                    If (String.IsNullOrEmpty(settings.INI_SepArray)) Then
                                                        settings.INI_SepArray = ";"
                                                    End If
                                                Catch ex As Exception
                                                    settings.INI_SepArray = ";"
                                                End Try
                                            Case "RacFTT"
                                                Try
                                                    ' These keys are copied as plain text with empty
                                                    ' fallbacks. No parsing or validation is applied to
                                                    ' them here.
                                                    settings.INI_RacFTT = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_RacFTT = ""
                                                End Try
                                            Case "RbcFTT"
                                                Try
                                                    settings.INI_RbcFTT = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_RbcFTT = ""
                                                End Try
                                            Case "Rbc"
                                                Try
                                                    settings.INI_Rbc = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Rbc = ""
                                                End Try
                                            Case "Rac"
                                                Try
                                                    settings.INI_Rac = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Rac = ""
                                                End Try
                                            Case "Racf"
                                                Try
                                                    settings.INI_Racf = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Racf = ""
                                                End Try
                                            Case "Rtftag"
                                                Try
                                                    settings.INI_RtfTag = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_RtfTag = ""
                                                End Try
                                            Case "Logfile"
                                                Try
                                                    ' The log file path is stored as given, with no
                                                    ' check that it exists.
                                                    settings.INI_Logfile = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Logfile = ""
                                                End Try
                                            Case "OtherDomain"
                                                Try
                                                    settings.INI_OtherDomain = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_OtherDomain = ""
                                                End Try
                                            Case "ExternalPicturePath"
                                                Try
                                                    settings.INI_ExternalPicturePath = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExternalPicturePath = ""
                                                End Try
                                            Case "Intern"
                                                Try
                                                    settings.INI_Intern = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Intern = ""
                                                End Try
                                            Case "Osp"
                                                Try
                                                    settings.INI_Osp = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Osp = ""
                                                End Try
                                            Case "RenameTo"
                                                Try
                                                    settings.INI_RenameTo = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_RenameTo = ""
                                                End Try
                                            Case "Addb"
                                                Try
                                                    ' Boolean with a False fallback.
                                                    settings.INI_Addb = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_Addb = False
                                                End Try
                                            Case "CreateRtfFromHtm"
                                                Try
                                                    settings.INI_CreateRtfFromHtm = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_CreateRtfFromHtm = False
                                                End Try
                                            Case "ProcessBaseUser"
                                                Try
                                                    settings.INI_ProcessBaseUser = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ProcessBaseUser = False
                                                End Try
                                            Case "EWSWhileUserNotinAD"
                                                Try
                                                    settings.INI_EWSWhileUserNotinAD = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSWhileUserNotinAD = False
                                                End Try
                                            Case "ExitEWSifAD"
                                                Try
                                                    settings.INI_ExitEWSifAD = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_ExitEWSifAD = False
                                                End Try
                                            Case "EWSIsConfigured"
                                                Try
                                                    settings.INI_EWSIsConfigured = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSIsConfigured = False
                                                End Try
                                            Case "EWSSyncUsers"
                                                Try
                                                    settings.INI_EWSSyncUsers = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    ' EWSSyncUsers falls back to True, unlike the
                                                    ' neighbouring EWS switches.
                                                    settings.INI_EWSSyncUsers = True
                                                End Try
                                            Case "EWSXML"
                                                Try
                                                    settings.INI_EWSXML = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSXML = False
                                                End Try
                                            Case "AD2ContactLastSyncDate"
                                                Try
                                                    ' Kept as text with no date check, unlike
                                                    ' SaveDateTimeUTC, which is validated against the
                                                    ' fixed layout.
                                                    settings.INI_AD2ContactLastSyncDate = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AD2ContactLastSyncDate = ""
                                                End Try
                                            Case "AdController"
                                                Try
                                                    settings.INI_AdController = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_AdController = ""
                                                End Try
                                            Case "EWSMail"
                                                Try
                                                    settings.INI_EWSMail = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSMail = ""
                                                End Try
                                            Case "EWSServerUrl"
                                                Try
                                                    settings.INI_EWSServerUrl = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSServerUrl = ""
                                                End Try
                                            Case "EWSUseSSL"
                                                Try
                                                    ' EWSUseSSL falls back to True when the text is not
                                                    ' a Boolean.
                                                    settings.INI_EWSUseSSL = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSUseSSL = True
                                                End Try
                                            Case "EWSMailboxUser"
                                                Try
                                                    ' Read as text even though the writer produced it
                                                    ' through ToString.
                                                    settings.INI_EWSMailboxUser = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSMailboxUser = ""
                                                End Try
                                            Case "EWSMailboxPassword"
                                                Try
                                                    settings.INI_EWSMailboxPassword = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSMailboxPassword = ""
                                                End Try
                                            Case "EWSuser"
                                                Try
                                                    settings.INI_EWSuser = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSuser = ""
                                                End Try
                                            Case "EWSpassword"
                                                Try
                                                    settings.INI_EWSpassword = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSpassword = ""
                                                End Try
                                            Case "EWSdomain"
                                                Try
                                                    settings.INI_EWSdomain = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSdomain = ""
                                                End Try
                                            Case "EWSJustForGroup"
                                                Try
                                                    settings.INI_EWSJustForGroup = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSJustForGroup = ""
                                                End Try
                                            Case "EWSOUser"
                                                Try
                                                    settings.INI_EWSOUser = Convert.ToBoolean(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSOUser = False
                                                End Try
                                            Case "EWSSettingsUrl"
                                                Try
                                                    settings.INI_EWSSettingsUrl = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_EWSSettingsUrl = String.Empty
                                                End Try
                                            Case "GALDisplay"
                                                Try
                                                    settings.INI_GALDisplay = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    ' The fixed semicolon-separated default applies only
                                                    ' when conversion throws. An empty GALDisplay
                                                    ' attribute stays empty.
                                                    settings.INI_GALDisplay = "16;12;12;0;0;12;12;12"
                                                End Try
                                            Case "PicFromSig"
                                                Try
                                                    settings.INI_PicFromSig = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PicFromSig = ""
                                                End Try
                                            Case "PicxTop"
                                                Try
                                                    settings.INI_PicxTop = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    ' The Picx values stay text here. Their fallbacks of
                                                    ' 0, 0, 600, 250 and 250 are used only when
                                                    ' conversion throws.
                                                    settings.INI_PicxTop = "0"
                                                End Try
                                            Case "PicxLeft"
                                                Try
                                                    settings.INI_PicxLeft = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PicxLeft = "0"
                                                End Try
                                            Case "PicxWidth"
                                                Try
                                                    settings.INI_PicxWidth = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PicxWidth = "600"
                                                End Try
                                            Case "PicxHeight"
                                                Try
                                                    settings.INI_PicxHeight = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PicxHeight = "250"
                                                End Try
                                            Case "PicxQuality"
                                                Try
                                                    settings.INI_PicxQuality = Convert.ToString(attrvalue)
                                                Catch ex As Exception
                                                    settings.INI_PicxQuality = "250"
                                                End Try
                                            ' Numbered keys. Each prefix test lower-cases both
                                            ' sides, so accountname2 and AccountName2 behave
                                            ' alike. Tests run top to bottom and the first match
                                            ' wins; none of these prefixes starts with another, so
                                            ' their order does not change the result. A key that
                                            ' matches no prefix is ignored.
                                            Case Else

                                                If attrname.ToLower.StartsWith(("AccountName").ToLower) Then
                                                    ' The number after the prefix becomes pos. For
                                                    ' AccountName3, Len of accountname is 11,
                                                    ' Substring(11) gives 3, and pos is 3. CInt runs
                                                    ' outside the Try, so a missing or non-numeric
                                                    ' suffix throws out of the load.
                                                    Dim pos As Integer = CInt(attrname.Substring((Len("accountname"))))
                                                    Try

                                                        ' ReDim Preserve resizes all three Version4 arrays
                                                        ' to pos elements (upper bound pos minus 1) at once,
                                                        ' keeping the entries that still fit. The same index
                                                        ' is therefore valid in each array for the version 4
                                                        ' folding after the loop. With AccountName3 the
                                                        ' arrays get three slots and the value lands at
                                                        ' index 2.
                                                        ReDim Preserve settings.INI_Version4_strAccountName(pos - 1)
                                                        ReDim Preserve settings.INI_Version4_strSignatureName(pos - 1)
                                                        ReDim Preserve settings.INI_Version4_strSignatureRFName(pos - 1)
                                                        settings.INI_Version4_strAccountName(pos - 1) = Convert.ToString(attrvalue)
                                                    Catch ex As Exception
                                                        settings.INI_Version4_strAccountName(pos - 1) = ""
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("SignatureName").ToLower) Then
                                                    Dim pos As Integer = CInt(attrname.Substring((Len("SignatureName"))))
                                                    Try
                                                        ' There is no ReDim here. This relies on an
                                                        ' AccountName with an equal or higher number
                                                        ' appearing earlier in the file to have sized the
                                                        ' arrays. XMLWriterCISign never writes these keys,
                                                        ' so they only come from files in the version 4
                                                        ' layout.
                                                        settings.INI_Version4_strSignatureName(pos - 1) = Convert.ToString(attrvalue)
                                                    Catch ex As Exception
                                                        settings.INI_Version4_strSignatureName(pos - 1) = ""
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("SignatureRFName").ToLower) Then
                                                    Dim pos As Integer = CInt(attrname.Substring((Len("SignatureRFName"))))
                                                    Try
                                                        ' Same sizing precondition as SignatureName: an
                                                        ' earlier AccountName must already have made slot
                                                        ' pos minus 1 exist.
                                                        settings.INI_Version4_strSignatureRFName(pos - 1) = Convert.ToString(attrvalue)
                                                    Catch ex As Exception
                                                        settings.INI_Version4_strSignatureRFName(pos - 1) = ""
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("AccountData").ToLower) Then
                                                    Try
                                                        ' AccountData entries are appended in document order
                                                        ' and their number is ignored, so AccountData2
                                                        ' placed before AccountData1 would end up first.
                                                        ' Empty values are kept.
                                                        settings.INI_3_DefAccountData.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefmyADAttribute").ToLower) Then
                                                    Dim pos As Integer = CInt(attrname.Substring((Len("DefmyADAttribute"))))
                                                    Try

                                                        ' Written by index into the existing array, so
                                                        ' DefmyADAttribute4 fills slot 3. The array is not
                                                        ' resized here, so it must already have at least pos
                                                        ' slots; the writer emits exactly AdAttributeLength
                                                        ' of these keys.
                                                        settings.INI_DefmyADAttribute(pos - 1) = Convert.ToString(attrvalue)
                                                    Catch ex As Exception
                                                        settings.INI_DefmyADAttribute(pos - 1) = ""
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefmyOwnValues").ToLower) Then
                                                    Dim pos As Integer = CInt(attrname.Substring((Len("DefmyOwnValues"))))
                                                    Try
                                                        ' Index-addressed like DefmyADAttribute. The slot is
                                                        ' pos minus 1, and the array must already be large
                                                        ' enough.
                                                        settings.INI_DefmyOwnValues(pos - 1) = Convert.ToString(attrvalue)
                                                    Catch ex As Exception
                                                        settings.INI_DefmyOwnValues(pos - 1) = ""
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefmyDeleteIfEmpty").ToLower) Then
                                                    Try
                                                        ' Only non-empty values are added. A blank
                                                        ' DefmyDeleteIfEmpty entry saved by the writer
                                                        ' disappears on reload, and later entries move up
                                                        ' one place.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(attrvalue)) Then
                                                            settings.INI_3_DefmyDeleteIfEmpty.Add(Convert.ToString(attrvalue))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefReplaceInVariables").ToLower) Then
                                                    Try
                                                        ' Same non-empty rule: blank DefReplaceInVariables
                                                        ' entries are dropped.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(attrvalue)) Then
                                                            settings.INI_5_DefReplaceInVariables.Add(Convert.ToString(attrvalue))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefReplaceByDate").ToLower) Then
                                                    Try
                                                        ' Same non-empty rule: blank DefReplaceByDate
                                                        ' entries are dropped.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(attrvalue)) Then
                                                            settings.INI_5_DefReplaceByDate.Add(Convert.ToString(attrvalue))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefDomainValues").ToLower) Then
                                                    Try
                                                        ' Same non-empty rule: blank DefDomainValues entries
                                                        ' are dropped.
                                                        If Not String.IsNullOrEmpty(Convert.ToString(attrvalue)) Then
                                                            settings.INI_3_DefDomainValues.Add(Convert.ToString(attrvalue))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefReplaceByMemberOrOU").ToLower) Then
                                                    Try
                                                        ' DefReplaceByMemberOrOU keeps empty values, as do
                                                        ' the remaining list prefixes below, so these lists
                                                        ' reload with the same count the writer saved.
                                                        settings.INI_3_DefReplaceByMemberOrOU.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefAutoGroup").ToLower) Then
                                                    Try
                                                        settings.INI_4_DefAutoGroup.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefRacf").ToLower) Then
                                                    Try
                                                        ' Adds to INI_3_DefRacfG, the same list the writer
                                                        ' reads for the DefRacf keys.
                                                        settings.INI_3_DefRacfG.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefRbcf").ToLower) Then
                                                    Try
                                                        ' Adds to INI_3_DefRbcfG, pairing with the writer's
                                                        ' DefRbcf keys.
                                                        settings.INI_3_DefRbcfG.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefFormatRbc").ToLower) Then
                                                    Try
                                                        settings.INI_5_DefFormatRBC.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefFormatRac").ToLower) Then
                                                    Try
                                                        settings.INI_5_DefFormatRAC.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefCopyFiles").ToLower) Then
                                                    Try
                                                        settings.INI_5_DefCopyFiles.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefmyMailServers").ToLower) Then
                                                    Try
                                                        ' Entries loaded here come first. A migrated mail
                                                        ' server entry from a version 5 file is appended
                                                        ' after the loop, so it ends up last in the list.
                                                        settings.INI_3_DefmyMailServers.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("RegFontKey").ToLower) Then
                                                    Try
                                                        settings.INI_3_RegFontKey.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("DefExceptions").ToLower) Then
                                                    Try
                                                        settings.INI_3_DefExceptions.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try
                                                ElseIf attrname.ToLower.StartsWith(("EWSDefLocalToADAccount").ToLower) Then
                                                    Try
                                                        ' Last prefix tested. Any other key under an Option
                                                        ' element is silently ignored.
                                                        settings.INI_EWSDefLocalToADAccount.Add(Convert.ToString(attrvalue))
                                                    Catch ex As Exception
                                                    End Try

                                                End If

                                        End Select
                                End Select
                            End While
                        End If
                    Case XmlNodeType.Text
                        ' XMLWriterCISign never writes text or comment nodes, so these only appear
                        ' in edited files. They are echoed to the console and not stored.
                        Console.WriteLine("Es folgt ein Text: " & .Value)
                    Case XmlNodeType.Comment
                        Console.WriteLine("Es folgt ein Kommentar: " & .Value)
                End Select
            Loop

            Finally
            ' The Finally closes the reader whether the loop ends normally or throws, releasing
            ' the file. An exception still propagates to the caller after this point.
            .Close()
            End Try
        End With

        ' Folding for IniVersion 4 or lower: each non-empty AccountName i becomes one AccountData
        ' entry joined with semicolons, so AccountName1 a, SignatureName1 s and SignatureRFName1 r
        ' give a;s;r. It runs after the loop so the three arrays are complete whatever the
        ' attribute order, and the new entries come after any AccountData read from the file.
        If settings.INI_Version <= 4 Then
            For i As Integer = 0 To settings.INI_Version4_strAccountName.Length - 1
                If Not String.IsNullOrEmpty((settings.INI_Version4_strAccountName(i))) Then
                    settings.INI_3_DefAccountData.Add(settings.INI_Version4_strAccountName(i) & ";" & settings.INI_Version4_strSignatureName(i) & ";" & settings.INI_Version4_strSignatureRFName(i))
                End If
            Next
        End If
        ' Folding for IniVersion 5 or lower, which also covers version 4 files. A non-empty
        ' MailServer becomes one DefmyMailServers entry: a leading * followed by server, user,
        ' password, from, to and subject, separated by semicolons. With only a server set, the
        ' entry is * then the server name and five empty fields. An empty MailServer adds nothing,
        ' even if the other mail fields are filled.
        If settings.INI_Version <= 5 Then
            If Not String.IsNullOrEmpty(settings.INI_MailServer) Then
                settings.INI_3_DefmyMailServers.Add("*" & ";" & settings.INI_MailServer & ";" & settings.INI_MailUser & ";" & settings.INI_MailPass & ";" & settings.INI_MailFrom & ";" & settings.INI_MailTo & ";" & settings.INI_MailSubject)
            End If
        End If

        ' Reached only if reading finished. Errors not absorbed by a per-key Catch leave the
        ' method as exceptions, so callers never receive a half-read object.
        Return settings
    End Function

End Class
