Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Data.SqlClient


Partial Public Module ModXML
    ''' <summary>
    ''' Write ini file with Options
    ''' </summary>
    ''' <param name="IniFile"></param>
    ''' <remarks></remarks>
    Public Sub cisXML_Writer(ByVal IniFile As String)

        ' Any exception after this point ends the method and is passed on to the caller. The
        ' writer is closed in any case, and the file then keeps whatever was written up to that
        ' point.
        Dim XMLWriter As XmlTextWriter = Nothing
        ' The Try has no Catch, only the Finally at its end, so no error is handled here.
        ' XMLWriter starts as Nothing so that the Finally can tell two cases apart: a failed
        ' constructor, where no writer exists, and a failure later in the document, where a writer
        ' is open.
        Try
            ' The constructor creates the file or truncates an existing one, so the earlier
            ' settings are gone from disk as soon as this line runs. Encoding.Unicode is UTF-16
            ' little-endian, so the file must be read as UTF-16, and the declaration written below
            ' names that encoding.
            XMLWriter = New XmlTextWriter(IniFile, Encoding.Unicode)
            ' The With block evaluates XMLWriter once and sends every dotted call to that writer.
            ' The writer only moves forward: each call appends to the output in the order written.
            ' So the order of the blocks below is the order of the Option elements in the file,
            ' and nothing already written can be changed afterwards.
            With XMLWriter

                ' Indented output puts each Option element on its own line, four spaces under
                ' Optionen. This affects only the whitespace between elements, never the attribute
                ' values.
                .Formatting = Xml.Formatting.Indented
                ' Indentation counts characters of IndentChar, which is a space by default. It
                ' takes effect only because Formatting is set to Indented just above. A negative
                ' value would make the property setter throw before anything is written.
                .Indentation = 4

                ' XML-Deklaration
                .WriteStartDocument()

                ' 1. Kopfdaten
                .WriteStartElement("Optionen")

                ' Each setting gets its own start and end pair, so every Option element is empty
                ' apart from its single attribute.
                .WriteStartElement("Option")
                ' This value is a fixed literal, not a setting. It is written before every other
                ' option, so it is the first child of Optionen. Changing it changes the version
                ' seen by whatever reads this file.
                .WriteAttributeString("IniVersion", "6")
                ' Nothing is written between the start and the end, so WriteEndElement closes the
                ' element in short form, as in <Option IniVersion="6" />. WriteFullEndElement
                ' would write a separate closing tag instead. A standard XML reader treats both
                ' forms alike.
                .WriteEndElement()

                ' Each setting repeats the same three calls. WriteAttributeString is allowed only
                ' while the start tag is still open, that is after WriteStartElement and before
                ' any content or end. In any other position the writer throws
                ' InvalidOperationException, and the method stops with the file partly written.
                .WriteStartElement("Option")
                ' Non-string settings are turned into text with ToString. The text form, not the
                ' typed value, is what is stored, so whatever reads the file must parse it back
                ' into the matching type.
                .WriteAttributeString("ModeAuto", INI_ModeAuto.ToString)
                ' For a Boolean, ToString gives True or False with a capital first letter.
                ' XmlConvert uses lower-case true and false, so the reading side has to accept the
                ' capitalised spelling. Boolean.Parse ignores case and reads both forms.
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ViewMode", INI_ViewMode.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseActiveDirectory", INI_UseActiveDirectory.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnlyDefaultProfile", INI_OnlyDefaultProfile.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DeleteOtherSignatures", INI_DeleteOtherSignatures.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SignaturesReadonly", INI_SignaturesReadonly.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DetectAccountAutomatic", INI_DetectAccountAutomatic.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                ' The key written is AllAccounts while the variable is INI_Allacounts. Only the
                ' key string reaches the file, so renaming the variable leaves saved files
                ' unchanged. Changing the key means files already on disk no longer carry a
                ' matching name.
                .WriteAttributeString("AllAccounts", INI_Allacounts.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddxData2x1ToMemberOf", INI_AddxData2x1ToMemberOf.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DisallowUserChange", INI_DisallowUserChange.ToString)
                .WriteEndElement()

                ' Entries are numbered from 1 in list order, so an entry's position in the list is
                ' what ties it to its key. Removing or reordering an entry before saving shifts
                ' the number of every entry after it.
                For i = 0 To INI_3_DefAccountData.Count - 1
                    ' Each pass opens and closes its own Option before the next pass starts. If
                    ' the WriteEndElement in a loop were left out, each following Option would be
                    ' written inside the previous one instead of beside it, and the end calls
                    ' further down would close the wrong elements.
                    .WriteStartElement("Option")
                    ' The key is "AccountData" followed by i + 1. In Visual Basic + binds tighter
                    ' than &, so the number is added before it is joined. A list of three entries
                    ' gives AccountData1, AccountData2 and AccountData3. An empty list writes no
                    ' element, because the loop runs from 0 to -1.
                    .WriteAttributeString("AccountData" & i + 1, INI_3_DefAccountData(i))
                    .WriteEndElement()
                Next


                ' DeploySubFolders comes after the AccountData entries. Its position among the
                ' Option elements therefore shifts by one for each entry that list held, and only
                ' its attribute name identifies it.
                .WriteStartElement("Option")
                .WriteAttributeString("DeploySubFolders", INI_DeploySubFolders.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' String settings are passed as they are, without ToString.
                .WriteAttributeString("UserName", INI_Username)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Quantity", INI_Quantity.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Serial", INI_Serial)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Unlike Quantity and MaintenanceDuration around it, this value has no ToString
                ' call and goes to the writer as it is. The writer applies no date format of its
                ' own, so the stored text is exactly the text the setting holds, and a reader has
                ' to expect that same form.
                .WriteAttributeString("MaintenanceDate", INI_MaintenanceDate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MaintenanceDuration", INI_MaintenanceDuration.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("QRImageZize", INI_QRImageZize.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVersion", INI_AddSignatureVersion.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVText", INI_AddSignatureVText)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AddSignatureVComputername", INI_AddSignatureVComputername.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetOWA", INI_SetOWA.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExitIfExchangehaveWrongVersion", INI_ExitIfExchangehaveWrongVersion.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Protocol", INI_Protocol)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServer", INI_ExchangeServer)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseAutoDiscover", INI_UseAutoDiscover.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' A URL often contains & in its query part. It is stored as &amp; and comes back
                ' unchanged through an XML parser, while characters such as /, : and ? need no
                ' escaping in an attribute value.
                .WriteAttributeString("AutoDiscoverUrl", INI_AutoDiscoverUrl)
                .WriteEndElement()


                .WriteStartElement("Option")
                ' The key AutoAddSignature differs in case from INI_autoaddsignature. Visual Basic
                ' names ignore case, but XML attribute names do not, so the capitals in this
                ' literal are part of the stored key.
                .WriteAttributeString("AutoAddSignature", INI_autoaddsignature)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyProtocol", INI_ProxyProtocol)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyServer", INI_ProxyServer)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProxyPort", INI_ProxyPort)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ComputerAsUsername", INI_ComputerAsUsername.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Language", INI_Language)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetFonts", INI_SetFonts.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NotSaveThumnail", INI_5_NotSaveThumnail.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                ' NotSaveThumnail and NotSavejpegPhoto keep exactly these spellings in the file.
                ' Because XML names are case-sensitive, a reader has to match them letter for
                ' letter, including the lower-case j.
                .WriteAttributeString("NotSavejpegPhoto", INI_5_NotSavejpegPhoto.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UpdateOoF", INI_4_UpdateOoF.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOOF", INI_4_UseTxtforOOF.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("UpdateOoFHeader", INI_4_UpdateOoFHeader)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMacInfoFile", INI_4_CreateMacInfoFile.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetContact", INI_4_SetContact.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetBB", INI_SetBB.ToString)
                .WriteEndElement()
                .WriteStartElement("Option")
                ' The keys for BBHeader, BBExecutable and BBServer end in a space, as do several
                ' later keys. Every key is written exactly as given here, so editing one of these
                ' strings changes the attribute name in the file.
                .WriteAttributeString("BBHeader ", INI_BBHeader)

                .WriteEndElement()
                .WriteStartElement("Option")
                .WriteAttributeString("BBExecutable ", INI_BBExecutable)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("BBServer ", INI_BBServer)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("BBUser", INI_BBUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("BBPass", INI_BBPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("BBAccount", INI_BBAccount)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("BBJustForGroup", INI_BBJustForGroup)
                .WriteEndElement()
                ' Entries of this list follow the BB settings directly and are numbered DefRacbB1,
                ' DefRacbB2 and so on, using the same 1-based scheme as AccountData.
                For i = 0 To INI_3_DefRacbB.Count - 1
                    .WriteStartElement("Option")
                    ' With i = 2, which is the third entry, the key is DefRacbB3. The number comes
                    ' only from the position, never from the entry text, so two identical entries
                    ' still get two different keys.
                    .WriteAttributeString("DefRacbB" & i + 1, INI_3_DefRacbB(i))
                    .WriteEndElement()
                Next


                .WriteStartElement("Option")
                ' Fixed settings resume here. The DefRacbB entries therefore sit between the BB
                ' group and the Delete options, not with the other lists at the end of the root
                ' element.
                .WriteAttributeString("Delete_NewStationery", INI_3_Delete_NewStationery.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Delete_NewTheme", INI_3_Delete_NewTheme.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DeleteRegKeySendPicturesWithDocument ", INI_DeleteRegKeySendPicturesWithDocument.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The key carries a cb prefix and a trailing space that the variable name does not
                ' have. The literal is what is stored.
                .WriteAttributeString("cbOffice2013SendPicturesWithDocument ", INI_Office2013SendPicturesWithDocument.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("HandleImageProblem2016 ", INI_HandleImageProblem2016.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapUser", INI_LdapUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapPass", INI_LdapPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapAuth", INI_LdapAuth)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LdapKey", INI_LdapKey)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The ; and = characters of a connection string need no escaping in an attribute
                ' value, so they appear in the file as they are. Only &, <, > and the double quote
                ' are replaced.
                .WriteAttributeString("SQLConnection", INI_SQLConnection)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SQLPass", INI_SQLPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' OWASetFonts goes through ToString, while the four OWAcompose values after it are
                ' passed as text. Those four are stored as given, and this method adds no
                ' formatting to them.
                .WriteAttributeString("OWASetFonts", INI_OWASetFonts.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontcolor", INI_OWAcomposefontcolor)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontname", INI_OWAcomposefontname)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontsize", INI_OWAcomposefontsize)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAcomposefontflag", INI_OWAcomposefontflag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerVersion", INI_ExchangeServerVersion)
                .WriteEndElement()


                .WriteStartElement("Option")
                ' ExchangeFixVersion, with its trailing space, is a separate attribute from
                ' FixExchangeVersion written further down. Each key takes its value from a
                ' different variable.
                .WriteAttributeString("ExchangeFixVersion ", INI_ExchangeFixVersion)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeImpersonate", INI_ExchangeImpersonate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerUser ", INI_ExchangeServerUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerPass", INI_ExchangeServerPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeServerDomain", INI_ExchangeServerDomain)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("AuthenticationMode", INI_AuthenticationMode)
                .WriteEndElement()


                .WriteStartElement("Option")
                ' The Cloud and GMail settings below each form a fixed run of Option elements. No
                ' element groups them, so they are siblings of every other Option under Optionen
                ' and are told apart only by their keys.
                .WriteAttributeString("SetCloud", INI_SetCloud.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudAutoDiscover", INI_CloudAutoDiscover.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudHostName", INI_CloudHostName)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudUserExchangeAccount", INI_CloudUserExchangeAccount)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudDomain", INI_CloudDomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudJustForGroup", INI_CloudJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudImpersonate", INI_CloudImpersonate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudUser", INI_CloudUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CloudPass", INI_CloudPass)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("SetGMail", INI_SetGMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GMailAccount", INI_GMailAccount)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GMailDomain", INI_GMailDomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GMailJustForGroup", INI_GMailJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GMailUser", INI_GMailUser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GMailPass", INI_GMailPass)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' FixExchangeVersion is stored through ToString. The earlier ExchangeFixVersion is
                ' passed as text instead, so the two can hold different kinds of values.
                .WriteAttributeString("FixExchangeVersion", INI_FixExchangeVersion.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AllowUserData", INI_AllowUserData.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UserDataPath", INI_UserDataPath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UserExchangeAccount", INI_UserExchangeAccount)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExchangeLanguage", INI_ExchangeLanguage)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' A path is stored with its backslashes as they are. A backslash has no special
                ' meaning in XML and is not escaped, so a path such as C:\Templates reads back
                ' unchanged.
                .WriteAttributeString("TemplatePath", INI_TemplatePath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnlyIfInGroup", INI_OnlyIfInGroup.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("JustDeploySignatures", INI_JustDeploySignatures.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MailLogsOverMail", INI_MailLogsOverMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The file key is MailStatisticByMail although the variable is
                ' INI_MailStatisticOverMail. As with every key here, the literal is what is
                ' stored.
                .WriteAttributeString("MailStatisticByMail", INI_MailStatisticOverMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MailOnlyOnError", INI_MailOnlyOnError.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseMail", INI_LowerCaseMail.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LowerCaseSignature", INI_LowerCaseSignature.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SetReg", INI_SetReg.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Ioc", INI_Ioc.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoAdExit", INI_NoAdExit.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoExchAdd", INI_NoExchAdd.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseExchHSN", INI_UseExchHSN.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Nosplash", INI_Nosplash.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Debug", INI_Debug.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DebugOnlyErrors", INI_DebugOnlyErrors.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RemovePictureInOwa", INI_RemovePictureInOwa.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DoNotDeleteOWASig", INI_DoNotDeleteOWASig.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplateForOwaOnly", INI_LSSTemplateForOwaOnly.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWA", INI_UseTxtforOWA.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The start and end tag settings are text. If they contain angle brackets, the
                ' writer stores them as &lt; and &gt;, and an XML parser returns the original
                ' characters.
                .WriteAttributeString("UseTxtforOWAStartTag", INI_UseTxtforOWAStartTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("UseTxtforOWAEndTag", INI_UseTxtforOWAEndTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("LSSTemplate", INI_LSSTemplate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OWAJustForGroup", INI_OWAJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OnScreenDebug", INI_OnScreenDebug.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' OSDTime is passed without ToString, unlike OnScreenDebug just before it. Its
                ' stored text is whatever the setting already holds.
                .WriteAttributeString("OSDTime", INI_OSDTime)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("DBPath", INI_DBPath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Replace2", INI_Replace2)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("PathForMultiUserSignatures", INI_PathForMultiUserSignatures)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("NoLog", INI_NoLog.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesStartsWith", INI_CreateMultiFilesStartsWith)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateMultiFilesContains", INI_CreateMultiFilesContains)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateFilesInMultipleLanguage", INI_CreateFilesInMultipleLanguage)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFSCreate", INI_MFSCreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFCCreate", INI_MFCCreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("MFECreate", INI_MFECreate.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' Separator strings are written as given. Spaces inside an attribute value,
                ' including leading and trailing ones, survive a round trip through a standard XML
                ' parser, so a separator made only of spaces is kept.
                .WriteAttributeString("SepStart", INI_SepStart)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepMidS", INI_SepMidS)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("SepMidE", INI_SepMidE)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepEnd", INI_SepEnd)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("SepArray", INI_SepArray)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RacFTT", INI_RacFTT)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RbcFTT", INI_RbcFTT)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Rbc", INI_Rbc)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Rac", INI_Rac)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Racf", INI_Racf)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' The file key is Rtftag with a lower-case t, while the variable is INI_RtfTag.
                .WriteAttributeString("Rtftag", INI_RtfTag)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("GroupName", INI_GroupName)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Logfile", INI_Logfile)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("OtherDomain", INI_OtherDomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ExternalPicturePath", INI_ExternalPicturePath)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Intern", INI_Intern)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("Osp", INI_Osp)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("RenameTo", INI_RenameTo)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("Addb", INI_Addb.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("CreateRtfFromHtm", INI_CreateRtfFromHtm.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("ProcessBaseUser", INI_ProcessBaseUser.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSWhileUserNotinAD", INI_EWSWhileUserNotinAD.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("EWSIsConfigured", INI_EWSIsConfigured.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSSyncUsers", INI_EWSSyncUsers.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSXML", INI_EWSXML.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' This date setting is passed without ToString, as MaintenanceDate is. Its stored
                ' text is the form the setting already holds, and no date format is applied here.
                .WriteAttributeString("AD2ContactLastSyncDate", INI_AD2ContactLastSyncDate)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("AdController", INI_AdController)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSMail", INI_EWSMail)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSServerUrl", INI_EWSServerUrl)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSUseSSL", INI_EWSUseSSL.ToString)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSuser", INI_EWSuser)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSpassword", INI_EWSpassword)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSdomain", INI_EWSdomain)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSJustForGroup", INI_EWSJustForGroup)
                .WriteEndElement()

                .WriteStartElement("Option")
                .WriteAttributeString("EWSOUser", INI_EWSOUser.ToString)
                .WriteEndElement()


                .WriteStartElement("Option")
                .WriteAttributeString("EWSSettingsUrl", INI_EWSSettingsUrl)
                .WriteEndElement()

                .WriteStartElement("Option")
                ' GALDisplay is the last single setting. Everything written after it comes from
                ' lists, so how many elements close the file depends on how many entries each list
                ' holds at the moment of saving.
                .WriteAttributeString("GALDisplay", INI_GALDisplay)
                .WriteEndElement()

                ' From here to the end, every list uses the same loop: one Option per entry, keyed
                ' by a list name plus a 1-based index. A new list needs another loop of this shape
                ' placed before the root element is closed.
                For i = 0 To INI_EWSDefLocalToADAccount.Count - 1
                    .WriteStartElement("Option")
                    ' With three entries in INI_EWSDefLocalToADAccount, the keys run from
                    ' EWSDefLocalToADAccount1 to EWSDefLocalToADAccount3. An empty list adds
                    ' nothing, and the next loop starts at once.
                    .WriteAttributeString("EWSDefLocalToADAccount" & i + 1, INI_EWSDefLocalToADAccount(i))
                    .WriteEndElement()
                Next

                ' This list is read with Length rather than Count, so it is an array. If it is
                ' Nothing the Length call throws, and the Catch below passes the error on. Every
                ' later option and list is then absent from the file.
                For i = 0 To INI_DefmyADAttribute.Length - 1
                    .WriteStartElement("Option")
                    ' For an array, Length counts every slot. An array declared with upper bound 4
                    ' has Length 5 and yields DefmyADAttribute1 to DefmyADAttribute5, whether or
                    ' not each slot has been filled.
                    .WriteAttributeString("DefmyADAttribute" & i + 1, INI_DefmyADAttribute(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_DefmyOwnValues.Length - 1
                    .WriteStartElement("Option")
                    ' DefmyOwnValues is also read with Length, so the same rule holds: one Option
                    ' per array slot, numbered from 1 in slot order.
                    .WriteAttributeString("DefmyOwnValues" & i + 1, INI_DefmyOwnValues(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefmyDeleteIfEmpty.Count - 1
                    .WriteStartElement("Option")
                    ' From this list on, Count is used again. These are collections read through a
                    ' zero-based index, as the AccountData list is.
                    .WriteAttributeString("DefmyDeleteIfEmpty" & i + 1, INI_3_DefmyDeleteIfEmpty(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_5_DefReplaceInVariables.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceInVariables" & i + 1, INI_5_DefReplaceInVariables(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_5_DefReplaceByDate.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByDate" & i + 1, INI_5_DefReplaceByDate(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefDomainValues.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefDomainValues" & i + 1, INI_3_DefDomainValues(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefReplaceByMemberOrOU.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefReplaceByMemberOrOU" & i + 1, INI_3_DefReplaceByMemberOrOU(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_4_DefAutoGroup.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefAutoGroup" & i + 1, INI_4_DefAutoGroup(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefRacfG.Count - 1
                    .WriteStartElement("Option")
                    ' The entries are stored under DefRacf, although the list is INI_3_DefRacfG.
                    .WriteAttributeString("DefRacf" & i + 1, INI_3_DefRacfG(i))
                    .WriteEndElement()
                Next


                For i = 0 To INI_3_DefRbcfG.Count - 1
                    .WriteStartElement("Option")
                    ' The entries are stored under DefRbcf, although the list is INI_3_DefRbcfG.
                    .WriteAttributeString("DefRbcf" & i + 1, INI_3_DefRbcfG(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_5_DefFormatRBC.Count - 1
                    .WriteStartElement("Option")
                    ' The key uses Rbc in mixed case while the variable ends in RBC. The file text
                    ' follows this literal.
                    .WriteAttributeString("DefFormatRbc" & i + 1, INI_5_DefFormatRBC(i))
                    .WriteEndElement()
                Next
                For i = 0 To INI_5_DefFormatRAC.Count - 1
                    .WriteStartElement("Option")
                    ' DefFormatRac uses the same mixed case as DefFormatRbc. XML names are
                    ' case-sensitive, so an attribute named DefFormatRAC1 in a file would be a
                    ' different key.
                    .WriteAttributeString("DefFormatRac" & i + 1, INI_5_DefFormatRAC(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_5_DefCopyFiles.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefCopyFiles" & i + 1, INI_5_DefCopyFiles(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefmyMailServers.Count - 1
                    .WriteStartElement("Option")
                    .WriteAttributeString("DefmyMailServers" & i + 1, INI_3_DefmyMailServers(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_RegFontKey.Count - 1
                    .WriteStartElement("Option")
                    ' The stored key carries no INI_3_ prefix. Only the literal before & reaches
                    ' the file, so the numbered prefixes in the variable names never appear in the
                    ' keys.
                    .WriteAttributeString("RegFontKey" & i + 1, INI_3_RegFontKey(i))
                    .WriteEndElement()
                Next

                For i = 0 To INI_3_DefExceptions.Count - 1
                    .WriteStartElement("Option")
                    ' DefExceptions is the last list, so its entries are the last children of
                    ' Optionen. A new setting written after this loop, but before the root is
                    ' closed, would come after these entries.
                    .WriteAttributeString("DefExceptions" & i + 1, INI_3_DefExceptions(i))
                    .WriteEndElement()
                Next

                ' This closes Optionen and must stay after the last list loop. Anything written
                ' after it would be a second top-level element, which XML does not allow in one
                ' document.
                .WriteEndElement() ' end of options
                ' Close flushes the buffered text to disk and releases the file. After an exception
                ' the Finally below closes the writer instead.
                .Close()
            End With

        Finally
            ' AndAlso stops before WriteState is read when the constructor failed and XMLWriter is
            ' Nothing. On the normal path the state is already Closed, so the writer is not closed
            ' twice. After an exception part-way through, this Close flushes the partial document
            ' to the file.
            If XMLWriter IsNot Nothing AndAlso XMLWriter.WriteState <> WriteState.Closed Then XMLWriter.Close()
        End Try
    End Sub

End Module
