Imports Microsoft.Exchange.Data.ContentTypes.Tnef

''' <summary>
''' One row of the recipient table: the properties of one recipient.
''' </summary>
Friend Class TnefRow

    Public Shared Function Create(ByVal reader As TnefPropertyReader) As TnefRow
        Dim row As New TnefRow
        Do While reader.ReadNextProperty()
            row.Properties.Add(TnefProperty.Create(reader))
        Loop
        Return row
    End Function

    Public ReadOnly Property Properties As New List(Of TnefProperty)

    Public Sub WriteTo(ByVal writer As TnefWriter)
        writer.StartRow()
        For Each prop In Properties
            prop.WriteTo(writer)
        Next
    End Sub

End Class
