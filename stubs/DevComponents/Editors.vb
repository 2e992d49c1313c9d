' Stand-in for DevComponents Editors (DevComponents.Editors): the integer input as a NumericUpDown with whole-number limits.
Namespace DevComponents.Editors

    ''' <summary>
    ''' Only stored: the NumericUpDown spin buttons always show, while IntegerInput shows its
    ''' up-down buttons only when this is set.
    ''' </summary>
    Public Class IntegerInput
        Inherits NumericUpDown
        Public ReadOnly Property BackgroundStyle As New DevComponents.DotNetBar.ElementStyle
        Public ReadOnly Property ButtonFreeText As New DevComponents.DotNetBar.InputButtonSettings
        Public Property ShowUpDown As Boolean

        Public Sub New()
            Maximum = Integer.MaxValue
            Minimum = Integer.MinValue
        End Sub

        Public Property MaxValue As Integer
            Get
                Return CInt(Maximum)
            End Get
            Set(value As Integer)
                Maximum = value
            End Set
        End Property

        Public Property MinValue As Integer
            Get
                Return CInt(Minimum)
            End Get
            Set(value As Integer)
                Minimum = value
            End Set
        End Property

        ''' <summary>The value, kept within MinValue..MaxValue.</summary>
        Public Shadows Property Value As Integer
            Get
                Return CInt(MyBase.Value)
            End Get
            Set(value As Integer)
                MyBase.Value = Math.Max(Minimum, Math.Min(Maximum, value))
            End Set
        End Property
    End Class

End Namespace
