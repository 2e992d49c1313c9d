Imports System.IO
Imports Independentsoft.Exchange
Imports System.Net
Imports GALVENO.MailPolicy.Core
Imports System.Xml
Imports SautinSoft.HtmlToRtf
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Keeps a single Independentsoft.Exchange Service connection to one service mailbox and uses that
''' mailbox's Contacts folder to store two kinds of records. The first kind is per-user contacts
''' whose plain-text body carries an encrypted XML copy of directory attributes. The second kind is
''' template and image files stored under synthetic addresses built from a type prefix, the file
''' name and a fixed domain suffix. Most methods that call the server run InitServiceMailbox lazily
''' when the Service is Nothing, so the settings passed to the constructor must be complete before
''' the first call. User data flows from the AD controller through xmlService_UserToXml and
''' CryptString into a contact body, and back through xmlService_GetXmlFromCryptedString,
''' EnCryptString and xmlService_XmlToUser. Every paged search reads 100 items per page and raises
''' BgwInfo after each page that is not the last.
''' </summary>
Public Class clsServiceMailbox
    ''' <summary>
    ''' Formatting.None makes xmlService_UserToXml emit the XML without indentation or line breaks,
    ''' so the record is one line of text before it is encrypted.
    ''' </summary>
    Private xmlFormattingExchange As Formatting = Formatting.None
    ''' <summary>
    ''' Written as the ServiceVersion attribute by xmlService_UserToXml, while xmlService_XmlToUser
    ''' compares against the literal "1.0". Changing this value without changing that check makes
    ''' every newly written record unreadable by this class.
    ''' </summary>
    Private xmlServiceVersion As String = "1.0"

    ''' <summary>
    ''' Progress signal for the paged searches, raised after each page that is not the last with the
    ''' offset the server returned for the next page and the total item count. For example, 250
    ''' matches give 100 of 250, then 200 of 250.
    ''' </summary>
    Public Event BgwInfo(ByVal IndexedPagingOffset As Integer, ByVal TotalItemsInView As Integer)
    ''' <summary>
    ''' Shared connection created once by InitServiceMailbox. Methods test it for Nothing to decide
    ''' whether to connect, so setting it back to Nothing makes the next call reconnect with the
    ''' current property values.
    ''' </summary>
    Public myServiceService As Service
    ''' <summary>
    ''' Built once from EWSMail in InitServiceMailbox; the lookup and template methods build their
    ''' own Mailbox from EWSMail on each call instead of reading this field.
    ''' </summary>
    Public myServiceMailbox As Mailbox
    ''' <summary>
    ''' Created lazily in SyncAD2ContactFromSpecDate and reused afterwards. xmlService_UserToXml
    ''' also calls it to resolve delegate entries.
    ''' </summary>
    Private myADcontroller As ewsADController

    ''' <summary>
    ''' Set by InitServiceMailbox to the full service URL at the moment the Service is first
    ''' created; later calls do not change it.
    ''' </summary>
    Private _CurrentServer As String
    Public Property CurrentServer() As String
        Get
            Return _CurrentServer
        End Get
        Set(ByVal value As String)
            _CurrentServer = value
        End Set
    End Property
    ''' <summary>
    ''' Host part of the service URL, without scheme or path; InitServiceMailbox adds both around
    ''' it.
    ''' </summary>
    Private _EWSServerUrl As String
    Public Property EWSServerUrl() As String
        Get
            Return _EWSServerUrl
        End Get
        Set(ByVal value As String)
            _EWSServerUrl = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the URL scheme in InitServiceMailbox: True gives https and False gives http.
    ''' </summary>
    Private _useSSL As Boolean = True
    Public Property UseSSL() As Boolean
        Get
            Return _useSSL
        End Get
        Set(ByVal value As Boolean)
            _useSSL = value
        End Set
    End Property
    ''' <summary>
    ''' Address of the service mailbox whose Contacts folder holds the user records and templates
    ''' handled here.
    ''' </summary>
    Private _EWSMail As String
    Public Property EWSMail() As String
        Get
            Return _EWSMail
        End Get
        Set(ByVal value As String)
            _EWSMail = value
        End Set
    End Property
    ''' <summary>
    ''' EWSUser, EWSPassword and EWSDomain form the NetworkCredential for the Service and are also
    ''' passed to the AD controller when SyncAD2ContactFromSpecDate creates it.
    ''' </summary>
    Private _EWSuser As String
    Public Property EWSUser() As String
        Get
            Return _EWSuser
        End Get
        Set(ByVal value As String)
            _EWSuser = value
        End Set
    End Property
    Private _EWSpassword As String
    Public Property EWSPassword() As String
        Get
            Return _EWSpassword
        End Get
        Set(ByVal value As String)
            _EWSpassword = value
        End Set
    End Property
    Private _EWSdomain As String
    Public Property EWSDomain() As String
        Get
            Return _EWSdomain
        End Get
        Set(ByVal value As String)
            _EWSdomain = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True and gates most of the verbose event-log output in this class; a few log
    ''' calls test DebugMode instead of this property.
    ''' </summary>
    Private _isDebugMode As Boolean = True
    Public Property IsDebugMode() As Boolean
        Get
            Return _isDebugMode
        End Get
        Set(ByVal value As Boolean)
            _isDebugMode = value
        End Set
    End Property
    ''' <summary>
    ''' -1 means the server version is detected from a probe request. Any value of 0 or more is cast
    ''' directly to RequestServerVersion and overrides detection, both in InitServiceMailbox and at
    ''' the end of HandleExchangeVersion.
    ''' </summary>
    Private _FixExchangeVersion As Int32 = -1
    Public Property FixExchangeVersion() As Integer
        Get
            Return _FixExchangeVersion
        End Get
        Set(ByVal value As Integer)
            _FixExchangeVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the settings. No connection is opened here; the first server call does that
    ''' through InitServiceMailbox.
    ''' </summary>
    Public Sub New(ByVal bDebugMode As Boolean, _
                ByVal sEWSServerUrl As String, _
                ByVal bUseSSL As Boolean, _
                ByVal sEWSMail As String, _
                ByVal sEWSUser As String, _
                ByVal sEWSpassword As String, _
                ByVal sEWSdomain As String, _
                ByVal iFixExVersion As Integer)

        Me.IsDebugMode = bDebugMode
        Me.EWSServerUrl = sEWSServerUrl
        Me.UseSSL = bUseSSL
        Me.EWSMail = sEWSMail
        Me.EWSUser = sEWSUser
        Me.EWSPassword = sEWSpassword
        Me.EWSDomain = sEWSdomain
        Me.FixExchangeVersion = iFixExVersion
    End Sub

#Region "Functions EWS"
    ''' <summary>
    ''' Resolves a login or display text against the directory and returns a User with name and
    ''' address. If a stored contact record with an ExchangeID exists for the resolved address, that
    ''' record is returned instead. Server and network errors are rethrown as a plain Exception
    ''' carrying only the message, so callers lose the original exception type.
    ''' </summary>
    Public Function GetGALUserBysAMAccountName(ByVal sMail As String) As User
        If myServiceService Is Nothing Then InitServiceMailbox()
        Dim tmpResult As User

        Dim tmpID As String = sMail

        ' When the text holds a bracketed part, only that part is searched, so "Display Name
        ' [login1]" becomes "login1". A "[" without a later "]" leaves tmpID empty, and the whole
        ' original text is searched instead.
        If (sMail.IndexOf("[") > -1) Then
            tmpID = sMail.Substring(sMail.IndexOf("[") + 1)
            If tmpID.IndexOf("]") > -1 Then tmpID = tmpID.Substring(0, tmpID.IndexOf("]")) Else tmpID = String.Empty
        Else
            tmpID = String.Empty
        End If

        If Not String.IsNullOrEmpty(tmpID) Then
            sMail = tmpID
        End If

        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName sMail: " & sMail)

        ' User1 starts with the search text as its login. If no mailbox resolution is found, it is
        ' returned with only that login set.
        Dim User1 As New User(sMail)
        Dim oResult As ResolveNamesResponse
        Dim i As Int32

        Try
            ' DirectoryOnly limits the lookup to the directory, so the mailbox's own contacts are
            ' not consulted here.
            oResult = myServiceService.ResolveNames(sMail, ResolveNamesSearchScope.DirectoryOnly)

            ' Each mailbox resolution overwrites User1's name and address, so with several matches
            ' the last one wins. Contact resolutions are only logged.
            For i = 0 To oResult.Resolutions.Count - 1

                Dim oResolution As Resolution = oResult.Resolutions.Item(i)

                If oResolution IsNot Nothing Then
                    If Not oResolution.Mailbox Is Nothing Then
                        Dim oMailbox As Mailbox = oResolution.Mailbox
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName 1 Name: " & oMailbox.Name)
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName 1 E-Mail: " & oMailbox.EmailAddress)

                        Dim strUserData(1) As String
                        strUserData(0) = oMailbox.Name
                        strUserData(1) = oMailbox.EmailAddress

                        WriteToEventLog(String.Format("FetchTheUser: {0}", User1.Login))

                        User1.DisplayName = strUserData(0)
                        User1.Mail = strUserData(1)
                        User1.DistinguishedName = User1.Mail
                        If Not String.IsNullOrEmpty(User1.DisplayName) Then
                            User1.OurDisplayName = User1.DisplayName.Trim
                        End If
                        ' OurDisplayName becomes the trimmed display name followed by the address
                        ' in square brackets. This is the same bracket form that the start of this
                        ' method can take apart again.
                        User1.OurDisplayName &= " [" & User1.Mail & "]"

                    End If
                    If Not oResolution.Contact Is Nothing Then
                        Dim oContact As Contact = oResolution.Contact
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName 2 Name: " & oContact.GivenName)
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName 2 E-Mail: " & oContact.Email1Address)
                    End If
                End If

            Next

            ' The stored contact record replaces the directory result only when it has an
            ' ExchangeID. Any failure in this lookup is logged, and the directory result is kept.
            Try
                Dim User2 As User = Service_Contact_Read(User1.Mail)
                If User2 IsNot Nothing Then
                    If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName User2 isNot nothing")
                    If Not String.IsNullOrEmpty(User2.ExchangeID) Then
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName Set User = User2")
                        User1 = User2
                    Else
                        If IsDebugMode Then WriteToEventLog("GetGALUserBysAMAccountName User2 no ExchangeID")
                    End If
                    User2.sAMAccountName = User2.Login
                End If
            Catch ex As Exception
                If IsDebugMode Then WriteToEventLog("ERROR GetGALUserBysAMAccountName: " & ex.ToString)
            End Try

            tmpResult = User1

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If IsDebugMode Then WriteToEventLog("SRE GetGALUserBysAMAccountName sMail: " & ex.ToString)
            Throw New Exception(ex.Message.ToString())
        Catch ex As WebException
            If IsDebugMode Then WriteToEventLog("WE GetGALUserBysAMAccountName sMail: " & ex.ToString)
            Throw New Exception(ex.Message.ToString())
        End Try

        Return tmpResult
    End Function
    ''' <summary>
    ''' Creates the Service and the service Mailbox only while they are still Nothing. Repeated
    ''' calls are therefore cheap, but later changes to URL, credentials or version settings are not
    ''' picked up. Returns True on success. Any failure is rethrown as a plain Exception whose
    ''' message is the full text of the original, including its stack trace.
    ''' </summary>
    Public Function InitServiceMailbox() As Boolean
        Try
            Dim NWCRED As New NetworkCredential(EWSUser, EWSPassword, EWSDomain)
            Dim strURL_Exchange As String = String.Empty

            ' The endpoint is the scheme chosen by UseSSL, then "://", then EWSServerUrl and the
            ' fixed path /ews/Exchange.asmx. EWSServerUrl must therefore hold just a host,
            ' optionally with a port, and no scheme or trailing slash.
            strURL_Exchange = CStr(IIf(UseSSL, "https", "http")) & "://" & EWSServerUrl & "/ews/Exchange.asmx"

            If IsDebugMode Then WriteToEventLog("InitServiceMailbox url1: " & strURL_Exchange)

            If myServiceService Is Nothing Then
                Me.CurrentServer = strURL_Exchange
                If IsDebugMode Then WriteToEventLog("InitServiceMailbox NWCRED 1 URL Exchange: " & strURL_Exchange)
                myServiceService = New Independentsoft.Exchange.Service(strURL_Exchange, NWCRED)

                ' A proxy is set when either the proxy server or the proxy protocol setting is
                ' non-empty. The proxy address is protocol and server joined without a separator,
                ' so the protocol setting must carry its own "://". With a port, the
                ' address-and-port constructor is used; without one, bypass-on-local is set to
                ' True. The proxy authenticates with the process's default credentials.
                If Not String.IsNullOrEmpty(INI_ProxyServer) Or Not String.IsNullOrEmpty(INI_ProxyProtocol) Then
                    Dim oProxy As System.Net.WebProxy = Nothing
                    If (Not String.IsNullOrEmpty(INI_ProxyPort)) Then
                        oProxy = New System.Net.WebProxy((INI_ProxyProtocol & INI_ProxyServer), Convert.ToInt32(INI_ProxyPort))
                    Else
                        oProxy = New System.Net.WebProxy((INI_ProxyProtocol & INI_ProxyServer), True)
                    End If
                    oProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                    If oProxy IsNot Nothing Then
                        Me.myServiceService.Proxy = oProxy
                    End If
                    If (DebugMode) = True Then
                        WriteToEventLog(String.Format("Setting proxy {0}:{1}", INI_ProxyProtocol, INI_ProxyServer), Application.ProductName, EventLogEntryType.Information, "Application")
                    End If
                End If

                Dim iExVersionMajor As Int32
                Dim iExVersionMinor As Int32
                Dim iExBuildNumberMajor As Int32
                Dim iExBuildNumberMinor As Int32

                ' A fixed version is cast straight to the enum, so an integer that is not a
                ' defined member is passed on unchecked.
                If Me.FixExchangeVersion > -1 Then
                    Dim iServerVersion As RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                    iServerVersion = CType(Me.FixExchangeVersion, RequestServerVersion)

                    If IsDebugMode Then WriteToEventLog(String.Format("FixExchangeVersion: {0} - {1}", Me.FixExchangeVersion, iServerVersion))

                    Me.myServiceService.RequestServerVersion = iServerVersion
                Else

                    If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Get restriction for Server-Version"))

                    ' Version detection sends a FindFolder under the Inbox, restricted to mail
                    ' folders, only to read the ServerVersionInfo returned with the response. The
                    ' folders themselves are ignored.
                    Dim folderClassContains As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)

                    If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Get restriction for Server-Version 1"))

                    Dim res As FindFolderResponse = myServiceService.FindFolder(StandardFolder.Inbox, folderClassContains)

                    If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Get restriction for Server-Version 2"))

                    ' If no response comes back, all four numbers stay 0, which
                    ' HandleExchangeVersion maps to Exchange2010_SP2.
                    If Not res Is Nothing Then
                        If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Get restriction for Server-Version 3"))

                        iExVersionMajor = res.ServerVersionInfo.MajorVersion
                        iExVersionMinor = res.ServerVersionInfo.MinorVersion
                        iExBuildNumberMajor = res.ServerVersionInfo.MajorBuildNumber
                        iExBuildNumberMinor = res.ServerVersionInfo.MinorBuildNumber

                        If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Major: {0} Minor: {1} MajorBuild: {2} MinorBuild {3}", iExVersionMajor, iExVersionMinor, iExBuildNumberMajor, iExBuildNumberMinor))
                    End If

                    If IsDebugMode Then WriteToEventLog(String.Format("InitServiceMailbox - Get restriction for Server-Version 4"))

                End If

                ' This line runs on both paths. With a fixed version the numbers are still 0, so
                ' HandleExchangeVersion first picks Exchange2010_SP2 and then replaces it with the
                ' fixed value at its end. The fixed value therefore wins either way.
                myServiceService.RequestServerVersion = HandleExchangeVersion(iExVersionMajor, iExVersionMinor, iExBuildNumberMajor, iExBuildNumberMinor)
            End If

            ' The Mailbox is checked separately from the Service, so it is also created on a call
            ' where the Service already existed.
            If myServiceMailbox Is Nothing Then
                If IsDebugMode Then WriteToEventLog("InitServiceMailbox servicemailbox set to: " & EWSMail)
                myServiceMailbox = New Mailbox(EWSMail)
            End If
            If IsDebugMode Then WriteToEventLog("Leave InitServiceMailbox - Return True " & Now)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Maps the version numbers reported by the server to the request version sent with later
    ''' calls. Major 0 gives Exchange2010_SP2 and 1 to 13 give Exchange2007_SP1. Major 14 is split
    ''' by minor 0, 1, or 2 and higher. For 15.0, build 847 or higher gives Exchange2013_SP1, while
    ''' build 775 gives Exchange2013. Major 15 with a minor above 0 gives Exchange2016. Any other
    ''' major, such as 16 or a negative number, gives Exchange2013_SP1.
    ''' </summary>
    Private Function HandleExchangeVersion(ByVal ExchangeversionMajor As Integer, ByVal ExchangeversionMinor As Integer, _
                                           ByVal ExchangeVersionMajorBuildNumber As Integer, ByVal ExchangeVersionMinorBuildNumber As Integer) As RequestServerVersion
        ' This default survives only when no case assigns a value, for example major 15 with a
        ' negative minor.
        Dim oResult As RequestServerVersion = RequestServerVersion.Exchange2007_SP1

        Try
            Select Case ExchangeversionMajor
                Case 0
                    If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 0")
                    oResult = RequestServerVersion.Exchange2010_SP2
                Case 1 To 13
                    If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 1 to 13")
                    oResult = RequestServerVersion.Exchange2007_SP1
                Case 14
                    If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 14")
                    Try
                        Select Case ExchangeversionMinor
                            Case 0
                                If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 14-0")
                                oResult = RequestServerVersion.Exchange2010
                            Case 1
                                If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 14-1")
                                oResult = RequestServerVersion.Exchange2010_SP1
                            Case 2
                                If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 14-2")
                                oResult = RequestServerVersion.Exchange2010_SP2
                            Case Else
                                If IsDebugMode Then WriteToEventLog("HandleExchangeVersion 14-ELSE")
                                oResult = RequestServerVersion.Exchange2010_SP2
                        End Select
                    Catch ex As Exception
                        If IsDebugMode Then WriteToEventLog("ERROR HandleExchangeVersion 14 ex:" & ex.Message)
                        oResult = RequestServerVersion.Exchange2010_SP2
                    End Try
                Case 15
                    Select Case ExchangeversionMinor
                        Case 0
                            Select Case ExchangeVersionMajorBuildNumber
                                Case Is >= 847
                                    If (DebugMode) = True Then
                                        WriteToEventLog("HandleExchangeVersion 15.0 >= 847: " & ExchangeVersionMajorBuildNumber, Application.ProductName, EventLogEntryType.Information, "Application")
                                    End If

                                    oResult = RequestServerVersion.Exchange2013_SP1

                                Case Else
                                    If (DebugMode) = True Then
                                        WriteToEventLog("HandleExchangeVersion 15.0 else: " & ExchangeVersionMajorBuildNumber, Application.ProductName, EventLogEntryType.Information, "Application")
                                    End If

                                    oResult = RequestServerVersion.Exchange2013
                            End Select
                        Case Is > 0
                            If (DebugMode) = True Then
                                WriteToEventLog("HandleExchangeVersion 15.1", Application.ProductName, EventLogEntryType.Information, "Application")
                            End If
                            oResult = RequestServerVersion.Exchange2016
                    End Select
                Case Else
                    If (DebugMode) = True Then
                        WriteToEventLog("HandleExchangeVersion ELSE", Application.ProductName, EventLogEntryType.Information, "Application")
                    End If

                    oResult = RequestServerVersion.Exchange2013_SP1
            End Select
        Catch ex As Exception
            If IsDebugMode Then WriteToEventLog("ERROR HandleExchangeVersion ex:" & ex.Message)
            oResult = RequestServerVersion.Exchange2010_SP2
        End Try

        ' A FixExchangeVersion of 0 or more overrides whatever was detected above. If that cast
        ' throws, the result falls back to Exchange2010_SP2.
        Try
            If FixExchangeVersion > -1 Then
                If IsDebugMode Then WriteToEventLog(String.Format("ServerVersion: {0}", oResult))
                oResult = CType(FixExchangeVersion, RequestServerVersion)

                If IsDebugMode Then WriteToEventLog(String.Format("Fixed to: {0}", oResult))
            End If
        Catch ex As Exception
            oResult = RequestServerVersion.Exchange2010_SP2
            If IsDebugMode Then WriteToEventLog(String.Format("ERROR in RequestServerVersion - Fixed to: {0}", myServiceService.RequestServerVersion))
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Looks up one user record among the contacts. Text containing "@" is matched against
    ''' Email1Address; anything else is matched against AssistantName, where Service_Contact_Create
    ''' stores the login. Each matching contact is fetched in full, and its body is turned into a
    ''' User whose ExchangeID is the contact's item id. With several matches the last one wins. With
    ''' none, or after a logged server or network error, Nothing is returned.
    ''' </summary>
    Public Function Service_Contact_Read(ByVal sUserMail As String) As User
        If myServiceService Is Nothing Then InitServiceMailbox()
        Dim oUser As User = Nothing

        Dim targetMailbox As New Mailbox(EWSMail)
        Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

        oUser = Nothing

        Try

            Dim res As FindItemResponse
            Dim restriction As IsEqualTo

            If sUserMail.IndexOf("@") > -1 Then
                restriction = New IsEqualTo(ContactPropertyPath.Email1Address, sUserMail)
            Else
                restriction = New IsEqualTo(ContactPropertyPath.AssistantName, sUserMail)
            End If

            res = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, restriction)

            For i As Integer = 0 To res.Items.Count - 1
                If TypeOf (res.Items(i)) Is Contact Then

                    Dim oConcat As Contact
                    oConcat = myServiceService.GetContact(res.Items(i).ItemId)
                    WriteToEventLog("GivenName = " + oConcat.GivenName)
                    WriteToEventLog("Surname = " + oConcat.Surname)
                    WriteToEventLog("CompanyName = " + oConcat.CompanyName)
                    WriteToEventLog("BusinessAddress = " + oConcat.BusinessAddress)
                    WriteToEventLog("BusinessPhone = " + oConcat.BusinessPhone)
                    WriteToEventLog("Email1DisplayName = " + oConcat.Email1DisplayName)
                    WriteToEventLog("Email1Address = " + oConcat.Email1Address)
                    WriteToEventLog("----------------------------------------------------------------")

                    ' xmlService_XmlToUser throws when the body is not a readable user record.
                    ' That exception is neither of the two types caught below, so it reaches the
                    ' caller.
                    oUser = xmlService_XmlToUser(oConcat.BodyPlainText)
                    oUser.ExchangeID = oConcat.ItemId.Id

                End If
            Next
            Return oUser

        Catch exc1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + exc1.Message)
        Catch exc As WebException
            WriteToEventLog("Error: " + exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Extracts and decrypts the payload written by xmlService_CreateCryptedString; any header text
    ''' before the marker is ignored. Returns String.Empty when the marker is missing or the length
    ''' check fails, so callers see empty text rather than an exception for those cases.
    ''' </summary>
    Public Function xmlService_GetXmlFromCryptedString(ByVal cryptedString As String) As String
        Dim tmpResult As String = String.Empty
        Try
            Dim rxCrypted As Regex
            Dim rxCryptedMatch As Match

            ' Group 1 is one character other than "}" followed by digits, which normally holds the
            ' full decimal length. Group 2 is at least one character up to the next "{". Base64
            ' text contains no braces, so group 2 ends exactly where "{oofItemEnd}" begins.
            rxCrypted = New Regex("\{oofItemStart:([^\}]\d*)\}([^{]+)", (RegexOptions.IgnoreCase Or RegexOptions.Singleline))

            rxCryptedMatch = rxCrypted.Match(cryptedString)

            If (rxCryptedMatch.Success) Then
                ' A length group that is not numeric makes Convert.ToInt32 throw a
                ' FormatException. The ArgumentException handler below does not catch that, so it
                ' reaches the caller.
                Dim tmp1 As Int32 = Convert.ToInt32(rxCryptedMatch.Groups(1).Value)
                Dim tmp2 As String = rxCryptedMatch.Groups(2).Value

                ' The stored length must equal the captured payload length. For example,
                ' "{oofItemStart:24}" must be followed by exactly 24 characters before the next
                ' "{". Any edit that changes the length yields an empty result instead of a
                ' decryption attempt.
                If tmp1 = tmp2.Length Then
                    Try
                        ' EnCryptString reverses CryptString. It logs and returns an empty string
                        ' on its own decryption failures rather than throwing.
                        tmpResult = EnCryptString(tmp2)

                    Catch ex As Exception
                        WriteToEventLog("Error: xmlServiceGetXmlFromCryptedString (RegEx) - crypted string could not get uncrypted.")
                        Throw New Exception(ex.Message.ToString())
                    End Try
                Else
                    WriteToEventLog("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Supposed length does not match length of crypted string. Seems like values have been changed.")
                End If
            Else
                WriteToEventLog("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Search Pattern ""{oofItemStart:123}xxx{oofItemEnd}"" not found.")
            End If
        Catch ex As ArgumentException
            WriteToEventLog("Error: xmlServiceGetXmlFromCryptedString (RegEx) - " & ex.Message)
            Throw New Exception(ex.Message.ToString())
        End Try

        Return tmpResult
    End Function
    ''' <summary>
    ''' Turns a stored contact body into a User by decrypting it, parsing the XML, and accepting
    ''' only a cioofUser root with ServiceVersion "1.0". The login from sAMAccountName seeds the
    ''' constructor. Every other field is read with the freshly constructed User's own value as
    ''' default, so a missing element keeps that value. Every failure, including an empty decryption
    ''' result, is logged and rethrown as a plain Exception with the message only.
    ''' </summary>
    Public Function xmlService_XmlToUser(ByVal xmlString As String) As User
        Dim User As User
        Dim xDoc As New XmlDocument
        'Xml Nodes
        Dim xNode As XmlNode
        Dim xNodes As XmlNodeList

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            xDoc.LoadXml(xmlString)
            ' A document without this attribute makes SelectSingleNode return Nothing, so reading
            ' .Value throws and control goes to the catch below.
            Dim xDocServiceVersion As String = xDoc.SelectSingleNode("/cioofUser/@ServiceVersion").Value
            If xDocServiceVersion = "1.0" Then

                Dim sLogin As String = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/sAMAccountName", "")
                User = New User(sLogin)
                With User
                    ' Body receives the decrypted XML, not the encrypted text stored on the
                    ' contact.
                    .Body = xmlString

                    .HideFromAddressLists = xmlService_ReadXmlSingleNodeInnerTextRBool(xDoc, "/cioofUser/msExchHideFromAddressLists", .HideFromAddressLists)
                    .DisplayName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/displayName", .DisplayName)
                    .Mail = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/mail", .Mail)
                    .AltRecipient = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/altRecipient", .AltRecipient)
                    .givenName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/givenName", .givenName)
                    .sn = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/sn", .sn)
                    .initials = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/initials", .initials)
                    .Description = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/description", .Description)
                    .PhysicalDeliveryOfficeName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/PhysicalDeliveryOfficeName", .PhysicalDeliveryOfficeName)
                    .TelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/telephoneNumber", .TelephoneNumber)
                    .otherTelephone = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherTelephone", .otherTelephone)
                    .MailNickName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/mailNickname", .MailNickName)
                    .wWWHomepage = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/wWWHomepage", .wWWHomepage)
                    .url = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/url", .url)
                    .streetAdress = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/streetAddress", .streetAdress)
                    .postOfficeBox = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/postOfficeBox", .postOfficeBox)
                    .l = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/l", .l)
                    .st = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/st", .st)
                    .postalCode = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/postalCode", .postalCode)
                    .CO = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/CO", .CO)
                    .UserPrincipalName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/UserPrincipalName", .UserPrincipalName)
                    .logonWorkstations = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/logonWorkstations", .logonWorkstations)
                    .profilePath = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/profilePath", .profilePath)
                    .scriptPath = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/scriptPath", .scriptPath)
                    .homeDirectory = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/homeDirectory", .homeDirectory)
                    .homeDrive = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/homeDrive", .homeDrive)
                    .homePhone = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/homePhone", .homePhone)
                    .otherHomePhone = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherHomePhone", .otherHomePhone)
                    .pager = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/pager", .pager)
                    .otherPager = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherPager", .otherPager)
                    .mobile = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/mobile", .mobile)
                    .otherMobile = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherMobile", .otherMobile)
                    .FacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/facsimileTelephoneNumber", .FacsimileTelephoneNumber)
                    .otherFacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherFacsimileTelephoneNumber", .otherFacsimileTelephoneNumber)
                    .ipPhone = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/ipPhone", .ipPhone)
                    .otherIpPhone = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/otherIpPhone", .otherIpPhone)
                    .info = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/info", .info)
                    .title = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/title", .title)
                    .department = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/department", .department)
                    .company = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/company", .company)
                    .manager = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/manager", .manager)
                    .DistinguishedName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/distinguishedName", .DistinguishedName)
                    .personalTitle = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/personalTitle", .personalTitle)
                    .extensionName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/extensionName", .extensionName)
                    .OurDisplayName = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/OurDisplayName", .OurDisplayName)

                    .DeliverAndRedirect = xmlService_ReadXmlSingleNodeInnerTextRBool(xDoc, "/cioofUser/deliverAndRedirect", .DeliverAndRedirect)
                    ' Custom attributes are stored as the elements extensionAttribute1 to
                    ' extensionAttribute15 and read into xData(1) to xData(15). Unlike the other
                    ' fields, a missing element yields an empty string rather than the current
                    ' value.
                    For i = 1 To 15
                        .xData(i) = xmlService_ReadXmlSingleNodeInnerTextRString(xDoc, "/cioofUser/extensionAttribute" & i.ToString, "")
                    Next

                    ' Each Group element holds a distinguished name, and only the value of its
                    ' first component is kept. For "CN=Sales,OU=Groups,DC=corp", the first "="
                    ' from index 1 is at 2 and the first "," is at 8, so Substring(3, 5) gives
                    ' "Sales". An entry without "=" is skipped.
                    .MemberOf.Clear()
                    xNodes = xDoc.SelectNodes("/cioofUser/memberOf/Group")
                    For Each xNode In xNodes
                        Dim sUserDistinguishedName As String = xNode.InnerText
                        Dim i1st As Integer = sUserDistinguishedName.IndexOf("=", 1)
                        Dim i2nd As Integer = sUserDistinguishedName.IndexOf(",", 1)
                        If (i1st <> -1) Then
                            Dim sGroupName As String = sUserDistinguishedName.Substring(i1st + 1, i2nd - i1st - 1)
                            .MemberOf.Add(sGroupName)
                        End If
                    Next

                    ' Delegate entries are taken as stored, which are the display names written by
                    ' xmlService_UserToXml, not distinguished names. Errors in this block are
                    ' ignored and leave the list as far as it was filled.
                    .delegateBL.Clear()
                    Try
                        xNodes = xDoc.SelectNodes("/cioofUser/msExchDelegateListBL/msExchDelegateUser")
                        For Each xNode In xNodes
                            .delegateBL.Add(xNode.InnerText)
                        Next
                    Catch ex1 As Exception
                    End Try

                End With
            Else
                Dim sErrorInfo As String = "Error: XmlToUser - Service Version unknown"
                WriteToEventLog(sErrorInfo)
                Throw New Exception(sErrorInfo)
            End If
        Catch ex As Exception
            WriteToEventLog("Error: XmlToUser - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
        Return User
    End Function
    ''' <summary>
    ''' Returns the inner text of the first node matching xPath, or defValue when no node matches or
    ''' the selection throws. Both fallback cases are logged with the XPath and the root element
    ''' name. A node that exists but is empty returns an empty string, not the default.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerTextRString(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As String) As String
        Try
            'Declaration von temporären Variablen
            Dim rootNode As XmlNode = xDoc.SelectSingleNode(xPath)
            If (Not rootNode Is Nothing) Then
                Return rootNode.InnerText
            Else
                WriteToEventLog("Error: xmlService_ReadXmlSingleNodeInnerTextRString - Node not found" & " -- XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName)
            End If
        Catch ex As Exception
            WriteToEventLog("Error: xmlService_ReadXmlSingleNodeInnerTextRString - Error reading XML Node" & " -- XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName & " -- " & ex.Message)
        End Try
        Return defValue
    End Function
    ''' <summary>
    ''' Unlike the string reader, a node that exists but is empty or not parseable yields False
    ''' rather than defValue. Only a missing node or a failed selection returns defValue.
    ''' Convert.ToBoolean accepts "True" and "False" in any letter case, which matches what
    ''' Boolean.ToString writes in xmlService_UserToXml.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerTextRBool(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As Boolean) As Boolean
        Try
            'Declaration von temporären Variablen
            Dim rootNode As XmlNode = xDoc.SelectSingleNode(xPath)
            If (Not rootNode Is Nothing) Then
                Dim tmpString As String = rootNode.InnerText
                If (String.IsNullOrEmpty(tmpString)) Then
                    Return False
                Else
                    Try
                        Return Convert.ToBoolean(tmpString)
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Else
                WriteToEventLog("Error: xmlService_ReadXmlSingleNodeInnerTextRBool - Node not found" & " -- XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName)
            End If
        Catch ex As Exception
            WriteToEventLog("Error: xmlService_ReadXmlSingleNodeInnerTextRBool - Error reading XML Node" & " -- XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName & " -- " & ex.Message)
        End Try
        Return defValue
    End Function

    ''' <summary>
    ''' Pushes directory users into contact records. Users changed since fromDate are read, either
    ''' all of them or only members of sGroupName. Each user accepted by
    ''' CheckForAddUserWithoutExtensionAttribut is written by Service_Contact_Create. An error for a
    ''' single user is logged and the loop continues, so True is returned even if some users failed.
    ''' False means an error outside the loop, such as reading the user list. ReadDelegateBL is
    ''' switched on for the run and back off on both exits.
    ''' </summary>
    Public Function SyncAD2ContactFromSpecDate(ByVal sAdController As String, ByVal fromDate As DateTime, ByVal sGroupName As String) As Boolean
        If myServiceService Is Nothing Then InitServiceMailbox()
        Try
            ' The controller is created on the first sync with the connection's domain, user and
            ' password and the given domain controller. Later calls reuse it even when
            ' sAdController differs.
            If myADcontroller Is Nothing Then
                myADcontroller = New ewsADController(EWSDomain, EWSUser, EWSPassword, sAdController, "")
            End If

            Dim iSyncUserCount2 As Int32 = 0

            WriteToEventLog(String.Format("SyncAD2ContactFromSpecDate Read all-users: {0}", fromDate.ToString))
            Dim dtLastCheck As DateTime = fromDate

            ' Switched on so the loaded users carry their delegate lists, which
            ' xmlService_UserToXml writes into each record.
            myADcontroller.ReadDelegateBL = True
            Dim Users2 As New List(Of User)
            If String.IsNullOrEmpty(sGroupName) Then
                Users2 = myADcontroller.GetAllWhenChangedUsers(dtLastCheck)
            Else
                Users2 = myADcontroller.GetGroupMembersUsers(dtLastCheck, sGroupName)
            End If

            WriteToEventLog(String.Format("SyncAD2ContactFromSpecDate Found {0} users for group {1}", Users2.Count, sGroupName))

            For Each oUser2 In Users2
                Try
                    iSyncUserCount2 = iSyncUserCount2 + 1

                    Dim bIsValidUser As Boolean = myADcontroller.CheckForAddUserWithoutExtensionAttribut(oUser2)
                    If bIsValidUser Then
                        ' Progress goes to status slot 2 of the splash screen. It is in German
                        ' when the start-up language starts with "de", for example "3 von 40", and
                        ' otherwise "3 from 40". The counter also includes users that are then
                        ' rejected.
                        If modVar.INI_StartUpLanguage.StartsWith("de", StringComparison.InvariantCultureIgnoreCase) Then
                            Splasher.Status(2) = iSyncUserCount2.ToString & " von " & Users2.Count
                        Else
                            Splasher.Status(2) = iSyncUserCount2.ToString & " from " & Users2.Count
                        End If

                        ' Processes pending window messages so the splash screen repaints during
                        ' this long loop.
                        Application.DoEvents()

                        Try
                            Call Service_Contact_Create(oUser2)
                        Catch ex As Exception
                            WriteToEventLog(String.Format("ERROR in SyncAD2ContactFromSpecDate User {0}: {1}", oUser2.Login, ex.ToString))
                        End Try
                        ' Logged after the attempt whether or not Service_Contact_Create
                        ' succeeded. A failure shows up as the ERROR entry written just before.
                        WriteToEventLog(String.Format("User {0} added", oUser2.Login))
                    Else
                        WriteToEventLog(String.Format("User {0} not added", oUser2.Login))
                    End If

                Catch ex As Exception
                    WriteToEventLog(String.Format("ERROR in SyncAD2ContactFromSpecDate User {0}: {1}", oUser2.Login, ex.ToString))
                End Try
            Next

            WriteToEventLog(String.Format("SyncAD2ContactFromSpecDate Read all-users done: {0}", Now.ToString))
            myADcontroller.ReadDelegateBL = False

            Return True

        Catch ex As Exception
            WriteToEventLog(String.Format("ERROR in SyncAD2ContactFromSpecDate: {0}", ex.ToString))

            myADcontroller.ReadDelegateBL = False

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates or updates the contact record for one user, keyed by its mail address in
    ''' Email1Address. If a contact exists, nine mapped fields are each compared and, when they
    ''' differ, written with their own UpdateItem call. The body is rewritten only when its
    ''' decrypted XML differs. Otherwise a new contact is created with all fields and the encrypted
    ''' body. Returns True on both paths; server and network errors are rethrown as plain
    ''' Exceptions.
    ''' </summary>
    Public Function Service_Contact_Create(ByVal user As User) As Boolean
        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim targetMailbox As New Mailbox(EWSMail)
            Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            Dim restriction1 As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, user.Mail)

            Dim iStart As Integer = 0
            Dim oLogUser As Contact = Nothing

            'Loop til folder is complete done
            Do
                ' Pages of 100 start at iStart, and the loop ends when the offset returned by the
                ' server reaches the total. For example, 250 matches are read at offsets 0, 100
                ' and 200, and the third response returns 250.
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)

                Dim res1 As FindItemResponse

                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, restriction1, oPage)
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        ' Each matching contact on each page overwrites oLogUser, so with
                        ' duplicate records only the last one found is updated.
                        oLogUser = myServiceService.GetContact(res1.Items(i1).ItemId)
                    End If
                Next
                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    iStart = res1.IndexedPagingOffset
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop

            ' Built before the branch so the update and create paths use the same encrypted body.
            ' Delegate entries in it are resolved through the AD controller; see
            ' xmlService_UserToXml.
            Dim sUserXML As String = xmlService_UserToXml(user)

            If oLogUser IsNot Nothing Then
                WriteToEventLog("GivenName = " + oLogUser.GivenName)
                WriteToEventLog("Surname = " + oLogUser.Surname)
                WriteToEventLog("Email1Address = " + oLogUser.Email1Address)
                WriteToEventLog("----------------------------------------------------------------")

                ' Each of the following blocks compares one field of the current server copy with
                ' the user value. VB string comparison treats Nothing and an empty string as
                ' equal, so an empty user value does not trigger an update against a field the
                ' contact lacks.
                If oLogUser.Email1Address <> user.Mail Then
                    Try
                        WriteToEventLog("propEmail1Address must be updated")

                        Dim propEmail1Address As [Property] = New [Property](ContactPropertyPath.Email1Address, user.Mail)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propEmail1Address)

                        ' Each update waits half a second and then re-reads the contact, so the
                        ' next comparison sees the server's state. A user needing all nine field
                        ' updates plus the body costs at least five seconds here.
                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.Subject <> user.Mail Then
                    Try
                        WriteToEventLog("propSubject must be updated")

                        Dim propSubject As [Property] = New [Property](ItemPropertyPath.Subject, user.Mail)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propSubject)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.GivenName <> user.givenName Then
                    Try
                        WriteToEventLog("propGivenName must be updated")

                        Dim propGivenName As [Property] = New [Property](ContactPropertyPath.GivenName, user.givenName)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propGivenName)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.Surname <> user.sn Then
                    Try
                        WriteToEventLog("propSurname must be updated")

                        Dim propSurname As [Property] = New [Property](ContactPropertyPath.Surname, user.sn)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propSurname)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.AssistantName <> user.Login Then
                    Try
                        WriteToEventLog("propAssistantName must be updated")

                        Dim propAssistantName As [Property] = New [Property](ContactPropertyPath.AssistantName, user.Login)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propAssistantName)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.CompanyName <> user.company Then
                    Try
                        WriteToEventLog("propCompanyName must be updated")

                        Dim propCompanyName As [Property] = New [Property](ContactPropertyPath.CompanyName, user.company)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propCompanyName)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.BusinessPhone <> user.TelephoneNumber Then
                    Try
                        WriteToEventLog("propBusinessPhone must be updated")

                        Dim propBusinessPhone As [Property] = New [Property](ContactPropertyPath.BusinessPhone, user.TelephoneNumber)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propBusinessPhone)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.Email1DisplayName <> user.DisplayName Then
                    Try
                        WriteToEventLog("propEmail1DisplayName must be updated")

                        Dim propEmail1DisplayName As [Property] = New [Property](ContactPropertyPath.Email1DisplayName, user.DisplayName)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propEmail1DisplayName)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                If oLogUser.Email1DisplayAs <> user.DisplayName Then
                    Try
                        WriteToEventLog("propEmail1DisplayAs must be updated")

                        Dim propEmail1DisplayAs As [Property] = New [Property](ContactPropertyPath.Email1DisplayAs, user.DisplayName)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propEmail1DisplayAs)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                ' Compares decrypted XML rather than the stored text because CryptString draws a
                ' new random IV each time, so two encryptions of identical XML never match as
                ' Base64. If the stored body cannot be decrypted, oldXMLValue is empty and the
                ' body is rewritten.
                Dim oldXMLValue As String = xmlService_GetXmlFromCryptedString(oLogUser.BodyPlainText)
                Dim newXMLValue As String = xmlService_GetXmlFromCryptedString(sUserXML)
                If oldXMLValue <> newXMLValue Then
                    Try
                        WriteToEventLog("propBody must be updated")

                        Dim propBody As [Property] = New [Property](ItemPropertyPath.BodyPlainText, sUserXML)
                        Dim itemId As ItemId = myServiceService.UpdateItem(oLogUser.ItemId, propBody)

                        Threading.Thread.Sleep(500)

                        oLogUser = myServiceService.GetContact(oLogUser.ItemId)
                    Catch ex1 As Independentsoft.Exchange.ServiceRequestException
                        WriteToEventLog("Error SRE: " + ex1.Message)
                        Throw New Exception(ex1.Message.ToString())
                    Catch exc As WebException
                        WriteToEventLog("Error: " + exc.Message)
                        Throw New Exception(exc.Message.ToString())
                    End Try
                End If

                Return True
            Else
                Dim exContact As New Contact
                exContact.Email1Address = user.Mail
                exContact.Subject = user.Mail
                exContact.GivenName = user.givenName
                exContact.Surname = user.sn
                exContact.AssistantName = user.Login
                ' New contacts file as first name, then last name. AssistantName holds the login,
                ' which is what lets Service_Contact_Read find the record by login.
                exContact.FileAsMapping = FileAsMapping.FirstNameLastName
                exContact.CompanyName = user.company
                exContact.BusinessPhone = user.TelephoneNumber
                exContact.Email1DisplayName = user.DisplayName
                exContact.Email1DisplayAs = user.DisplayName
                exContact.Email1Type = "SMTP"
                exContact.Body = New Body(sUserXML)
                exContact.Body.Type = BodyType.Plain

                Dim itemId As ItemId = myServiceService.CreateItem(exContact, folderId1)

                Return True
            End If

        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch exc As WebException
            WriteToEventLog("Error: " + exc.Message)
            Throw New Exception(exc.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Serializes a User into cioofUser XML using the element names that xmlService_XmlToUser
    ''' reads, and returns it already wrapped and encrypted by xmlService_CreateCryptedString.
    ''' Boolean fields are written with ToString, that is "True" or "False". Any failure is logged
    ''' and rethrown as a plain Exception with the message only.
    ''' </summary>
    Public Function xmlService_UserToXml(ByVal User As User) As String
        Dim xUserToString As String
        Dim strWriter As New StringWriter
        Dim xtWriter As XmlTextWriter

        Try
            xtWriter = New XmlTextWriter(strWriter)
            With xtWriter
                .Formatting = xmlFormattingExchange

                .WriteStartDocument()

                .WriteStartElement("cioofUser")

                .WriteAttributeString("ServiceVersion", xmlServiceVersion)

                .WriteElementString("sAMAccountName", User.Login)
                .WriteElementString("msExchHideFromAddressLists", User.HideFromAddressLists.ToString)
                .WriteElementString("displayName", User.DisplayName)
                .WriteElementString("mail", User.Mail)
                .WriteElementString("altRecipient", User.AltRecipient)
                .WriteElementString("givenName", User.givenName)
                .WriteElementString("sn", User.sn)
                .WriteElementString("initials", User.initials)
                .WriteElementString("description", User.Description)
                .WriteElementString("PhysicalDeliveryOfficeName", User.PhysicalDeliveryOfficeName)
                .WriteElementString("telephoneNumber", User.TelephoneNumber)
                .WriteElementString("otherTelephone", User.otherTelephone)
                .WriteElementString("mailNickname", User.MailNickName)
                .WriteElementString("wWWHomepage", User.wWWHomepage)
                .WriteElementString("url", User.url)
                .WriteElementString("streetAddress", User.streetAdress)
                .WriteElementString("postOfficeBox", User.postOfficeBox)
                .WriteElementString("l", User.l)
                .WriteElementString("st", User.st)
                .WriteElementString("postalCode", User.postalCode)
                .WriteElementString("CO", User.CO)
                .WriteElementString("UserPrincipalName", User.UserPrincipalName)
                .WriteElementString("logonWorkstations", User.logonWorkstations)
                .WriteElementString("profilePath", User.profilePath)
                .WriteElementString("scriptPath", User.scriptPath)
                .WriteElementString("homeDirectory", User.homeDirectory)
                .WriteElementString("homeDrive", User.homeDrive)
                .WriteElementString("homePhone", User.homePhone)
                .WriteElementString("otherHomePhone", User.otherHomePhone)
                .WriteElementString("pager", User.pager)
                .WriteElementString("otherPager", User.otherPager)
                .WriteElementString("mobile", User.mobile)
                .WriteElementString("otherMobile", User.otherMobile)
                .WriteElementString("facsimileTelephoneNumber", User.FacsimileTelephoneNumber)
                .WriteElementString("otherFacsimileTelephoneNumber", User.otherFacsimileTelephoneNumber)
                .WriteElementString("ipPhone", User.ipPhone)
                .WriteElementString("otherIpPhone", User.otherIpPhone)
                .WriteElementString("info", User.info)
                .WriteElementString("title", User.title)
                .WriteElementString("department", User.department)
                .WriteElementString("company", User.company)
                .WriteElementString("manager", User.manager)
                .WriteElementString("distinguishedName", User.DistinguishedName)
                .WriteElementString("personalTitle", User.personalTitle)
                .WriteElementString("extensionName", User.extensionName)
                .WriteElementString("OurDisplayName", User.OurDisplayName)

                .WriteElementString("deliverAndRedirect", User.DeliverAndRedirect.ToString)
                ' Writes xData(1) to xData(15), so the User's xData array must reach index 15.
                For i = 1 To 15
                    .WriteElementString("extensionAttribute" & i.ToString, User.xData(i))
                Next

                .WriteStartElement("memberOf")
                For i As Integer = 0 To User.MemberOf.Count - 1
                    .WriteElementString("Group", User.MemberOf.Item(i))
                Next
                .WriteEndElement()

                ' Each delegate distinguished name is looked up through the AD controller and
                ' written as that user's OurDisplayName, but only when the user has a mail
                ' address. ReadDelegateBL is off during each lookup and set on again after a
                ' successful one. If no controller exists yet, or the lookup throws, the entry is
                ' logged and left out.
                .WriteStartElement("msExchDelegateListBL")
                For i As Integer = 0 To User.delegateBL.Count - 1
                    Try
                        myADcontroller.ReadDelegateBL = False
                        Dim oUser As User = myADcontroller.GetUserByDistinguishedName(User.delegateBL.Item(i))
                        myADcontroller.ReadDelegateBL = True
                        If Not String.IsNullOrEmpty(oUser.Mail) Then
                            .WriteElementString("msExchDelegateUser", oUser.OurDisplayName)
                        End If
                    Catch ex As Exception
                        WriteToEventLog(User.delegateBL.Item(i) & " User.delegateBL Ex: " & ex.Message)
                    End Try
                Next
                .WriteEndElement()

                .WriteEndElement()
                .Flush()

                xUserToString = strWriter.ToString

                xUserToString = xmlService_CreateCryptedString(xUserToString)

            End With
            Return xUserToString

        Catch ex As Exception
            WriteToEventLog("Error: UserToXml - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Wraps the encrypted text in the form that xmlService_GetXmlFromCryptedString expects: a
    ''' fixed warning line, CRLF, then "{oofItemStart:N}payload{oofItemEnd}", where N is the Base64
    ''' length. For example, a 172-character payload gives "{oofItemStart:172}". The doubled braces
    ''' in the format string produce literal braces.
    ''' </summary>
    Private Function xmlService_CreateCryptedString(ByVal xmlString As String) As String
        Dim tmpString As String = String.Empty
        Dim cryptedString As String

        Try
            cryptedString = CryptString(xmlString)

            tmpString = "GALVENO-Out-of-Office Manager Service Element - - - DO NOT CHANGE!!" & vbCrLf
            tmpString &= String.Format("{{oofItemStart:{0}}}{1}{{oofItemEnd}}", cryptedString.Length.ToString, cryptedString)

        Catch ex As Exception
            WriteToEventLog("Error: xmlServiceCreateCryptedString - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try

        Return tmpString
    End Function
    ''' <summary>
    ''' Reverses CryptString by Base64-decoding the text, taking the first 16 bytes as the IV, and
    ''' decrypting the rest with the key shared with CryptString. That key is the MD5 hash of a
    ''' fixed string, whose 16 bytes make a 128-bit key. Empty input, bad Base64, a wrong key or
    ''' corrupt data all give an empty string after a log entry; nothing is thrown.
    ''' </summary>
    Public Function EnCryptString(ByVal sCrypted As String) As String
        Dim sResult As String = String.Empty

        If sCrypted <> String.Empty Then
            Try
                Dim sCryptoProvider As New System.Security.Cryptography.RijndaelManaged
                Dim blockSize As Integer = 16
                'Set Key 
                Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim keyHash() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("cioof"))
                md5.Clear()

                'CryptedStructure zerlegen
                Dim arrCrypted() As Byte = System.Convert.FromBase64String(sCrypted)
                Dim msDecrypt As New System.IO.MemoryStream(arrCrypted)
                Dim iVector(15) As Byte 'array to read out the CryptoStream.IV from memorystream
                msDecrypt.Read(iVector, 0, blockSize)

                ' Set Crypto-Object 
                sCryptoProvider.IV = iVector
                sCryptoProvider.Key = keyHash

                ' Set CryptoStream-Objekte 
                Dim csDecrypted As New System.Security.Cryptography.CryptoStream(msDecrypt, sCryptoProvider.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)

                ' The buffer is one byte longer than the ciphertext, because a VB array bound is
                ' the last index. Padded ciphertext is never shorter than its plaintext, so the
                ' buffer is large enough, and only the iAnzahlDecrypted bytes actually read are
                ' decoded.
                Dim arrCleartext(CType(msDecrypt.Length - blockSize, Int32)) As Byte
                Dim iAnzahlDecrypted As Integer = csDecrypted.Read(arrCleartext, 0, arrCleartext.Length)
                sResult = System.Text.Encoding.UTF8.GetString(arrCleartext, 0, iAnzahlDecrypted)

                csDecrypted.Close()
                sCryptoProvider.Clear()
            Catch ex As Exception
                WriteToEventLog("MBox PassWord_EnCrypt")
            End Try
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Encrypts UTF-8 text with RijndaelManaged in its default CBC mode with PKCS7 padding, using
    ''' the MD5-derived key shared with EnCryptString and a new random IV per call. The output is
    ''' Base64 of the IV followed by the ciphertext. For example, 100 bytes of text pad to 112, plus
    ''' 16 IV bytes gives 128 bytes, which is 172 Base64 characters.
    ''' </summary>
    Public Function CryptString(ByVal sEnCrypted As String) As String
        Dim sResult As String = ""

        Dim sCryptoProvider As New System.Security.Cryptography.RijndaelManaged

        ' Compute MD5 hash from password 
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim keyHash() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("cioof"))
        md5.Clear()

        ' Set Crypto-Object 
        sCryptoProvider.Key = keyHash
        sCryptoProvider.GenerateIV() 'create a new initialization vector to increase security 
        Dim iVector() As Byte = sCryptoProvider.IV

        ' Set CryptoStream-Objekte 
        Dim msEncrypt As New System.IO.MemoryStream
        ' The IV must come first because EnCryptString reads exactly the first 16 bytes back as
        ' the IV.
        msEncrypt.Write(iVector, 0, iVector.Length) 'the generated iVector will be added into the MemoryStream - important for decryption 

        Dim csEncrypted As New System.Security.Cryptography.CryptoStream(msEncrypt, sCryptoProvider.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        Dim cleartextByte() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sEnCrypted)
        csEncrypted.Write(cleartextByte, 0, cleartextByte.Length) 'encrypt from message 
        ' FlushFinalBlock writes the padded last block; without it, ToArray below would be missing
        ' the end of the ciphertext.
        csEncrypted.FlushFinalBlock()

        Dim cryptedByte() As Byte = msEncrypt.ToArray
        sResult = System.Convert.ToBase64String(cryptedByte)

        csEncrypted.Close()
        sCryptoProvider.Clear()

        Return sResult
    End Function

    'Content and Image
    Public Function Service_Template_Upload_All(ByVal sPath As String) As Boolean
        ' Replaces the whole template store with the contents of sPath. Stored setting files,
        ' master templates and master images are deleted first. Text templates and images from the
        ' folder and its subfolders are then uploaded, followed by a file list and, last, an
        ' upload marker. A missing folder shows a message box and returns False. Other exceptions
        ' are logged only in debug mode and return False, possibly after the store was already
        ' emptied.
        Try
            If IsDebugMode Then WriteToEventLog("UploadTemplates: " & sPath)
            Dim strPath As String = sPath
            Dim sContent As String = String.Empty

            If Directory.Exists(strPath) Then
                ' The two settings files are copied into the template folder first, overwriting
                ' copies there, so the *.xml pass below uploads them as master templates too.
                File.Copy(Path.Combine(Settings.SettingsPath, "settings.xml"), Path.Combine(sPath, "settings.xml"), True)
                File.Copy(Path.Combine(Settings.SettingsPath, "GALVENO-Sign.xml"), Path.Combine(sPath, "GALVENO-Sign.xml"), True)

                Call Service_Template_Delete_All("_ci-mail-policy-settingfile_")
                Call Service_Template_Delete_All("_ci-mail-policy-mastertemplate_")
                Call Service_Template_Delete_All("_ci-mail-policy_masterimage_")

                Dim dir As New DirectoryInfo(strPath)
                Dim aFile As FileInfo
                Dim aList As New List(Of String)

                ''#####################################################################
                ': HTM
                For Each aFile In dir.GetFiles("*.htm")
                    sContent = OpenFile(aFile.FullName)
                    ' Each list entry is the file name, a semicolon and the UTC last-write time in
                    ' the form day.month.year hour:minute:second, each part zero-padded, as
                    ' "name;DD.MM.YYYY hh:mm:ss".
                    aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))
                    Call Service_Template_Create("_ci-mail-policy-mastertemplate_", aFile.Name, sContent)
                Next
                ''#####################################################################
                ': RTF
                For Each aFile In dir.GetFiles("*.rtf")
                    sContent = OpenFile(aFile.FullName)
                    aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))
                    Call Service_Template_Create("_ci-mail-policy-mastertemplate_", aFile.Name, sContent)
                Next
                ''#####################################################################
                ': TXT
                For Each aFile In dir.GetFiles("*.txt")
                    sContent = OpenFile(aFile.FullName)
                    aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))
                    Call Service_Template_Create("_ci-mail-policy-mastertemplate_", aFile.Name, sContent)
                Next
                ''#####################################################################
                ': XML OW-toolbar
                For Each aFile In dir.GetFiles("*.xml")
                    ' Two kinds of XML names are skipped: the named library documentation file and
                    ' any file starting with "uxml_". Every other XML file is stored as a master
                    ' template.
                    If aFile.Name.ToLower = "newtonsoft.json.xml" Then Continue For
                    If aFile.Name.ToLower.StartsWith("uxml_") Then Continue For

                    aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))

                    sContent = OpenFile(aFile.FullName)
                    Call Service_Template_Create("_ci-mail-policy-mastertemplate_", aFile.Name, sContent)

                Next
                ''#####################################################################
                ': Picture
                For j As Integer = 0 To 3
                    ' Four passes, one per image extension, each calling GetFiles with its own
                    ' pattern.
                    Dim sPolicyType As String = "*.gif"
                    Select Case j
                        Case 0 : sPolicyType = "*.gif"
                        Case 1 : sPolicyType = "*.jpg"
                        Case 2 : sPolicyType = "*.png"
                        Case 3 : sPolicyType = "*.emf"
                    End Select
                    For Each aFile In dir.GetFiles(sPolicyType)
                        Try
                            ' Files that cannot be loaded as images throw here and are logged and
                            ' skipped. The others are re-encoded by ImageToBase64 in the format
                            ' their extension names.
                            Using oImageIn As System.Drawing.Image = System.Drawing.Image.FromFile(aFile.FullName)
                            WriteToEventLog(aFile.FullName)

                            Dim sImage As String = String.Empty

                            Select Case aFile.Extension.ToLower
                                Case ".gif"
                                    sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Gif)
                                Case ".jpg"
                                    sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Jpeg)
                                Case ".png"
                                    sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Png)
                                Case ".emf"
                                    sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Emf)
                            End Select

                            If Not (String.IsNullOrEmpty(sImage)) Then
                                ' Stored names are relative to sPath with forward slashes. For
                                ' example, sPath "C:\T" and file "C:\T\img\a.png" give
                                ' "img/a.png". Service_Template_Create only strips up to the last
                                ' backslash, so the subfolder part survives in the stored name.
                                Dim sFileName As String = aFile.FullName.Substring(strPath.Length).Replace("\", "/").TrimStart("/"c)
                                aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))
                                Call Service_Template_Create("_ci-mail-policy_masterimage_", sFileName, sImage)
                            End If
                            End Using
                        Catch ex As Exception
                            WriteToEventLog("ERROR in Picture: " & aFile.FullName)
                        End Try
                    Next
                Next
                ''#####################################################################
                ': Subdir
                Dim aSubDir As DirectoryInfo
                ' Only direct subfolders are read, not deeper ones, and "__ews-mode" and .db files
                ' are skipped. Every other file is tried as an image, and non-image files fail in
                ' Image.FromFile and are logged.
                For Each aSubDir In dir.GetDirectories
                    Try
                        WriteToEventLog(aSubDir.Name)

                        If aSubDir.Name.ToLower = "__ews-mode" Then Continue For

                        For Each aFile In aSubDir.GetFiles
                            Try
                                If aFile.Extension.ToLower = ".db" Then Continue For

                                Using oImageIn As System.Drawing.Image = System.Drawing.Image.FromFile(aFile.FullName)
                                WriteToEventLog(aFile.FullName)

                                Dim sImage As String = String.Empty

                                Select Case aFile.Extension.ToLower
                                    Case ".gif"
                                        sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Gif)
                                    Case ".jpg"
                                        sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    Case ".png"
                                        sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Png)
                                    Case ".emf"
                                        sImage = ImageToBase64(oImageIn, System.Drawing.Imaging.ImageFormat.Emf)
                                End Select

                                If Not (String.IsNullOrEmpty(sImage)) Then
                                    Dim sFileName As String = aFile.FullName.Substring(strPath.Length).Replace("\", "/").TrimStart("/"c)
                                    aList.Add(aFile.Name & ";" & aFile.LastWriteTimeUtc.Day.ToString("00") & "." & aFile.LastWriteTimeUtc.Month.ToString("00") & "." & aFile.LastWriteTimeUtc.Year.ToString("0000") & " " & aFile.LastWriteTimeUtc.Hour.ToString("00") & ":" & aFile.LastWriteTimeUtc.Minute.ToString("00") & ":" & aFile.LastWriteTimeUtc.Second.ToString("00"))
                                    Call Service_Template_Create("_ci-mail-policy_masterimage_", sFileName, sImage)
                                End If
                                End Using
                            Catch ex1 As Exception
                                WriteToEventLog("ERROR in Picture: " & aFile.FullName)
                            End Try
                        Next
                    Catch ex As Exception
                        WriteToEventLog("ERROR in Picture Upload" & ex.Message)
                    End Try
                Next
                ' The list is joined with Environment.NewLine and stored as a setting file. The
                ' marker naming the uploading machine follows it.
                Dim sFileList As String = String.Empty
                For j As Integer = 0 To aList.Count - 1
                    sFileList &= aList.Item(j) & System.Environment.NewLine
                Next
                Call Service_Template_Create("_ci-mail-policy-settingfile_", "__ewsfilelist.txt", sFileList)

                sContent = "upload:" & System.Environment.MachineName
                Call Service_Template_Create("_ci-mail-policy-settingfile_", "__uploadcomplete.txt", sContent)

                Return True
            Else
                MessageBox.Show("Templatepath not exist: " & strPath, "ERROR/FEHLER", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        Catch ex As Exception
            If IsDebugMode Then WriteToEventLog("ERROR Exception in Delete DEBUG-Files: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires InitServiceMailbox to have run, since it uses the Service directly. Looks for the
    ''' first folder returned for the Inbox whose display name equals the fixed folder name,
    ''' ignoring case. Messages there whose subject contains the fixed executable name have every
    ''' file attachment saved into the application start-up folder, replacing files of the same
    ''' name. Returns True only if an attachment with the fixed archive name was written.
    ''' </summary>
    Public Function DownloadExe() As Boolean
        Dim oResult As Boolean = False

        Dim oFindFolder As FindFolderResponse = myServiceService.FindFolder(StandardFolder.Inbox)

        Dim foundFolder As Boolean = False
        Dim foundFolderId As FolderId = Nothing
        Dim foundItems As FindItemResponse = Nothing

        Dim sFolderName As String = "GALVENO-Sign"
        Dim sEXE_Name As String = "GALVENO-Sign.exe"

        Dim foundAppointment As Message = Nothing

        For i As Integer = 0 To oFindFolder.Folders.Count - 1
            Console.WriteLine(oFindFolder.Folders(i).DisplayName)
            Console.WriteLine(oFindFolder.Folders(i).FolderId)

            If oFindFolder.Folders(i).DisplayName.ToLower = sFolderName.ToLower Then
                foundFolderId = oFindFolder.Folders(i).FolderId

                Dim restriction As New Contains(ItemPropertyPath.Subject, sEXE_Name, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
                foundItems = myServiceService.FindItem(foundFolderId, MessagePropertyPath.AllPropertyPaths, restriction)

                For j As Integer = 0 To foundItems.Items.Count - 1
                    If TypeOf (foundItems.Items(j)) Is Message Then
                        foundAppointment = myServiceService.GetMessage(foundItems.Items(j).ItemId)
                        Console.WriteLine("Subject = " + foundAppointment.Subject)
                        Console.WriteLine("ReceivedTime = " & foundAppointment.ReceivedTime)
                        Console.WriteLine("Body Preview = " + foundAppointment.BodyPlainText)
                        Console.WriteLine("----------------------------------------------------------------")

                        'Get the collection of attachments
                        Dim AttachmentCol As IList(Of AttachmentInfo) = foundAppointment.Attachments
                        For k As Integer = 0 To AttachmentCol.Count - 1
                            Dim erAttachments As Independentsoft.Exchange.Attachment = myServiceService.GetAttachment(AttachmentCol(k).Id)

                            If TypeOf (erAttachments) Is FileAttachment Then

                                Dim fila As FileAttachment = CType(erAttachments, FileAttachment)
                                Dim ContentByte() As Byte = fila.Content
                                Dim ContentName As String = fila.Name

                                ' Attachment names that are empty or resolve outside the start-up
                                ' folder are skipped with a log entry.
                                Dim sTargetFile As String = GetPathInsideFolder(Application.StartupPath, ContentName)
                                If sTargetFile Is Nothing Then
                                    WriteToEventLog("DownloadExe - attachment name not usable: " & ContentName)
                                    Continue For
                                End If

                                ' The existing file is deleted before FileMode.Create writes the
                                ' new content, so the saved file never keeps bytes from an older
                                ' version.
                                If File.Exists(sTargetFile) Then
                                    File.Delete(sTargetFile)
                                End If

                                'DownLoad Attachment
                                Using AttachmentStream As New FileStream(sTargetFile, FileMode.Create)
                                    AttachmentStream.Write(ContentByte, 0, ContentByte.Length)
                                End Using

                                'Return succces if its here!
                                If ContentName = "ci-sign-exe.zip" Then
                                    oResult = True
                                End If

                            ElseIf TypeOf (erAttachments) Is ItemAttachment Then

                                ' Item attachments are fetched but not saved.
                                Dim ia As ItemAttachment = CType(erAttachments, ItemAttachment)
                                Dim name As String = ia.Name
                                Dim item As Item = ia.Item
                                ' To access the item properties, cast the item to an appropriate class 
                                ' (Contact, Task, e.g.). Since the item attachment does not specify 
                                ' the runtime class (for example, the items of the Contacts folder do not must be contacts), 
                                ' you must check the runtime class of the Item object before casting. 
                            End If
                        Next
                    End If
                Next

                ' Only the first folder with a matching name is searched.
                Exit For
            End If
        Next

        Return oResult
    End Function
    ''' <summary>
    ''' Returns the full path of fileName inside baseFolder, or Nothing when the name is empty,
    ''' invalid or resolves elsewhere. The base gets exactly one trailing separator so a sibling
    ''' such as "C:\AppData" does not pass as inside "C:\App". With base "C:\App", "a.zip" gives
    ''' "C:\App\a.zip". "..\a.zip" resolves to "C:\a.zip", and an absolute "D:\a.zip" is kept as is
    ''' by Path.Combine; both fail the case-insensitive prefix test.
    ''' </summary>
    Private Shared Function GetPathInsideFolder(ByVal baseFolder As String, ByVal fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return Nothing
        Try
            Dim sBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, fileName))
            If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return sFull
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the stored names of one template type. Each contact whose Email1Address contains
    ''' sTemplateType, ignoring case, is reported by its display name with the type prefix and the
    ''' fixed domain suffix removed. All pages are read, and errors are rethrown as plain
    ''' Exceptions.
    ''' </summary>
    Public Function Service_Template_List_All(ByVal sTemplateType As String) As List(Of String)
        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim targetMailbox As New Mailbox(EWSMail)
            Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            Dim restriction1 As Contains
            restriction1 = New Contains(ContactPropertyPath.Email1Address, sTemplateType, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)

            Dim aItemList As New List(Of String)

            Dim res1 As FindItemResponse
            If IsDebugMode Then WriteToEventLog("Service_Template_List_All")
            Dim iStart As Integer = 0
            'Loop til folder is complete done
            Do
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)
                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, restriction1, oPage)
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        Dim sItem As String = res1.Items(i1).DisplayName
                        ' Replace removes every occurrence, not only a leading prefix. A display
                        ' name containing neither part is listed unchanged.
                        sItem = sItem.Replace(sTemplateType, "").Replace("@defaultdomain.com", "")
                        aItemList.Add(sItem)
                    End If
                Next
                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    iStart = res1.IndexedPagingOffset
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop

            Return aItemList

        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString())
        End Try
    End Function

    Public Function Service_Template_Create(ByVal sTemplateType As String, ByVal sTemplateName As String, ByVal content As String) As Boolean
        Dim targetMailbox As Mailbox
        Dim folderId1 As StandardFolderId
        Dim sMail As String

        Try

            If myServiceService Is Nothing Then InitServiceMailbox()

            targetMailbox = New Mailbox(EWSMail)
            folderId1 = New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            Dim tmpName As String = sTemplateName
            If (sTemplateName.LastIndexOf("\") > -1) Then tmpName = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
            sMail = sTemplateType & tmpName & "@defaultdomain.com"

            If IsDebugMode Then WriteToEventLog("Service_Template_Create: " & sMail)

            Dim restriction1 As New IsEqualTo(ContactPropertyPath.Email1Address, sMail)

            Dim iStart As Integer = 0

            'Loop til folder is complete done
            Do
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)
                Dim res1 As FindItemResponse
                Dim resDelete As Response

                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, restriction1, oPage)
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        resDelete = myServiceService.DeleteItem(res1.Items(i1).ItemId, DeleteType.MoveToDeletedItems)
                    End If
                Next
                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    iStart = res1.IndexedPagingOffset
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop

            Dim exContact As New Contact
            exContact.Email1Address = sMail
            exContact.Subject = sMail
            exContact.Surname = sMail
            exContact.FileAsMapping = FileAsMapping.FirstNameLastName
            exContact.Email1Type = "SMTP"
            exContact.Body = New Body(content)
            exContact.Body.Type = BodyType.Plain

            Dim itemId As ItemId = myServiceService.CreateItem(exContact, folderId1)

            Return True

        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch exc As WebException
            WriteToEventLog("Error: " + exc.Message)
            Throw New Exception(exc.Message.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Returns the body of the first contact found with the address Service_Template_Create builds.
    ''' It returns an empty string when none is found or after a logged server or network error.
    ''' </summary>
    Public Function Service_Template_Read(ByVal sTemplateType As String, ByVal sTemplateName As String) As String
        Dim sRead As String
        Dim sMail As String

        If myServiceService Is Nothing Then InitServiceMailbox()

        Dim targetMailbox As New Mailbox(EWSMail)
        Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

        Dim tmpName As String = sTemplateName
        If (sTemplateName.LastIndexOf("\") > -1) Then tmpName = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
        sMail = sTemplateType & tmpName & "@defaultdomain.com"

        If IsDebugMode Then WriteToEventLog("Service_Template_Read: " & sTemplateType & " --- Name: " & sTemplateName)

        Dim restriction1 As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, sMail)

        Try
            Dim res1 As FindItemResponse

            res1 = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, restriction1)

            For i1 As Integer = 0 To res1.Items.Count - 1
                If TypeOf (res1.Items(i1)) Is Contact Then

                    Dim oConcat As Contact
                    oConcat = myServiceService.GetContact(res1.Items(i1).ItemId)

                    sRead = oConcat.BodyPlainText

                    ' For names ending in ".txt", CR characters are removed and each LF becomes
                    ' Environment.NewLine. So "a\r\nb" and "a\nb" both come back as "a", NewLine,
                    ' "b".
                    If sTemplateName.ToLower.EndsWith(".txt") Then
                        sRead = sRead.Replace(vbCr, "")
                        sRead = sRead.Replace(vbLf, Environment.NewLine)
                    End If

                    Return sRead
                End If
            Next
        Catch exc1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + exc1.Message)
        Catch exc As WebException
            WriteToEventLog("Error: " + exc.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Moves each contact whose address contains type + name + the fixed suffix, ignoring case, to
    ''' Deleted Items. Returns True when a page comes back empty or any contact was deleted, so a
    ''' template that does not exist also counts as success. False means matches were found but none
    ''' were contacts.
    ''' </summary>
    Public Function Service_Template_Delete_Single(ByVal sTemplateType As String, ByVal tName As String) As Boolean
        Dim resultBool As Boolean = False

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim targetMailbox As New Mailbox(EWSMail)
            Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            Dim restriction1 As New Contains(ContactPropertyPath.Email1Address, sTemplateType & tName & "@defaultdomain.com", ContainmentMode.Substring, ContainmentComparison.IgnoreCase)

            If IsDebugMode Then WriteToEventLog("Service_Template_Delete_Single")

            Dim iStart As Integer = 0

            'Loop til folder is complete done
            Do
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)
                Dim res1 As FindItemResponse
                Dim resDelete As Response

                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, restriction1, oPage)
                If res1.Items.Count = 0 Then
                    resultBool = True
                End If
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        resDelete = myServiceService.DeleteItem(res1.Items(i1).ItemId, DeleteType.MoveToDeletedItems)
                        resultBool = True
                    End If
                Next
                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    iStart = res1.IndexedPagingOffset
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop

        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString())
        End Try

        Return resultBool
    End Function
    ''' <summary>
    ''' Moves each contact whose address contains sTemplateType, ignoring case, to Deleted Items,
    ''' page by page. Server errors are logged and all errors are rethrown as plain Exceptions.
    ''' </summary>
    Private Sub Service_Template_Delete_All(ByVal sTemplateType As String)
        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim targetMailbox As New Mailbox(EWSMail)
            Dim folderId1 As New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            Dim restriction1 As Contains
            restriction1 = New Contains(ContactPropertyPath.Email1Address, sTemplateType, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)

            If IsDebugMode Then WriteToEventLog("Service_Template_Delete_All: " & sTemplateType)

            Dim iStart As Integer = 0

            'Loop til folder is complete done
            Do
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)
                Dim res1 As FindItemResponse
                Dim resDelete As Response
                Dim iDeleted As Integer = 0

                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, restriction1, oPage)
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        resDelete = myServiceService.DeleteItem(res1.Items(i1).ItemId, DeleteType.MoveToDeletedItems)
                        iDeleted += 1
                    End If
                Next
                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    ' Deleted items leave the result set, so the next page starts at the returned
                    ' offset minus the number just deleted. A first page of 100 deletions returns
                    ' offset 100 but restarts at 0, where the remaining matches now sit.
                    iStart = res1.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop

        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Works on the Contacts folder of the mailbox passed in, not the configured one, and reads
    ''' each item without a restriction. A contact is deleted when its Email1Address starts with any
    ''' entry of tDelete, using the case-sensitive String.StartsWith. Contacts without an address
    ''' are kept, and an empty tDelete deletes nothing. Errors for a single contact are swallowed so
    ''' the scan continues.
    ''' </summary>
    Public Sub Service_CleanMailboxComplete(ByVal sEWSMail As String, ByVal tDelete As List(Of String))
        Dim targetMailbox As Mailbox
        Dim folderId1 As StandardFolderId

        Try

            If myServiceService Is Nothing Then InitServiceMailbox()

            targetMailbox = New Mailbox(sEWSMail)
            folderId1 = New StandardFolderId(StandardFolder.Contacts, targetMailbox)

            If IsDebugMode Then WriteToEventLog("Service_CleanMailboxComplete")
            Dim refContact As Contact

            Dim iStart As Integer = 0

            Dim isFound As Boolean = False

            'Loop til folder is complete done
            Do
                Dim oPage As New IndexedPageView(iStart, IndexBasePoint.Beginning, 100)
                Dim res1 As FindItemResponse
                Dim iDeleted As Integer = 0

                res1 = myServiceService.FindItem(folderId1, AppointmentPropertyPath.AllPropertyPaths, oPage)
                For i1 As Integer = 0 To res1.Items.Count - 1
                    If TypeOf (res1.Items(i1)) Is Contact Then
                        Try
                            refContact = myServiceService.GetContact(res1.Items(i1).ItemId)

                            If refContact Is Nothing Then Continue For

                            isFound = False
                            For j1 As Integer = 0 To tDelete.Count - 1
                                If refContact.Email1Address Is Nothing Then Continue For
                                If refContact.Email1Address.StartsWith(tDelete(j1)) Then
                                    isFound = True
                                    Exit For
                                End If
                            Next
                            If isFound = True Then
                                Dim resDelete As Response = myServiceService.DeleteItem(res1.Items(i1).ItemId, DeleteType.MoveToDeletedItems)
                                iDeleted += 1
                            End If
                        Catch ex As Exception
                            Dim iEx As Integer = 0
                        End Try
                    End If
                Next

                If res1.IndexedPagingOffset >= res1.TotalItemsInView Then
                    Exit Do
                Else
                    ' Same offset correction as in Service_Template_Delete_All, because deleted
                    ' contacts no longer hold positions in the view.
                    iStart = res1.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(res1.IndexedPagingOffset, res1.TotalItemsInView)
                End If
            Loop
        Catch ex1 As Independentsoft.Exchange.ServiceRequestException
            WriteToEventLog("Error SRE: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString())
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Requires an existing Service connection. Returns up to MaxCountOfResults pairs of display
    ''' name and address for directory mailbox matches of searchphrase; contact matches are only
    ''' logged. The count is tested for equality after each addition, so 0 or a negative limit means
    ''' no limit. A ServiceRequestException returns the list gathered so far, possibly empty, while
    ''' network errors are rethrown.
    ''' </summary>
    Public Function GetGALUsers(ByVal MaxCountOfResults As Integer, ByVal searchphrase As String) As List(Of String())
        Dim iUserCount As Int32 = 0
        Dim GALUsers2 As New List(Of String())

        Try
            Dim oResult As ResolveNamesResponse
            Dim i As Int32

            oResult = myServiceService.ResolveNames(searchphrase, ResolveNamesSearchScope.DirectoryOnly)

            For i = 0 To oResult.Resolutions.Count - 1

                Dim oResolution As Resolution = oResult.Resolutions.Item(i)

                If oResolution IsNot Nothing Then
                    If Not oResolution.Mailbox Is Nothing Then
                        Dim oMailbox As Mailbox = oResolution.Mailbox
                        If IsDebugMode Then
                            WriteToEventLog("GetGALUSers 1 Name: " & oMailbox.Name, Application.ProductName, EventLogEntryType.Information, "Application")
                        End If
                        If IsDebugMode Then
                            WriteToEventLog("GetGALUSers 1 E-Mail: " & oMailbox.EmailAddress, Application.ProductName, EventLogEntryType.Information, "Application")
                        End If

                        Dim strUserData(1) As String
                        strUserData(0) = oMailbox.Name
                        strUserData(1) = oMailbox.EmailAddress

                        GALUsers2.Add(strUserData)

                        iUserCount = iUserCount + 1
                        If iUserCount = MaxCountOfResults Then
                            Exit For
                        End If
                    End If
                    If Not oResolution.Contact Is Nothing Then
                        Dim oContact As Contact = oResolution.Contact
                        If IsDebugMode Then
                            WriteToEventLog("GetGALUSers 2 Name: " & oContact.GivenName, Application.ProductName, EventLogEntryType.Information, "Application")
                        End If
                        If IsDebugMode Then
                            WriteToEventLog("GetGALUSers 2 E-Mail: " & oContact.Email1Address, Application.ProductName, EventLogEntryType.Information, "Application")
                        End If
                    End If
                End If

            Next

            Return GALUsers2

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Return GALUsers2
        Catch ex As WebException
            Throw New Exception(ex.Message.ToString())
        End Try
    End Function

#End Region

End Class
