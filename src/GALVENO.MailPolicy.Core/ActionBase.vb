Imports System.Runtime.Serialization

''' <summary>
''' The part every rule action shares: its id, the sent-items switch and the hooks that the actions
''' override. Like Condition it is serializable and a data contract, since rules are cloned with
''' BinaryFormatter and carried by the DataContractSerializer.
''' </summary>
<Serializable()>
<DataContract()>
Public MustInherit Class ActionBase
    Implements IRelated

    Sub New()
        Id = Guid.NewGuid.ToString()
    End Sub

    <DataMember()>
    Public Property Id As String

    <DataMember()>
    Public Property UpdateSentItems As Boolean

    Public MustOverride Function PerformAction(context As IRuleContext) As ActionResult
    Public MustOverride ReadOnly Property IsEmpty As Boolean

    Public ReadOnly Property Description() As String
        Get
            Return GetDescription()
        End Get
    End Property

    Protected Overridable Function GetDescription() As String
        Return String.Empty
    End Function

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
    ''' Only actions that must also run on read-only messages override this with True.
    ''' </summary>
    Public Overridable ReadOnly Property UseInReadonly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Sub CheckRelated()

    End Sub
End Class

<Serializable()>
<DataContract()>
<KnownType("GetActionTypes")>
Partial Public MustInherit Class Action

    Public Shared Function GetActionTypes() As System.Collections.Generic.IEnumerable(Of Type)
        Return Functions.GetKnownTypes(Of Action)()
    End Function
End Class
