Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Filters
''' <summary>
''' User filters for mail policies
''' </summary>
<Serializable, DataContract()> _
Public Class UserFilter
    Implements ICloneable

    Public Sub New()
        Id = Guid.NewGuid.ToString()
        Name = "New Filter"
        Notes = String.Empty
        UseEmailMasks = False
        EmailMasks = New BindingList(Of String)

        UseADGroups = False
        ADGroups = New BindingList(Of ADRecord)

        UseADUsers = False
        ADUsers = New BindingList(Of ADRecord)

        UseADOrgUnits = False
        ADOrgUnits = New BindingList(Of ADRecord)

        UseAdditionalFilters = False
        AdditionalFilters = New BindingList(Of String)
    End Sub

    Private _Id As String
    ''' <summary>
    ''' Unique filter id
    ''' </summary>
    <DataMember(), Xml.Serialization.XmlAttribute("Id")> _
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Private _Name As String
    ''' <summary>
    ''' Filter name for displaying
    ''' </summary>
    <DataMember()> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Notes As String
    ''' <summary>
    ''' Notes to the filter
    ''' </summary>
    <DataMember()> _
    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal value As String)
            _Notes = value
        End Set
    End Property

    Private _UseEmailMasks As Boolean
    ''' <summary>
    ''' Should filter use masks like "a*@test*domain.com"
    ''' </summary>
    <DataMember()> _
    Public Property UseEmailMasks() As Boolean
        Get
            Return _UseEmailMasks
        End Get
        Set(ByVal value As Boolean)
            _UseEmailMasks = value
        End Set
    End Property

    Private _EmailMasks As BindingList(Of String)
    ''' <summary>
    ''' List of email masks
    ''' </summary>
    <DataMember()> _
    Public Property EmailMasks() As BindingList(Of String)
        Get
            Return _EmailMasks
        End Get
        Set(ByVal value As BindingList(Of String))
            _EmailMasks = value
        End Set
    End Property

    Private _UseADGroups As Boolean
    ''' <summary>
    ''' Should filter use AD groups
    ''' </summary>
    <DataMember()> _
    Public Property UseADGroups() As Boolean
        Get
            Return _UseADGroups
        End Get
        Set(ByVal value As Boolean)
            _UseADGroups = value
        End Set
    End Property

    Private _ADGroups As BindingList(Of ADRecord)
    ''' <summary>
    ''' List of AD groups
    ''' </summary>
    <DataMember()> _
    Public Property ADGroups() As BindingList(Of ADRecord)
        Get
            Return _ADGroups
        End Get
        Set(ByVal value As BindingList(Of ADRecord))
            _ADGroups = value
        End Set
    End Property

    Private _UseADUsers As Boolean
    ''' <summary>
    ''' Should filter use users list
    ''' </summary>
    <DataMember()> _
    Public Property UseADUsers() As Boolean
        Get
            Return _UseADUsers
        End Get
        Set(ByVal value As Boolean)
            _UseADUsers = value
        End Set
    End Property

    Private _ADUsers As BindingList(Of ADRecord)
    ''' <summary>
    ''' List of users
    ''' </summary>
    <DataMember()> _
    Public Property ADUsers() As BindingList(Of ADRecord)
        Get
            Return _ADUsers
        End Get
        Set(ByVal value As BindingList(Of ADRecord))
            _ADUsers = value
        End Set
    End Property

    Private _UseADOrgUnits As Boolean
    ''' <summary>
    ''' Should filter use AD organizational units
    ''' </summary>
    <DataMember()> _
    Public Property UseADOrgUnits() As Boolean
        Get
            Return _UseADOrgUnits
        End Get
        Set(ByVal value As Boolean)
            _UseADOrgUnits = value
        End Set
    End Property

    Private _ADOrgUnits As BindingList(Of ADRecord)
    ''' <summary>
    ''' List of AD organizational units
    ''' </summary>
    <DataMember()> _
    Public Property ADOrgUnits() As BindingList(Of ADRecord)
        Get
            Return _ADOrgUnits
        End Get
        Set(ByVal value As BindingList(Of ADRecord))
            _ADOrgUnits = value
        End Set
    End Property

    Private _UseAdditionalFilters As Boolean
    ''' <summary>
    ''' Should filter use some additional filters from feature mail rules
    ''' </summary>
    <DataMember()> _
    Public Property UseAdditionalFilters() As Boolean
        Get
            Return _UseAdditionalFilters
        End Get
        Set(ByVal value As Boolean)
            _UseAdditionalFilters = value
        End Set
    End Property

    Private _AdditionalFilters As BindingList(Of String)
    ''' <summary>
    ''' List of additional filters from feature mail rules
    ''' </summary>
    <DataMember()> _
    Public Property AdditionalFilters() As BindingList(Of String)
        Get
            Return _AdditionalFilters
        End Get
        Set(ByVal value As BindingList(Of String))
            _AdditionalFilters = value
        End Set
    End Property


    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Helper.DeepClone(Me)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Function IsEmpty()
        Return EmailMasks.Count = 0 AndAlso
               ADUsers.Count = 0 AndAlso
               ADGroups.Count = 0 AndAlso
               ADOrgUnits.Count = 0 AndAlso
               AdditionalFilters.Count = 0
    End Function


    Public ReadOnly Property Description As String
        Get
            If IsEmpty() Then
                Return My.Resources.EmptyUserFilter
            Else
                Dim parts As New List(Of String)
                Dim sParts As New List(Of String)

                If UseEmailMasks Then sParts.Add(String.Format(My.Resources.UserFilterDescription_EmailMaskPart, String.Join(", ", New List(Of String)(EmailMasks).ToArray)))

                If UseADUsers Then
                    parts.Clear()
                    For Each user In ADUsers
                        parts.Add(user.DistinguishedName)
                    Next
                    sParts.Add(String.Format(My.Resources.UserFilterDescription_EmailADUserPart, String.Join(", ", parts.ToArray)))
                End If

                If UseADGroups Then
                    parts.Clear()
                    For Each group In ADGroups
                        parts.Add(group.DistinguishedName)
                    Next
                    sParts.Add(String.Format(My.Resources.UserFilterDescription_EmailADGroupPart, String.Join(", ", parts.ToArray)))
                End If

                If UseADOrgUnits Then
                    parts.Clear()

                    For Each orgUnit In ADOrgUnits
                        parts.Add(orgUnit.DistinguishedName)
                    Next
                    sParts.Add(String.Format(My.Resources.UserFilterDescription_EmailADOrgUnit, String.Join(", ", parts.ToArray)))
                End If

                If UseAdditionalFilters Then
                    parts.Clear()

                    parts.AddRange(AdditionalFilters)

                    sParts.Add(String.Format(My.Resources.UserFilterDescription_AdditionalFilters, String.Join(", ", parts.ToArray)))
                End If

                Return My.Resources.UserFilterDescription_StartPart & ", " & String.Join("; ", sParts.ToArray)
            End If
        End Get
    End Property


