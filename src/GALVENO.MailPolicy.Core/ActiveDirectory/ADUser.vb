' Represents a directory user as a mail recipient. It adds account, home folder, msExch and
' extension attributes to the person attributes of ADOrganizationalPerson. GetUser creates the
' instance through the private constructor and runs Fetch. Fetch loads the base attributes, then
' the user string list, the two non-string attributes, the fifteen extension attributes and the
' custom attributes, and finally caches the property store. Update writes changed keys back and
' handles deliverAndRedirect and logonWorkstation separately. The default indexer xData reaches
' extension attributes by number.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

Imports GALVENO.MailPolicy.Core.Logging

Namespace ActiveDirectory
  <Serializable()>
  <DataContract()>
  Public Class ADUser
    Inherits ADOrganizationalPerson
    Implements IADMailRecipient

    Private Shared Log As ILogger = LogManager.GetLogger("ADUser")

    ''' <summary>
    ''' Read by Fetch. Each listed attribute is stored as a string, with String.Empty passed as the
    ''' fallback to GetProperty.
    ''' </summary>
    Private Shared ReadOnly StringAttributeList As String() =
        New String() _
        {"sAMAccountName", "preferredLanguage", "homeMDB", "homeDrive", "homeDirectory", "departmentNumber",
         "userPrincipalName", "mailNickname", "profilePath", "scriptPath", "legacyExchangeDN", "msExchHomeServerName",
         "msExchAssistantName", "altRecipient", "employeeType", "extensionAttribute1", "extensionAttribute2",
         "extensionAttribute3", "extensionAttribute4", "extensionAttribute5", "extensionAttribute6",
         "extensionAttribute7", "extensionAttribute8", "extensionAttribute9", "extensionAttribute10",
         "extensionAttribute11", "extensionAttribute12", "extensionAttribute13", "extensionAttribute14",
         "extensionAttribute15"}

    Public Shared Function IsUser(objectClasses As IEnumerable(Of Object)) As Boolean
      Return objectClasses.Contains("user")
    End Function

    Public Shared Function GetUser(de As DirectoryEntry, cache As ADCache, objectId As Guid) As ADUser
      Dim u As New ADUser()
      u.Fetch(de, cache, objectId)
      Return u
    End Function

    Private Sub New()

    End Sub

    Public Overrides Sub Fetch(de As DirectoryEntry, cache As ADCache, objectId As Guid)
      MyBase.Fetch(de, cache, objectId)

      If de IsNot Nothing Then
        For Each attName As String In StringAttributeList
          SetStringProperty(attName, ADController.GetProperty(Of String)(de, attName, String.Empty))
        Next


        ' A Boolean is always stored: the directory value converted with Convert.ToBoolean, or
        ' False when the attribute is absent. The DeliverAndRedirect getter therefore has a value
        ' to cast.
        Dim deliverAndRedirect = ADController.GetProperty(Of [Object])(de, "deliverAndRedirect", Nothing)
        If deliverAndRedirect IsNot Nothing Then
          SetObjectProperty("deliverAndRedirect", Convert.ToBoolean(deliverAndRedirect))
        Else
          SetObjectProperty("deliverAndRedirect", False)
        End If

        ' The absent case stores Nothing explicitly, so the key exists in the store either way.
        Dim workstation = ADController.GetProperty(Of [Object])(de, "logonWorkstation", Nothing)
        If workstation IsNot Nothing Then
          SetObjectProperty("logonWorkstation", workstation)
        Else
          SetObjectProperty("logonWorkstation", Nothing)
        End If


        ' Str puts a leading space before positive numbers, so Trim is needed: i = 0 gives Str(1)
        ' = " 1", then "extensionAttribute1". These reads overwrite the extension values set by
        ' the list loop above, so GetPropertyAsString decides their final value.
        For i As Integer = 0 To 14
          Dim attrName As String = "extensionAttribute" + Str((i + 1)).Trim()
          SetStringProperty(attrName, ADController.GetPropertyAsString(de, attrName))
        Next
        FetchCustomAttributes(de)
      End If
      ' Caching comes last so the stored snapshot includes every value loaded above.
      If de IsNot Nothing AndAlso cache IsNot Nothing Then
        cache.AddToCache(Me, Properties)
      End If
    End Sub

    ''' <summary>
    ''' The base Update runs first. Then each changed key is written, and all keys except
    ''' deliverAndRedirect and logonWorkstation are written as strings.
    ''' </summary>
    Protected Overrides Sub Update(de As DirectoryEntry)
      MyBase.Update(de)
      ' Nothing is written unless the object is marked dirty; ChangesCache then names the keys to
      ' write.
      If IsDirty Then
        For Each prop As String In ChangesCache.Keys
          If prop = "deliverAndRedirect" Then
            ' A False value removes the attribute from the entry instead of storing False. In the
            ' same way, a Nothing workstation value removes logonWorkstation.
            If DeliverAndRedirect Then
              ADController.SetProperty(de, prop, True)
            Else
              ADController.RemoveProperty(de, prop)
            End If
          ElseIf prop = "logonWorkstation" Then
            If logonWorkstation IsNot Nothing Then
              ADController.SetProperty(de, prop, logonWorkstation)
            Else
              ADController.RemoveProperty(de, prop)
            End If
          Else
            ' All other keys are written with their current value as returned by
            ' GetStringProperty.
            ADController.SetProperty(de, prop, GetStringProperty(prop))
          End If
        Next
      End If
    End Sub

    Public ReadOnly Property Login As String
      Get
        Return Me.GetStringProperty("sAMAccountName")
      End Get
    End Property

    ''' <summary>
    ''' Builds the key from the index as given, so xData(3) reads "extensionAttribute3". Indexes 1
    ''' through 15 match the attributes that Fetch loads.
    ''' </summary>
    Default Public Property xData(index As Integer) As String
      Get
        Return Me.GetStringProperty("extensionAttribute" + Str((index)).Trim())
      End Get
      Set
        Me.SetStringProperty("extensionAttribute" + Str((index)).Trim(), value)
      End Set
    End Property

    Public Property ProfilePath As String
      Get
        Return CType(Me.GetStringPropertyPublic("profilePath"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("profilePath", Value)
      End Set
    End Property

    Public Property MailNickName As String
      Get
        Return CType(Me.GetStringPropertyPublic("mailNickname"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("mailNickname", Value)
      End Set
    End Property

    Public Property ScriptPath As String
      Get
        Return CType(Me.GetStringPropertyPublic("scriptPath"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("scriptPath", Value)
      End Set
    End Property

    Public ReadOnly Property HomeMDB As String
      Get
        Return CType(Me.GetStringPropertyPublic("homeMDB"), String)
      End Get
    End Property

    Public Property HomeDirectory As String
      Get
        Return CType(Me.GetStringPropertyPublic("homeDirectory"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("homeDirectory", Value)
      End Set
    End Property

    Public Property HomeDrive As String
      Get
        Return CType(Me.GetStringPropertyPublic("homeDrive"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("homeDrive", Value)
      End Set
    End Property

    Public ReadOnly Property LegacyExchangeDN As String Implements IADMailRecipient.LegacyExchangeDN
      Get
        Return CType(Me.GetStringPropertyPublic("legacyExchangeDN"), String)
      End Get
    End Property

    Public Property AltRecipient As String
      Get
        Return CType(Me.GetStringPropertyPublic("altRecipient"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("altRecipient", Value)
      End Set
    End Property

    Public ReadOnly Property LogonWorkstationString As String
      Get
        Return GetStringFromArray(logonWorkstation, " ")
      End Get
    End Property

    ''' <summary>
    ''' Holds the raw Byte() read from the directory. DirectCast returns Nothing when Fetch found no
    ''' value.
    ''' </summary>
    Public Property logonWorkstation As Byte()
      Get
        Return DirectCast(Me.GetPropertyPublic("logonWorkstation"), Byte())
      End Get

      Set
        SetPropertyPublic("logonWorkstation", Value)
      End Set
    End Property

    Public Property DeliverAndRedirect As Boolean
      Get
        ' CType turns a missing value into False, and Fetch always stores a Boolean here when it
        ' had an entry.
        Return CType(Me.GetPropertyPublic("deliverAndRedirect"), Boolean)
      End Get
      Set(Value As Boolean)
        Me.SetPropertyPublic("deliverAndRedirect", Value)
      End Set
    End Property

    ''' <summary>
    ''' Redeclared with Overloads so the member can carry the Implements clause for IADMailRecipient
    ''' while still using the base storage. DataMember includes it, and TelephoneNumber below, in
    ''' data-contract serialization.
    ''' </summary>
    <DataMember()> _
    Public Overloads Property Comment As String Implements IADMailRecipient.Comment
      Get
        Return MyBase.Comment
      End Get
      Set(Value As String)
        MyBase.Comment = Value
      End Set
    End Property

    <DataMember()> _
    Public Overloads Property TelephoneNumber As String Implements IADMailRecipient.TelephoneNumber
      Get
        Return MyBase.TelephoneNumber
      End Get
      Set
        MyBase.TelephoneNumber = Value
      End Set
    End Property

    Public Property UserPrincipalName As String
      Get
        Return CType(Me.GetStringPropertyPublic("userPrincipalName"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("userPrincipalName", Value)
      End Set
    End Property

    Public Property DepartmentNumber As String
      Get
        Return CType(Me.GetStringPropertyPublic("departmentNumber"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("departmentNumber", Value)
      End Set
    End Property

    Public Property EmployeeType As String
      Get
        Return CType(Me.GetStringPropertyPublic("employeeType"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("employeeType", Value)
      End Set
    End Property

    Public Property PreferredLanguage As String
      Get
        Return CType(Me.GetStringPropertyPublic("preferredLanguage"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("preferredLanguage", Value)
      End Set
    End Property

    Public Property ExchangeHomeServerName As String
      Get
        Return CType(Me.GetStringPropertyPublic("msExchHomeServerName"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("msExchHomeServerName", Value)
      End Set
    End Property


    Public Property ExchangeAssistantName As String
      Get
        Return CType(Me.GetStringPropertyPublic("msExchAssistantName"), String)
      End Get
      Set(Value As String)
        Me.SetPropertyPublic("msExchAssistantName", Value)
      End Set
    End Property
  End Class
End Namespace
