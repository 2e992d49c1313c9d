' Abstract base for a message check. Subclasses supply Check, which decides a message against a
' rule context, and IsEmpty. The base gives each instance a fresh GUID Id plus the IsException and
' IsInverse flags, which are written both as data members and as XML attributes. Description puts
' a localized except-if marker in front of the subclass text from GetDescription when IsException
' is set. The KnownType attribute points the data contract serializer at GetConditionTypes so that
' subclasses can be read back through the base type.
Imports System.Runtime.Serialization

''' <summary>
''' 邮件检查的条件基类
''' </summary>
<Serializable()> _
<DataContract()>
<KnownType("GetConditionTypes")> _
Public MustInherit Class Condition
    Implements IRelated

    <DataMember()>
    <System.Xml.Serialization.XmlAttributeAttribute("Id")>
    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property
    Private _Id As String

    Sub New()
        ' Every constructed condition gets a distinct GUID. Data contract deserialization does not
        ' run constructors, so a read-back condition keeps the Id stored in its data.
        Id = Guid.NewGuid.ToString()
        IsException = False
        IsInverse = False
    End Sub

    <DataMember()>
    <System.Xml.Serialization.XmlAttributeAttribute("IsException")>
    Public Property IsException As Boolean
        Get
            Return _IsException
        End Get
        Set(value As Boolean)
            _IsException = value
        End Set
    End Property
    Private _IsException As Boolean

    <DataMember()>
    <System.Xml.Serialization.XmlAttributeAttribute("IsInverse")>
    Public Property IsInverse As Boolean
        Get
            Return _IsInverse
        End Get
        Set(value As Boolean)
            _IsInverse = value
        End Set
    End Property
    Private _IsInverse As Boolean

    Public MustOverride Function Check(message As IMessage, context As IRuleContext) As Boolean
    Public MustOverride ReadOnly Property IsEmpty As Boolean

    Public ReadOnly Property Description() As String
        Get
            ' The marker comes first, so an exception condition reads as the except-if text
            ' followed by the subclass's own wording.
            Return ExceptIfString & GetDescription()
        End Get
    End Property

    Protected Overridable Function GetDescription() As String
        ' With this default, Description is just the marker or an empty string until a subclass
        ' overrides it.
        Return String.Empty
    End Function

    Protected ReadOnly Property ExceptIfString() As String
        Get
            ' IIf is an ordinary function, so both branches are evaluated and the resource is read
            ' even when IsException is False.
            Return CStr(IIf(IsException, My.Resources.ExceptIf, String.Empty))
        End Get
    End Property

    ''' <summary>
    ''' By default a condition is treated as content-related and not recipient-related. Subclasses
    ''' override these to say what their check depends on.
    ''' </summary>
    Public Overridable ReadOnly Property IsRecipientRelated As Boolean Implements IRelated.IsRecipientRelated
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsContentRelated As Boolean Implements IRelated.IsContentRelated
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The name given in the KnownType attribute must match this method. The serializer calls it to
    ''' learn which Condition subtypes it may meet.
    ''' </summary>
    Public Shared Function GetConditionTypes() As System.Collections.Generic.IEnumerable(Of Type)
        Return Functions.GetKnownTypes(Of Condition)()
    End Function

    ''' <summary>
    ''' An empty hook that subclasses may override. The base class itself does nothing here.
    ''' </summary>
    Public Overridable Sub CheckRelated()

    End Sub
End Class