End Class

''' <summary>
''' Word filter for search word in subject or body
''' </summary>
<Serializable, DataContract()> _
Public Class WordFilter
    Implements ICloneable
    Private _items As BindingList(Of WordFilterItem)
    Private _wordScoreEnabled As Boolean
    Private _wordScore As Integer
    Private _name As String
    Private _id As String

    Public Sub New()
        _items = New BindingList(Of WordFilterItem)
        _id = Guid.NewGuid.ToString()
    End Sub

    <DataMember(), Xml.Serialization.XmlAttribute("Id")>
    Public Property Id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return _items.Count = 0
        End Get

    End Property

    <DataMember(), Xml.Serialization.XmlAttribute("Name")>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property


    ''' <summary>
    ''' List of words for search
    ''' </summary>
    <DataMember()>
    Public Property Items() As BindingList(Of WordFilterItem)
        Get
            Return _items
        End Get
        Set(ByVal value As BindingList(Of WordFilterItem))
            _items = value
        End Set
    End Property

    ''' <summary>
    ''' Should filter use word score calculation
    ''' </summary>
    <DataMember()>
    Public Property WordScoreEnabled() As Boolean
        Get
            Return _wordScoreEnabled
        End Get
        Set(ByVal value As Boolean)
            _wordScoreEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' What driver for quarantine if word score passed
    ''' </summary>
    <DataMember()>
    Public Property WordScore() As Integer
        Get
            Return _wordScore
        End Get
        Set(ByVal value As Integer)
            _wordScore = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Helper.DeepClone(Me)
    End Function
End Class

''' <summary>
''' Item in word filter describes what word to find and how to treat that word
''' </summary>
<Serializable, DataContract()> _
Public Class WordFilterItem

    Private _word As String = String.Empty
    ''' <summary>
    ''' Word to find
    ''' </summary>
    <DataMember()>
    Public Property Word() As String
        Get
            Return _word
        End Get
        Set(ByVal value As String)
            _word = value
        End Set
    End Property

    Private _caseSensitive As Boolean = False
    ''' <summary>
    ''' Should search case sensitive
    ''' </summary>
    <DataMember()>
    Public Property CaseSensitive() As Boolean
        Get
            Return _caseSensitive
        End Get
        Set(ByVal value As Boolean)
            _caseSensitive = value
        End Set
    End Property

    Private _score As Integer = 0
    ''' <summary>
    ''' What score should get filter if this word founds. Can be zero or less, thus word will "good"
    ''' </summary>
    <DataMember()>
    Public Property Score() As Integer
        Get
            Return _score
        End Get
        Set(ByVal value As Integer)
            _score = value
        End Set
    End Property

    Private _multipleCount As Boolean = True
    ''' <summary>
    ''' Should word found multiple times add score for all found repeats
    ''' </summary>
    <DataMember()>
    Public Property MultipleCount() As Boolean
        Get
            Return _multipleCount
        End Get
        Set(ByVal value As Boolean)
            _multipleCount = value
        End Set
    End Property

    ''' <summary>
    ''' Filter item for words list
    ''' </summary>
    Public Sub New()
        ' empty
    End Sub
    ''' <summary>
    ''' Filter item for words list
    ''' </summary>
    ''' <param name="word">Search word or phrase</param>
    ''' <param name="caseSensitive">Is search case sensitive</param>
    ''' <param name="score">Score for found word</param>
    ''' <param name="multipleCount">Should score be added for each found word</param>
    Public Sub New(ByVal word As String, Optional ByVal caseSensitive As Boolean = False, Optional ByVal score As Integer = 0, Optional ByVal multipleCount As Boolean = False)
        _word = word
        _caseSensitive = caseSensitive
        _score = score
        _multipleCount = multipleCount
    End Sub
End Class
End Namespace
