''' <summary>
''' AddressItem subclass that adds the address it was derived from, a string dictionary of
''' properties, and a flag saying whether those properties were fetched. Its constructors pass
''' straight to the base email and native-address constructors. It declares no parameterless
''' constructor.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class ServerAddressItem
    Inherits AddressItem

    Public Sub New(ByVal email As String)
        MyBase.New(email)
    End Sub

    Public Sub New(ByVal nativeAddress As String, ByVal nativeAddressType As String)
        MyBase.New(nativeAddress, nativeAddressType)
    End Sub

    Private _originalRecipient As AddressItem = Nothing
    <System.Runtime.Serialization.DataMember()> _
    Public Property OriginalRecipient() As AddressItem
        Get
            Return _originalRecipient
        End Get
        Set(ByVal value As AddressItem)
            _originalRecipient = value
        End Set
    End Property
    ''' <summary>
    ''' StringDictionary stores keys lower-cased and compares them without regard to case, so "Mail"
    ''' and "mail" name the same entry.
    ''' </summary>
    Private _adProperties As New Specialized.StringDictionary
    <System.Runtime.Serialization.DataMember()> _
    Public Property ADProperties() As Specialized.StringDictionary
        Get
            Return _adProperties
        End Get
        Set(ByVal value As Specialized.StringDictionary)
            _adProperties = value
        End Set
    End Property
    ''' <summary>
    ''' Kept separate from ADProperties being empty, so an address whose fetch returned nothing can
    ''' be told apart from one never fetched.
    ''' </summary>
    Private _adPropertiesFetched As Boolean = False
    <System.Runtime.Serialization.DataMember()> _
    Public Property AdPropertiesFetched() As Boolean
        Get
            Return _adPropertiesFetched
        End Get
        Set(ByVal value As Boolean)
            _adPropertiesFetched = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one line from Email and OriginalRecipient. AppendFormat calls
    ''' OriginalRecipient.ToString, which gives the SMTP form or, for a legacyExchangeDN address,
    ''' its native address. A Nothing recipient prints as empty text.
    ''' </summary>
    Public Function ToStringInfo() As String
        Dim ret As New System.Text.StringBuilder()

        ret.AppendFormat("Email:{0}, ", Email)
        ret.AppendFormat("OrigRecipient:{0}, ", OriginalRecipient)
        Return ret.ToString()
    End Function

End Class
