' Holds the person attributes shared by users and contacts: names, postal details, phone numbers
' and web pages. Fetch copies a fixed set of single-valued and multi-valued directory attributes
' into the inherited property store. Every property here reads or writes one key of that store.
' Each key is the directory attribute name, which often differs from the property name, and Fetch
' must list that same key for the value to be present after loading. Derived classes call this
' Fetch first and then load their own attributes.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public MustInherit Class ADOrganizationalPerson
    Inherits ADObject

    ''' <summary>
    ''' Both lists are built on first read by the shared properties below and are then shared by
    ''' every instance.
    ''' </summary>
    Private Shared _stringAttributeList As String()
    Private Shared _multiStringAttributeList As String()

    ''' <summary>
    ''' Protected because the class is abstract; instances come from the factory methods of derived
    ''' classes.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' When de is Nothing, only the base Fetch runs and no person attributes are loaded here.
    ''' </summary>
    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)
      If de IsNot Nothing Then
        ' Me.StringAttributeList binds at compile time to this class's private shared list. A
        ' derived class therefore cannot change which attributes are read here.
        LoadStringProperties(de, Me.StringAttributeList)
        ' Multi-valued attributes are loaded separately; the array properties below DirectCast
        ' these stored values to String().
        LoadMultiStringProperties(de, Me.MultiStringAttributeList)
      End If
    End Sub

    ''' <summary>
    ''' Each single-valued property casts the stored value to String with CType and writes through
    ''' SetPropertyPublic. The key must be spelled as in StringAttributeList for Fetch to fill it.
    ''' </summary>
    Public Property Company As String
      Get
        Return CType(Me.GetStringPropertyPublic("company"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("company", Value)
      End Set
    End Property

    Public Property StreetAddress As String
      Get
        Return CType(Me.GetStringPropertyPublic("streetAddress"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("streetAddress", Value)
      End Set
    End Property

    ''' <summary>
    ''' Uses attribute "c", which is separate from "CO" used by Country, so setting one leaves the
    ''' other as it was.
    ''' </summary>
    Public Property CountryName As String
      Get
        Return CType(Me.GetStringPropertyPublic("c"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("c", Value)
      End Set
    End Property

    Public Property Country As String
      Get
        Return CType(Me.GetStringPropertyPublic("CO"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("CO", Value)
      End Set
    End Property

    Public Property Department As String
      Get
        Return CType(Me.GetStringPropertyPublic("department"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("department", Value)
      End Set
    End Property

    Public Property Mail As String
      Get
        Return CType(Me.GetStringPropertyPublic("mail"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("mail", Value)
      End Set
    End Property

    Public Property Title As String
      Get
        Return CType(Me.GetStringPropertyPublic("title"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("title", Value)
      End Set
    End Property

    Public Property FacsimileTelephoneNumber As String
      Get
        Return CType(Me.GetStringPropertyPublic("facsimileTelephoneNumber"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("facsimileTelephoneNumber", Value)
      End Set
    End Property

    ''' <summary>
    ''' Gives the first letter of GivenName as a one-character string, or an empty string when there
    ''' is no given name.
    ''' </summary>
    Public ReadOnly Property FirstCharGivenName As String
      Get
        Try
          ' IIf evaluates both branches before choosing, so Chars(0) runs even for an empty or
          ' missing name and throws. The Catch turns that into String.Empty. For "Anna" the result
          ' is "A".
          Return IIf(Not String.IsNullOrEmpty(Me.GivenName), GivenName.Chars(0), "")
        Catch ex As Exception
          Return String.Empty
        End Try
      End Get
    End Property

    Public Property GivenName As String
      Get
        Return CType(Me.GetStringPropertyPublic("givenname"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("givenname", Value)
      End Set
    End Property

    Public Property Division As String
      Get
        Return CType(Me.GetStringPropertyPublic("division"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("division", Value)
      End Set
    End Property

    Public Property Initials As String
      Get
        Return CType(Me.GetStringPropertyPublic("initials"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("initials", Value)
      End Set
    End Property

    Public Property DestinationIndicator As String
      Get
        Return CType(Me.GetStringPropertyPublic("destinationIndicator"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("destinationIndicator", Value)
      End Set
    End Property

    Public Property Manager As String
      Get
        Return CType(Me.GetStringPropertyPublic("manager"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("manager", Value)
      End Set
    End Property

    ''' <summary>
    ''' Joins the OtherFacsimileTelephoneNumber values with a single space through
    ''' GetStringFromArray. The other ...String properties below work the same way for their arrays.
    ''' </summary>
    Public ReadOnly Property OtherFacsimileTelephoneNumberString As String
      Get
        Return GetStringFromArray(OtherFacsimileTelephoneNumber, " ")
      End Get
    End Property

    ''' <summary>
    ''' DirectCast passes Nothing through when no value is stored, but any stored value that is not
    ''' a String() raises InvalidCastException.
    ''' </summary>
    Public Property OtherFacsimileTelephoneNumber As String()
      Get
        Return DirectCast(GetObjectProperty("otherFacsimileTelephoneNumber"), String())
      End Get
      Set
        SetPropertyPublic("otherFacsimileTelephoneNumber", Value)
      End Set
    End Property

    Public ReadOnly Property OtherHomePhoneString As String
      Get
        Return GetStringFromArray(OtherHomePhone, " ")
      End Get
    End Property

    Public Property OtherHomePhone As String()
      Get
        Return DirectCast(GetObjectProperty("otherHomePhone"), String())
      End Get
      Set
        Me.SetPropertyPublic("otherHomePhone", Value)
      End Set
    End Property

    Public Property HomePhone As String
      Get
        Return CType(Me.GetStringPropertyPublic("homePhone"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("homePhone", Value)
      End Set
    End Property

    ''' <summary>
    ''' Stored under the directory attribute "info". ADContact and ADUser expose this same value as
    ''' IADMailRecipient.Comment.
    ''' </summary>
    Public Property Comment As String
      Get
        Return CType(Me.GetStringPropertyPublic("info"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("info", Value)
      End Set
    End Property

    Public ReadOnly Property OtherIpPhoneString As String
      Get
        Return GetStringFromArray(OtherIpPhone, " ")
      End Get
    End Property

    Public Property OtherIpPhone As String()
      Get
        Return DirectCast(GetObjectProperty("otherIpPhone"), String())
      End Get
      Set
        SetPropertyPublic("otherIpPhone", Value)
      End Set
    End Property

    Public Property Mobile As String
      Get
        Return CType(Me.GetStringPropertyPublic("mobile"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("mobile", Value)
      End Set
    End Property

    Public ReadOnly Property OtherPagerString As String
      Get
        Return GetStringFromArray(OtherPager, " ")
      End Get
    End Property

    Public Property OtherPager As String()
      Get
        Return DirectCast(GetObjectProperty("otherPager"), String())
      End Get
      Set
        SetPropertyPublic("otherPager", Value)
      End Set
    End Property

    Public Property PersonalTitle As String
      Get
        Return CType(Me.GetStringPropertyPublic("personalTitle"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("personalTitle", Value)
      End Set
    End Property

    Public Property WWWHomePage As String
      Get
        Return CType(Me.GetStringPropertyPublic("wWWHomePage"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("wWWHomePage", Value)
      End Set
    End Property

    Public ReadOnly Property OtherWWWHomePageString As String
      Get
        Return GetStringFromArray(OtherWWWHomePage, " ")
      End Get
    End Property

    ''' <summary>
    ''' Backed by the multi-valued attribute "url", which appears under that name in
    ''' MultiStringAttributeList.
    ''' </summary>
    Public Property OtherWWWHomePage As String()
      Get
        Return DirectCast(GetObjectProperty("url"), String())
      End Get
      Set
        SetPropertyPublic("url", Value)
      End Set
    End Property

    Public Property PhysicalDeliveryOfficeName As String
      Get
        Return CType(Me.GetStringPropertyPublic("physicalDeliveryOfficeName"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("physicalDeliveryOfficeName", Value)
      End Set
    End Property

    Public Property TelephoneNumber As String
      Get
        Return CType(Me.GetStringPropertyPublic("telephoneNumber"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("telephoneNumber", Value)
      End Set
    End Property

    Public ReadOnly Property OtherTelephoneNumberString As String
      Get
        Return GetStringFromArray(OtherTelephoneNumber, " ")
      End Get
    End Property

    ''' <summary>
    ''' The key is "otherTelephone", not the property name, and the multi-valued list uses the same
    ''' spelling.
    ''' </summary>
    Public Property OtherTelephoneNumber As String()
      Get
        Return DirectCast(GetObjectProperty("otherTelephone"), String())
      End Get
      Set
        SetPropertyPublic("otherTelephone", Value)
      End Set
    End Property

    Public Property State As String
      Get
        Return CType(Me.GetStringPropertyPublic("st"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("st", Value)
      End Set
    End Property

    Public Property PostalCode As String
      Get
        Return CType(Me.GetStringPropertyPublic("postalCode"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("postalCode", Value)
      End Set
    End Property

    ''' <summary>
    ''' The key starts with a capital letter, and StringAttributeList spells it the same way; keep
    ''' the two in step.
    ''' </summary>
    Public Property Description As String
      Get
        Return CType(Me.GetStringPropertyPublic("Description"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("Description", Value)
      End Set
    End Property

    Public Property MiddleName As String
      Get
        Return CType(Me.GetStringPropertyPublic("middlename"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("middlename", Value)
      End Set
    End Property

    ''' <summary>
    ''' Like Location ("l") and State ("st"), this property reads a short attribute name, "sn".
    ''' </summary>
    Public Property SurName As String
      Get
        Return CType(Me.GetStringPropertyPublic("sn"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("sn", Value)
      End Set
    End Property

    Public Property Location As String
      Get
        Return CType(Me.GetStringPropertyPublic("l"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("l", Value)
      End Set
    End Property

    Public Property IpPhone As String
      Get
        Return CType(Me.GetStringPropertyPublic("ipPhone"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("ipPhone", Value)
      End Set
    End Property

    Public ReadOnly Property OtherMobileString As String
      Get
        Return GetStringFromArray(OtherMobile, " ")
      End Get
    End Property

    Public Property OtherMobile As String()
      Get
        Return DirectCast(GetObjectProperty("otherMobile"), String())
      End Get
      Set
        SetPropertyPublic("otherMobile", Value)
      End Set
    End Property

    Public Property Pager As String
      Get
        Return CType(Me.GetStringPropertyPublic("pager"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("pager", Value)
      End Set
    End Property

    Public Property PostOfficeBox As String
      Get
        Return CType(Me.GetStringPropertyPublic("postOfficeBox"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("postOfficeBox", Value)
      End Set
    End Property

    ''' <summary>
    ''' Finds the first proxy address that begins with "sip:" in any letter case and returns the
    ''' text after that prefix. It returns an empty string when ProxyAddresses is Nothing or has no
    ''' such entry.
    ''' </summary>
    Public ReadOnly Property SIP As String
      Get
        If ProxyAddresses Is Nothing Then Return String.Empty
        ' FirstOrDefault yields Nothing when no entry matches, and the next check turns that into
        ' an empty string.
        Dim sipAddress =
                (From s In ProxyAddresses
                 Where
                     s.StartsWith("sip:", StringComparison.InvariantCultureIgnoreCase)) _
                    .FirstOrDefault()
        If String.IsNullOrEmpty(sipAddress) Then Return String.Empty
        ' Substring(4) drops exactly the four prefix characters, so "SIP:jdoe" gives "jdoe". When
        ' several entries match, only the first one is used.
        Return sipAddress.Substring(4)
      End Get
    End Property

    ''' <summary>
    ''' Built once on first access. This list decides which single-valued attributes Fetch loads, so
    ''' a new property needs its key added here.
    ''' </summary>
    Private Shared ReadOnly Property StringAttributeList As String()
      Get
        If _stringAttributeList Is Nothing Then
          _stringAttributeList =
              New String() _
              {"company", "manager", "postalCode", "info", "l", "CO", "c", "st", "postOfficeBox", "initials",
               "Description", "streetAddress",
               "mail", "department", "facsimileTelephoneNumber", "givenname",
               "homePhone", "ipPhone", "mobile", "pager", "physicalDeliveryOfficeName", "sn",
               "middlename", "telephoneNumber",
               "title", "personalTitle", "division", "wWWHomePage", "destinationIndicator"}
        End If
        Return _stringAttributeList
      End Get
    End Property

    ''' <summary>
    ''' The multi-valued counterpart; "url" and "otherTelephone" appear here under their directory
    ''' names.
    ''' </summary>
    Private Shared ReadOnly Property MultiStringAttributeList As String()
      Get
        If _multiStringAttributeList Is Nothing Then
          _multiStringAttributeList =
              New String() _
              {"otherFacsimileTelephoneNumber", "otherHomePhone", "otherIpPhone", "otherMobile", "otherTelephone",
               "url", "otherPager"}
        End If
        Return _multiStringAttributeList
      End Get
    End Property
  End Class
End Namespace
