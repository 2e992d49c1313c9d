' Holds one text substitution from OldText to NewText, with an Enabled switch. All three are data
' members, and none of the setters validates its value.
Imports System.Runtime.Serialization

''' <summary>
''' 一条字符串替换项，用于删除或替换动作
''' </summary>
<Serializable()>
<DataContract()>
Public Class ReplaceItem
    Private _oldText As String
    Private _newText As String
    Private _enabled As Boolean

    Sub New()
        ' A new item starts with empty texts and Enabled True. Data contract deserialization does
        ' not run this constructor, so members missing from the data stay Nothing and False.
        Me.New("", "", True)
    End Sub

    Sub New(oldText As String, newText As String, enabled As Boolean)
        _enabled = enabled
        _oldText = oldText
        _newText = newText
    End Sub

    <DataMember()>
    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property

    <DataMember()>
    Public Property OldText As String
        Get
            Return _oldText
        End Get
        Set(value As String)
            _oldText = value
        End Set
    End Property

    <DataMember()>
    Public Property NewText As String
        Get
            Return _newText
        End Get
        Set(value As String)
            _newText = value
        End Set
    End Property

End Class
