Imports System.Xml
Partial Public Module ModXML
    ''' <summary>
    ''' Fills the shared INI_ settings from the XML file at IniFile. Exceptions from opening or
    ''' parsing the file, from a numbered attribute with a bad suffix, or from the options
    ''' without a Try reach the caller. By then some settings may already be changed.
    ''' </summary>
    Public Sub cisXML_Reader(ByVal IniFile As String)
        ' The lists are emptied so that reading a file again does not append to the entries
        ' from the previous read. The fixed-index arrays are not reset here: the Version4
        ' account arrays, INI_DefmyADAttribute and INI_DefmyOwnValues.
        INI_3_DefAccountData.Clear()
        ' Each list in this block is cleared by calling Clear on it directly, so every one of them
        ' must already exist before the first call. A list that is Nothing would raise a
        ' NullReferenceException here, before the file is opened. Clearing an empty list does
        ' nothing, so a first call and a repeated call start from the same empty lists.
        INI_3_DefmyDeleteIfEmpty.Clear()
        INI_5_DefReplaceInVariables.Clear()
        INI_5_DefReplaceByDate.Clear()
        INI_3_DefReplaceByMemberOrOU.Clear()
        INI_4_DefAutoGroup.Clear()
        ' INI_3_DefDomainValues, like the other lists cleared here, is refilled only by numbered
        ' attributes under Case Else. A file with no DefDomainValues attributes therefore leaves
        ' it empty after this call, rather than still holding the values from a previous read.
        INI_3_DefDomainValues.Clear()
        INI_3_DefRacfG.Clear()
        INI_3_DefRacbB.Clear()
        INI_3_DefRbcfG.Clear()
        INI_5_DefCopyFiles.Clear()
        ' This Clear matters for the mail-server step at the end of the method, which appends one
        ' entry built from MailServer and its related single options. Without it, a second read of
        ' the same version 5 file would leave that entry in the list twice, for example two
        ' "*;mailhost;svc;;;;" lines.
        INI_3_DefmyMailServers.Clear()
        INI_3_DefExceptions.Clear()
        INI_5_DefFormatRAC.Clear()
        INI_5_DefFormatRBC.Clear()
        INI_3_RegFontKey.Clear()
        ' EWSDefLocalToADAccount is the last list cleared here. Every list in this block is filled
        ' only by a numbered-prefix branch under Case Else, so a new list added to those branches
        ' also needs a Clear call in this block, or repeated reads append to its old entries.
        INI_EWSDefLocalToADAccount.Clear()
        ' With XmlResolver set to Nothing, the reader does not fetch external DTDs or entities
        ' that the file refers to. A missing file or malformed XML raises from Read below.
        Dim oXmlReader As XmlReader = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}
        ' sName holds the current element's name and stays fixed while that element's attributes
        ' are walked, while sName2 and sValue are replaced for each attribute. sValue is typed
        ' Object but is always assigned the reader's String Value, so each Convert call below
        ' receives a string, and the numeric conversions parse it with the current culture's
        ' settings.
        Dim sName, sName2 As String, sValue As Object
        ' The Try has only a Finally and no Catch. Any exception from Read or from one of the
        ' conversions without a guard leaves the loop, the reader is closed, and the exception
        ' continues to the caller with both migrations at the end of the method skipped.
        Try
        ' Settings come only from attributes, taken in document order across all elements. A
        ' repeated attribute overwrites a single value and appends again to a list.
        While (oXmlReader.Read())
            ' Only elements, text and comments are acted on. End tags, whitespace, the XML
            ' declaration, CDATA sections and processing instructions fall through this Select and
            ' are skipped without any effect on the settings.
            Select Case oXmlReader.NodeType
                Case XmlNodeType.Element
                    ' The element name is taken before moving to the attributes, because after
                    ' MoveToNextAttribute the reader's Name is the attribute's name. An option
                    ' element nested at any depth counts, and several option elements in one file
                    ' all feed the same settings, with later ones overriding earlier single
                    ' values.
                    sName = oXmlReader.Name
                    ' An element without attributes, such as a root wrapper around the option
                    ' elements, is passed over here. Its child elements are still visited by the
                    ' later Read calls of the outer loop.
                    If oXmlReader.AttributeCount > 0 Then
                        ' MoveToNextAttribute puts the reader on each attribute in turn and
                        ' returns False after the last one. The reader is left on that last
                        ' attribute, and the next Read of the outer loop still advances to the
                        ' node after the element, so no move back to the element is needed.
                        While (oXmlReader.MoveToNextAttribute())
                            sName2 = oXmlReader.Name
                            ' Value is the attribute text after XML decoding, so an attribute
                            ' written as a&amp;b arrives here as a&b. Entity and character
                            ' references therefore never reach the settings in their escaped form.
                            sValue = oXmlReader.Value

                            ' Attributes count only on elements named "option", in any letter
                            ' case. Attributes of any other element are read and ignored.
                            Select Case sName.ToLower
                                ' Only the element name is lower-cased here. The attribute name is
                                ' passed unchanged to the inner Select, while the numbered-prefix
                                ' tests under Case Else lower-case it themselves.
                                Case "option"
                                    ' Each fixed attribute name has its own Case, and a name
                                    ' handled by one of them never reaches the numbered-prefix
                                    ' tests. A name that matches no Case and no prefix is dropped
                                    ' without error, so a misspelled option leaves its setting at
                                    ' the value it had before the call.
                                    Select Case sName2
                                        ' IniVersion is stored like any other option, but it takes
                                        ' effect only afterwards. The migrations at the end read
                                        ' it after every attribute in the file has been processed,
                                        ' so its position in the file relative to AccountName or
                                        ' MailServer does not matter.
                                        Case "IniVersion"
                                            ' Here and in the options below, the Catch value
                                            ' applies only when the conversion throws. An absent
                                            ' attribute leaves the field unchanged.
                                            Try
                                                ' Both migrations at the end of this method test
                                                ' this value. An unreadable IniVersion counts as 7
                                                ' and skips both. If the attribute is absent, the
                                                ' value from before this call stays.
                                                INI_Version = Convert.ToInt32(sValue) 'content
                                            Catch ex As Exception
                                                INI_Version = 7
                                            End Try
                                        ' For this and every Boolean option, an absent attribute
                                        ' keeps the old value, while a present but unreadable one,
                                        ' such as ModeAuto="", gets the Catch value. That value
                                        ' differs from option to option: True here, False for many
                                        ' of the others.
                                        Case "ModeAuto"
                                            Try
                                                ' Convert.ToBoolean accepts only "True" or "False",
                                                ' in any case and with surrounding spaces. "1" or
                                                ' "yes" throws, so this option falls back to True.
                                                INI_ModeAuto = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_ModeAuto = True
                                            End Try
                                        Case "ViewMode"
                                            Try
                                                ' A non-numeric value, or a number outside the Int32
                                                ' range, throws and gives 0.
                                                INI_ViewMode = Convert.ToInt32(sValue) 'content
                                            Catch ex As Exception
                                                ' ViewMode="" and ViewMode="2.0" both throw in
                                                ' Convert.ToInt32 and become 0. A value with a sign
                                                ' and surrounding spaces, such as " -1 ", is
                                                ' accepted and stored as -1.
                                                INI_ViewMode = 0
                                            End Try
                                        Case "UseActiveDirectory"
                                            Try
                                                INI_UseActiveDirectory = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                ' UseActiveDirectory falls back to True, so an
                                                ' unreadable value such as "ja" stores True rather
                                                ' than False.
                                                INI_UseActiveDirectory = True
                                            End Try
                                        Case "OnlyDefaultProfile"
                                            Try
                                                INI_OnlyDefaultProfile = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                ' OnlyDefaultProfile also falls back to True, the
                                                ' opposite of DeleteOtherSignatures just below. When
                                                ' one option block is copied to create another, its
                                                ' Catch value has to be checked as well.
                                                INI_OnlyDefaultProfile = True
                                            End Try
                                        Case "DeleteOtherSignatures"
                                            Try
                                                INI_DeleteOtherSignatures = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DeleteOtherSignatures = False
                                            End Try
                                        Case "SignaturesReadonly"
                                            Try
                                                INI_SignaturesReadonly = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SignaturesReadonly = False
                                            End Try
                                        Case "DetectAccountAutomatic"
                                            Try
                                                INI_DetectAccountAutomatic = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DetectAccountAutomatic = False
                                            End Try
                                        ' The attribute is named AllAccounts but the field is
                                        ' spelled INI_Allacounts, so a search for one name does
                                        ' not find the other. An unreadable value stores True.
                                        Case "AllAccounts"
                                            Try
                                                INI_Allacounts = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_Allacounts = True
                                            End Try
                                        Case "AddxData2x1ToMemberOf"
                                            Try
                                                INI_AddxData2x1ToMemberOf = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_AddxData2x1ToMemberOf = True
                                            End Try
                                        Case "DisallowUserChange"
                                            Try
                                                INI_DisallowUserChange = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DisallowUserChange = False
                                            End Try
                                        Case "DeploySubFolders"
                                            Try
                                                INI_DeploySubFolders = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DeploySubFolders = False
                                            End Try
                                        Case "SetOWA"
                                            Try
                                                INI_SetOWA = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetOWA = False
                                            End Try
                                        ' ExitIfExchangehaveWrongVersion is matched with this
                                        ' exact spelling, lower-case "have" included, and an
                                        ' unreadable value stores False.
                                        Case "ExitIfExchangehaveWrongVersion"
                                            Try
                                                INI_ExitIfExchangehaveWrongVersion = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExitIfExchangehaveWrongVersion = False
                                            End Try
                                        Case "Protocol"
                                            Try
                                                INI_Protocol = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_Protocol = "http://"
                                            End Try
                                        Case "ExchangeServer"
                                            Try
                                                INI_ExchangeServer = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeServer = ""
                                            End Try
                                        ' UseAutoDiscover and AutoDiscoverUrl are read
                                        ' independently, so giving a URL does not set
                                        ' UseAutoDiscover to True here, and an unreadable
                                        ' UseAutoDiscover stores False.
                                        Case "UseAutoDiscover"
                                            Try
                                                INI_UseAutoDiscover = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_UseAutoDiscover = False
                                            End Try
                                        Case "AutoDiscoverUrl"
                                            Try
                                                INI_AutoDiscoverUrl = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_AutoDiscoverUrl = ""
                                            End Try
                                        ' AutoAddSignature is kept as text, so "1", " 1" and "yes"
                                        ' are stored exactly as written. Its fallback is the
                                        ' one-character string "0", not a number.
                                        Case "AutoAddSignature"
                                            Try
                                                INI_autoaddsignature = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_autoaddsignature = "0"
                                            End Try
                                        ' ProxyProtocol, ProxyServer and ProxyPort are three
                                        ' separate strings. Nothing here joins them or checks that
                                        ' the port is numeric, so ProxyPort="abc" is stored as
                                        ' "abc".
                                        Case "ProxyProtocol"
                                            Try
                                                INI_ProxyProtocol = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ProxyProtocol = "http://"
                                            End Try
                                        Case "ProxyServer"
                                            Try
                                                INI_ProxyServer = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ProxyServer = ""
                                            End Try
                                        Case "ProxyPort"
                                            Try
                                                INI_ProxyPort = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ProxyPort = ""
                                            End Try
                                        ' UseFBA and MixedMode are matched here so these
                                        ' attributes are accepted without storing anything.
                                        ' They never reach the numbered-prefix checks under
                                        ' Case Else.
                                        Case "UseFBA"

                                        Case "MixedMode"

                                        Case "ComputerAsUsername"
                                            Try
                                                INI_ComputerAsUsername = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_ComputerAsUsername = False
                                            End Try
                                        Case "UserName"
                                            ' UserName has neither a Try nor a fallback. The
                                            ' attribute text is stored as written, including an
                                            ' empty string, which replaces any earlier user name.
                                            INI_Username = Convert.ToString(sValue) 'content
                                        Case "Quantity"
                                            ' There is no Try here. A non-numeric or
                                            ' out-of-range Quantity raises out of the reader and
                                            ' ends the read.
                                            INI_Quantity = Convert.ToInt32(sValue) 'content
                                        Case "Serial"
                                            ' Serial, like UserName, is stored without a Try, and
                                            ' the text is kept as written, with no trimming or
                                            ' format check.
                                            INI_Serial = Convert.ToString(sValue) 'content
                                        ' MaintenanceDate is kept as text through ToString.
                                        ' Nothing here parses it as a date, so any wording or date
                                        ' format is accepted and stored unchanged.
                                        Case "MaintenanceDate"
                                            Try
                                                ' An exception here is swallowed and leaves the
                                                ' earlier value in place.
                                                INI_MaintenanceDate = sValue.ToString() 'content
                                            Catch ex As Exception

                                            End Try
                                        Case "MaintenanceDuration"
                                            ' There is no Try here. A non-numeric or
                                            ' out-of-range MaintenanceDuration raises out of the
                                            ' reader and ends the read.
                                            INI_MaintenanceDuration = Convert.ToInt32(sValue) 'content
                                        ' Language falls back to "English" only when the
                                        ' conversion throws. An empty Language attribute stores an
                                        ' empty string.
                                        Case "Language"
                                            Try
                                                INI_Language = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_Language = "English"
                                            End Try
                                        ' QRImageZize uses Convert.ToInt32, which does not accept
                                        ' decimals: "12" gives 12, while "12.5" throws and gives
                                        ' 8. OSDTime further down rounds decimals instead, so the
                                        ' two options treat "12.5" differently.
                                        Case "QRImageZize"
                                            Try
                                                INI_QRImageZize = Convert.ToInt32(sValue) 'content
                                            Catch ex As Exception
                                                INI_QRImageZize = 8
                                            End Try
                                        Case "AddSignatureVersion"
                                            Try
                                                INI_AddSignatureVersion = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_AddSignatureVersion = True
                                            End Try
                                        ' AddSignatureVText is free text. Its fallback "1.0" is a
                                        ' string, and AddSignatureVText="" stores an empty string
                                        ' rather than "1.0".
                                        Case "AddSignatureVText"
                                            Try
                                                INI_AddSignatureVText = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_AddSignatureVText = "1.0"
                                            End Try
                                        Case "AddSignatureVComputername"
                                            Try
                                                INI_AddSignatureVComputername = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_AddSignatureVComputername = False
                                            End Try
                                        Case "SetFonts"
                                            Try
                                                INI_SetFonts = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetFonts = False
                                            End Try
                                        ' NotSaveThumnail and NotSavejpegPhoto fill fields with
                                        ' the INI_5_ prefix, and UpdateOoF through SetContact fill
                                        ' fields with the INI_4_ prefix. The attribute names carry
                                        ' no such prefix, so they have to be matched to their
                                        ' fields by the rest of the name.
                                        Case "NotSaveThumnail"
                                            Try
                                                INI_5_NotSaveThumnail = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_5_NotSaveThumnail = False
                                            End Try
                                        Case "NotSavejpegPhoto"
                                            Try
                                                INI_5_NotSavejpegPhoto = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_5_NotSavejpegPhoto = False
                                            End Try
                                        Case "UpdateOoF"
                                            Try
                                                INI_4_UpdateOoF = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_4_UpdateOoF = False
                                            End Try
                                        Case "UseTxtforOOF"
                                            Try
                                                INI_4_UseTxtforOOF = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_4_UseTxtforOOF = False
                                            End Try
                                        ' UpdateOoFHeader is a string, unlike the Boolean options
                                        ' around it. It is stored as written, and an empty
                                        ' attribute stores an empty header.
                                        Case "UpdateOoFHeader"
                                            Try
                                                INI_4_UpdateOoFHeader = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_4_UpdateOoFHeader = ""
                                            End Try
                                        Case "CreateMacInfoFile"
                                            Try
                                                INI_4_CreateMacInfoFile = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_4_CreateMacInfoFile = False
                                            End Try
                                        Case "SetContact"
                                            Try
                                                INI_4_SetContact = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_4_SetContact = False
                                            End Try
                                        ' SetBB is a Boolean, while the BB options after it,
                                        ' BBHeader through BBJustForGroup, are all strings with an
                                        ' empty fallback. None of them is checked against SetBB
                                        ' here.
                                        Case "SetBB"
                                            Try
                                                INI_SetBB = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetBB = False
                                            End Try
                                        Case "BBHeader"
                                            Try
                                                INI_BBHeader = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBHeader = ""
                                            End Try
                                        Case "BBExecutable"
                                            Try
                                                INI_BBExecutable = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBExecutable = ""
                                            End Try
                                        Case "BBServer"
                                            Try
                                                INI_BBServer = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBServer = ""
                                            End Try
                                        Case "BBUser"
                                            Try
                                                INI_BBUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBUser = ""
                                            End Try
                                        Case "BBPass"
                                            Try
                                                INI_BBPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBPass = ""
                                            End Try
                                        Case "BBAccount"
                                            Try
                                                INI_BBAccount = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBAccount = ""
                                            End Try
                                        Case "BBJustForGroup"
                                            Try
                                                INI_BBJustForGroup = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_BBJustForGroup = ""
                                            End Try
                                        ' Delete_NewStationery and Delete_NewTheme are matched
                                        ' with the underscore as written, and both store False
                                        ' when the value cannot be read.
                                        Case "Delete_NewStationery"
                                            Try
                                                INI_3_Delete_NewStationery = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_3_Delete_NewStationery = False
                                            End Try
                                        Case "Delete_NewTheme"
                                            Try
                                                INI_3_Delete_NewTheme = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_3_Delete_NewTheme = False
                                            End Try
                                        Case "DeleteRegKeySendPicturesWithDocument"
                                            Try
                                                INI_DeleteRegKeySendPicturesWithDocument = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DeleteRegKeySendPicturesWithDocument = True
                                            End Try
                                        ' The attribute name begins with "cb" but the field does
                                        ' not: cbOffice2013SendPicturesWithDocument sets
                                        ' INI_Office2013SendPicturesWithDocument. It falls back to
                                        ' True, as do the picture options just before and after
                                        ' it.
                                        Case "cbOffice2013SendPicturesWithDocument"
                                            Try
                                                INI_Office2013SendPicturesWithDocument = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_Office2013SendPicturesWithDocument = True
                                            End Try
                                        Case "HandleImageProblem2016"
                                            Try
                                                INI_HandleImageProblem2016 = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_HandleImageProblem2016 = True
                                            End Try
                                        ' LdapUser, LdapPass, LdapAuth and LdapKey are stored as
                                        ' the text read from the file. Nothing here decodes or
                                        ' validates them, and each has an empty fallback.
                                        Case "LdapUser"
                                            Try
                                                INI_LdapUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_LdapUser = ""
                                            End Try
                                        Case "LdapPass"
                                            Try
                                                INI_LdapPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_LdapPass = ""
                                            End Try
                                        Case "LdapAuth"
                                            Try
                                                INI_LdapAuth = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_LdapAuth = ""
                                            End Try
                                        Case "LdapKey"
                                            Try
                                                INI_LdapKey = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_LdapKey = ""
                                            End Try
                                        ' SQLConnection is kept as one string and is not split
                                        ' here, so a connection string made of several
                                        ' semicolon-separated parts is stored whole.
                                        Case "SQLConnection"
                                            Try
                                                INI_SQLConnection = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_SQLConnection = ""
                                            End Try
                                        Case "SQLPass"
                                            Try
                                                INI_SQLPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_SQLPass = ""
                                            End Try
                                        Case "OWASetFonts"
                                            Try
                                                INI_OWASetFonts = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWASetFonts = False
                                            End Try
                                        ' The OWAcompose font options are stored as strings even
                                        ' where they look numeric. OWAcomposefontsize="10pt" and
                                        ' OWAcomposefontsize="10" are both kept exactly as
                                        ' written.
                                        Case "OWAcomposefontcolor"
                                            Try
                                                INI_OWAcomposefontcolor = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWAcomposefontcolor = ""
                                            End Try
                                        Case "OWAcomposefontname"
                                            Try
                                                INI_OWAcomposefontname = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWAcomposefontname = ""
                                            End Try
                                        Case "OWAcomposefontsize"
                                            Try
                                                INI_OWAcomposefontsize = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWAcomposefontsize = ""
                                            End Try
                                        Case "OWAcomposefontflag"
                                            Try
                                                INI_OWAcomposefontflag = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWAcomposefontflag = ""
                                            End Try
                                        Case "ExchangeServerVersion"
                                            Try
                                                INI_ExchangeServerVersion = Convert.ToString(sValue) 'content
                                                ' Only the exact strings "2008" and "2011" are
                                                ' mapped, to "2007" and "2010". Any other value,
                                                ' including one with spaces around it, is kept as
                                                ' written.
                                                If INI_ExchangeServerVersion = "2008" Then INI_ExchangeServerVersion = "2007"
                                                If INI_ExchangeServerVersion = "2011" Then INI_ExchangeServerVersion = "2010"
                                            Catch ex As Exception
                                                ' The fallback "2003" is used only when the
                                                ' conversion throws. An empty ExchangeServerVersion
                                                ' stores an empty string, which the two mapping
                                                ' checks above leave as it is.
                                                INI_ExchangeServerVersion = "2003"
                                            End Try
                                        Case "ExchangeImpersonate"
                                            Try
                                                INI_ExchangeImpersonate = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeImpersonate = False
                                            End Try
                                        ' ExchangeFixVersion is a string setting and is separate
                                        ' from FixExchangeVersion further down, which is parsed as
                                        ' an integer into a field of its own. The two attribute
                                        ' names differ only in word order.
                                        Case "ExchangeFixVersion"
                                            Try
                                                INI_ExchangeFixVersion = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeFixVersion = ""
                                            End Try
                                        Case "ExchangeServerUser"
                                            Try
                                                INI_ExchangeServerUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeServerUser = ""
                                            End Try
                                        Case "ExchangeServerPass"
                                            Try
                                                INI_ExchangeServerPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeServerPass = ""
                                            End Try
                                        Case "ExchangeServerDomain"
                                            Try
                                                INI_ExchangeServerDomain = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeServerDomain = ""
                                            End Try
                                        ' AuthenticationMode is stored as free text with no check
                                        ' against a list of modes. "NTLM" is used only when the
                                        ' conversion throws, so an empty attribute stores an empty
                                        ' string.
                                        Case "AuthenticationMode"
                                            Try
                                                INI_AuthenticationMode = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_AuthenticationMode = "NTLM"
                                            End Try
                                        ' SetCloud and the Cloud options after it are read
                                        ' independently. Setting CloudHostName or CloudUser does
                                        ' not set SetCloud, and an unreadable CloudAutoDiscover
                                        ' stores True.
                                        Case "SetCloud"
                                            Try
                                                INI_SetCloud = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetCloud = False
                                            End Try
                                        Case "CloudAutoDiscover"
                                            Try
                                                INI_CloudAutoDiscover = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudAutoDiscover = True
                                            End Try
                                        Case "CloudHostName"
                                            Try
                                                INI_CloudHostName = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudHostName = ""
                                            End Try
                                        Case "CloudUserExchangeAccount"
                                            Try
                                                INI_CloudUserExchangeAccount = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudUserExchangeAccount = ""
                                            End Try
                                        Case "CloudDomain"
                                            Try
                                                INI_CloudDomain = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudDomain = ""
                                            End Try
                                        Case "CloudJustForGroup"
                                            Try
                                                INI_CloudJustForGroup = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudJustForGroup = ""
                                            End Try
                                        Case "CloudImpersonate"
                                            Try
                                                INI_CloudImpersonate = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudImpersonate = False
                                            End Try
                                        Case "CloudUser"
                                            Try
                                                INI_CloudUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudUser = ""
                                            End Try
                                        Case "CloudPass"
                                            Try
                                                INI_CloudPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CloudPass = ""
                                            End Try
                                        Case "SetGMail"
                                            Try
                                                INI_SetGMail = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetGMail = False
                                            End Try
                                        Case "GMailAccount"
                                            Try
                                                INI_GMailAccount = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_GMailAccount = ""
                                            End Try
                                        Case "GMailDomain"
                                            Try
                                                INI_GMailDomain = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_GMailDomain = ""
                                            End Try
                                        Case "GMailJustForGroup"
                                            Try
                                                INI_GMailJustForGroup = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_GMailJustForGroup = ""
                                            End Try
                                        Case "GMailUser"
                                            Try
                                                INI_GMailUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_GMailUser = ""
                                            End Try
                                        Case "GMailPass"
                                            Try
                                                INI_GMailPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_GMailPass = ""
                                            End Try
                                        ' FixExchangeVersion="" and FixExchangeVersion="abc" both
                                        ' throw and give -1, so after the read an unreadable value
                                        ' and an explicit -1 look the same. An absent attribute
                                        ' keeps the field's earlier value.
                                        Case "FixExchangeVersion"
                                            Try
                                                INI_FixExchangeVersion = Convert.ToInt32(sValue) 'content
                                            Catch ex As Exception
                                                INI_FixExchangeVersion = -1
                                            End Try
                                        Case "AllowUserData"
                                            Try
                                                INI_AllowUserData = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_AllowUserData = False
                                            End Try
                                        Case "UserDataPath"
                                            Try
                                                INI_UserDataPath = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_UserDataPath = ""
                                            End Try
                                        Case "UserExchangeAccount"
                                            Try
                                                INI_UserExchangeAccount = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_UserExchangeAccount = ""
                                            End Try
                                        ' ExchangeLanguage is stored as text and not checked. The
                                        ' fallback is the string "1031", used only when the
                                        ' conversion throws.
                                        Case "ExchangeLanguage"
                                            Try
                                                INI_ExchangeLanguage = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_ExchangeLanguage = "1031"
                                            End Try
                                        Case "TemplatePath"
                                            Try
                                                INI_TemplatePath = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_TemplatePath = ""
                                            End Try
                                        Case "OnlyIfInGroup"
                                            Try
                                                INI_OnlyIfInGroup = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_OnlyIfInGroup = False
                                            End Try
                                        Case "JustDeploySignatures"
                                            Try
                                                INI_JustDeploySignatures = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_JustDeploySignatures = False
                                            End Try
                                        Case "MailLogsOverMail"
                                            Try
                                                INI_MailLogsOverMail = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailLogsOverMail = False
                                            End Try
                                        Case "MailOnlyOnError"
                                            Try
                                                INI_MailOnlyOnError = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailOnlyOnError = False
                                            End Try
                                        ' The attribute is MailStatisticByMail but the field is
                                        ' INI_MailStatisticOverMail. The names differ, so a search
                                        ' needs both.
                                        Case "MailStatisticByMail"
                                            Try
                                                INI_MailStatisticOverMail = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailStatisticOverMail = False
                                            End Try
                                        ' MailServer and the MailUser to MailSubject options after
                                        ' it are single values. For files at version 5 or lower
                                        ' they also feed the combined entry built after the read,
                                        ' and only a non-empty MailServer produces that entry.
                                        Case "MailServer"
                                            Try
                                                INI_MailServer = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailServer = ""
                                            End Try
                                        Case "MailUser"
                                            Try
                                                INI_MailUser = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailUser = ""
                                            End Try
                                        Case "MailPass"
                                            Try
                                                INI_MailPass = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailPass = ""
                                            End Try
                                        Case "MailFrom"
                                            Try
                                                INI_MailFrom = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailFrom = ""
                                            End Try
                                        Case "MailTo"
                                            Try
                                                INI_MailTo = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailTo = ""
                                            End Try
                                        Case "MailSubject"
                                            Try
                                                INI_MailSubject = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_MailSubject = ""
                                            End Try
                                        Case "LowerCaseMail"
                                            Try
                                                INI_LowerCaseMail = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_LowerCaseMail = False
                                            End Try
                                        Case "LowerCaseSignature"
                                            Try
                                                INI_LowerCaseSignature = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_LowerCaseSignature = False
                                            End Try
                                        ' SetReg falls back to True, so SetReg="" or an unreadable
                                        ' value stores True. Only "False", in any letter case,
                                        ' stores False.
                                        Case "SetReg"
                                            Try
                                                INI_SetReg = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_SetReg = True
                                            End Try
                                        Case "Ioc"
                                            Try
                                                INI_Ioc = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_Ioc = False
                                            End Try
                                        ' NoAdExit also falls back to True, unlike NoExchAdd and
                                        ' UseExchHSN just below, which fall back to False.
                                        Case "NoAdExit"
                                            Try
                                                INI_NoAdExit = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_NoAdExit = True
                                            End Try
                                        Case "NoExchAdd"
                                            Try
                                                INI_NoExchAdd = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_NoExchAdd = False
                                            End Try
                                        Case "UseExchHSN"
                                            Try
                                                INI_UseExchHSN = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_UseExchHSN = False
                                            End Try
                                        Case "Nosplash"
                                            Try
                                                INI_Nosplash = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_Nosplash = False
                                            End Try
                                        Case "Debug"
                                            Try
                                                INI_Debug = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_Debug = False
                                            End Try
                                        ' DebugOnlyErrors is stored separately from Debug, and
                                        ' reading one does not change the other.
                                        Case "DebugOnlyErrors"
                                            Try
                                                INI_DebugOnlyErrors = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DebugOnlyErrors = False
                                            End Try
                                        Case "RemovePictureInOwa"
                                            Try
                                                INI_RemovePictureInOwa = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_RemovePictureInOwa = False
                                            End Try
                                        Case "DoNotDeleteOWASig"
                                            Try
                                                INI_DoNotDeleteOWASig = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_DoNotDeleteOWASig = False
                                            End Try
                                        ' LSSTemplateForOwaOnly is a Boolean and LSSTemplate is a
                                        ' string. They are read independently, with no check that
                                        ' a template is given when the Boolean is True.
                                        Case "LSSTemplateForOwaOnly"
                                            Try
                                                INI_LSSTemplateForOwaOnly = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_LSSTemplateForOwaOnly = False
                                            End Try
                                        Case "LSSTemplate"
                                            Try
                                                INI_LSSTemplate = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_LSSTemplate = ""
                                            End Try
                                        Case "OWAJustForGroup"
                                            Try
                                                INI_OWAJustForGroup = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_OWAJustForGroup = ""
                                            End Try
                                        Case "OnScreenDebug"
                                            Try
                                                INI_OnScreenDebug = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_OnScreenDebug = False
                                            End Try
                                        Case "UseTxtforOWA"
                                            Try
                                                INI_UseTxtforOWA = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_UseTxtforOWA = False
                                            End Try
                                        Case "UseTxtforOWAStartTag"
                                            Try
                                                INI_UseTxtforOWAStartTag = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_UseTxtforOWAStartTag = ""
                                            End Try
                                            ' This check runs after the Try, so an empty
                                            ' attribute and a failed conversion both end with
                                            ' the default start tag.
                                            If String.IsNullOrEmpty(INI_UseTxtforOWAStartTag) Then INI_UseTxtforOWAStartTag = "<div dir=""ltr"">"  'content 
                                        Case "UseTxtforOWAEndTag"
                                            Try
                                                INI_UseTxtforOWAEndTag = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_UseTxtforOWAEndTag = ""
                                            End Try
                                            ' This check runs after the Try, so an empty
                                            ' attribute and a failed conversion both end with
                                            ' the default end tag.
                                            If String.IsNullOrEmpty(INI_UseTxtforOWAEndTag) Then INI_UseTxtforOWAEndTag = "<br /></div>" 'content 
                                        Case "OSDTime"
                                            Try
                                                ' The value is converted to an integer and back to
                                                ' text, so a plain integer is stored. " 12 " becomes
                                                ' "12", "7.6" becomes "8", and text that is not a
                                                ' number gives "10".
                                                INI_OSDTime = Convert.ToString(CInt(Convert.ToString(sValue))) 'content
                                            Catch ex As Exception
                                                ' CInt rounds half values to the nearest even
                                                ' integer, so "6.5" gives "6" and "7.5" gives "8".
                                                ' CInt also reads a hexadecimal value such as "&H10"
                                                ' as 16, while an empty attribute throws and gives
                                                ' "10".
                                                INI_OSDTime = "10"
                                            End Try
                                        Case "DBPath"
                                            Try
                                                INI_DBPath = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_DBPath = ""
                                            End Try

                                        ' Replace2 is stored as one string with an empty fallback
                                        ' and is not split here.
                                        Case "Replace2"
                                            Try
                                                INI_Replace2 = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_Replace2 = ""
                                            End Try
                                        Case "PathForMultiUserSignatures"
                                            Try
                                                INI_PathForMultiUserSignatures = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_PathForMultiUserSignatures = ""
                                            End Try
                                        Case "NoLog"
                                            Try
                                                INI_NoLog = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_NoLog = False
                                            End Try
                                        ' CreateMultiFilesStartsWith and CreateMultiFilesContains
                                        ' are kept as plain text. No matching or pattern check
                                        ' happens at read time.
                                        Case "CreateMultiFilesStartsWith"
                                            Try
                                                INI_CreateMultiFilesStartsWith = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CreateMultiFilesStartsWith = ""
                                            End Try
                                        Case "CreateMultiFilesContains"
                                            Try
                                                INI_CreateMultiFilesContains = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CreateMultiFilesContains = ""
                                            End Try
                                        ' CreateFilesInMultipleLanguage is kept as text and not
                                        ' parsed as a Boolean like the MFSCreate, MFCCreate and
                                        ' MFECreate options below it. "True" is stored as the
                                        ' string "True".
                                        Case "CreateFilesInMultipleLanguage"
                                            Try
                                                INI_CreateFilesInMultipleLanguage = Convert.ToString(sValue) 'content
                                            Catch ex As Exception
                                                INI_CreateFilesInMultipleLanguage = ""
                                            End Try
                                        Case "MFSCreate"
                                            Try
                                                INI_MFSCreate = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MFSCreate = False
                                            End Try
                                        Case "MFCCreate"
                                            Try
                                                INI_MFCCreate = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MFCCreate = False
                                            End Try
                                        Case "MFECreate"
                                            Try
                                                INI_MFECreate = Convert.ToBoolean(sValue) 'content
                                            Catch ex As Exception
                                                INI_MFECreate = False
                                            End Try

                                        ' IsNullOrEmpty does not treat spaces as empty, so
                                        ' SepStart=" " keeps a single space as the separator. Only
                                        ' a value with no characters becomes "-".
                                        Case "SepStart"
                                            Try
                                                INI_SepStart = Convert.ToString(sValue) 'content
                                                ' Once a separator attribute is read, the separator
                                                ' is never empty. An empty value becomes "-" here
                                                ' and in SepMidS, SepMidE and SepEnd, and ";" for
                                                ' SepArray.
                                                If String.IsNullOrEmpty(INI_SepStart) Then INI_SepStart = "-"
                                            Catch ex As Exception
                                                INI_SepStart = "-"
                                            End Try
                                        Case "SepMidS"
                                            Try
                                                INI_SepMidS = Convert.ToString(sValue) 'content
                                                If String.IsNullOrEmpty(INI_SepMidS) Then INI_SepMidS = "-"
                                            Catch ex As Exception
                                                INI_SepMidS = "-"
                                            End Try
                                        Case "SepMidE"
                                            Try
                                                INI_SepMidE = Convert.ToString(sValue) 'content
                                                If String.IsNullOrEmpty(INI_SepMidE) Then INI_SepMidE = "-"
                                            Catch ex As Exception
                                                INI_SepMidE = "-"
                                            End Try
                                        Case "SepEnd"
                                            Try
                                                INI_SepEnd = Convert.ToString(sValue) 'content
                                                If String.IsNullOrEmpty(INI_SepEnd) Then INI_SepEnd = "-"
                                            Catch ex As Exception
                                                INI_SepEnd = "-"
                                            End Try
                                        Case "SepArray"
                                            Try
                                                INI_SepArray = Convert.ToString(sValue) 'content
                                                ' An empty SepArray becomes ";", the same value the
                                                ' Catch uses.
                                                If String.IsNullOrEmpty(INI_SepArray) Then INI_SepArray = ";"
                                            Catch ex As Exception
                                                INI_SepArray = ";"
                                            End Try

                                        ' RacFTT, RbcFTT, Rbc, Rac and Racf are single strings.
                                        ' The numbered DefRacf, DefRbcf, DefFormatRac and
                                        ' DefFormatRbc attributes are separate and go into lists
                                        ' through Case Else.
                                        Case "RacFTT"
                                            Try
                                                INI_RacFTT = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_RacFTT = ""
                                            End Try
                                        Case "RbcFTT"
                                            Try
                                                INI_RbcFTT = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_RbcFTT = ""
                                            End Try
                                        Case "Rbc"
                                            Try
                                                INI_Rbc = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Rbc = ""
                                            End Try
                                        Case "Rac"
                                            Try
                                                INI_Rac = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Rac = ""
                                            End Try
                                        Case "Racf"
                                            Try
                                                INI_Racf = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Racf = ""
                                            End Try
                                        ' The attribute is spelled Rtftag, while the field is
                                        ' INI_RtfTag.
                                        Case "Rtftag"
                                            Try
                                                INI_RtfTag = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_RtfTag = ""
                                            End Try
                                        Case "GroupName"
                                            Try
                                                INI_GroupName = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_GroupName = ""
                                            End Try
                                        Case "Logfile"
                                            Try
                                                INI_Logfile = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Logfile = ""
                                            End Try
                                        Case "OtherDomain"
                                            Try
                                                INI_OtherDomain = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_OtherDomain = ""
                                            End Try
                                        Case "ExternalPicturePath"
                                            Try
                                                INI_ExternalPicturePath = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_ExternalPicturePath = ""
                                            End Try
                                        Case "Intern"
                                            Try
                                                INI_Intern = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Intern = ""
                                            End Try
                                        Case "Osp"
                                            Try
                                                INI_Osp = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_Osp = ""
                                            End Try
                                        Case "RenameTo"
                                            Try
                                                INI_RenameTo = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_RenameTo = ""
                                            End Try
                                        ' Addb and CreateRtfFromHtm are Booleans that store False
                                        ' when the value cannot be read.
                                        Case "Addb"
                                            Try
                                                INI_Addb = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_Addb = False
                                            End Try
                                        Case "CreateRtfFromHtm"
                                            Try
                                                INI_CreateRtfFromHtm = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_CreateRtfFromHtm = False
                                            End Try
                                        Case "ProcessBaseUser"
                                            Try
                                                INI_ProcessBaseUser = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_ProcessBaseUser = False
                                            End Try
                                        ' EWSWhileUserNotinAD, EWSIsConfigured and EWSXML fall
                                        ' back to False, while EWSSyncUsers just below falls back
                                        ' to True.
                                        Case "EWSWhileUserNotinAD"
                                            Try
                                                INI_EWSWhileUserNotinAD = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSWhileUserNotinAD = False
                                            End Try
                                        Case "EWSIsConfigured"
                                            Try
                                                INI_EWSIsConfigured = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSIsConfigured = False
                                            End Try
                                        Case "EWSSyncUsers"
                                            Try
                                                INI_EWSSyncUsers = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSSyncUsers = True
                                            End Try
                                        Case "EWSXML"
                                            Try
                                                INI_EWSXML = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSXML = False
                                            End Try
                                        ' AD2ContactLastSyncDate is stored as text and is not
                                        ' parsed as a date, so any format is kept unchanged.
                                        Case "AD2ContactLastSyncDate"
                                            Try
                                                INI_AD2ContactLastSyncDate = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_AD2ContactLastSyncDate = ""
                                            End Try
                                        Case "AdController"
                                            Try
                                                INI_AdController = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_AdController = ""
                                            End Try
                                        Case "EWSMail"
                                            Try
                                                INI_EWSMail = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSMail = ""
                                            End Try
                                        Case "EWSServerUrl"
                                            Try
                                                INI_EWSServerUrl = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSServerUrl = ""
                                            End Try
                                        ' EWSUseSSL falls back to True, so EWSUseSSL="no" stores
                                        ' True. Only "False", in any letter case, stores False.
                                        Case "EWSUseSSL"
                                            Try
                                                INI_EWSUseSSL = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSUseSSL = True
                                            End Try
                                        Case "EWSuser"
                                            Try
                                                INI_EWSuser = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSuser = ""
                                            End Try
                                        Case "EWSpassword"
                                            Try
                                                INI_EWSpassword = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSpassword = ""
                                            End Try
                                        Case "EWSdomain"
                                            Try
                                                INI_EWSdomain = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSdomain = ""
                                            End Try
                                        Case "EWSJustForGroup"
                                            Try
                                                INI_EWSJustForGroup = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSJustForGroup = ""
                                            End Try
                                        Case "EWSOUser"
                                            Try
                                                INI_EWSOUser = Convert.ToBoolean(sValue)
                                            Catch ex As Exception
                                                INI_EWSOUser = False
                                            End Try
                                        Case "EWSSettingsUrl"
                                            Try
                                                INI_EWSSettingsUrl = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                INI_EWSSettingsUrl = String.Empty
                                            End Try
                                        Case "GALDisplay"
                                            Try
                                                INI_GALDisplay = Convert.ToString(sValue)
                                            Catch ex As Exception
                                                ' GALDisplay is stored as one string. Its fallback
                                                ' is a fixed list of eight semicolon-separated
                                                ' numbers, used only when the conversion throws, and
                                                ' the fields are neither split nor checked here.
                                                INI_GALDisplay = "16;12;12;0;0;12;12;12" 'Standardausgabe
                                            End Try
                                        Case Else
                                            ' Each prefix test lower-cases both sides, so
                                            ' "accountname1" matches as well. The first matching
                                            ' prefix wins, so a new prefix that begins with an
                                            ' existing one has to be tested before it.
                                            If sName2.ToLower.StartsWith("AccountName".ToLower) Then
                                                ' The text after the prefix becomes an Integer by
                                                ' implicit conversion, outside the Try.
                                                ' "AccountName3" gives 3 and slot 2. A missing or
                                                ' non-numeric suffix raises out of the reader and
                                                ' ends the read.
                                                Dim i2 As Integer = sName2.Substring(Len("accountname"))
                                                ' AccountName0 resizes the three arrays to zero
                                                ' length. The write at slot -1 then fails, the Catch
                                                ' writes to the same slot, and that second exception
                                                ' ends the read.
                                                Try
                                                    ' ReDim Preserve sets all three arrays to exactly i2
                                                    ' elements and keeps the entries that still fit.
                                                    ' Account numbers must therefore rise through the
                                                    ' file. AccountName5 followed by AccountName2 leaves
                                                    ' a length of 2, which drops slots 2 to 4.
                                                    ReDim Preserve INI_Version4_strAccountName(i2 - 1)
                                                    ' SignatureName and SignatureRFName are resized
                                                    ' together with AccountName, so after any
                                                    ' AccountName attribute the three arrays share one
                                                    ' length. The loop at the end indexes all three with
                                                    ' the same i and depends on that.
                                                    ReDim Preserve INI_Version4_strSignatureName(i2 - 1)
                                                    ReDim Preserve INI_Version4_strSignatureRFName(i2 - 1)
                                                    ' AccountName1="Sales" followed by
                                                    ' AccountName3="Support" gives arrays of length 3
                                                    ' whose slot 1 is left Nothing. The loop at the end
                                                    ' skips that slot because its account name is empty.
                                                    INI_Version4_strAccountName(i2 - 1) = Convert.ToString(sValue)
                                                Catch ex As Exception
                                                    ' The fallback writes to the same slot, so it works
                                                    ' only when the ReDim above succeeded. For a number
                                                    ' below 1 it fails too, and that exception ends the
                                                    ' read.
                                                    INI_Version4_strAccountName(i2 - 1) = ""
                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("SignatureName".ToLower) Then
                                                ' The suffix is converted with Visual Basic
                                                ' string-to-integer rules, which round, so
                                                ' "SignatureName2.6" gives 3. A non-numeric suffix
                                                ' raises before the Try and ends the read.
                                                Dim i2 As Integer = sName2.Substring(Len("SignatureName"))
                                                Try
                                                    ' Only the AccountName branch sizes these arrays.
                                                    ' SignatureNameN is stored only when an AccountName
                                                    ' with number N or higher came earlier in the
                                                    ' attributes; otherwise slot N-1 lies past the end
                                                    ' of the array.
                                                    INI_Version4_strSignatureName(i2 - 1) = Convert.ToString(sValue)
                                                Catch ex As Exception
                                                    ' This fallback checks the array and the range
                                                    ' first. A SignatureName number with no slot,
                                                    ' including 0, is therefore dropped without stopping
                                                    ' the read, unlike the DefmyADAttribute fallback
                                                    ' below.
                                                    If INI_Version4_strSignatureName IsNot Nothing AndAlso i2 >= 1 AndAlso i2 <= INI_Version4_strSignatureName.Length Then INI_Version4_strSignatureName(i2 - 1) = ""
                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("SignatureRFName".ToLower) Then
                                                ' "signaturerfname" does not begin with
                                                ' "signaturename", so the SignatureName test above
                                                ' never takes these attributes, whatever order the
                                                ' two tests are in.
                                                Dim i2 As Integer = sName2.Substring(Len("SignatureRFName"))
                                                Try
                                                    ' Same precondition as SignatureName: an AccountName
                                                    ' with this number or higher must come earlier,
                                                    ' because only that branch resizes the array.
                                                    INI_Version4_strSignatureRFName(i2 - 1) = Convert.ToString(sValue)
                                                Catch ex As Exception
                                                    ' As with SignatureName, an out-of-range number is
                                                    ' absorbed here. SignatureRFName5 read before
                                                    ' AccountName5 is lost, even though AccountName5
                                                    ' later makes slot 4 exist.
                                                    If INI_Version4_strSignatureRFName IsNot Nothing AndAlso i2 >= 1 AndAlso i2 <= INI_Version4_strSignatureRFName.Length Then INI_Version4_strSignatureRFName(i2 - 1) = ""
                                                End Try


                                            ElseIf sName2.ToLower.StartsWith("AccountData".ToLower) Then
                                                ' The number is parsed only as a check. Entries are
                                                ' appended in the order the attributes appear, so
                                                ' AccountData7 written before AccountData2 stays
                                                ' first, and duplicates are kept.
                                                Dim i2 As Integer = sName2.Substring(Len("AccountData"))
                                                ' Empty values are added as well, so AccountData3=""
                                                ' appends an empty entry. The version 4 rebuild at
                                                ' the end, by contrast, skips slots whose account
                                                ' name is empty.
                                                Try
                                                    ' For version 4 or lower, entries rebuilt from the
                                                    ' AccountName, SignatureName and SignatureRFName
                                                    ' arrays are appended after these at the end of the
                                                    ' method.
                                                    INI_3_DefAccountData.Add(Convert.ToString(sValue))
                                                Catch ex2 As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefmyADAttribute".ToLower) Then
                                                ' Writes into the existing array at slot N-1 without
                                                ' resizing it, so N must fit the array's current
                                                ' length. This array is not emptied at the start, so
                                                ' slots not named in this file keep their earlier
                                                ' values.
                                                Dim i2 As Integer = sName2.Substring(Len("DefmyADAttribute"))
                                                Try
                                                    INI_DefmyADAttribute(i2 - 1) = Convert.ToString(sValue)
                                                Catch ex As Exception
                                                    ' The fallback writes to the same slot as the failed
                                                    ' write. When the number is 0 or past the end of the
                                                    ' array, or the array is Nothing, the fallback fails
                                                    ' the same way and that exception ends the read.
                                                    INI_DefmyADAttribute(i2 - 1) = ""
                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefmyOwnValues".ToLower) Then
                                                ' Same rule as DefmyADAttribute: the array is fixed,
                                                ' not resized here, not emptied at the start, and
                                                ' written at slot N-1.
                                                Dim i2 As Integer = sName2.Substring(Len("DefmyOwnValues"))
                                                Try
                                                    INI_DefmyOwnValues(i2 - 1) = Convert.ToString(sValue)
                                                Catch ex As Exception
                                                    ' DefmyOwnValues0 makes both the write and the
                                                    ' fallback target slot -1, so the second failure
                                                    ' ends the read. Slots named in the file are
                                                    ' overwritten, and all others keep their earlier
                                                    ' values.
                                                    INI_DefmyOwnValues(i2 - 1) = ""
                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefmyDeleteIfEmpty".ToLower) Then
                                                ' The numeric suffix is converted even though i2
                                                ' does not place the entry. DefmyDeleteIfEmptyA
                                                ' therefore ends the read, while
                                                ' DefmyDeleteIfEmpty99 is simply appended.
                                                Dim i2 As Integer = sName2.Substring(Len("DefmyDeleteIfEmpty"))
                                                Try
                                                    ' Empty values are skipped for this list and the
                                                    ' next three (ReplaceInVariables, ReplaceByDate,
                                                    ' DomainValues). The other numbered lists keep empty
                                                    ' entries.
                                                    If String.IsNullOrEmpty(Convert.ToString(sValue)) = False Then INI_3_DefmyDeleteIfEmpty.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefReplaceInVariables".ToLower) Then
                                                Dim i2 As Integer = sName2.Substring(Len("DefReplaceInVariables"))
                                                Try
                                                    ' IsNullOrEmpty does not trim, so
                                                    ' DefReplaceInVariables1=" " adds a single-space
                                                    ' entry. Only a value with no characters is skipped.
                                                    If String.IsNullOrEmpty(Convert.ToString(sValue)) = False Then INI_5_DefReplaceInVariables.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefReplaceByDate".ToLower) Then
                                                Dim i2 As Integer = sName2.Substring(Len("DefReplaceByDate"))
                                                Try
                                                    ' Entries keep file order: with DefReplaceByDate2
                                                    ' written before DefReplaceByDate1, the value
                                                    ' numbered 2 is first in the list.
                                                    If String.IsNullOrEmpty(Convert.ToString(sValue)) = False Then INI_5_DefReplaceByDate.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefDomainValues".ToLower) Then
                                                Dim i2 As Integer = sName2.Substring(Len("DefDomainValues"))
                                                Try
                                                    ' DefDomainValues entries are appended in file order
                                                    ' and duplicates are kept, so the same value written
                                                    ' under two numbers appears twice.
                                                    If String.IsNullOrEmpty(Convert.ToString(sValue)) = False Then INI_3_DefDomainValues.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefReplaceByMemberOrOU".ToLower) Then
                                                Dim i2 As Integer = sName2.Substring(Len("DefReplaceByMemberOrOU"))
                                                Try
                                                    ' Unlike the four lists above, empty values are
                                                    ' added here and in every list below.
                                                    INI_3_DefReplaceByMemberOrOU.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try


                                            ElseIf sName2.ToLower.StartsWith("DefAutoGroup".ToLower) Then
                                                ' DefAutoGroup follows the same rule as the lists
                                                ' around it. The suffix must convert to an integer
                                                ' but does not choose the position, and an empty
                                                ' value adds an empty entry.
                                                Dim i2 As Integer = sName2.Substring(Len("DefAutoGroup"))
                                                Try
                                                    INI_4_DefAutoGroup.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try

                                            ElseIf sName2.ToLower.StartsWith("DefRacbB".ToLower) Then
                                                ' "defracbb" and "defracf" share only "defrac", so
                                                ' no attribute name matches both tests, and their
                                                ' order does not change which branch an attribute
                                                ' takes.
                                                Dim i2 As Integer = sName2.Substring(Len("DefRacbB"))
                                                Try
                                                    INI_3_DefRacbB.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefRacf".ToLower) Then
                                                ' The number has to follow "DefRacf" directly. An
                                                ' attribute such as "DefRacfG1" leaves "G1", which
                                                ' fails the integer conversion and stops the read.
                                                Dim i2 As Integer = sName2.Substring(Len("DefRacf"))
                                                Try
                                                    ' Values from DefRacf attributes go into
                                                    ' INI_3_DefRacfG, a list whose name ends in G
                                                    ' although the attribute name does not.
                                                    INI_3_DefRacfG.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefRbcf".ToLower) Then
                                                ' DefRbcf follows the DefRacf rule: the number must
                                                ' come right after the prefix. "DefRbcf2" is added
                                                ' to INI_3_DefRbcfG, while "DefRbcfG2" stops the
                                                ' read.
                                                Dim i2 As Integer = sName2.Substring(Len("DefRbcf"))
                                                Try
                                                    INI_3_DefRbcfG.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefFormatRbc".ToLower) Then
                                                ' The offset comes from "DefRbcFormat", which has
                                                ' the same 12 characters as the matched
                                                ' "DefFormatRbc". "DefFormatRbc4" therefore still
                                                ' yields 4.
                                                Dim i2 As Integer = sName2.Substring(Len("DefRbcFormat"))
                                                Try
                                                    ' DefFormatRbc values go to INI_5_DefFormatRBC,
                                                    ' whose name ends in upper case. The list order is
                                                    ' the order in the file, not the numeric order of
                                                    ' the suffixes.
                                                    INI_5_DefFormatRBC.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefFormatRac".ToLower) Then
                                                ' As with DefFormatRbc, "DefRacFormat" and
                                                ' "DefFormatRac" are both 12 characters long, so the
                                                ' number is read from the right position.
                                                Dim i2 As Integer = sName2.Substring(Len("DefRacFormat"))
                                                Try
                                                    INI_5_DefFormatRAC.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("DefCopyFiles".ToLower) Then
                                                ' DefCopyFiles entries are appended as written, with
                                                ' no check that the text names a file, and an empty
                                                ' value adds an empty entry.
                                                Dim i2 As Integer = sName2.Substring(Len("DefCopyFiles"))
                                                Try
                                                    INI_5_DefCopyFiles.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try

                                            ElseIf sName2.ToLower.StartsWith("DefmyMailServers".ToLower) Then
                                                ' For version 5 or lower, the entry built from the
                                                ' single MailServer options is appended after these
                                                ' at the end of the method.
                                                Dim i2 As Integer = sName2.Substring(Len("DefmyMailServers"))
                                                ' An entry written directly as DefmyMailServersN
                                                ' comes before the one built from MailServer at the
                                                ' end. In a version 5 file that has both, the built
                                                ' entry is therefore last.
                                                Try
                                                    INI_3_DefmyMailServers.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try

                                            ElseIf sName2.ToLower.StartsWith("RegFontKey".ToLower) Then
                                                ' RegFontKey entries are stored as plain strings in
                                                ' file order. Nothing here opens the registry or
                                                ' checks the key.
                                                Dim i2 As Integer = sName2.Substring(Len("RegFontKey"))
                                                Try
                                                    INI_3_RegFontKey.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try

                                            ElseIf sName2.ToLower.StartsWith("DefExceptions".ToLower) Then
                                                ' DefExceptions values are appended in file order,
                                                ' so the same value written twice gives two entries.
                                                Dim i2 As Integer = sName2.Substring(Len("DefExceptions"))
                                                Try
                                                    INI_3_DefExceptions.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try
                                            ElseIf sName2.ToLower.StartsWith("EWSDefLocalToADAccount".ToLower) Then
                                                ' EWSDefLocalToADAccount is the last prefix tested.
                                                ' An attribute that matches no prefix in this chain,
                                                ' such as Foo1, passes through the If without error
                                                ' and is ignored.
                                                Dim i2 As Integer = sName2.Substring(Len("EWSDefLocalToADAccount"))
                                                Try
                                                    INI_EWSDefLocalToADAccount.Add(Convert.ToString(sValue))
                                                Catch ex As Exception

                                                End Try

                                            End If
                                    End Select
                            End Select
                        End While
                    End If
                Case XmlNodeType.Text
                    ' Text and comment nodes are only echoed to the console, and no setting
                    ' comes from them. Whitespace between elements is a separate node type and
                    ' is not echoed.
                    Console.WriteLine("Es folgt ein Text: " + oXmlReader.Value)
                ' Comments are echoed like text. An option element inside an XML comment is
                ' therefore printed to the console, but none of its attributes are read.
                Case XmlNodeType.Comment
                    Console.WriteLine("Es folgt ein Kommentar: " + oXmlReader.Value)
            End Select
        End While
        Finally
        ' Runs whether or not the read raised an exception, so the file is always closed.
        oXmlReader.Close()
        End Try
        ' This line and the migrations below are reached only when the read finishes without an
        ' exception. With IniVersion 4 both migrations run, with 5 only the mail-server one runs,
        ' and with 6 or higher neither runs.
        oXmlReader = Nothing

        ' Files at version 4 or lower keep accounts in three parallel arrays. Each slot is
        ' joined into one "account;signature;rfsignature" entry and appended after any
        ' AccountData entries. Example: AccountName1="Sales", SignatureName1="Std" and no
        ' SignatureRFName1 give "Sales;Std;".
        If INI_Version <= 4 Then
            ' The loop reads Length directly, so for version 4 or lower the account array must not
            ' be Nothing at this point. Because the arrays are not reset at the start, the loop
            ' covers every slot they hold now, including slots filled by an earlier call that this
            ' file did not overwrite.
            For i As Integer = 0 To INI_Version4_strAccountName.Length - 1
                ' Slots with an empty or unset account name are left out. Semicolons inside a
                ' value are not escaped, so they add fields to the entry.
                If String.IsNullOrEmpty(INI_Version4_strAccountName(i)) = False Then INI_3_DefAccountData.Add(INI_Version4_strAccountName(i) + ";" + INI_Version4_strSignatureName(i) + ";" + INI_Version4_strSignatureRFName(i))
            Next
        End If

        ' For version 5 or lower, the single mail-server options become one seven-field entry
        ' with "*" first, appended after any DefmyMailServers entries. Example:
        ' MailServer="mailhost", MailUser="svc" and the rest empty give "*;mailhost;svc;;;;".
        If INI_Version <= 5 AndAlso String.IsNullOrEmpty(INI_MailServer) = False Then
            ' Values are joined with ";" as written. A password or subject containing ";"
            ' shifts every later field.
            INI_3_DefmyMailServers.Add("*;" + INI_MailServer + ";" + INI_MailUser + ";" + INI_MailPass + ";" + INI_MailFrom + ";" + INI_MailTo + ";" + INI_MailSubject)
        End If
    End Sub
End Module
