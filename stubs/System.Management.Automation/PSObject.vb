' Stand-in for System.Management.Automation: the result objects and errors of the Exchange Management Shell stand-in.
Imports System.Collections.ObjectModel

Namespace System.Management.Automation

    Public Class PSObject
        Public ReadOnly Property Properties As New PSPropertyInfoCollection

        Public Overrides Function ToString() As String
            Return "@{" & String.Join("; ", Properties.Select(Function(p) $"{p.Name}={p.Value}")) & "}"
        End Function
    End Class

    ''' <summary>
    ''' Windows PowerShell's PSPropertyInfo is abstract and cannot be built directly, so there a
    ''' note property would be a PSNoteProperty.
    ''' </summary>
    Public Class PSPropertyInfo
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As Object
    End Class

    Public Class PSPropertyInfoCollection
        Inherits Collection(Of PSPropertyInfo)

        ' Property names are case-insensitive; an unknown name gives Nothing.
        Default Public Overloads ReadOnly Property Item(name As String) As PSPropertyInfo
            Get
                Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class RuntimeException
        Inherits SystemException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PSSnapInException
        Inherits RuntimeException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
