' Provides shared helpers for a mail-policy component. Each message carries a dictionary of report
' files in its properties. Exceptions are wrapped while trying to keep their type. Small
' extensions handle hex text, raw MIME header values, formatting and case-insensitive dictionary
' access. An XML walk groups HTML text into lines, and serializable classes hold forward-line
' localization settings, alongside a table of macro key names. The only links between members are
' these: the formatting Rethrow overload calls the two-argument one, ParseXml builds HtmlLine
' entries, and ForwardLineSettings holds an array of ForwardLineLocalization plus one lazily built
' XmlSerializer shared by all instances.
Imports Microsoft.Exchange.Data.Mime
Imports System.Xml
Imports Microsoft.Exchange.Data
Imports Microsoft.Exchange.Data.Globalization
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Xml.Serialization
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization

Public Module MessageExtensions
#Region " Report folder list "
    ''' <summary>
    ''' The first call on a message creates an empty dictionary and stores it under the property
    ''' name "ReportFiles". Every call then reads back whatever is stored under that name, so
    ''' callers add file names and contents to the result rather than keeping their own list. The
    ''' concurrent dictionary lets several threads add entries without extra locking.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function ReportFiles(message As Core.IMessage) As ConcurrentDictionary(Of String, Byte())
        If Not message.Properties.ContainsProperty("ReportFiles", False) Then
            message.Properties.SetProperty("ReportFiles", New ConcurrentDictionary(Of String, Byte())())
        End If
        Return message.Properties.GetPropertyAs(Of ConcurrentDictionary(Of String, Byte()))("ReportFiles", False)
    End Function
#End Region ' Report folder list

End Module

''' <summary>
''' Builds a wrapping exception and returns it instead of throwing it, so callers write Throw
''' ExceptionUtil.Rethrow(ex, "...") themselves.
''' </summary>
Public NotInheritable Class ExceptionUtil

    Private Sub New()
        ' only static members
    End Sub

    Public Shared Function Rethrow(ex As Exception, ByVal message As String) As Exception
        ' A placeholder exception stands in for Nothing so that GetType below has an object to
        ' work on; the result then wraps that placeholder.
        If ex Is Nothing Then ex = New Exception("Error rethrowing exception because original exception is <null>.")

        ' try to construct the same exception type wrapping the original exception
        Dim ex2 As Exception
        Try
            ' CreateInstance needs a public constructor taking (String, Exception) on the runtime
            ' type. A type without one makes the call throw, and so does a constructor that throws
            ' itself; either way the catch falls back to a plain Exception that still carries the
            ' message and the inner exception.
            ex2 = CType(Activator.CreateInstance(ex.[GetType](), New Object() {message, ex}), Exception)
        Catch e As Exception
            ' if construction failed, use a generic exception
            ex2 = New Exception(message, ex)
        End Try
        Return ex2
    End Function

    ''' <summary>
    ''' Fills the message template first, then delegates to the two-argument overload, so the
    ''' type-preserving wrap applies here too.
    ''' </summary>
    Public Shared Function Rethrow(ex As Exception, ByVal message As String, ByVal ParamArray args As Object()) As Exception

        Dim m As String
        Try
            ' String.Format throws on a bad template or too few arguments. For example, "{0}" with
            ' no args throws FormatException; the fallback keeps the unfilled template and appends
            ' the format error text, so the original message is not lost.
            m = String.Format(message, args)
        Catch e As Exception
            m = message & vbCrLf & vbCrLf & "An error occurred filling in exception message details:" & vbCrLf & vbCrLf & e.Message
        End Try
        Return Rethrow(ex, m)
    End Function

End Class


Public Module Extensions

    ''' <summary>
    ''' Convet bytes to hex string
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> Public Function ToHex(ByVal bytes As Byte()) As String
        ' BitConverter produces dash-separated uppercase pairs, for example {10, 255} gives
        ' "0A-FF". Removing the dashes yields "0AFF", and an empty array yields an empty string.
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function


    ''' <summary>
    ''' Gets the header value as the MIME writer would encode it on the wire rather than the decoded
    ''' value, by writing the header into memory and cutting off the name.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function GetRawValue(ByVal header As Header) As String

        Using mem As New IO.MemoryStream()

            Using writer = New MimeWriter(mem, False, New EncodingOptions(Charset.UTF8.Name, CultureInfo.InvariantCulture.Name, EncodingFlags.None))

                ' A part is opened first so the writer is in a state that accepts a header.
                writer.StartPart()

                header.WriteTo(writer)
                ' Flushing pushes buffered output into the memory stream; without it ToArray could
                ' return fewer bytes than were written.
                writer.Flush()

                ' The bytes are read as ASCII, so any byte above 127 turns into '?'.
                Dim value = Encoding.ASCII.GetString(mem.ToArray())
                ' Everything up to and including the first colon is the header name. "Subject: a:
                ' b" yields "a: b", and Trim drops the trailing line break. With no colon, IndexOf
                ' returns -1 and the whole text is kept.
                value = value.Substring(value.IndexOf(":") + 1).Trim()
                Return value

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Perform a format operation
    ''' </summary>
    ''' <param name="format"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> Public Function Fmt(ByVal format As String, ByVal ParamArray args As Object()) As String
        ' Unlike the formatting Rethrow overload, this lets a FormatException from a bad template
        ' propagate to the caller.
        Return String.Format(format, args)
    End Function

    ''' <summary>
    ''' Scans the keys linearly and returns the value of the first key that matches ignoring case,
    ''' so "subject" finds a stored "Subject". A missing key and a Nothing value both give
    ''' String.Empty, which callers cannot tell apart from a stored empty string.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetStringProperty(dict As IDictionary(Of String, Object), propertyName As String) As String

        ' do case insensitve search
        ' for the field prop name and skip case issues
        For Each key In dict.Keys
            ' Case-insensitive String.Compare uses the current culture's comparison rules, not
            ' ordinal ones.
            If String.Compare(key, propertyName, True) = 0 Then
                Return If(dict(key) Is Nothing, String.Empty, dict(key).ToString())
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Updates the value of an existing key that matches ignoring case, keeping the stored key's
    ''' casing, and adds a new entry with the given casing only when no such key exists. This
    ''' prevents near-duplicates such as "Subject" and "SUBJECT" from both being present.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Sub SetProperty(dict As IDictionary(Of String, Object), propertyName As String, propValue As Object)

        ' do case insensitve search
        ' for the field prop name and skip case issues
        For Each key In dict.Keys
            If String.Compare(key, propertyName, True) = 0 Then
                dict(key) = propValue
                ' Leaving at once after the write ends the enumeration of Keys; carrying on could
                ' throw on dictionaries that count a value write as a change to the collection.
                Return
            End If
        Next
        dict.Add(propertyName, propValue)
    End Sub

