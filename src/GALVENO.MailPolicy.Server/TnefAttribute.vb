' Holds one TNEF attribute, meaning its tag, its level and either its properties or, for the
' recipient table, its rows, so that attachments can be read, edited and written back. Create
' copies the attribute the reader is currently on and records its stream offset. WriteTo replays
' it to a TnefWriter with the same split between rows and properties.
Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.Exchange.Data.ContentTypes.Tnef
Imports Microsoft.Exchange.Data

Friend Class TnefAttribute

    ''' <summary>
    ''' The reader must already be positioned on an attribute; only its property reader is advanced
    ''' here, so moving to the next attribute is left to the caller.
    ''' </summary>
    Public Shared Function Create(ByVal reader As TnefReader) As TnefAttribute

        Dim attribute As New TnefAttribute
        attribute.AttributeTag = reader.AttributeTag
        attribute.AttributeLevel = reader.AttributeLevel
        attribute._originalOffset = reader.StreamOffset

        ' Recipient table attributes carry rows of properties rather than one flat property list,
        ' so they are read row by row.
        If attribute.AttributeTag = TnefAttributeTag.RecipientTable Then

            Do While reader.PropertyReader.ReadNextRow()

                Dim row As TnefRow = TnefRow.Create(reader.PropertyReader)
                attribute.Rows.Add(row)

            Loop

        Else

            Do While reader.PropertyReader.ReadNextProperty()

                Dim prop As TnefProperty = TnefProperty.Create(reader.PropertyReader)
                attribute.Properties.Add(prop)

            Loop

        End If

        Return attribute

    End Function

    ''' <summary>
    ''' Private so that attributes taken from a stream always go through Create, which records the
    ''' offset.
    ''' </summary>
    Private Sub New()
    End Sub

    Private _originalOffset As Integer = 0

    Public ReadOnly Property OriginalOffset() As Integer
        Get
            Return _originalOffset
        End Get
    End Property

    ''' <summary>
    ''' Builds an empty attribute for new content; its offset stays 0.
    ''' </summary>
    Public Sub New(ByVal attributeTag As TnefAttributeTag, ByVal attributeLevel As TnefAttributeLevel)
        Me.AttributeTag = attributeTag
        Me.AttributeLevel = attributeLevel
    End Sub

    Public Sub WriteTo(writer As TnefWriter)

        ' The attribute is started first, and the rows or properties written after it belong to
        ' it.
        writer.StartAttribute(Me.AttributeTag, Me.AttributeLevel)

        If Me.AttributeTag = TnefAttributeTag.RecipientTable Then

            For Each row As TnefRow In Me.Rows

                row.WriteTo(writer)

            Next

        Else

            For Each prop As TnefProperty In Me.Properties

                prop.WriteTo(writer)

            Next

        End If

    End Sub

    Public Property AttributeTag() As TnefAttributeTag
        Get
            Return _attributeTag
        End Get
        Set(ByVal value As TnefAttributeTag)
            _attributeTag = value
        End Set
    End Property

    Public Property AttributeLevel() As TnefAttributeLevel
        Get
            Return _attributeLevel
        End Get
        Set(ByVal value As TnefAttributeLevel)
            _attributeLevel = value
        End Set
    End Property

    Public ReadOnly Property Properties() As List(Of TnefProperty)
        Get
            Return _properties
        End Get
    End Property

    Private _attributeTag As TnefAttributeTag
    Private _attributeLevel As TnefAttributeLevel
    Private _properties As List(Of TnefProperty) = New List(Of TnefProperty)
    ''' <summary>
    ''' Both lists always exist, but only Rows is filled and written for RecipientTable and only
    ''' Properties for every other tag.
    ''' </summary>
    Private _rows As List(Of TnefRow) = New List(Of TnefRow)

    Public ReadOnly Property Rows() As List(Of TnefRow)
        Get
            Return _rows
        End Get
    End Property

End Class
