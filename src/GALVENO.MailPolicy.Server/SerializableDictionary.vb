' A Dictionary that XmlSerializer can write and read, because it implements IXmlSerializable.
' WriteXml writes each entry as item/key/value, with keys and values serialized by XmlSerializers
' built for their types. ReadXml reads the same layout back through Add, inside the root element
' named "dictionary".
Imports System.Xml.Serialization
Imports System.Xml

<XmlRoot("dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable


    Public Sub New()
	End Sub

    ''' <summary>
    ''' Lets callers pick key matching, for example the case-insensitive comparer used by
    ''' LicenseCounter.
    ''' </summary>
    Public Sub New(ByVal comparer As IEqualityComparer(Of TKey))
		MyBase.New(comparer)
	End Sub


	Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
		Return Nothing
	End Function


    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim keySerializer As XmlSerializer = New XmlSerializer(GetType(TKey))
        Dim valueSerializer As XmlSerializer = New XmlSerializer(GetType(TValue))

        ' An empty <dictionary/> has no end tag. After Read the method must return, or
        ' ReadEndElement would consume the parent's closing tag.
        Dim wasEmpty As Boolean = reader.IsEmptyElement
        reader.Read()

        If (wasEmpty) Then
            Return
        End If

        While (reader.NodeType <> XmlNodeType.EndElement)
            reader.ReadStartElement("item")

            reader.ReadStartElement("key")
            Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("value")
            Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            ' Add throws ArgumentException if the same key appears twice in the XML.
            Me.Add(key, value)

            reader.ReadEndElement()
            ' MoveToContent skips whitespace, so the loop test sees either the next item or the
            ' closing element.
            reader.MoveToContent()
        End While
        reader.ReadEndElement()

    End Sub

	''' <summary>
	''' Only the items are written here. The serializer writes the enclosing root element.
	''' </summary>
	Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        Dim keySerializer As XmlSerializer = New XmlSerializer(GetType(TKey))
        Dim valueSerializer As XmlSerializer = New XmlSerializer(GetType(TValue))

        For Each key As TKey In Me.Keys
            writer.WriteStartElement("item")

            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            Dim value As TValue = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub


End Class
