Imports System.DirectoryServices
''' <summary>
''' One directory user's account, contact, mailbox and custom-field values, held as plain fields
''' with matching properties. Clone returns a new User typed as Object, so callers cast the result
''' back to User.
''' </summary>
Public Class User
    Implements ICloneable

    Private _whenCreated As DateTime
    Private _whenChanged As DateTime
    Private _altRecipient As String
    ''' <summary>
    ''' This is a Boolean, so it starts False. InitNewUser does not reset it, but Clone copies it.
    ''' </summary>
    Private _deliverAndRedirect As Boolean
    ''' <summary>
    ''' Field initializers run before the constructor body, so this list is created and then
    ''' replaced when InitNewUser assigns a new one.
    ''' </summary>
    Private _delegateBL As New List(Of String)
    Private _ExchangeHomeMDB As String
    Private _HideFromAddressLists As Boolean
    ''' <summary>
    ''' _ExchangeID and _body start as String.Empty. Unlike most fields, Clone copies them through
    ''' their public properties instead of directly.
    ''' </summary>
    Private _ExchangeID As String
    Private _body As String
    ''' <summary>
    ''' InfoArr is a public array that InitNewUser never assigns, so it stays Nothing until a caller
    ''' sets it.
    ''' </summary>
    Public InfoArr() As String
    'Felder in EOSKSI-Format
    Private _EOSKSIFELD(10) As String
    'Felder in Userfield-Format
    Private _xData(30) As String
    Private _msExchHomeServerName As String
    Private _msExchHomeServerVersion As String
    Private _msExchAssistantName As String
    ''' <summary>
    ''' _ExchangeSSL and _ExchangeFBA start False and are not copied. For example, cloning a user
    ''' with ExchangeSSL True gives a copy with ExchangeSSL False.
    ''' </summary>
    Private _ExchangeSSL As Boolean
    Private _ExchangeFBA As Boolean
    Private _ExchangeVersion As String
    Private _usrAlias As String
    Private _firstchargivenname As String
    Private _givenname As String
    Private _sn As String
    Private _initials As String
    Private _middleName As String
    Private _division As String
    Private _sAMAccountName As String
    Private _login As String
    Private _mail As String
    Private _mailnick As String
    Private _displayName As String
    Private _OurDisplayName As String
    ''' <summary>
    ''' There is no initializer, so this would be Nothing if a constructor skipped InitNewUser. Both
    ''' constructors call it, so the field starts as an empty list.
    ''' </summary>
    Private _memberOf As List(Of String)
    Private _distinguishedName As String
    Private _employeeType As String

    Private _description As String
    Private _telephoneNumber As String
    Private _facsimileTelephoneNumber As String
    Private _PhysicalDeliveryOfficeName As String
    Private _otherTelephone As String
    Private _wWWHomepage As String
    Private _url As String
    Private _streetAdress As String
    Private _postOfficeBox As String
    Private _l As String
    Private _st As String
    Private _postalCode As String
    Private _CO As String
    Private _C As String
    Private _UserPrincipalName As String
    Private _personalTitle As String
    Private _extensionName As String
    Private _info As String
    Private _title As String
    Private _department As String
    Private _departmentNumber As String
    Private _company As String
    Private _manager As String
    Private _cn As String
    Private _logonWorkstations As String
    Private _profilePath As String
    Private _scriptPath As String
    Private _homeDirectory As String
    Private _homeDrive As String
    Private _homePhone As String
    Private _otherHomePhone As String
    Private _pager As String
    Private _otherPager As String
    Private _mobile As String
    Private _otherMobile As String
    Private _otherFacsimileTelephoneNumber As String
    Private _ipPhone As String
    Private _otherIpPhone As String
    ''' <summary>
    ''' Both photo fields are typed as Object and stored without conversion. Clone copies only the
    ''' reference, so when the value is an array, source and clone point at the same array and a
    ''' change to its bytes shows in both.
    ''' </summary>
    Private _jpegPhoto As Object
    Private _thumbnailPhoto As Object

    ''' <summary>
    ''' InitNewUser must run first because it resets _login to String.Empty. Swapping these two
    ''' lines would discard the login argument.
    ''' </summary>
    Public Sub New(ByVal login As String)
        InitNewUser()
        _login = login
    End Sub

    Public Sub New()
        ' Login stays String.Empty here until a caller sets it through Login, or the caller uses
        ' New(login) instead.
        InitNewUser()
    End Sub

    ''' <summary>
    ''' Gives most string fields String.Empty and creates fresh lists, so callers can compare or
    ''' concatenate them without null checks. _msExchHomeServerVersion, _ExchangeVersion, _usrAlias,
    ''' _initials, _middleName, _division, _OurDisplayName, InfoArr and both photos are not set here
    ''' and stay Nothing. The Boolean and DateTime fields keep their type defaults.
    ''' </summary>
    Private Sub InitNewUser()
        ' Each string reset here becomes String.Empty rather than Nothing. For example,
        ' Mail.Length is 0 on a new User instead of throwing NullReferenceException.
        _login = String.Empty
        _sAMAccountName = String.Empty
        _displayName = String.Empty
        _mailnick = String.Empty
        _mail = String.Empty
        _description = String.Empty
        _msExchHomeServerName = String.Empty
        _msExchAssistantName = String.Empty
        _employeeType = String.Empty
        _givenname = String.Empty
        _firstchargivenname = String.Empty
        _sn = String.Empty
        _telephoneNumber = String.Empty
        _facsimileTelephoneNumber = String.Empty
        _PhysicalDeliveryOfficeName = String.Empty
        _otherTelephone = String.Empty
        _wWWHomepage = String.Empty
        _url = String.Empty
        _streetAdress = String.Empty
        _postOfficeBox = String.Empty
        _l = String.Empty
        _st = String.Empty
        _postalCode = String.Empty
        _C = String.Empty
        _CO = String.Empty
        _UserPrincipalName = String.Empty
        _info = String.Empty
        _title = String.Empty
        _department = String.Empty
        _departmentNumber = String.Empty
        _company = String.Empty
        _manager = String.Empty
        _logonWorkstations = String.Empty
        _profilePath = String.Empty
        _scriptPath = String.Empty
        _homeDirectory = String.Empty
        _homeDrive = String.Empty
        _homePhone = String.Empty
        _otherHomePhone = String.Empty
        _pager = String.Empty
        _otherPager = String.Empty
        _mobile = String.Empty
        _otherMobile = String.Empty
        _otherFacsimileTelephoneNumber = String.Empty
        _ipPhone = String.Empty
        _otherIpPhone = String.Empty
        _cn = String.Empty
        _distinguishedName = String.Empty
        _personalTitle = String.Empty
        _extensionName = String.Empty


        ' The loop bounds 0 To 30 and 0 To 10 match the declared upper bounds of _xData and
        ' _EOSKSIFELD, which hold 31 and 11 elements. If an array is resized, these loops and the
        ' ones in Clone must change with it, or slots will stay Nothing or the loop will throw
        ' IndexOutOfRangeException.
        For i As Integer = 0 To 30
            _xData(i) = String.Empty
        Next
        For i As Integer = 0 To 10
            _EOSKSIFELD(i) = String.Empty
        Next
        ' These resets follow the array loops, but each statement sets a separate field, so their
        ' order does not matter.
        _ExchangeID = String.Empty
        _body = String.Empty
        ' With new empty lists, MemberOf.Count and delegateBL.Count are 0 on a new User instead of
        ' throwing.
        _memberOf = New List(Of String)
        _delegateBL = New List(Of String)
        _ExchangeHomeMDB = String.Empty
        ' This restates the Boolean default of False. _deliverAndRedirect, _ExchangeSSL and
        ' _ExchangeFBA get no such line but also start False.
        _HideFromAddressLists = False
        _altRecipient = String.Empty

    End Sub

    ''' <summary>
    ''' Neither InitNewUser nor Clone touches this value, so it stays DateTime.MinValue until it is
    ''' set. A clone always has DateTime.MinValue here.
    ''' </summary>
    Public Property whenCreated() As DateTime
        Get
            Return _whenCreated
        End Get
        Set(ByVal value As DateTime)
            _whenCreated = value
        End Set
    End Property

    ''' <summary>
    ''' Like whenCreated, this is neither set by InitNewUser nor copied by Clone. A new User and a
    ''' clone both report DateTime.MinValue until a caller assigns it.
    ''' </summary>
    Public Property whenChanged() As DateTime
        Get
            Return _whenChanged
        End Get
        Set(ByVal value As DateTime)
            _whenChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone together with DeliverAndRedirect. The setter
    ''' stores any value, Nothing included, without checks.
    ''' </summary>
    Public Property AltRecipient() As String
        Get
            Return _altRecipient
        End Get
        Set(ByVal value As String)
            _altRecipient = value
        End Set
    End Property

    Public Property DeliverAndRedirect() As Boolean
        Get
            Return _deliverAndRedirect
        End Get
        Set(ByVal value As Boolean)
            _deliverAndRedirect = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the list itself, not a copy, so adding or removing entries through it
    ''' changes this user. Clone copies the entries into a new list, so a clone has its own list.
    ''' </summary>
    Public Property delegateBL() As List(Of String)
        Get
            Return _delegateBL
        End Get
        Set(ByVal value As List(Of String))
            ' The setter stores the caller's list itself, so later edits by the caller show up in
            ' this user. Assigning Nothing is allowed, and Clone then keeps it as Nothing.
            _delegateBL = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone. Nothing here checks its format.
    ''' </summary>
    Public Property ExchangeHomeMDB() As String
        Get
            Return _ExchangeHomeMDB
        End Get
        Set(ByVal value As String)
            _ExchangeHomeMDB = value
        End Set
    End Property

    ''' <summary>
    ''' False on a new User. Clone copies the current value.
    ''' </summary>
    Public Property HideFromAddressLists() As Boolean
        Get
            Return _HideFromAddressLists
        End Get
        Set(ByVal value As Boolean)
            _HideFromAddressLists = value
        End Set
    End Property

    ''' <summary>
    ''' Only the fields assigned below are copied. whenCreated, whenChanged, the server version,
    ''' SSL and FBA flags, ExchangeVersion, usrAlias, initials, middleName, division,
    ''' OurDisplayName and InfoArr keep the values a new User gets from InitNewUser.
    ''' New User runs InitNewUser, so the clone's arrays already exist before the loops fill them.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim clonedUser As New User
        ' Strings are immutable, so copying the references gives the clone independent values: a
        ' later assignment on either user replaces only that user's field.
        clonedUser._login = _login
        clonedUser._sAMAccountName = _sAMAccountName
        clonedUser._displayName = _displayName
        clonedUser._mailnick = _mailnick
        clonedUser._mail = _mail
        clonedUser._description = _description
        clonedUser._msExchHomeServerName = _msExchHomeServerName
        clonedUser._msExchAssistantName = _msExchAssistantName
        clonedUser._employeeType = _employeeType
        clonedUser._givenname = _givenname
        clonedUser._firstchargivenname = _firstchargivenname
        clonedUser._sn = _sn
        clonedUser._telephoneNumber = _telephoneNumber
        clonedUser._facsimileTelephoneNumber = _facsimileTelephoneNumber
        clonedUser._PhysicalDeliveryOfficeName = _PhysicalDeliveryOfficeName
        clonedUser._otherTelephone = _otherTelephone
        clonedUser._wWWHomepage = _wWWHomepage
        clonedUser._url = _url
        clonedUser._streetAdress = _streetAdress
        clonedUser._postOfficeBox = _postOfficeBox
        clonedUser._l = _l
        clonedUser._st = _st
        clonedUser._postalCode = _postalCode
        clonedUser._C = _C
        clonedUser._CO = _CO
        clonedUser._UserPrincipalName = _UserPrincipalName
        clonedUser._info = _info
        clonedUser._title = _title
        clonedUser._department = _department
        clonedUser._departmentNumber = _departmentNumber
        clonedUser._company = _company
        clonedUser._manager = _manager
        clonedUser._logonWorkstations = _logonWorkstations
        clonedUser._profilePath = _profilePath
        clonedUser._scriptPath = _scriptPath
        clonedUser._homeDirectory = _homeDirectory
        clonedUser._homeDrive = _homeDrive
        clonedUser._homePhone = _homePhone
        clonedUser._otherHomePhone = _otherHomePhone
        clonedUser._pager = _pager
        clonedUser._otherPager = _otherPager
        clonedUser._mobile = _mobile
        clonedUser._otherMobile = _otherMobile
        clonedUser._otherFacsimileTelephoneNumber = _otherFacsimileTelephoneNumber
        clonedUser._ipPhone = _ipPhone
        clonedUser._otherIpPhone = _otherIpPhone
        clonedUser._cn = _cn
        clonedUser._distinguishedName = _distinguishedName
        clonedUser._personalTitle = _personalTitle
        clonedUser._extensionName = _extensionName
        clonedUser._altRecipient = _altRecipient
        clonedUser._deliverAndRedirect = _deliverAndRedirect
        ' The Nothing check is needed because the List(Of String) copy constructor throws
        ' ArgumentNullException on Nothing. A user whose delegateBL was set to Nothing clones to
        ' Nothing instead.
        clonedUser._delegateBL = If(_delegateBL Is Nothing, Nothing, New List(Of String)(_delegateBL))
        clonedUser._ExchangeHomeMDB = _ExchangeHomeMDB
        clonedUser._HideFromAddressLists = _HideFromAddressLists
        ' Unlike the two lists, the photos are not duplicated, so source and clone share whatever
        ' object they hold.
        clonedUser._jpegPhoto = _jpegPhoto
        clonedUser._thumbnailPhoto = _thumbnailPhoto
        ' Copies element by element into the clone's own arrays. Setting xData or EOSKSIFELD on
        ' one object afterwards does not affect the other.
        For i As Integer = 0 To 30
            clonedUser._xData(i) = _xData(i)
        Next
        For i As Integer = 0 To 10
            clonedUser._EOSKSIFELD(i) = _EOSKSIFELD(i)
        Next
        ' These two go through the properties rather than the fields. Both setters only store the
        ' value, so the result is the same as a direct field copy.
        clonedUser.ExchangeID = _ExchangeID
        clonedUser.Body = _body
        ' Assigns a copy of the list. Groups added to or removed from MemberOf on one object do
        ' not affect the other.
        clonedUser.MemberOf = If(_memberOf Is Nothing, Nothing, New List(Of String)(_memberOf))

        Return clonedUser
    End Function

    ''' <summary>
    ''' Starts as String.Empty. Clone copies it through this setter.
    ''' </summary>
    Public Property ExchangeID() As String
        Get
            Return _ExchangeID
        End Get
        Set(ByVal value As String)
            _ExchangeID = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty. The text is stored as given, with no trimming or length limit.
    ''' </summary>
    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal value As String)
            _body = value
        End Set
    End Property

    ''' <summary>
    ''' This is the default property, so user(3) reads the same slot as user.EOSKSIFELD(3). Valid
    ''' indexes are 0 to 10. Any other index throws IndexOutOfRangeException from the array access.
    ''' </summary>
    Default Public Property EOSKSIFELD(ByVal i As Integer) As String
        Get
            Return _EOSKSIFELD(i)
        End Get
        Set(ByVal value As String)
            ' The setter stores Nothing as given, so a later read can return Nothing even though
            ' InitNewUser filled every slot with String.Empty.
            _EOSKSIFELD(i) = value
        End Set
    End Property

    ''' <summary>
    ''' Valid indexes are 0 to 30. Any other index throws IndexOutOfRangeException. Slot 15 also
    ''' drives CanChangeForwarding.
    ''' </summary>
    Property xData(ByVal i As Integer) As String
        Get
            Return _xData(i)
        End Get
        Set(ByVal value As String)
            ' As with EOSKSIFELD, writing Nothing is allowed. Writing Nothing to slot 15 makes
            ' CanChangeForwarding return True.
            _xData(i) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False only when xData(15) equals "x", ignoring case. For example, "x" or "X" gives
    ''' False, while String.Empty, "y" or "xx" gives True. A Nothing value compares unequal to "x",
    ''' so it also gives True.
    ''' </summary>
    Public ReadOnly Property CanChangeForwarding() As Boolean
        Get
            ' Passing True as the third argument makes the comparison ignore case, using the
            ' current culture. A result of 0 means the strings are equal.
            If String.Compare(xData(15), "x", True) = 0 Then
                Return (False)
            End If
            Return (True)
        End Get
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone, unlike msExchHomeServerVersion just below it.
    ''' </summary>
    Public Property msExchHomeServerName() As String
        Get
            Return _msExchHomeServerName
        End Get
        Set(ByVal value As String)
            _msExchHomeServerName = value
        End Set
    End Property

    ''' <summary>
    ''' This is Nothing on a new User and on any clone. Test it with String.IsNullOrEmpty rather
    ''' than comparing it with String.Empty.
    ''' </summary>
    Public Property msExchHomeServerVersion() As String
        Get
            Return _msExchHomeServerVersion
        End Get
        Set(ByVal value As String)
            _msExchHomeServerVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone. The setter does no checks.
    ''' </summary>
    Public Property msExchAssistantName() As String
        Get
            Return _msExchAssistantName
        End Get
        Set(ByVal value As String)
            _msExchAssistantName = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag that reads False on a new User and on any clone, whatever the source held.
    ''' </summary>
    Public Property ExchangeSSL() As Boolean
        Get
            Return _ExchangeSSL
        End Get
        Set(ByVal value As Boolean)
            _ExchangeSSL = value
        End Set
    End Property

    Public Property ExchangeFBA() As Boolean
        Get
            Return _ExchangeFBA
        End Get
        Set(ByVal value As Boolean)
            _ExchangeFBA = value
        End Set
    End Property

    ''' <summary>
    ''' Like msExchHomeServerVersion, this is Nothing on a new User and is not copied by Clone.
    ''' </summary>
    Public Property ExchangeVersion() As String
        Get
            Return _ExchangeVersion
        End Get
        Set(ByVal value As String)
            _ExchangeVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing. Cloning a user whose usrAlias is set gives a copy whose usrAlias is
    ''' Nothing.
    ''' </summary>
    Public Property usrAlias() As String
        Get
            Return _usrAlias
        End Get
        Set(ByVal value As String)
            _usrAlias = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of givenName: setting givenName does not update this value, and no code here
    ''' derives one from the other.
    ''' </summary>
    Public Property firstchargivenname() As String
        Get
            Return _firstchargivenname
        End Get
        Set(ByVal value As String)
            _firstchargivenname = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _givenname, which starts as String.Empty and is copied by Clone.
    ''' </summary>
    Public Property givenName() As String
        Get
            Return _givenname
        End Get
        Set(ByVal value As String)
            _givenname = value
        End Set
    End Property

    Public Property sn() As String
        Get
            Return _sn
        End Get
        Set(ByVal value As String)
            _sn = value
        End Set
    End Property

    ''' <summary>
    ''' initials, middleName and division all start as Nothing and are left out of Clone, so a clone
    ''' reads Nothing for all three.
    ''' </summary>
    Public Property initials() As String
        Get
            Return _initials
        End Get
        Set(ByVal value As String)
            _initials = value
        End Set
    End Property

    Public Property middleName() As String
        Get
            Return _middleName
        End Get
        Set(ByVal value As String)
            _middleName = value
        End Set
    End Property

    Public Property division() As String
        Get
            Return _division
        End Get
        Set(ByVal value As String)
            _division = value
        End Set
    End Property

    Public Property sAMAccountName() As String
        Get
            Return _sAMAccountName
        End Get
        Set(ByVal value As String)
            _sAMAccountName = value
        End Set
    End Property


    ''' <summary>
    ''' Set by New(login) and independent of sAMAccountName. Neither property updates the other.
    ''' </summary>
    Public Property Login() As String
        Get
            Return _login
        End Get
        Set(ByVal value As String)
            _login = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. No address format is checked here, and the value is independent of
    ''' MailNickName and UserPrincipalName.
    ''' </summary>
    Public Property Mail() As String
        Get
            Return _mail
        End Get
        Set(ByVal value As String)
            _mail = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone. Setting Mail does not change it.
    ''' </summary>
    Public Property MailNickName() As String
        Get
            Return _mailnick
        End Get
        Set(ByVal value As String)
            _mailnick = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of OurDisplayName. A new User reads String.Empty here but Nothing from
    ''' OurDisplayName.
    ''' </summary>
    Public Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property

    ''' <summary>
    ''' Clone leaves this Nothing even when DisplayName is copied, so code that reads it on a clone
    ''' must handle Nothing.
    ''' </summary>
    Public Property OurDisplayName() As String
        Get
            Return _OurDisplayName
        End Get
        Set(ByVal value As String)
            _OurDisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Like delegateBL, the getter returns the live list. Clone gives the copy its own list, so
    ''' edits through one User do not reach the other.
    ''' </summary>
    Public Property MemberOf() As List(Of String)
        Get
            Return _memberOf
        End Get
        Set(ByVal value As List(Of String))
            _memberOf = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty. The value is stored whole, without any parsing of its parts.
    ''' </summary>
    Public Property DistinguishedName() As String
        Get
            Return _distinguishedName
        End Get
        Set(ByVal value As String)
            _distinguishedName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty and is copied by Clone.
    ''' </summary>
    Public Property employeeType() As String
        Get
            Return _employeeType
        End Get
        Set(ByVal value As String)
            _employeeType = value
        End Set
    End Property


    ''' <summary>
    ''' This and most of the string properties after it only read and write their field. Each starts
    ''' as String.Empty and is copied by Clone.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property TelephoneNumber() As String
        Get
            Return _telephoneNumber
        End Get
        Set(ByVal value As String)
            _telephoneNumber = value
        End Set
    End Property

    Public Property FacsimileTelephoneNumber() As String
        Get
            Return _facsimileTelephoneNumber
        End Get
        Set(ByVal value As String)
            _facsimileTelephoneNumber = value
        End Set
    End Property

    Public Property PhysicalDeliveryOfficeName() As String
        Get
            Return _PhysicalDeliveryOfficeName
        End Get
        Set(ByVal value As String)
            _PhysicalDeliveryOfficeName = value
        End Set
    End Property

    Public Property otherTelephone() As String
        Get
            Return _otherTelephone
        End Get
        Set(ByVal value As String)
            _otherTelephone = value
        End Set
    End Property

    Public Property wWWHomepage() As String
        Get
            Return _wWWHomepage
        End Get
        Set(ByVal value As String)
            _wWWHomepage = value
        End Set
    End Property

    Public Property url() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property

    Public Property streetAdress() As String
        Get
            Return _streetAdress
        End Get
        Set(ByVal value As String)
            _streetAdress = value
        End Set
    End Property

    Public Property postOfficeBox() As String
        Get
            Return _postOfficeBox
        End Get
        Set(ByVal value As String)
            _postOfficeBox = value
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter only pass the string through. It starts as String.Empty and Clone
    ''' copies it.
    ''' </summary>
    Public Property l() As String
        Get
            Return _l
        End Get
        Set(ByVal value As String)
            _l = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned unchanged. It starts as String.Empty and is copied by Clone.
    ''' </summary>
    Public Property st() As String
        Get
            Return _st
        End Get
        Set(ByVal value As String)
            _st = value
        End Set
    End Property

    Public Property postalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal value As String)
            _postalCode = value
        End Set
    End Property

    ''' <summary>
    ''' CO and C are separate fields, and setting one does not change the other. Both start as
    ''' String.Empty and both are copied by Clone.
    ''' </summary>
    Public Property CO() As String
        Get
            Return _CO
        End Get
        Set(ByVal value As String)
            _CO = value
        End Set
    End Property

    Public Property C() As String
        Get
            Return _C
        End Get
        Set(ByVal value As String)
            _C = value
        End Set
    End Property

    Public Property UserPrincipalName() As String
        Get
            Return _UserPrincipalName
        End Get
        Set(ByVal value As String)
            _UserPrincipalName = value
        End Set
    End Property


    ''' <summary>
    ''' personalTitle and extensionName are the last two strings InitNewUser resets, and Clone
    ''' copies both.
    ''' </summary>
    Public Property personalTitle() As String
        Get
            Return _personalTitle
        End Get
        Set(ByVal value As String)
            _personalTitle = value
        End Set
    End Property

    Public Property extensionName() As String
        Get
            Return _extensionName
        End Get
        Set(ByVal value As String)
            _extensionName = value
        End Set
    End Property

    Public Property info() As String
        Get
            Return _info
        End Get
        Set(ByVal value As String)
            _info = value
        End Set
    End Property

    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property department() As String
        Get
            Return _department
        End Get
        Set(ByVal value As String)
            _department = value
        End Set
    End Property

    Public Property departmentNumber() As String
        Get
            Return _departmentNumber
        End Get
        Set(ByVal value As String)
            _departmentNumber = value
        End Set
    End Property

    Public Property company() As String
        Get
            Return _company
        End Get
        Set(ByVal value As String)
            _company = value
        End Set
    End Property

    ''' <summary>
    ''' This is a plain String, and nothing here resolves it to another User object.
    ''' </summary>
    Public Property manager() As String
        Get
            Return _manager
        End Get
        Set(ByVal value As String)
            _manager = value
        End Set
    End Property

    Public Property cn() As String
        Get
            Return _cn
        End Get
        Set(ByVal value As String)
            _cn = value
        End Set
    End Property

    Public Property logonWorkstations() As String
        Get
            Return _logonWorkstations
        End Get
        Set(ByVal value As String)
            _logonWorkstations = value
        End Set
    End Property

    ''' <summary>
    ''' Path values such as this one, scriptPath and homeDirectory are kept as plain strings.
    ''' Nothing here checks that they exist or are well formed.
    ''' </summary>
    Public Property profilePath() As String
        Get
            Return _profilePath
        End Get
        Set(ByVal value As String)
            _profilePath = value
        End Set
    End Property

    Public Property scriptPath() As String
        Get
            Return _scriptPath
        End Get
        Set(ByVal value As String)
            _scriptPath = value
        End Set
    End Property

    Public Property homeDirectory() As String
        Get
            Return _homeDirectory
        End Get
        Set(ByVal value As String)
            _homeDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no check of its length or format.
    ''' </summary>
    Public Property homeDrive() As String
        Get
            Return _homeDrive
        End Get
        Set(ByVal value As String)
            _homeDrive = value
        End Set
    End Property

    Public Property homePhone() As String
        Get
            Return _homePhone
        End Get
        Set(ByVal value As String)
            _homePhone = value
        End Set
    End Property

    Public Property otherHomePhone() As String
        Get
            Return _otherHomePhone
        End Get
        Set(ByVal value As String)
            _otherHomePhone = value
        End Set
    End Property

    Public Property pager() As String
        Get
            Return _pager
        End Get
        Set(ByVal value As String)
            _pager = value
        End Set
    End Property

    Public Property otherPager() As String
        Get
            Return _otherPager
        End Get
        Set(ByVal value As String)
            _otherPager = value
        End Set
    End Property

    Public Property mobile() As String
        Get
            Return _mobile
        End Get
        Set(ByVal value As String)
            _mobile = value
        End Set
    End Property

    Public Property otherMobile() As String
        Get
            Return _otherMobile
        End Get
        Set(ByVal value As String)
            _otherMobile = value
        End Set
    End Property

    Public Property otherFacsimileTelephoneNumber() As String
        Get
            Return _otherFacsimileTelephoneNumber
        End Get
        Set(ByVal value As String)
            _otherFacsimileTelephoneNumber = value
        End Set
    End Property

    Public Property ipPhone() As String
        Get
            Return _ipPhone
        End Get
        Set(ByVal value As String)
            _ipPhone = value
        End Set
    End Property

    Public Property otherIpPhone() As String
        Get
            Return _otherIpPhone
        End Get
        Set(ByVal value As String)
            _otherIpPhone = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object, so any value can be stored here. The getter returns the same reference that
    ''' was set, not a copy.
    ''' </summary>
    Public Property jpegPhoto() As Object
        Get
            Return _jpegPhoto
        End Get
        Set(ByVal value As Object)
            _jpegPhoto = value
        End Set
    End Property

    ''' <summary>
    ''' Same as jpegPhoto: Nothing on a new User, and Clone shares the reference with the source.
    ''' </summary>
    Public Property thumbnailPhoto() As Object
        Get
            Return _thumbnailPhoto
        End Get
        Set(ByVal value As Object)
            _thumbnailPhoto = value
        End Set
    End Property

End Class