End Module

''' <summary>
''' Holds only shared members; the private constructor stops instances from being created.
''' </summary>
Public Class ForwardLineHelper

    Private Sub New()
        ' only static members
    End Sub

    ' recursive parse of xml structure, using <table> as filter
    Private Shared _
    Sub ParseXml(ByVal node As XmlNode, ByVal writer As XmlWriter, ByVal level As Integer, ByVal lineList As List(Of HtmlLine))

        ' A table element ends the walk for its whole subtree: nothing from it reaches the line
        ' list or the writer. The name check ignores case.
        If String.Compare(node.Name, "table", True) = 0 Then
            Return
        End If
        ' The lowered name drives every later test; text nodes report the name "#text".
        Dim nodeName As String = node.Name.Trim().ToLower()
        Select Case nodeName
            ' Each p, br or body element starts a new line entry with empty text, which later text
            ' nodes extend.
            Case "p", "br", "body"
                lineList.Add(New HtmlLine(node, String.Empty))
        End Select

        ' Text that appears before any line entry exists is dropped. Text after a closed entry
        ' starts a new entry, and text after an open entry is appended to it and also written to
        ' the writer.
        If nodeName = "#text" AndAlso lineList.Count > 0 Then
            If (lineList(lineList.Count - 1).Closed) Then
                lineList.Add(New HtmlLine(node, node.Value))
            Else
                lineList(lineList.Count - 1).Text += node.Value
                lineList(lineList.Count - 1).LastTextNode = node
                writer.WriteValue(node.Value)
            End If
        End If
        ' Builds a legal element name from the node name plus its depth. "#text" at level 3
        ' becomes "text-3", and "o:p" at level 2 becomes "o-p-2", so prefixed names need no
        ' namespace declarations. This start element is written for every node that is not a
        ' table, text nodes included.
        writer.WriteStartElement(node.Name.Replace("#", "").Replace(":", "-") & "-" & level.ToString())

        For Each child As XmlNode In node.ChildNodes
            ParseXml(child, writer, level + 1, lineList)

            ' Closing after each child of a p makes text that follows a nested node start a fresh
            ' line. The p itself added an entry, so the list is never empty here.
            If nodeName = "p" Then
                lineList(lineList.Count - 1).Closed = True
            End If
        Next
        ' Closes the element opened above, so the writer's output mirrors the nesting of the
        ' source tree.
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' One logical line of text: the node that started it, the text gathered so far, the last text
    ''' node appended, and whether later text must start a new line.
    ''' </summary>
    Private Class HtmlLine

        Public Sub New(ByVal node As XmlNode, ByVal text As String)
            Me.Node = node
            Me.Text = text
            Me.Text = text
        End Sub

        Public Node As XmlNode
        Public Text As String
        Public LastTextNode As XmlNode
        Public Closed As Boolean = False
    End Class

    Public Shared Function GetTxtForwardLinePosition(text As String) As Integer
        Return -1
    End Function

End Class


''' <summary>
''' Plain data holder for one localized set of forward-line strings. Every property starts as
''' String.Empty rather than Nothing, so unset values read as empty text.
''' </summary>
<Serializable, DataContract>
Public Class ForwardLineLocalization
    Public Sub New()
    End Sub

    Private _language As String = String.Empty
    Public Property Language() As String
        Get
            Return _language
        End Get
        Set(value As String)
            _language = value
        End Set
    End Property

    Private _header As String = String.Empty
    Public Property Header() As String
        Get
            Return _header
        End Get
        Set(value As String)
            _header = value
        End Set
    End Property

    Private _header2 As String = String.Empty
    Public Property Header2() As String
        Get
            Return _header2
        End Get
        Set(value As String)
            _header2 = value
        End Set
    End Property

    Private _headerStart2 As String = String.Empty
    Public Property HeaderStart2() As String
        Get
            Return _headerStart2
        End Get
        Set(value As String)
            _headerStart2 = value
        End Set
    End Property

    Private _headerStart As String = String.Empty
    Public Property HeaderStart() As String
        Get
            Return _headerStart
        End Get
        Set(value As String)
            _headerStart = value
        End Set
    End Property

    Private _from As String = String.Empty
    Public Property From() As String
        Get
            Return _from
        End Get
        Set(value As String)
            _from = value
        End Set
    End Property

    Private _to As String = String.Empty
    ''' <summary>
    ''' The brackets are needed because To is a Visual Basic keyword; the property is still named TO
    ''' for serialization.
    ''' </summary>
    Public Property [TO]() As String
        Get
            Return _to
        End Get
        Set(value As String)
            _to = value
        End Set
    End Property

    Private _sent As String = String.Empty
    Public Property Sent() As String
        Get
            Return _sent
        End Get
        Set(value As String)
            _sent = value
        End Set
    End Property

    Private _subject As String = String.Empty
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property

    Private _autoForward As String = String.Empty
    Public Property AutoForward() As String
        Get
            Return _autoForward
        End Get
        Set(value As String)
            _autoForward = value
        End Set
    End Property

    Private _cc As String = String.Empty
    Public Property CC() As String
        Get
            Return _cc
        End Get
        Set(value As String)
            _cc = value
        End Set
    End Property
End Class

''' <summary>
''' Root object of the forward-line settings, holding an array of per-language localization entries
''' that XmlSerializer reads and writes.
''' </summary>
<Serializable>
<DataContract>
Public Class ForwardLineSettings
    Public Shared _serializer As XmlSerializer = Nothing

    ''' <summary>
    ''' Constructing an XmlSerializer generates serialization code, which is costly, so one instance
    ''' is built on first access and reused. The backing field is public, so setting it to Nothing
    ''' makes the next access build a fresh one.
    ''' </summary>
    Public Shared ReadOnly Property Serializer() As XmlSerializer
        Get
            If _serializer Is Nothing Then
                _serializer = New XmlSerializer(GetType(ForwardLineSettings))
            End If
            Return _serializer
        End Get
    End Property

    Public Sub New()

    End Sub

    Private _localization() As ForwardLineLocalization
    ''' <summary>
    ''' Stays Nothing until it is assigned or filled by deserialization, so readers must check it
    ''' before indexing.
    ''' </summary>
    Public Property Localization() As ForwardLineLocalization()
        Get
            Return _localization
        End Get
        Set(value As ForwardLineLocalization())
            _localization = value
        End Set
    End Property

