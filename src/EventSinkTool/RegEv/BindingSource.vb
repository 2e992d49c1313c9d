' Holds one binding of a source as read from the sink registry. Name and id are kept by
' SourceBase, and the event name, sink class and enabled flag are kept here as plain strings.
Namespace RegEv
Public Class BindingSource
    Inherits SourceBase


    Private _event As String
    Private _sinkClass As String
    ''' <summary>
    ''' The flag is kept as text, not a Boolean; callers compare it with the string "True".
    ''' </summary>
    Private _enabled As String

    ''' <summary>
    ''' Stores every value as given, with no checks or conversion.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal id As String, ByVal eventName As String, ByVal sinkClass As String, ByVal enabled As String)
        MyBase.New(name, id)
        _event = eventName
        _sinkClass = sinkClass
        _enabled = enabled
    End Sub

    Public Property EventName() As String
        Get
            Return _event
        End Get
        Set(ByVal value As String)
            _event = value
        End Set
    End Property

    Public Property SinkClass() As String
        Get
            Return _sinkClass
        End Get
        Set(ByVal value As String)
            _sinkClass = value
        End Set
    End Property

    Public Property Enabled() As String
        Get
            Return _enabled
        End Get
        Set(ByVal value As String)
            _enabled = value
        End Set
    End Property
End Class
End Namespace
