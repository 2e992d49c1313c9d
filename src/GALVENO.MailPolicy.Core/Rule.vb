' Defines a policy rule that can be serialized by data contract, XML and binary formatters. A rule
' holds a message direction, an identity, conditions, exceptions, actions for when the conditions
' match and else-actions for when they do not. Shared helpers turn direction and location enum
' values into localized resource strings. Clone makes a deep copy by binary serialization. The
' Is...Related properties scan each list through IRelated to report whether any entry concerns
' recipients or content.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization

<Serializable> <DataContract>
Public Class Rule
    Implements ICloneable
    ''' <summary>
    ''' One shared formatter serves every Clone call.
    ''' </summary>
    Private Shared ReadOnly _serializer As New BinaryFormatter()

    ''' <summary>
    ''' Message direction to which this rule applies
    ''' </summary>
    <DataMember, XmlAttribute("Direction")> _
    Public Property RuleDirection As MessageDirection = MessageDirection.AllDirections

    ''' <summary>
    ''' Unique id of the rule
    ''' </summary>
    <DataMember, XmlAttribute("Id")>
    Public Property Id As String = Guid.NewGuid().ToString


    ''' <summary>
    ''' Name of the rule
    ''' </summary>
    <DataMember>
    Public Property Name As String = "New Rule"


    ''' <summary>
    ''' Notes for the rule explaining what it does.
    ''' </summary>
    <DataMember>
    Public Property Notes As String

    ''' <summary>
    ''' Whether rule is enabled.
    ''' </summary>
    <DataMember>
    Public Property Enabled As Boolean = True


    <DataMember>
    Public Property UseCustomMessageClasses As Boolean = False
    <DataMember>
    Public Property CustomMessageClasses As List(Of String) = New List(Of String)

    ''' <summary>
    ''' List of actions to apply if condition is met
    ''' </summary>
    <DataMember>
    Public Property Actions As List(Of Action) = New List(Of Action)

    ''' <summary>
    ''' List of actions to apply if condition is NOT met
    ''' </summary>
    <DataMember>
    Public Property ElseActions As List(Of Action) = New List(Of Action)


    ''' <summary>
    ''' Condition to be met to perform an action.
    ''' </summary>
    <DataMember>
    Public Property Conditions As List(Of Condition) = New List(Of Condition)


    ''' <summary>
    ''' List of excepted conditions
    ''' </summary>
    <DataMember>
    Public Property Exceptions As List(Of Condition) = New List(Of Condition)
    ''' <summary>
    ''' Only the five listed directions have their own text. Any other value, including the default
    ''' AllDirections, returns Direction_Unknown.
    ''' </summary>
    Public Shared Function GetDirectionName(ByVal direction As MessageDirection) As String

        Select Case direction
            Case MessageDirection.InternallySent
                Return My.Resources.Direction_InternallySent
            Case MessageDirection.ExternallySent
                Return My.Resources.Direction_ExternallySent
            Case MessageDirection.ExternallyReceived
                Return My.Resources.Direction_ExternallyReceived
            Case MessageDirection.InternallyReceived
                Return My.Resources.Direction_InternallyReceived
            Case MessageDirection.Routed
                Return My.Resources.Direction_Routed

            Case Else
                Return My.Resources.Direction_Unknown
        End Select

    End Function

    ''' <summary>
    ''' Anything other than Local or Domain, including undefined enum values, maps to
    ''' Location_External.
    ''' </summary>
    Public Shared Function GetLocationName(ByVal location As AddressLocation) As String

        Select Case location
            Case AddressLocation.Local
                Return My.Resources.Location_Local
            Case AddressLocation.Domain
                Return My.Resources.Location_Domain
            Case Else
                Return My.Resources.Location_External
        End Select

    End Function

    ''' <summary>
    ''' Serializing and then deserializing the whole graph copies every list, action and condition,
    ''' so editing the clone never touches the original. Every object reachable from the rule must
    ''' be binary-serializable, or Serialize throws.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Using memStream = New MemoryStream()
            _serializer.Serialize(memStream, Me)
            ' The stream must be rewound, because Serialize leaves the position at the end and
            ' Deserialize reads from the current position.
            memStream.Position = 0
            Return DirectCast(_serializer.Deserialize(memStream), Rule)
        End Using
    End Function


    ''' <summary>
    ''' A rule shows as its Name wherever it is converted to text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' These eight properties each pass one of the four lists to a shared scanner, so they all
    ''' follow the same rules for empty lists and element types.
    ''' </summary>
    Public ReadOnly Property IsActionsRecipientRelated As Boolean
        Get
            Return ContainsRecipientRelated(Actions)
        End Get
    End Property

    Public ReadOnly Property IsActionsContentRelated As Boolean
        Get
            Return ContainsContentRelated(Actions)
        End Get
    End Property

    Public ReadOnly Property IsConditionsRecipientRelated As Boolean
        Get
            Return ContainsRecipientRelated(Conditions)
        End Get
    End Property

    Public ReadOnly Property IsConditionsContentRelated As Boolean
        Get
            Return ContainsContentRelated(Conditions)
        End Get
    End Property

    Public ReadOnly Property IsExceptionsRecipientRelated As Boolean
        Get
            Return ContainsRecipientRelated(Exceptions)
        End Get
    End Property

    Public ReadOnly Property IsExceptionsContentRelated As Boolean
        Get
            Return ContainsContentRelated(Exceptions)
        End Get
    End Property

    Public ReadOnly Property IsElseActionsRecipientRelated As Boolean
        Get
            Return ContainsRecipientRelated(ElseActions)
        End Get
    End Property

    Public ReadOnly Property IsElseActionsContentRelated As Boolean
        Get
            Return ContainsContentRelated(ElseActions)
        End Get
    End Property

    ''' <summary>
    ''' The loop casts each element to IRelated, so an element without that interface throws
    ''' InvalidCastException. The scan stops at the first match; for a list of three entries where
    ''' only the second is content-related, the third is never checked. An empty list returns False.
    ''' </summary>
    Private Function ContainsContentRelated(ByVal list As System.Collections.IEnumerable) As Boolean
        For Each item As IRelated In list
            If item.IsContentRelated Then Return True
        Next
        Return False
    End Function

    Private Function ContainsRecipientRelated(ByVal list As System.Collections.IEnumerable) As Boolean
        For Each item As IRelated In list
            If item.IsRecipientRelated Then Return True
        Next
        Return False
    End Function

End Class
