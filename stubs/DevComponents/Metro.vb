' Stand-in for DevComponents DotNetBar Metro (DevComponents.DotNetBar.Metro): the Metro form, its caption shell, toolbar, status bar and colour parameters.
Namespace DevComponents.DotNetBar.Metro

    ''' <summary>
    ''' Empty body: a plain Form, whereas the DotNetBar MetroAppForm paints its own Metro-styled
    ''' frame and caption.
    ''' </summary>
    Public Class MetroAppForm
        Inherits Form
    End Class

    Public Class MetroShellSystemText
        Public Property MaximizeRibbonText As String
        Public Property MinimizeRibbonText As String
        Public Property QatAddItemText As String
        Public Property QatCustomizeMenuLabel As String
        Public Property QatCustomizeText As String
        Public Property QatDialogAddButton As String
        Public Property QatDialogCancelButton As String
        Public Property QatDialogCaption As String
        Public Property QatDialogCategoriesLabel As String
        Public Property QatDialogOkButton As String
        Public Property QatDialogPlacementCheckbox As String
        Public Property QatDialogRemoveButton As String
        Public Property QatPlaceAboveRibbonText As String
        Public Property QatPlaceBelowRibbonText As String
        Public Property QatRemoveItemText As String
    End Class

    ''' <summary>Caption strip of a Metro form: shows the form's title.</summary>
    Public Class MetroShell
        Inherits Control
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public ReadOnly Property SystemText As New MetroShellSystemText
        Public Property CaptionVisible As Boolean
        Public Property HelpButtonText As String
        Public Property KeyTipsFont As Font
        Public Property SettingsButtonVisible As Boolean
        Public Property TabStripFont As Font

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            Dim form = FindForm()
            If form IsNot Nothing Then AddHandler form.TextChanged, Sub() Invalidate()
        End Sub

        ''' <summary>
        ''' Draws only an underline and the form's title, while the real MetroShell also hosts
        ''' ribbon tabs, the quick access toolbar and system buttons.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using p As New Pen(Scheme.Base, 2)
                e.Graphics.DrawLine(p, 0, Height - 1, Width, Height - 1)
            End Using
            If Not CaptionVisible Then Return
            Dim caption = If(FindForm()?.Text, Text)
            TextRenderer.DrawText(e.Graphics, caption, If(TabStripFont, Font), New Rectangle(8, 0, Width - 16, Height - 2), Scheme.Base, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

    Public Class MetroToolbar
        Inherits ItemControl
        Public Property ExpandButtonVisible As Boolean
    End Class

    Public Class MetroStatusBar
        Inherits ItemControl
        Public Property ThemeAware As Boolean
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Metro.ColorTables

    Public Structure MetroColorGeneratorParameters
        Public Property CanvasColor As Color
        Public Property BaseColor As Color

        Public Sub New(canvasColor As Color, baseColor As Color)
            Me.CanvasColor = canvasColor
            Me.BaseColor = baseColor
        End Sub
    End Structure

End Namespace
