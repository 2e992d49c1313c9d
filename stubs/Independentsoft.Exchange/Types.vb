' Stand-in for the Independentsoft EWS client: ids, items, property paths, restrictions and responses the callers use.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Independentsoft.Exchange

    Public Enum RequestServerVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
        Exchange2013_SP1
        Exchange2016
        V2013 = Exchange2013
        V2013_SP1 = Exchange2013_SP1
    End Enum

    Public Enum StandardFolder
        MailboxRoot
        Inbox
        Drafts
        SentItems
        DeletedItems
        Outbox
        Contacts
        Calendar
    End Enum

    Public Enum FolderClass
        MailFolder
        ContactsFolder
    End Enum

    Public Enum BodyType
        Html
        Text
        Plain = Text
    End Enum

    Public Enum Importance
        Low
        Normal
        High
    End Enum

    Public Enum FileAsMapping
        FirstNameLastName
        LastNameFirstName
        Company
    End Enum

    Public Enum DeleteType
        HardDelete
        SoftDelete
        MoveToDeletedItems
    End Enum

    Public Enum ResolveNamesSearchScope
        DirectoryOnly
        ContactsOnly
    End Enum

    Public Enum IndexBasePoint
        Beginning
        [End]
    End Enum

    Public Enum ContainmentMode
        FullString
        Prefixed
        Substring
    End Enum

    Public Enum ContainmentComparison
        Exact
        IgnoreCase
    End Enum

    Public Enum StandardPropertySet
        InternetHeaders
        PublicStrings
        Common
    End Enum

    Public Class ServiceRequestException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The mailbox that the service acts as (Exchange impersonation).</summary>
    Public Class Identity
        Friend ReadOnly SmtpAddress As String
        Public Sub New(smtpAddress As String)
            Me.SmtpAddress = smtpAddress
        End Sub
    End Class

    Public Class Mailbox
        Public Property Name As String
        Public Property EmailAddress As String
        Public Sub New()
        End Sub
        Public Sub New(emailAddress As String)
            Me.EmailAddress = emailAddress
        End Sub
    End Class

    ''' <summary>Id is "mailbox|folder path" ("" for the acting mailbox).</summary>
    Public Class FolderId
        Public ReadOnly Property Id As String
        Friend Sub New(id As String)
            Me.Id = id
        End Sub
        Public Overrides Function ToString() As String
            Return Id
        End Function
    End Class

    Public Class StandardFolderId
        Inherits FolderId
        Public Sub New(folder As StandardFolder, mailbox As Mailbox)
            MyBase.New(mailbox?.EmailAddress & "|" & If(folder = StandardFolder.MailboxRoot, "", folder.ToString()))
        End Sub
    End Class

    Public Class Folder
        Public Property DisplayName As String
        Public Property FolderId As FolderId
        Public Property FolderClass As String
        Public Property TotalCount As Integer
    End Class

    Public Class ItemId
        Public ReadOnly Property Id As String
        Public Sub New(id As String)
            Me.Id = id
        End Sub
    End Class

    Public Class Body
        Public Property Text As String
        Public Property Type As BodyType = BodyType.Html
        Public Sub New(text As String)
            Me.Text = text
        End Sub
        Public Sub New(text As String, type As BodyType)
            Me.Text = text
            Me.Type = type
        End Sub
    End Class

    ''' <summary>Simple-typed writable properties map one to one onto the store's &lt;p n="Name"&gt; values.</summary>
    Public Class Item
        Public Property ItemId As ItemId
        Public Property ItemClass As String = "IPM.Item"
        Public Property Subject As String
        Public Property Body As Body
        Public Property Importance As Importance = Importance.Normal
        Public Property LastModifiedTime As DateTime

        Public Overridable ReadOnly Property DisplayName As String
            Get
                Return Subject
            End Get
        End Property

        Public ReadOnly Property BodyPlainText As String
            Get
                If Body Is Nothing OrElse Body.Type <> BodyType.Html Then Return Body?.Text
                Dim t = Regex.Replace(Body.Text, "<(script|style|head)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                t = Regex.Replace(t, "<br\s*/?>|</p>|</div>", vbCrLf, RegexOptions.IgnoreCase)
                Return Net.WebUtility.HtmlDecode(Regex.Replace(t, "<[^>]+>", "")).Trim()
            End Get
        End Property
    End Class

    Public Class Message
        Inherits Item
        Public Property InternetMessageId As String
        Public Property ConversationIndex As String
        Public Property ConversationTopic As String
        Public Property SentTime As DateTime
        Public Property ReceivedTime As DateTime
        Public ReadOnly Property Attachments As New List(Of AttachmentInfo)
        Public ReadOnly Property InternetMessageHeaders As New List(Of InternetMessageHeader)
        Public Sub New()
            ItemClass = "IPM.Note"
        End Sub
    End Class

    Public Class Contact
        Inherits Item
        Public Property GivenName As String
        Public Property Surname As String
        Public Property CompanyName As String
        Public Property BusinessAddress As String
        Public Property BusinessPhone As String
        Public Property AssistantName As String
        Public Property Email1Address As String
        Public Property Email1DisplayName As String
        Public Property Email1DisplayAs As String
        Public Property Email1Type As String
        Public Property FileAsMapping As FileAsMapping
        Public Sub New()
            ItemClass = "IPM.Contact"
        End Sub

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Dim n = If(FileAsMapping = FileAsMapping.LastNameFirstName, Surname & " " & GivenName,
                           If(FileAsMapping = FileAsMapping.Company, CompanyName, GivenName & " " & Surname))
                n = If(n, "").Trim()
                Return If(n = "", Subject, n)
            End Get
        End Property
    End Class

    Public Class InternetMessageHeader
        Public Property Name As String
        Public Property Value As String
        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class AttachmentInfo
        Public Property Id As String
        Public Property Name As String
        Public Property ContentType As String
    End Class

    Public MustInherit Class Attachment
        Public Property Name As String
        Public Property ContentType As String
        Public Property ContentId As String
        Public Property IsInline As Boolean
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Public Property Content As Byte()
        Friend Sub New()
        End Sub
        Public Sub New(content As Byte(), name As String, contentType As String)
            Me.Content = content
            Me.Name = name
            Me.ContentType = contentType
        End Sub
    End Class

    Public Class ItemAttachment
        Inherits Attachment
        Public Property Item As Item
    End Class

    ''' <summary>A property path is the store property name it reads and writes.</summary>
    Public Class PropertyPath
        Friend ReadOnly Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class PropertyName
        Inherits PropertyPath
        Friend ReadOnly PropertySet As StandardPropertySet
        Public Sub New(name As String, propertySet As StandardPropertySet)
            MyBase.New(name)
            Me.PropertySet = propertySet
        End Sub
    End Class

    Public NotInheritable Class ItemPropertyPath
        Public Shared ReadOnly Subject As New PropertyPath("Subject")
        Public Shared ReadOnly ItemClass As New PropertyPath("ItemClass")
        Public Shared ReadOnly LastModifiedTime As New PropertyPath("LastModifiedTime")
        Public Shared ReadOnly Importance As New PropertyPath("Importance")
        Public Shared ReadOnly Body As New PropertyPath("Body")
        Public Shared ReadOnly BodyPlainText As New PropertyPath("BodyPlainText")
        Public Shared ReadOnly BodyHtmlText As New PropertyPath("BodyHtmlText")
    End Class

    Public NotInheritable Class MessagePropertyPath
        Public Shared ReadOnly InternetMessageId As New PropertyPath("InternetMessageId")
        Public Shared ReadOnly ConversationIndex As New PropertyPath("ConversationIndex")
        Public Shared ReadOnly ConversationTopic As New PropertyPath("ConversationTopic")
        Public Shared ReadOnly SentTime As New PropertyPath("SentTime")
        Public Shared ReadOnly BodyRtf As New PropertyPath("BodyRtf")
        Public Shared ReadOnly AllPropertyPaths As PropertyPath() = {ItemPropertyPath.Subject, ItemPropertyPath.ItemClass, InternetMessageId, ConversationIndex, ConversationTopic, SentTime}
    End Class

    Public NotInheritable Class ContactPropertyPath
        Public Shared ReadOnly GivenName As New PropertyPath("GivenName")
        Public Shared ReadOnly Surname As New PropertyPath("Surname")
        Public Shared ReadOnly CompanyName As New PropertyPath("CompanyName")
        Public Shared ReadOnly BusinessPhone As New PropertyPath("BusinessPhone")
        Public Shared ReadOnly AssistantName As New PropertyPath("AssistantName")
        Public Shared ReadOnly Email1Address As New PropertyPath("Email1Address")
        Public Shared ReadOnly Email1DisplayName As New PropertyPath("Email1DisplayName")
        Public Shared ReadOnly Email1DisplayAs As New PropertyPath("Email1DisplayAs")
        Public Shared ReadOnly AllPropertyPaths As PropertyPath() = {ItemPropertyPath.Subject, ItemPropertyPath.ItemClass, GivenName, Surname, CompanyName, BusinessPhone, AssistantName, Email1Address, Email1DisplayName, Email1DisplayAs}
    End Class

    Public NotInheritable Class AppointmentPropertyPath
        Public Shared ReadOnly AllPropertyPaths As PropertyPath() = {ItemPropertyPath.Subject, ItemPropertyPath.ItemClass}
    End Class

    Public NotInheritable Class FolderPropertyPath
        Public Shared ReadOnly FolderClass As New PropertyPath("FolderClass")
    End Class

    Public Class [Property]
        Friend ReadOnly Path As PropertyPath
        Friend ReadOnly Value As Object
        Public Sub New(path As PropertyPath, value As Object)
            Me.Path = path
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Restrictions test the store values of an item or folder; strings compare without regard to case.</summary>
    Public MustInherit Class Restriction
        ''' <summary>
        ''' Restrictions are tested here in-process against each stored item's or folder's values.
        ''' With the real library they are written into the request and evaluated by the Exchange
        ''' server.
        ''' </summary>
        Friend MustOverride Function IsMatch(getValue As Func(Of String, String)) As Boolean

        Friend Shared Function Compare(stored As String, value As Object) As Integer?
            If stored Is Nothing Then Return Nothing
            If TypeOf value Is DateTime Then
                Dim d As DateTime
                If Not DateTime.TryParse(stored, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) Then Return Nothing
                Return d.ToUniversalTime().CompareTo(DirectCast(value, DateTime).ToUniversalTime())
            End If
            If TypeOf value Is FolderClass Then value = If(DirectCast(value, FolderClass) = FolderClass.MailFolder, "IPF.Note", "IPF.Contact")
            If TypeOf value Is Integer OrElse TypeOf value Is Double Then Return Double.Parse(stored, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(value))
            Return String.Compare(stored, Convert.ToString(value, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class IsEqualTo
        Inherits Restriction
        Private ReadOnly _path As PropertyPath, _value As Object
        Public Sub New(path As PropertyPath, value As Object)
            _path = path : _value = value
        End Sub
        Friend Overrides Function IsMatch(getValue As Func(Of String, String)) As Boolean
            Return Compare(getValue(_path.Name), _value) = 0
        End Function
    End Class

    Public Class IsGreaterThan
        Inherits Restriction
        Private ReadOnly _path As PropertyPath, _value As Object
        Public Sub New(path As PropertyPath, value As Object)
            _path = path : _value = value
        End Sub
        Friend Overrides Function IsMatch(getValue As Func(Of String, String)) As Boolean
            Return Compare(getValue(_path.Name), _value).GetValueOrDefault() > 0
        End Function
    End Class

    Public Class Contains
        Inherits Restriction
        Private ReadOnly _path As PropertyPath, _value As String, _mode As ContainmentMode, _comparison As StringComparison
        Public Sub New(path As PropertyPath, value As String, mode As ContainmentMode, comparison As ContainmentComparison)
            _path = path : _value = value : _mode = mode
            _comparison = If(comparison = ContainmentComparison.IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        End Sub
        Friend Overrides Function IsMatch(getValue As Func(Of String, String)) As Boolean
            Dim s = getValue(_path.Name)
            If s Is Nothing Then Return False
            Select Case _mode
                Case ContainmentMode.FullString : Return String.Equals(s, _value, _comparison)
                Case ContainmentMode.Prefixed : Return s.StartsWith(_value, _comparison)
                Case Else : Return s.IndexOf(_value, _comparison) >= 0
            End Select
        End Function
    End Class

    Public Class [And]
        Inherits Restriction
        Private ReadOnly _parts As Restriction()
        Public Sub New(ParamArray restrictions As Restriction())
            _parts = restrictions
        End Sub
        Friend Overrides Function IsMatch(getValue As Func(Of String, String)) As Boolean
            Return _parts.All(Function(r) r.IsMatch(getValue))
        End Function
    End Class

    Public Class IndexedPageView
        Friend ReadOnly Offset As Integer, BasePoint As IndexBasePoint, MaxEntriesReturned As Integer
        Public Sub New(offset As Integer, basePoint As IndexBasePoint, maxEntriesReturned As Integer)
            Me.Offset = offset : Me.BasePoint = basePoint : Me.MaxEntriesReturned = maxEntriesReturned
        End Sub
    End Class

    Public Class Response
    End Class

    Public Class FindItemResponse
        Inherits Response
        Public Property Items As IList(Of Item)
        Public Property IndexedPagingOffset As Integer
        Public Property TotalItemsInView As Integer
    End Class

    Public Class ServerVersionInfo
        Public Property MajorVersion As Integer
        Public Property MinorVersion As Integer
        Public Property MajorBuildNumber As Integer
        Public Property MinorBuildNumber As Integer
    End Class

    Public Class FindFolderResponse
        Inherits Response
        Public Property Folders As IList(Of Folder)
        Public Property ServerVersionInfo As ServerVersionInfo
        Public Property XmlMessage As String
    End Class

    Public Class Resolution
        Public Property Mailbox As Mailbox
        Public Property Contact As Contact
    End Class

    Public Class ResolveNamesResponse
        Inherits Response
        Public Property Resolutions As IList(Of Resolution)
    End Class
End Namespace
