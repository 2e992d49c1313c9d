''' <summary>
''' Serializable data contract holding one header as a name and value pair. Neither is validated,
''' trimmed or changed in case.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class HeaderItem
    Private _name As String
    Private _value As String

    ''' <summary>
    ''' Leaves both Name and Value as Nothing, for serializers and for callers that fill the
    ''' properties afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal name As String, ByVal value As String)
        _name = name
        _value = value
    End Sub

    <System.Runtime.Serialization.DataMember()> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property
End Class
