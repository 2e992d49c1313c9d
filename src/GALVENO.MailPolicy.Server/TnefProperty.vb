Imports Microsoft.Exchange.Data.ContentTypes.Tnef

''' <summary>
''' One MAPI property of a TNEF attribute or recipient row: its tag, the name id of a named
''' property, and its value (an array for a multi-valued property).
''' </summary>
Friend Class TnefProperty

    Public Shared Function Create(ByVal reader As TnefPropertyReader) As TnefProperty
        Dim prop As New TnefProperty(reader.PropertyTag, reader.ReadValue())
        If reader.IsNamedProperty Then prop.PropertyNameId = reader.PropertyNameId
        prop.IsComputedProperty = reader.IsComputedProperty
        Return prop
    End Function

    Public Sub New(ByVal propertyTag As TnefPropertyTag, ByVal propertyValue As Object)
        Me.PropertyTag = propertyTag
        Me.PropertyValue = propertyValue
    End Sub

    Public Property PropertyTag As TnefPropertyTag
    Public Property PropertyValue As Object
    Public Property PropertyNameId As TnefNameId
    Public Property IsComputedProperty As Boolean

    ''' <summary>
    ''' Computed properties (sizes) are left out: they describe the data as it was read, which a
    ''' rule may have changed since.
    ''' </summary>
    Public Sub WriteTo(ByVal writer As TnefWriter)
        If IsComputedProperty Then Return
        If Not PropertyTag.IsNamed Then
            writer.StartProperty(PropertyTag)
        ElseIf PropertyNameId.Kind = TnefNameIdKind.Name Then
            writer.StartProperty(PropertyTag, PropertyNameId.PropertySetGuid, PropertyNameId.Name)
        Else
            writer.StartProperty(PropertyTag, PropertyNameId.PropertySetGuid, PropertyNameId.Id)
        End If
        writer.WritePropertyValue(PropertyValue)
    End Sub

End Class
