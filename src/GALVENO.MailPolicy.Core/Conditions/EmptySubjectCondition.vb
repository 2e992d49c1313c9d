' Condition met when the subject header is empty after trimming, or when it holds visible text if
' IsInverse is set. It needs no settings, so IsEmpty is always False and it is content-related
' only.
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class EmptySubjectCondition
        Inherits Condition

        Private Shared Log As ILogger = LogManager.GetLogger("EmptySubjectCondition")

        Public Sub New()
        End Sub

        Public ReadOnly Overrides Property IsContentRelated As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Overrides Property IsRecipientRelated As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function Check(message As IMessage, context As IRuleContext) As Boolean
            If Not IsInverse Then
                ' Trimming makes a whitespace-only subject such as "   " count as empty.
                Return String.IsNullOrEmpty(message.GetHeaderValue("subject").Trim())
            Else
                Return Not String.IsNullOrEmpty(message.GetHeaderValue("subject").Trim())
            End If
        End Function

        ''' <summary>
        ''' Picks the normal or inverse resource text; neither takes format arguments.
        ''' </summary>
        Protected Overrides Function GetDescription() As String
            Return IIf(Not IsInverse, _
                       My.Resources.Condition_EmptySubject_Description, _
                       My.Resources.Condition_EmptySubject_Description_Inverse)
        End Function

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return False
            End Get
        End Property

    End Class
End Namespace