End Class

''' <summary>
''' Constant key names for macro values. The unprefixed Sender names are LDAP attribute names, and
''' the Delegate_ and Recipient_ groups reuse the same names with a prefix.
''' </summary>
Public Class Macros
    ' recipients blocked reports
    Public Const BlockedRecipients = "BlockedRecipients"
    Public Const ProcessedRecipients = "ProcessedRecipients"
    ' user Sender* fields
    ' LDAP
    ' Misc address data
    Public Const SenderDivision = "division"
    Public Const SenderFirstName = "givenName"
    Public Const SenderFirstchargivenName = "firstchargivenName"
    Public Const SenderInitials = "initials"
    Public Const SenderLastName = "sn"
    Public Const SenderDisplayName = "displayName"
    Public Const SenderDescription = "description"
    Public Const SenderOffice = "PhysicalDeliveryOfficeName"
    Public Const SenderTelephoneNumber = "telephoneNumber"
    Public Const SenderOtherTelephoneNumber = "otherTelephone"
    Public Const SenderMail = "mail"
    ''' <summary>
    ''' Unlike its neighbours, this key is not an LDAP attribute name; it sits beside SenderMail as
    ''' a second mail key.
    ''' </summary>
    Public Const SenderMail2 = "sender"
    Public Const SenderWebPage = "wWWHomepage"
    Public Const SenderOtherWebPages = "url"
    '  Address
    Public Const SenderStreet = "streetAdress"
    Public Const SenderPOBox = "postOfficeBox"
    Public Const SenderCity = "l"
    Public Const SenderStateProvince = "st"
    Public Const SenderZIPPostalCode = "postalCode"
    Public Const SenderCountryRegion = "CO"
    Public Const SenderCountryName = "c"
    ' Account
    Public Const SenderUserPrincipalName = "UserPrincipalName"
    Public Const SenderUserLogonName = "sAMAccountName"
    Public Const SenderPreferredLanguage = "preferredLanguage"
    Public Const SenderLogOnTo = "logonWorkstations"
    ' Profile
    Public Const SenderProfilePath = "profilePath"
    Public Const SenderScriptPath = "scriptPath"
    Public Const SenderHomeFolder = "homeDirectory"
    Public Const SenderConnectToDriveletter = "homeDrive"
    ' Organization
    Public Const SenderEmployeeType = "employeeType"
    ' Phones
    Public Const SenderHomePhone = "homePhone"
    Public Const SenderOtherHomePhone = "otherHomePhone"
    Public Const SenderPager = "pager"
    Public Const SenderOtherPager = "otherPager"
    Public Const SenderMobile = "mobile"
    Public Const SenderOtherMobile = "otherMobile"
    Public Const SenderFax = "facsimileTelephoneNumber"
    Public Const SenderOtherFax = "otherFacsimileTelephoneNumber"
    Public Const SenderIPPhone = "ipPhone"
    Public Const SenderOtherIPPhone = "otherIpPhone"
    Public Const SenderNotes = "info"
    ' Organization
    Public Const SenderTitle = "title"
    Public Const SenderDepartment = "department"
    Public Const SenderCompany = "company"
    Public Const SenderManager = "manager"
    ' ADSI
    Public Const SenderCn = "cn"
    Public Const SenderPersonalTitle = "personalTitle"
    Public Const SenderExtensionName = "extensionName"
    Public Const SenderDistinguishedName = "distinguishedName"
    Public Const SenderMsExchAssistantName = "msExchAssistantName"
    ' Exchange
    Public Const SenderDeliverAndRedirect = "deliverAndRedirect"
    Public Const SenderProxyAddresses = "proxyAddresses"
    Public Const SenderSIP = "sip"
    Public Const SenderMiddleName = "middleName"
    Public Const SenderExchangeHomeServerName = "msExchHomeServerName"
    Public Const SenderDepartmentNumber = "departmentNumber"
    Public Const SenderDestinationIndicator = "destinationIndicator"
    '
    ' user Delegate_Sender* fields: the message sender's delegate
    Public Const Delegate_SenderFirstName = "Delegate_givenName"
    Public Const Delegate_SenderInitials = "Delegate_initials"
    Public Const Delegate_SenderLastName = "Delegate_sn"
    Public Const Delegate_SenderDisplayName = "Delegate_displayName"
    Public Const Delegate_SenderDescription = "Delegate_description"
    Public Const Delegate_SenderOffice = "Delegate_PhysicalDeliveryOfficeName"
    Public Const Delegate_SenderTelephoneNumber = "Delegate_telephoneNumber"
    Public Const Delegate_SenderOtherTelephoneNumber = "Delegate_otherTelephone"
    Public Const Delegate_SenderMail = "Delegate_mail"
    Public Const Delegate_SenderMail2 = "Delegate_sender"
    Public Const Delegate_SenderWebPage = "Delegate_wWWHomepage"
    Public Const Delegate_SenderOtherWebPages = "Delegate_url"
    ' Address
    Public Const Delegate_SenderStreet = "Delegate_streetAdress"
    Public Const Delegate_SenderPOBox = "Delegate_postOfficeBox"
    Public Const Delegate_SenderCity = "Delegate_l"
    Public Const Delegate_SenderStateProvince = "Delegate_st"
    Public Const Delegate_SenderZIPPostalCode = "Delegate_postalCode"
    Public Const Delegate_SenderCountryRegion = "Delegate_CO"
    ' Account
    Public Const Delegate_SenderUserPrincipalName = "Delegate_UserPrincipalName"
    Public Const Delegate_SenderUserLogonName = "Delegate_sAMAccountName"
    Public Const Delegate_SenderLogOnTo = "Delegate_logonWorkstations"
    ' Profile
    Public Const Delegate_SenderProfilePath = "Delegate_profilePath"
    Public Const Delegate_SenderScriptPath = "Delegate_scriptPath"
    Public Const Delegate_SenderHomeFolder = "Delegate_homeDirectory"
    Public Const Delegate_SenderConnectToDriveletter = "Delegate_homeDrive"
    ' Phones
    Public Const Delegate_SenderHomePhone = "Delegate_homePhone"
    Public Const Delegate_SenderOtherHomePhone = "Delegate_otherHomePhone"
    Public Const Delegate_SenderPager = "Delegate_pager"
    Public Const Delegate_SenderOtherPager = "Delegate_otherPager"
    Public Const Delegate_SenderMobile = "Delegate_mobile"
    Public Const Delegate_SenderOtherMobile = "Delegate_otherMobile"
    Public Const Delegate_SenderFax = "Delegate_facsimileTelephoneNumber"
    Public Const Delegate_SenderOtherFax = "Delegate_otherFacsimileTelephoneNumber"
    Public Const Delegate_SenderIPPhone = "Delegate_ipPhone"
    Public Const Delegate_SenderOtherIPPhone = "Delegate_otherIpPhone"
    Public Const Delegate_SenderNotes = "Delegate_info"
    ' Organization
    Public Const Delegate_SenderTitle = "Delegate_title"
    Public Const Delegate_SenderDepartment = "Delegate_department"
    Public Const Delegate_SenderCompany = "Delegate_company"
    Public Const Delegate_SenderManager = "Delegate_manager"
    ' ADSI
    Public Const Delegate_SenderCn = "Delegate_cn"
    Public Const Delegate_SenderPersonalTitle = "Delegate_personalTitle"
    Public Const Delegate_SenderExtensionName = "Delegate_extensionName"
    Public Const Delegate_SenderDistinguishedName = "Delegate_distinguishedName"
    Public Const Delegate_SenderMsExchAssistantName = "Delegate_msExchAssistantName"
    '
    ' message properties
    Public Const MessageSubject = "Subject"
    Public Const MessageID = "MessageID"
    Public Const MessageRecipients = "MessageRecipients"
    Public Const Recipient_HeaderRecipients = "Recipient_HeaderRecipients"
    Public Const Sender_HeaderMail = "Sender_Headermail"
    Public Const MailDateTime = "maildatetime"
    Public Const MessageDateTime = "messagedatetime"
    ' user Recipient_* fields
    ' LDAP
    ' Misc address data
    Public Const Recipient_FirstName = "Recipient_givenName"
    Public Const Recipient_Initials = "Recipient_initials"
    Public Const Recipient_LastName = "Recipient_sn"
    Public Const Recipient_DisplayName = "Recipient_displayName"
    Public Const Recipient_Description = "Recipient_description"
    Public Const Recipient_Office = "Recipient_PhysicalDeliveryOfficeName"
    Public Const Recipient_TelephoneNumber = "Recipient_telephoneNumber"
    Public Const Recipient_OtherTelephoneNumber = "Recipient_otherTelephone"
    Public Const Recipient_Mail = "Recipient_mail"
    Public Const Recipient_WebPage = "Recipient_wWWHomepage"
    Public Const Recipient_OtherWebPages = "Recipient_url"
    ' Address
    Public Const Recipient_Street = "Recipient_streetAdress"
    Public Const Recipient_POBox = "Recipient_postOfficeBox"
    Public Const Recipient_City = "Recipient_l"
    Public Const Recipient_StateProvince = "Recipient_st"
    Public Const Recipient_ZIPPostalCode = "Recipient_postalCode"
    Public Const Recipient_CountryRegion = "Recipient_CO"
    Public Const Recipient_CountryName = "Recipient_c"
    ' Account
    Public Const Recipient_UserPrincipalName = "Recipient_UserPrincipalName"
    Public Const Recipient_UserLogonName = "Recipient_sAMAccountName"
    Public Const Recipient_LogOnTo = "Recipient_logonWorkstations"
    ' Profile
    Public Const Recipient_ProfilePath = "Recipient_profilePath"
    Public Const Recipient_ScriptPath = "Recipient_scriptPath"
    Public Const Recipient_HomeFolder = "Recipient_homeDirectory"
    Public Const Recipient_ConnectToDriveletter = "Recipient_homeDrive"
    ' Phones
    Public Const Recipient_HomePhone = "Recipient_homePhone"
    Public Const Recipient_OtherHomePhone = "Recipient_otherHomePhone"
    Public Const Recipient_Pager = "Recipient_pager"
    Public Const Recipient_OtherPager = "Recipient_otherPager"
    Public Const Recipient_Mobile = "Recipient_mobile"
    Public Const Recipient_OtherMobile = "Recipient_otherMobile"
    Public Const Recipient_Fax = "Recipient_facsimileTelephoneNumber"
    Public Const Recipient_OtherFax = "Recipient_otherFacsimileTelephoneNumber"
    Public Const Recipient_IPPhone = "Recipient_ipPhone"
    Public Const Recipient_OtherIPPhone = "Recipient_otherIpPhone"
    Public Const Recipient_Notes = "Recipient_info"
    ' Organization
    Public Const Recipient_Title = "Recipient_title"
    Public Const Recipient_Department = "Recipient_department"
    Public Const Recipient_Company = "Recipient_company"
    Public Const Recipient_Manager = "Recipient_manager"
    ' ADSI
    Public Const Recipient_Cn = "Recipient_cn"
    Public Const Recipient_PersonalTitle = "Recipient_personalTitle"
    Public Const Recipient_ExtensionName = "Recipient_extensionName"
    Public Const Recipient_DistinguishedName = "Recipient_distinguishedName"
    Public Const Recipient_MsExchAssistantName = "Recipient_msExchAssistantName"
    '
    Public Sub New()
        ' only props
    End Sub
End Class
