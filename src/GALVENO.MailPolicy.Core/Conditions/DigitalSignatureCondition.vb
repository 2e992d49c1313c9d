' Condition met when the message reports a digital signature, or when it reports none if IsInverse
' is set. It looks only at message content, never at a recipient. IsEmpty is always False because
' there is nothing to configure.
Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class DigitalSignatureCondition
        Inherits Condition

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

        Public Sub New()
        End Sub

        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            If Not IsInverse Then
                Return message.DigitalSignature
            Else
                Return Not message.DigitalSignature
            End If
        End Function

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
