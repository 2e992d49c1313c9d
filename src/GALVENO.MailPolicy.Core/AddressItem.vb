''' <summary>
''' The KnownType attribute names the static KnownTypes method, which the serializer calls to learn
''' which types may stand in for an AddressItem.
''' </summary>
<Serializable()>
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.Serialization.DataContract()>
<System.Runtime.Serialization.KnownType("KnownTypes")>
 Public Class AddressItem
     Implements IAddressItem

     Protected Shared _emailRegex As New System.Text.RegularExpressions.Regex("[a-zA-Z0-9.!#$%&'*+/=?^_`{|}~-]+@[a-zA-Z0-9](?:[a-zA-Z0-9-]{0,61}[a-zA-Z0-9])?(?:\.[a-zA-Z0-9](?:[a-zA-Z0-9-]{0,61}[a-zA-Z0-9])?)*", System.Text.RegularExpressions.RegexOptions.Compiled)

     ''' <summary>
     ''' Constant value that contains LegacyExchangeDN address type.
     ''' </summary>
     Public Const LEGASYEXCHANGEDN_NATIVETYPE As String = "legacyExchangeDN"
     ''' <summary>
     ''' Constant value that contains SMTP address type.
     ''' </summary>
     Public Const SMTP_NATIVETYPE As String = "SMTP"


     ''' <summary>
     ''' Email is empty, so Domain and SmtpAddress return empty, and so does ToString. This one
     ''' shared instance is seen by all callers.
     ''' </summary>
     Public Shared Empty As AddressItem = New AddressItem(String.Empty)

     Private Shared _parsers As New List(Of Func(Of String, AddressItem))

     ''' <summary>
     ''' This method allows other components to register email addresses in whatever format they prefer.
     ''' This event method is run first and the parsed address is used when found.
     ''' </summary>
     ''' <param name="parser">
     ''' A function that takes the a string to parse and returns an Address Item.
     ''' </param>
     Public Shared Sub AddEmailParser(ByVal parser As Func(Of String, AddressItem))
         ' Parsers run in registration order. A registered parser cannot be removed.
         _parsers.Add(parser)
     End Sub

     Public Shared Function Parse(ByVal value As String) As AddressItem
         ' The first parser returning a non-Nothing item wins. A parser that throws is treated
         ' like one that returned Nothing.
         For Each parser As Func(Of String, AddressItem) In _parsers
             Try
                 Dim parsedAddress As AddressItem = parser(value)
                 If parsedAddress IsNot Nothing Then
                     Return parsedAddress
                 End If
             Catch ex As Exception
             End Try
         Next
         ' Only reached when no parser matched. The result is a plain SMTP AddressItem with no
         ' display name.
         Dim match As System.Text.RegularExpressions.Match = _emailRegex.Match(value)
         If match.Success Then
             Return New AddressItem(match.Value)
         End If

         ' Nothing means no parser matched and the text held no address.
         Return Nothing
     End Function

     Public Sub New()

     End Sub

     ''' <summary>
     ''' The email is left unset here, so Domain and SmtpAddress stay empty until Email is assigned.
     ''' </summary>
     Public Sub New(ByVal nativeAddress As String, ByVal nativeAddressType As String)
         _nativeAddress = nativeAddress
         _nativeAddressType = nativeAddressType
     End Sub

    Public Sub New(ByVal email As String)
        ' Writes the field directly, so this email is neither trimmed nor replaced when Nothing,
        ' unlike assigning through Email.
        _email = email
        _nativeAddressType = SMTP_NATIVETYPE
        _nativeAddress = email
    End Sub

    Private _displayName As String
    <System.Runtime.Serialization.DataMember()> _
    Public Property DisplayName() As String Implements IAddressItem.DisplayName
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            ' Nothing and empty are both stored as empty, and other values are trimmed, so the
            ' getter never returns Nothing after a set.
            If String.IsNullOrEmpty(value) Then
                value = String.Empty
            End If

            _displayName = value.Trim()
        End Set
    End Property

    Public ReadOnly Property Domain() As String
        Get
            If String.IsNullOrEmpty(Email) OrElse Not Email.Contains("@") Then
                Return String.Empty
            End If
            Return Email.Substring(Email.IndexOf("@") + 1)
        End Get
    End Property

    Private _email As String
    <System.Runtime.Serialization.DataMember()> _
    Public Property Email() As String Implements IAddressItem.Email
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                value = String.Empty
            End If
            _email = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' Derived from Email and DisplayName. The setter drops its value, so a deserialized
    ''' SmtpAddress is replaced by the derived one.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    Public Property SmtpAddress() As String Implements IAddressItem.SmtpAddress
        Get
            If String.IsNullOrEmpty(Email) Then
                Return String.Empty
            End If
            Dim ret As String = String.Format("<{0}>", Email)
            If Not String.IsNullOrEmpty(DisplayName) Then
                ret = DisplayName + " " + ret
            End If
            Return ret
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' A legacyExchangeDN address prints its native value, because its Email may be empty. Every
    ''' other type prints SmtpAddress.
    ''' </summary>
    Public Overrides Function ToString() As String
        'this will be a legacy exchange dn
        If NativeAddressType = LEGASYEXCHANGEDN_NATIVETYPE Then
            Return NativeAddress
        End If

        Return SmtpAddress
    End Function

    ''' <summary>
    ''' Compares Email only, case-sensitively, ignoring display name and native address. It
    ''' overloads rather than overrides Object.Equals, so collections using default equality do not
    ''' call it.
    ''' </summary>
    Public Overloads Function Equals(other As IAddressItem) As Boolean Implements IAddressItem.Equals
        Return (String.Compare(other.Email, Email) = 0)
    End Function

    ' If NativeAddressType = SMTP_NATIVETYPE or not defined, NativeAddress contains the email address.
    ' Anything else, NativeAddress is an exchange specific value and should not be used in non exchange code.
    Private _nativeAddress As String
    <System.Runtime.Serialization.DataMember()> _
    Public Property NativeAddress() As String Implements IAddressItem.NativeAddress
        Get
            Return _nativeAddress
        End Get
        Set(ByVal value As String)
            _nativeAddress = value
        End Set
    End Property

    ' If SMTP_NATIVETYPE or not defined, NativeAddress contains the email address.
    ' Anything else, NativeAddress is an exchange specific value and should not be used in non exchange code.
    Private _nativeAddressType As String
    <System.Runtime.Serialization.DataMember()> _
    Public Property NativeAddressType() As String Implements IAddressItem.NativeAddressType
        Get
            Return _nativeAddressType
        End Get
        Set(ByVal value As String)
            _nativeAddressType = value
        End Set
    End Property

    ''' <summary>
    ''' The serializer calls this through the KnownType attribute. A derived type it does not return
    ''' fails to serialize as an AddressItem.
    ''' </summary>
    Public Shared Function KnownTypes() As IEnumerable(Of Type)
        Return Functions.GetKnownTypes(Of AddressItem)()
    End Function
End Class
