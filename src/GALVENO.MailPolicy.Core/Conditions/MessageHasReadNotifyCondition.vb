Namespace Conditions
    ''' <summary>
    ''' Matches messages that ask for a read receipt, and with IsInverse set matches those that do
    ''' not; it has no settings of its own.
    ''' </summary>
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class MessageHasReadNotifyCondition
        Inherits Condition

#Region "Properties"

        Public ReadOnly Overrides Property IsContentRelated() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Overrides Property IsRecipientRelated() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The result is the flag XOR IsInverse, and context is not used. Example: flag set with
        ''' IsInverse True gives False; flag clear with IsInverse True gives True.
        ''' </summary>
        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            ' Only the read-receipt request flag is read. Delivery receipts play no part.
            If message.ReadReceiptRequested Then
                Return Not IsInverse
            Else
                Return IsInverse
            End If
        End Function

        ''' <summary>
        ''' No settings exist to leave blank, so the condition is never empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function GetDescription() As String
            ' IIf evaluates both resource lookups and returns Object, which is converted to String
            ' on return; neither text takes format arguments.
            Return IIf(Not IsInverse, _
                       My.Resources.Condition_MessageHasReadNotify_Description, _
                       My.Resources.Condition_MessageHasReadNotify_Description_Inverse)
        End Function
    End Class
End Namespace
