' Condition met when a named header's value matches a regular expression, compared without regard
' to case. The header name and pattern live in a nested params object that is serialized with the
' condition. Before matching, every key of UserFilterResolver.ReplaceList is replaced in the
' pattern by its value, so the stored pattern can hold placeholders. A missing or empty header
' decides the result without any matching.
Imports System.Text.RegularExpressions
Imports GALVENO.MailPolicy.Core.Logging

Namespace Conditions
    <Serializable()>
    <Runtime.Serialization.DataContract()>
    Public Class HeaderTextCondition
        Inherits Condition

        Private Shared Log As ILogger = LogManager.GetLogger("HeaderTextCondition")

        Public Sub New()
            ' Params starts non-null with empty strings, so Check and GetDescription can read
            ' Header and HeaderValue on a freshly created condition.
            Params = New HeaderTextConditionParams()
        End Sub

        <Serializable()>
        <Runtime.Serialization.DataContract()>
        Public Class HeaderTextConditionParams
            Public Sub New()
                Header = String.Empty
                HeaderValue = String.Empty
            End Sub

            Private _Header As String
            <Runtime.Serialization.DataMember()>
            Public Property Header() As String
                Get
                    Return _Header
                End Get
                Set(ByVal value As String)
                    _Header = value
                End Set
            End Property

            Private _HeaderValue As String
            <Runtime.Serialization.DataMember()>
            Public Property HeaderValue() As String
                Get
                    Return _HeaderValue
                End Get
                Set(ByVal value As String)
                    _HeaderValue = value
                End Set
            End Property
        End Class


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
            Dim headerValue As String = Params.HeaderValue
            ' Replacements run in list order on a local copy, leaving Params.HeaderValue
            ' unchanged, so the description shows the stored form.
            For Each item In UserFilterResolver.ReplaceList
                headerValue = headerValue.Replace(item.Key, item.Value)
            Next

            ' An absent or empty header gives IsInverse, which is False normally and True when
            ' inverted.
            If String.IsNullOrEmpty(message.GetHeaderValue(Params.Header)) Then
                If IsInverse Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Not IsInverse Then
                ' HeaderValue is a pattern, not literal text: "a.c" also matches "abc", and an
                ' empty pattern matches any non-empty header.
                Return Regex.Match(message.GetHeaderValue(Params.Header), headerValue, RegexOptions.IgnoreCase).Success
            Else
                Return Not Regex.Match(message.GetHeaderValue(Params.Header), headerValue, RegexOptions.IgnoreCase).Success
            End If
        End Function

        Protected Overrides Function GetDescription() As String
            Return IIf(Not IsInverse, _
                       String.Format(My.Resources.Condition_HeaderContains_Description _
                       , Params.Header, Params.HeaderValue), _
                       String.Format(My.Resources.Condition_HeaderContains_Description_Inverce _
                       , Params.Header, Params.HeaderValue))
        End Function

        Private _Params As HeaderTextConditionParams
        <Runtime.Serialization.DataMember()>
        Public Property Params() As HeaderTextConditionParams
            Get
                Return _Params
            End Get
            Set(ByVal value As HeaderTextConditionParams)
                _Params = value
            End Set
        End Property

        ''' <summary>
        ''' Only the header name decides emptiness; an empty pattern still counts as configured.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return String.IsNullOrEmpty(Params.Header)
            End Get
        End Property
    End Class
End Namespace
