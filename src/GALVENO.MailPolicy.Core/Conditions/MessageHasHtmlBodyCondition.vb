' Condition met when the message's HTML body holds any text. It is content-related only and never
' reports itself as empty.
Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class MessageHasHtmlBodyCondition
        Inherits Condition

        Public ReadOnly Overrides Property IsContentRelated() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Always returns False
        ''' </summary>
        Public ReadOnly Overrides Property IsRecipientRelated() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Checks is message contains HTML body
        ''' </summary>
        ''' <param name="message">Messag to check</param>
        ''' <param name="context">Current rule context</param>
        Public Overrides Function Check(ByVal message As IMessage, ByVal context As IRuleContext) As Boolean
            ' Despite its name, this variable is True when HtmlBody has text.
            Dim isHtmlBodyEmpty As Boolean = Not String.IsNullOrEmpty(message.HtmlBody)
            ' The outcome is negated by IsException; IsInverse is not read in this method.
            If Not Me.IsException Then
                Return isHtmlBodyEmpty
            Else
                Return Not isHtmlBodyEmpty
            End If
        End Function

        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
