' Stand-in for the SEO objects below Event.Manager: collections, source types, sources, binding manager and bindings over XML elements.
Imports System.Xml.Linq

Public Class SeoObject
    Friend ReadOnly Element As XElement

    Friend Sub New(ByVal element As XElement)
        Me.Element = element
    End Sub

    Public ReadOnly Property ID As String
        Get
            Return Element.@ID
        End Get
    End Property

    Public Property DisplayName As String
        Get
            Return Element.@DisplayName
        End Get
        Set(ByVal value As String)
            Element.@DisplayName = value
        End Set
    End Property
End Class

Public Class SeoCollection
    Implements IEnumerable

    Private ReadOnly _items As List(Of SeoObject)

    Friend Sub New(ByVal elements As IEnumerable(Of XElement), ByVal make As Func(Of XElement, SeoObject))
        _items = elements.Select(make).ToList()
    End Sub

    Default Public ReadOnly Property Item(ByVal id As String) As Object
        Get
            Return _items.FirstOrDefault(Function(o) String.Equals(o.ID, id, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _items.GetEnumerator()
    End Function
End Class

Public Class SeoSourceType
    Inherits SeoObject

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property EventTypes As SeoCollection
        Get
            Return New SeoCollection(Element.Elements("EventType"), Function(e) New SeoObject(e))
        End Get
    End Property

    Public ReadOnly Property Sources As SeoCollection
        Get
            Return New SeoCollection(Element.Elements("Source"), Function(e) New SeoSource(e))
        End Get
    End Property
End Class

Public Class SeoSource
    Inherits SeoObject

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public Function GetBindingManager() As SeoBindingManager
        Return New SeoBindingManager(Element)
    End Function
End Class

Public Class SeoBindingManager
    Private ReadOnly _source As XElement

    Friend Sub New(ByVal source As XElement)
        _source = source
    End Sub

    Public ReadOnly Property Bindings(ByVal eventType As String) As SeoBindings
        Get
            Return New SeoBindings(_source, eventType)
        End Get
    End Property
End Class

Public Class SeoBindings
    Inherits SeoCollection

    Private ReadOnly _source As XElement
    Private ReadOnly _eventType As String

    Friend Sub New(ByVal source As XElement, ByVal eventType As String)
        MyBase.New(source.Elements("Binding").Where(Function(e) String.Equals(e.@EventType, eventType, StringComparison.OrdinalIgnoreCase)), Function(e) New SeoBinding(e, source))
        _source = source
        _eventType = eventType
    End Sub

    ''' <summary>
    ''' A new binding is stored only by its Save; an empty id makes a new GUID.
    ''' </summary>
    Public Function Add(ByVal id As String) As SeoBinding
        If String.IsNullOrEmpty(id) Then id = Guid.NewGuid().ToString("B")
        Return New SeoBinding(<Binding ID=<%= id %> EventType=<%= _eventType %> DisplayName="" SinkClass="" Enabled="True"/>, _source)
    End Function

    Public Sub Remove(ByVal id As String)
        Dim binding As SeoBinding = CType(Item(id), SeoBinding)
        If binding Is Nothing Then Throw New ArgumentException("No binding " & id)
        binding.Element.Remove()
        Store.Save(_source.Document)
    End Sub
End Class

Public Class SeoBinding
    Inherits SeoObject

    Private ReadOnly _source As XElement

    Friend Sub New(ByVal element As XElement, ByVal source As XElement)
        MyBase.New(element)
        _source = source
    End Sub

    Public Property SinkClass As String
        Get
            Return Element.@SinkClass
        End Get
        Set(ByVal value As String)
            Element.@SinkClass = value
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return CBool(Element.@Enabled)
        End Get
        Set(ByVal value As Boolean)
            Element.@Enabled = value.ToString()
        End Set
    End Property

    Public ReadOnly Property SourceProperties As SeoProperties
        Get
            Return New SeoProperties(Element, "SourceProperty")
        End Get
    End Property

    ''' <summary>
    ''' This writes the whole XML document to the store file, which is named by EVENTSINK_STORE or
    ''' sits beside the program. The SMTP service keeps real bindings in its metabase instead.
    ''' </summary>
    Public Sub Save()
        If Element.Parent Is Nothing Then _source.Add(Element)
        Store.Save(_source.Document)
    End Sub
End Class

Public Class SeoProperties
    Private ReadOnly _binding As XElement
    Private ReadOnly _tag As String

    Friend Sub New(ByVal binding As XElement, ByVal tag As String)
        _binding = binding
        _tag = tag
    End Sub

    Public Sub Add(ByVal name As String, ByVal value As Object)
        ' An existing property of the same name is replaced, so each name occurs once per binding.
        _binding.Elements(_tag).Where(Function(e) e.@Name = name).Remove()
        _binding.Add(<<%= _tag %> Name=<%= name %> Value=<%= CStr(value) %>/>)
    End Sub
End Class
