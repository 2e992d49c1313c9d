Imports System.Runtime.Serialization

<Serializable()>
<DataContract()>
Public Structure ADRecord
    ''' <summary>
    ''' Empty is built with an empty Path, and its Name and Tag take the empty defaults.
    ''' </summary>
    Public Shared ReadOnly Empty As New ADRecord(String.Empty, String.Empty)
    Private _Name As String
    Private _Path As String
    Private _Tag As String

    <DataMember()>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(Value As String)
            _Name = Value
        End Set
    End Property

    <DataMember()>
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(Value As String)
            _Path = Value
        End Set
    End Property

    <DataMember()>
    Public Property Tag As String
        Get
            Return _Tag
        End Get
        Set(Value As String)
            _Tag = Value
        End Set
    End Property

    Public ReadOnly Property DistinguishedName As String
        Get
            Try
                ' The Uri is built only as a test, so a path that does not parse throws here and
                ' falls through to the slash fallback.
                Dim uriTest As New Uri(_Path)
                Dim dnStart As Integer = _Path.IndexOf("/", _Path.IndexOf("://") + 3)
                ' An escaped "\/" inside the name is turned back into "/".
                Return _Path.Substring(dnStart + 1).Replace("\/", "/")
            Catch ex As Exception
            End Try
            ' A path that does not parse as a URI falls back to the text after its last slash.
            If _Path.Contains("/") Then
                Return _Path.Substring(_Path.LastIndexOf("/") + 1)
            Else
                Return _Path
            End If
        End Get
    End Property

    ''' <summary>
    ''' Name and Tag default to empty strings rather than Nothing.
    ''' </summary>
    Sub New(path As String, Optional name As String = "", Optional tag As String = "")
        Me.New()
        _Path = path
        _Name = name
        _Tag = tag
    End Sub

    Public Overrides Function ToString() As String
        ' The text form is the distinguished name, not the Name or the raw Path.
        Return DistinguishedName
    End Function

End Structure
