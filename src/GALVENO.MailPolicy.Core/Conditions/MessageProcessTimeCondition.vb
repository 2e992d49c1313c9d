' Condition met when the current local time falls within the configured recurrence, or outside it
' when IsInverse is set. It ignores the message and recipients entirely, and the result depends
' only on when Check runs, so the same message can pass at one moment and fail at another. A
' condition without a recurrence reports itself as empty.
Imports GALVENO.MailPolicy.Core.Reccurrence

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class MessageProcessTimeCondition
        Inherits Condition

#Region "Properties"
        Public ReadOnly Overrides Property IsContentRelated() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Overrides Property IsRecipientRelated() As Boolean
            Get
                Return False
            End Get
        End Property

        Private _Recurrence As Recurrence
        <Runtime.Serialization.DataMember()>
        Public Overridable Property Recurrence() As Recurrence
            Get
                Return _Recurrence
            End Get
            Set(ByVal value As Recurrence)
                _Recurrence = value
            End Set
        End Property

#End Region
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Recurrence must be set before a description is built: IIf evaluates both format calls,
        ''' and both read Recurrence.Description.
        ''' </summary>
        Protected Overrides Function GetDescription() As String
            Return IIf(Not IsInverse, _
                       String.Format(My.Resources.Condition_MessageProcessTime_Description, Recurrence.Description), _
                       String.Format(My.Resources.Condition_MessageProcessTime_Description_Inverse, Recurrence.Description))
        End Function

        ''' <summary>
        ''' Date.Now is read on each call, so every evaluation uses the clock at that moment.
        ''' </summary>
        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            If Not IsInverse Then
                Return Recurrence.IsOccursAt(Date.Now)
            Else
                Return Not (Recurrence.IsOccursAt(Date.Now))
            End If
        End Function

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return (Recurrence Is Nothing)
            End Get
        End Property
    End Class
End Namespace
