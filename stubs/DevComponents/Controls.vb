' Stand-in for DevComponents DotNetBar controls (DevComponents.DotNetBar.Controls): text, check, combo and list boxes, group panel, progress, step indicator and the side navigation.
Namespace DevComponents.DotNetBar.Controls

    Public Class TextBoxX
        Inherits TextBox
        Private customButton As Label
        Public Event ButtonCustomClick As EventHandler
        ''' <summary>
        ''' Border and DisabledBackColor are only stored here, so the box keeps the plain TextBox
        ''' border and disabled colour, while DotNetBar paints the border from Border and fills a
        ''' disabled box with DisabledBackColor.
        ''' </summary>
        Public ReadOnly Property Border As New ElementStyle
        Public ReadOnly Property ButtonCustom As New InputButtonSettings
        Public Property DisabledBackColor As Color

        Public Sub New()
            AddHandler ButtonCustom.Changed, Sub() PlaceCustomButton()
        End Sub

        ' The button sits over the box's right end as a sibling: Mono does not show child controls of a TextBox.
        Private Sub PlaceCustomButton()
            If customButton Is Nothing AndAlso ButtonCustom.Visible Then
                customButton = New Label With {.Width = 24, .Text = ButtonCustom.Text, .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand, .BackColor = SystemColors.Control}
                AddHandler customButton.Click, Sub() RaiseEvent ButtonCustomClick(Me, EventArgs.Empty)
            End If
            If customButton Is Nothing Then Return
            customButton.Visible = ButtonCustom.Visible AndAlso Visible
            customButton.Bounds = New Rectangle(Right - customButton.Width - 1, Top + 1, customButton.Width, Height - 2)
            customButton.Anchor = Anchor
            If customButton.Parent IsNot Parent Then
                customButton.Parent?.Controls.Remove(customButton)
                Parent?.Controls.Add(customButton)
            End If
            customButton.BringToFront()
        End Sub

        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            MyBase.OnLocationChanged(e)
            PlaceCustomButton()
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            PlaceCustomButton()
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            PlaceCustomButton()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            PlaceCustomButton()
        End Sub
    End Class

    Public Class CheckBoxX
        Inherits CheckBox
        ''' <summary>
        ''' BackgroundStyle and Style are only stored, so the box draws as a plain WinForms
        ''' CheckBox, while DotNetBar renders the control from them.
        ''' </summary>
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public Property Style As eDotNetBarStyle
    End Class

    ''' <summary>Combo box that draws its own items when set to an owner-draw mode.</summary>
    Public Class ComboBoxEx
        Inherits ComboBox
        Public Property Style As eDotNetBarStyle

        Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
            e.DrawBackground()
            If e.Index >= 0 Then TextRenderer.DrawText(e.Graphics, GetItemText(Items(e.Index)), e.Font, e.Bounds, e.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            e.DrawFocusRectangle()
            MyBase.OnDrawItem(e)
        End Sub
    End Class

    Public Class ListViewEx
        Inherits ListView
        ''' <summary>
        ''' Border and DisabledBackColor are only stored here, unlike DotNetBar, which draws the
        ''' border and the disabled background from them.
        ''' </summary>
        Public ReadOnly Property Border As New ElementStyle
        Public Property DisabledBackColor As Color
    End Class

    ''' <summary>Panel with a title bar and a border; child controls go into the area below the title.</summary>
    Public Class GroupPanel
        Inherits Panel
        Private ReadOnly title As New Label With {.Dock = DockStyle.Top, .Height = 20, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly body As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.Transparent}
        Private ready As Boolean
        Public ReadOnly Property Style As New ElementStyle
        ''' <summary>
        ''' StyleMouseDown and StyleMouseOver are only stored, so the panel looks the same under the
        ''' mouse, while DotNetBar switches to these styles on press and hover.
        ''' </summary>
        Public ReadOnly Property StyleMouseDown As New ElementStyle
        Public ReadOnly Property StyleMouseOver As New ElementStyle
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public Property DisabledBackColor As Color

        Public Sub New()
            Padding = New Padding(1)
            Controls.Add(body)
            Controls.Add(title)
            ready = True
        End Sub

        Protected Overrides Function CreateControlsInstance() As ControlCollection
            Return New BodyControls(Me)
        End Function

        ' Controls added from outside land in the body, so their locations count from below the title.
        Private Class BodyControls
            Inherits ControlCollection
            Private ReadOnly panel As GroupPanel

            Public Sub New(owner As GroupPanel)
                MyBase.New(owner)
                panel = owner
            End Sub

            Public Overrides Sub Add(value As Control)
                If panel.ready Then panel.body.Controls.Add(value) Else MyBase.Add(value)
            End Sub
        End Class

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            title.Text = Text
        End Sub

        Protected Overrides Sub OnCreateControl()
            title.TextAlign = DevComponents.DotNetBar.LabelX.ToContentAlignment(CType(Style.TextAlignment, StringAlignment), StringAlignment.Center)
            Dim textColor = Scheme.Resolve(Style.TextColorSchemePart)
            If Not textColor.IsEmpty Then title.ForeColor = textColor
            MyBase.OnCreateControl()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim border = Scheme.Resolve(Style.BorderColorSchemePart)
            If border.IsEmpty Then Return
            Using p As New Pen(border)
                e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
                e.Graphics.DrawLine(p, 0, title.Bottom, Width, title.Bottom)
            End Using
        End Sub
    End Class

    Public Class ProgressBarX
        Inherits ProgressBar
        ''' <summary>
        ''' BackgroundStyle is only stored, so the bar keeps the system look instead of the
        ''' background DotNetBar paints from it.
        ''' </summary>
        Public ReadOnly Property BackgroundStyle As New ElementStyle
    End Class

    ''' <summary>Row of numbered steps; the steps up to CurrentStep are filled.</summary>
    Public Class StepIndicator
        Inherits Control
        Private _count As Integer = 5
        Private _current As Integer = 1

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Public Property StepCount As Integer
            Get
                Return _count
            End Get
            Set(value As Integer)
                _count = Math.Max(1, value)
                Invalidate()
            End Set
        End Property

        Public Property CurrentStep As Integer
            Get
                Return _current
            End Get
            Set(value As Integer)
                _current = Math.Max(0, Math.Min(value, _count))
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim w = Width / _count
            Using done As New SolidBrush(Scheme.Base), todo As New SolidBrush(Scheme.Blend(Scheme.Canvas, Color.Gray, 0.3))
                For i = 0 To _count - 1
                    e.Graphics.FillRectangle(If(i < _current, done, todo), CSng(i * w + 1), 0, CSng(w - 2), Height)
                Next
            End Using
        End Sub
    End Class

    Public Class SideNavPanel
        Inherits Panel
    End Class

    Public Class SideNavItem
        Inherits ButtonItem
        Friend Owner As SideNav
        Public Property Panel As SideNavPanel
        Public Property IsSystemMenu As Boolean
        Public Property ItemAlignment As eItemAlignment
        Public Property Symbol As String

        Protected Overrides ReadOnly Property ShowsText As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function CreateView() As Control
            Dim b = DirectCast(MyBase.CreateView(), Button)
            b.AutoSize = False
            b.Height = 36
            b.TextAlign = ContentAlignment.MiddleLeft
            b.ImageAlign = ContentAlignment.MiddleLeft
            b.Padding = New Padding(6, 0, 0, 0)
            Return b
        End Function

        Protected Overrides Sub OnCheckedChanged()
            If Checked AndAlso Owner IsNot Nothing Then Owner.SelectItem(Me)
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            If IsSystemMenu Then
                Owner?.ToggleExpanded()
            Else
                Checked = True
            End If
            MyBase.OnClick(e)
        End Sub
    End Class

    ''' <summary>Side navigation: a column of items on the left; the checked item's panel fills the rest under a title bar.</summary>
    Public Class SideNav
        Inherits Control
        Private Const ExpandedWidth As Integer = 175
        Private ReadOnly strip As New Panel With {.Dock = DockStyle.Left, .Width = ExpandedWidth}
        Private ReadOnly title As New Label With {.Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0)}
        Private _selected As SideNavItem
        Public ReadOnly Property Items As New SubItemsCollection
        ''' <summary>
        ''' EnableClose, EnableMaximize and EnableSplitter are only stored, so no close or maximize
        ''' button and no splitter appear, while DotNetBar's SideNav shows them when these are set.
        ''' </summary>
        Public Property EnableClose As Boolean
        Public Property EnableMaximize As Boolean
        Public Property EnableSplitter As Boolean

        Public Sub New()
            Controls.Add(title)
            Controls.Add(strip)
            AddHandler Items.Changed, Sub() RecreateItems()
        End Sub

        Public Sub ToggleExpanded()
            strip.Width = If(strip.Width = ExpandedWidth, 44, ExpandedWidth)
        End Sub

        Friend Sub SelectItem(item As SideNavItem)
            _selected = item
            For Each other In Items.OfType(Of SideNavItem)()
                If other IsNot item Then other.Checked = False
                If other.Panel IsNot Nothing Then other.Panel.Visible = other Is item
            Next
            item.Panel?.BringToFront()
            title.Text = item.Text
        End Sub

        Private Sub RecreateItems()
            strip.Controls.Clear()
            ' Top-docked controls stack from the end of the collection, so the items go in reversed.
            For Each item In Items.Reverse()
                Dim v = item.GetView()
                Dim navItem = TryCast(item, SideNavItem)
                If navItem IsNot Nothing Then navItem.Owner = Me
                v.Dock = If(navItem IsNot Nothing AndAlso navItem.ItemAlignment = eItemAlignment.Far, DockStyle.Bottom, DockStyle.Top)
                strip.Controls.Add(v)
            Next
            Dim checkedItem = Items.OfType(Of SideNavItem)().FirstOrDefault(Function(i) i.Checked)
            If checkedItem IsNot Nothing Then SelectItem(checkedItem)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            ' Strip and title go to the end of the z-order so docking places them before the Fill panels.
            If e.Control IsNot strip AndAlso e.Control IsNot title Then
                title.SendToBack()
                strip.SendToBack()
            End If
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            title.BackColor = Scheme.Resolve(eColorSchemePart.PanelBackground2)
            title.Font = New Font(Font.FontFamily, Font.Size + 3, FontStyle.Bold)
            If _selected IsNot Nothing Then SelectItem(_selected)
        End Sub
    End Class

End Namespace
