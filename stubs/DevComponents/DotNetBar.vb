' Stand-in for DevComponents DotNetBar (DevComponents.DotNetBar): items, style objects and plain WinForms controls with the members the admin console's designers set.
Namespace DevComponents.DotNetBar

    Public Enum eBorderType
        None
        SingleLine
    End Enum

    Public Enum eButtonColor
        [Default]
        BlueWithBackground
        OrangeWithBackground
        Office2007WithBackground
    End Enum

    Public Enum eButtonStyle
        [Default]
        TextOnlyAlways
        ImageAndText
    End Enum

    Public Enum eColorSchemePart
        None
        PanelBackground
        PanelBackground2
        PanelBorder
        PanelText
        ItemText
        ItemPressedBackground
        ItemPressedBorder
    End Enum

    Public Enum eCornerType
        [Default]
        Square
        Rectangular
        Rounded
    End Enum

    Public Enum eDesignMarkerOrientation
        NotSet
        Horizontal
        Vertical
    End Enum

    Public Enum eDotNetBarStyle
        Office2007
        Office2010
        Windows7
        StyleManagerControlled
    End Enum

    Public Enum eImagePosition
        Left
        Right
        Top
        Bottom
    End Enum

    Public Enum eItemAlignment
        Near
        Center
        Far
    End Enum

    Public Enum eOrientation
        Horizontal
        Vertical
    End Enum

    ''' <summary>
    ''' Only None and F2 are defined in this stub, while DotNetBar's eShortcut holds a long list of
    ''' key combinations.
    ''' </summary>
    Public Enum eShortcut
        None = 0
        F2 = Keys.F2
    End Enum

    Public Enum eStyle
        [Default]
        Metro
    End Enum

    Public Enum eStyleBorderType
        None
        Solid
    End Enum

    Public Enum eStyleTextAlignment
        Near
        Center
        Far
    End Enum

    Public Enum eSuperTabStyle
        Office2007
        Office2010BackstageBlue
        Office2010Mail
    End Enum

    ''' <summary>Colours of the scheme parts, derived from the canvas and base colours a StyleManager sets.</summary>
    Friend Module Scheme
        Friend Canvas As Color = Color.White
        Friend Base As Color = Color.FromArgb(1, 115, 199)

        Friend Function Blend(a As Color, b As Color, share As Double) As Color
            Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * share), CInt(a.G + (CInt(b.G) - a.G) * share), CInt(a.B + (CInt(b.B) - a.B) * share))
        End Function

        Friend Function Resolve(part As eColorSchemePart) As Color
            Select Case part
                Case eColorSchemePart.PanelBackground : Return Canvas
                Case eColorSchemePart.PanelBackground2 : Return Blend(Canvas, Base, 0.08)
                Case eColorSchemePart.PanelBorder, eColorSchemePart.ItemPressedBorder : Return Base
                Case eColorSchemePart.ItemPressedBackground : Return Blend(Canvas, Base, 0.25)
                Case eColorSchemePart.PanelText, eColorSchemePart.ItemText : Return If(Canvas.GetBrightness() > 0.5, Color.Black, Color.White)
                Case Else : Return Color.Empty
            End Select
        End Function

        Friend Sub ShowDropDown(items As SubItemsCollection, owner As Control)
            Dim menu As New ContextMenuStrip
            For Each item In items.Where(Function(i) i.Visible)
                If item.BeginGroup AndAlso menu.Items.Count > 0 Then menu.Items.Add(New ToolStripSeparator)
                Dim sub1 = item
                Dim entry = menu.Items.Add(item.Text.Replace("&&", "&"), TryCast(item, ButtonItem)?.Image, Sub() sub1.RaiseClick())
                entry.Enabled = item.Enabled
            Next
            AddHandler menu.Closed, Sub() menu.BeginInvoke(New Action(AddressOf menu.Dispose))
            menu.Show(owner, New Point(0, owner.Height))
        End Sub
    End Module

    ''' <summary>
    ''' Every property here is only stored, and in these files just GroupPanel reads any of them
    ''' (text alignment and the text and border scheme parts), while DotNetBar renders backgrounds,
    ''' gradients, corners and per-side borders from an ElementStyle.
    ''' </summary>
    Public Class ElementStyle
        Public Property [Class] As String = ""
        Public Property CornerType As eCornerType
        Public Property CornerDiameter As Integer
        Public Property BackColorSchemePart As eColorSchemePart
        Public Property BackColor2SchemePart As eColorSchemePart
        Public Property BackColorGradientAngle As Integer
        Public Property BorderColorSchemePart As eColorSchemePart
        Public Property BorderTop As eStyleBorderType
        Public Property BorderBottom As eStyleBorderType
        Public Property BorderLeft As eStyleBorderType
        Public Property BorderRight As eStyleBorderType
        Public Property BorderTopWidth As Integer
        Public Property BorderBottomWidth As Integer
        Public Property BorderLeftWidth As Integer
        Public Property BorderRightWidth As Integer
        Public Property TextAlignment As eStyleTextAlignment
        Public Property TextLineAlignment As eStyleTextAlignment
        Public Property TextColorSchemePart As eColorSchemePart
    End Class

    Public Class ItemStyleColor
        Public Property ColorSchemePart As eColorSchemePart
        Public Property Color As Color

        Public Function Resolve() As Color
            Return If(ColorSchemePart = eColorSchemePart.None, Color, Scheme.Resolve(ColorSchemePart))
        End Function
    End Class

    Public Class ItemStyle
        Public Property Alignment As StringAlignment
        Public ReadOnly Property BackColor1 As New ItemStyleColor
        Public ReadOnly Property BorderColor As New ItemStyleColor
        Public ReadOnly Property ForeColor As New ItemStyleColor
        Public Property Border As eBorderType
        Public Property GradientAngle As Integer
    End Class

    Public Class ItemPadding
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
    End Class

    Public Class InputButtonSettings
        Public Event Changed As EventHandler
        Private _visible As Boolean
        Public Property Shortcut As eShortcut
        Public Property Text As String = "..."

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    ''' <summary>Items of a bar, menu or tab strip; Changed lets the host rebuild its view.</summary>
    Public Class SubItemsCollection
        Inherits Collection(Of BaseItem)
        Public Event Changed As EventHandler

        Public Sub AddRange(newItems As BaseItem())
            For Each newItem In newItems
                Items.Add(newItem)
            Next
            OnChanged()
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As BaseItem
            Get
                Return Items.FirstOrDefault(Function(i) i.Name = name)
            End Get
        End Property

        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As BaseItem)
            MyBase.InsertItem(index, item)
            OnChanged()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As BaseItem)
            MyBase.SetItem(index, item)
            OnChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            OnChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            OnChanged()
        End Sub
    End Class

    ''' <summary>An item shown by a host control through a WinForms control (its view), created on demand.</summary>
    <ToolboxItem(False), DesignTimeVisible(False)>
    Public Class BaseItem
        Inherits Component
        Private _text As String = ""
        Private _enabled As Boolean = True
        Private _visible As Boolean = True
        Protected View As Control
        Public Event Click As EventHandler
        Public Property Name As String = ""
        Public Property GlobalItem As Boolean
        Public Property BeginGroup As Boolean
        ''' <summary>
        ''' Tooltip and GlobalItem are only stored, so no tooltip appears over an item, unlike
        ''' DotNetBar, which shows it when the mouse rests on the item.
        ''' </summary>
        Public Property Tooltip As String
        Public Property Tag As Object
        Public ReadOnly Property SubItems As New SubItemsCollection

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "")
                UpdateView()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                UpdateView()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                UpdateView()
            End Set
        End Property

        Public Sub RaiseClick()
            OnClick(EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnClick(e As EventArgs)
            If SubItems.Count > 0 AndAlso View IsNot Nothing Then ShowDropDown(SubItems, View)
            RaiseEvent Click(Me, e)
        End Sub

        Friend Function GetView() As Control
            If View Is Nothing Then
                View = CreateView()
                AddHandler View.Click, Sub() RaiseClick()
            End If
            UpdateView()
            Return View
        End Function

        Protected Overridable Function CreateView() As Control
            Return New Label With {.AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}
        End Function

        Protected Overridable Sub UpdateView()
            If View Is Nothing Then Return
            View.Text = Text
            View.Enabled = Enabled
            View.Visible = Visible
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then View?.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class ButtonItem
        Inherits BaseItem
        Private _image As Image
        Private _checked As Boolean
        Public Property ButtonStyle As eButtonStyle

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                UpdateView()
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return
                _checked = value
                UpdateView()
                OnCheckedChanged()
            End Set
        End Property

        Protected Overridable Sub OnCheckedChanged()
        End Sub

        ' With the Default style a button that has an image shows the image alone.
        Protected Overridable ReadOnly Property ShowsText As Boolean
            Get
                Return ButtonStyle <> eButtonStyle.Default OrElse Image Is Nothing
            End Get
        End Property

        Protected Overrides Function CreateView() As Control
            Dim b As New Button With {.AutoSize = True, .FlatStyle = FlatStyle.Flat, .TextImageRelation = TextImageRelation.ImageBeforeText, .BackColor = Color.Transparent}
            b.FlatAppearance.BorderSize = 0
            Return b
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            Dim b = TryCast(View, ButtonBase)
            If b Is Nothing Then Return
            b.Image = Image
            If Not ShowsText Then b.Text = ""
            ' The drop-down marker is appended to the view's text in this stub, while DotNetBar
            ' draws an expand arrow beside the text and leaves the text as set.
            If SubItems.Count > 0 AndAlso Not b.Text.EndsWith(" ▾") Then b.Text &= " ▾"
            b.BackColor = If(Checked, Scheme.Resolve(eColorSchemePart.ItemPressedBackground), Color.Transparent)
        End Sub
    End Class

    Public Class LabelItem
        Inherits BaseItem
        Public Property Font As Font
        Public Property TextAlignment As StringAlignment
        Public Property ThemeAware As Boolean

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            If View IsNot Nothing AndAlso Font IsNot Nothing Then View.Font = Font
        End Sub
    End Class

    Public Class SwitchButtonItem
        Inherits BaseItem
        Private _value As Boolean
        Public Event ValueChanged As EventHandler
        ''' <summary>
        ''' The item shows as a toggle-style check box whose caption is Text followed by OnText or
        ''' OffText, with ButtonWidth as its minimum width; DotNetBar draws a sliding switch with
        ''' the on and off labels inside it instead.
        ''' </summary>
        Public Property ButtonWidth As Integer = 60
        Public Property OnText As String = "ON"
        Public Property OffText As String = "OFF"
        Public ReadOnly Property TextPadding As New ItemPadding

        Public Property Value As Boolean
            Get
                Return _value
            End Get
            Set(value As Boolean)
                If _value = value Then Return
                _value = value
                UpdateView()
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Dim c As New CheckBox With {.Appearance = Appearance.Button, .AutoSize = True, .FlatStyle = FlatStyle.Flat}
            AddHandler c.CheckedChanged, Sub() Value = c.Checked
            Return c
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            Dim c = TryCast(View, CheckBox)
            If c Is Nothing Then Return
            c.Checked = Value
            c.Text = Text & " " & If(Value, OnText, OffText)
            c.Padding = New Padding(TextPadding.Left, 0, TextPadding.Right, 0)
            c.MinimumSize = New Size(ButtonWidth, 0)
        End Sub
    End Class

    Public Class MicroChartItem
        Inherits BaseItem
        Public ReadOnly Property DataPoints As New List(Of Double)

        Public Sub Refresh()
            View?.Invalidate()
        End Sub

        Protected Overrides Function CreateView() As Control
            Dim c As New Control With {.Size = New Size(60, 24)}
            AddHandler c.Paint, Sub(s, e)
                                    If DataPoints.Count < 2 Then Return
                                    Dim min = DataPoints.Min(), span = Math.Max(DataPoints.Max() - min, 1.0)
                                    Dim pts = DataPoints.Select(Function(v, i) New PointF(CSng(i * (c.Width - 1) / (DataPoints.Count - 1)), CSng((c.Height - 2) - (v - min) / span * (c.Height - 3)))).ToArray()
                                    Using p As New Pen(Scheme.Base)
                                        e.Graphics.DrawLines(p, pts)
                                    End Using
                                End Sub
            Return c
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            View?.Invalidate()
        End Sub
    End Class

    Public Class ItemContainer
        Inherits BaseItem
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public ReadOnly Property TitleStyle As New ElementStyle
        Public ReadOnly Property TitleMouseOverStyle As New ElementStyle
        ''' <summary>
        ''' LayoutOrientation only picks the flow direction; BackgroundStyle, TitleStyle and
        ''' TitleMouseOverStyle are only stored, so no title or background is drawn as in DotNetBar.
        ''' </summary>
        Public Property LayoutOrientation As eOrientation

        Protected Overrides Function CreateView() As Control
            Dim p As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
            AddHandler SubItems.Changed, Sub() UpdateView()
            Return p
        End Function

        Protected Overrides Sub UpdateView()
            Dim p = TryCast(View, FlowLayoutPanel)
            If p Is Nothing Then Return
            p.FlowDirection = If(LayoutOrientation = eOrientation.Vertical, FlowDirection.TopDown, FlowDirection.LeftToRight)
            p.Controls.Clear()
            For Each item In SubItems
                p.Controls.Add(item.GetView())
            Next
            p.Visible = Visible
        End Sub
    End Class

    Public Class Separator
        Inherits BaseItem
        Public Property FixedSize As Size
        Public ReadOnly Property Padding As New ItemPadding
        Public Property SeparatorOrientation As eDesignMarkerOrientation

        Protected Overrides Function CreateView() As Control
            Return New Label With {.AutoSize = False, .Height = 1, .Width = 1, .BackColor = Scheme.Blend(Scheme.Canvas, Color.Gray, 0.5)}
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            If View Is Nothing Then Return
            View.Text = ""
            View.Margin = New Padding(Padding.Left, Padding.Top, Padding.Right, Padding.Bottom)
            If SeparatorOrientation = eDesignMarkerOrientation.Vertical Then View.Height = Math.Max(1, FixedSize.Height) Else View.Width = Math.Max(1, FixedSize.Width)
        End Sub
    End Class

    ''' <summary>A bar of items laid out left to right (base of the Metro toolbar and status bar).</summary>
    Public Class ItemControl
        Inherits FlowLayoutPanel
        Private _spacing As Integer = 3
        Public ReadOnly Property Items As New SubItemsCollection
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public Property ContainerControlProcessDialogKey As Boolean
        Public Property DragDropSupport As Boolean
        Public Property LicenseKey As String

        Public Sub New()
            WrapContents = False
            AddHandler Items.Changed, Sub() RecreateItems()
        End Sub

        Public Property ItemSpacing As Integer
            Get
                Return _spacing
            End Get
            Set(value As Integer)
                _spacing = value
                RecreateItems()
            End Set
        End Property

        Public Sub RecreateItems()
            SuspendLayout()
            Controls.Clear()
            For Each item In Items
                Dim v = item.GetView()
                v.Margin = New Padding(If(item.BeginGroup, ItemSpacing * 2, ItemSpacing), 4, 0, 0)
                Controls.Add(v)
            Next
            ResumeLayout()
        End Sub
    End Class

    Public Class LabelX
        Inherits Label
        Private _align As StringAlignment
        Private _lineAlign As StringAlignment = StringAlignment.Center
        Public ReadOnly Property BackgroundStyle As New ElementStyle
        Public Property Style As eDotNetBarStyle
        Public Property WordWrap As Boolean

        Public Sub New()
            TextAlign = ContentAlignment.MiddleLeft
        End Sub

        Public Property TextAlignment As StringAlignment
            Get
                Return _align
            End Get
            Set(value As StringAlignment)
                _align = value
                TextAlign = ToContentAlignment(_align, _lineAlign)
            End Set
        End Property

        Public Property TextLineAlignment As StringAlignment
            Get
                Return _lineAlign
            End Get
            Set(value As StringAlignment)
                _lineAlign = value
                TextAlign = ToContentAlignment(_align, _lineAlign)
            End Set
        End Property

        Friend Shared Function ToContentAlignment(horizontal As StringAlignment, vertical As StringAlignment) As ContentAlignment
            ' ContentAlignment values are 1, 2, 4 per row, shifted by 4 bits per row.
            Return CType((1 << CInt(horizontal)) << (4 * CInt(vertical)), ContentAlignment)
        End Function
    End Class

    Public Class ButtonX
        Inherits Button
        Private Shared ReadOnly Tips As New ToolTip
        Private _tooltip As String
        Private _imagePosition As eImagePosition
        ''' <summary>
        ''' With AutoExpandOnClick off, the sub items never show in this stub, while DotNetBar still
        ''' opens them from the button's expand arrow.
        ''' </summary>
        Public Property AutoExpandOnClick As Boolean
        ''' <summary>
        ''' ColorTable and Style are only stored, so the button keeps the WinForms look, unlike
        ''' DotNetBar, which colours it from them.
        ''' </summary>
        Public Property ColorTable As eButtonColor
        Public Property Style As eDotNetBarStyle
        Public ReadOnly Property SubItems As New SubItemsCollection

        Public Sub New()
            TextImageRelation = TextImageRelation.ImageBeforeText
        End Sub

        Public Property ImagePosition As eImagePosition
            Get
                Return _imagePosition
            End Get
            Set(value As eImagePosition)
                _imagePosition = value
                TextImageRelation = {TextImageRelation.ImageBeforeText, TextImageRelation.TextBeforeImage, TextImageRelation.ImageAboveText, TextImageRelation.TextAboveImage}(CInt(value))
            End Set
        End Property

        Public Property Tooltip As String
            Get
                Return _tooltip
            End Get
            Set(value As String)
                _tooltip = value
                Tips.SetToolTip(Me, value)
            End Set
        End Property

        Protected Overrides Sub OnClick(e As EventArgs)
            If SubItems.Count > 0 AndAlso AutoExpandOnClick Then ShowDropDown(SubItems, Me)
            MyBase.OnClick(e)
        End Sub
    End Class

    Public Class PanelEx
        Inherits Panel
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public Property DisabledBackColor As Color
        Public ReadOnly Property Style As New ItemStyle

        Protected Overrides Sub OnCreateControl()
            Dim back = Style.BackColor1.Resolve()
            If Not back.IsEmpty Then BackColor = back
            Dim fore = Style.ForeColor.Resolve()
            If Not fore.IsEmpty Then ForeColor = fore
            MyBase.OnCreateControl()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Style.Border <> eBorderType.None Then
                Using p As New Pen(If(Style.BorderColor.Resolve().IsEmpty, Color.Gray, Style.BorderColor.Resolve()))
                    e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
                End Using
            End If
            If Text <> "" Then
                Using f As New StringFormat With {.Alignment = Style.Alignment, .LineAlignment = StringAlignment.Center}, b As New SolidBrush(ForeColor)
                    e.Graphics.DrawString(Text, Font, b, ClientRectangle, f)
                End Using
            End If
        End Sub
    End Class

    Public Class SuperTabItem
        Inherits BaseItem
        Friend Owner As SuperTabControl
        Public Property AttachedControl As Control

        Protected Overrides Function CreateView() As Control
            Return New Label With {.AutoSize = True, .Padding = New Padding(10, 6, 10, 5), .Margin = New Padding(0), .Cursor = Cursors.Hand}
        End Function

        Protected Overrides Sub OnClick(e As EventArgs)
            If Owner IsNot Nothing Then Owner.SelectedTab = Me
            MyBase.OnClick(e)
        End Sub
    End Class

    Public Class SuperTabControlBox
        Inherits BaseItem
        Public ReadOnly Property MenuBox As New BaseItem
        Public ReadOnly Property CloseBox As New BaseItem
    End Class

    Public Class SuperTabControlPanel
        Inherits Panel
        Private _tabItem As SuperTabItem
        Public Property ColorSchemeStyle As eDotNetBarStyle

        Public Property TabItem As SuperTabItem
            Get
                Return _tabItem
            End Get
            Set(value As SuperTabItem)
                _tabItem = value
                If value IsNot Nothing AndAlso value.AttachedControl Is Nothing Then value.AttachedControl = Me
            End Set
        End Property
    End Class

    ''' <summary>Tab strip over the SuperTabControlPanels; the selected tab's AttachedControl is the one shown.</summary>
    Public Class SuperTabControl
        Inherits Control
        Implements ISupportInitialize
        Private ReadOnly strip As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 28, .WrapContents = False}
        Private _selected As Integer
        Private _initializing As Boolean
        Public Event SelectedTabChanged As EventHandler
        Public ReadOnly Property Tabs As New SubItemsCollection
        ''' <summary>
        ''' The control box is never displayed in this stub, while DotNetBar shows its menu and
        ''' close boxes at the end of the tab strip.
        ''' </summary>
        Public ReadOnly Property ControlBox As New SuperTabControlBox
        ''' <summary>
        ''' ReorderTabsEnabled and TabStyle are only stored, so tabs cannot be dragged into a new
        ''' order and the strip has one look, while DotNetBar allows dragging when reordering is
        ''' enabled and draws each tab style differently.
        ''' </summary>
        Public Property ReorderTabsEnabled As Boolean
        Public Property TabStyle As eSuperTabStyle
        Public Property TabFont As Font
        Public Property SelectedTabFont As Font

        Public Sub New()
            Controls.Add(strip)
            AddHandler Tabs.Changed, Sub() RecreateTabs()
        End Sub

        Public Property SelectedTabIndex As Integer
            Get
                Return _selected
            End Get
            Set(value As Integer)
                Dim changed = value <> _selected
                _selected = value
                ShowSelected()
                If changed Then RaiseEvent SelectedTabChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property SelectedTab As SuperTabItem
            Get
                Return If(_selected >= 0 AndAlso _selected < Tabs.Count, TryCast(Tabs(_selected), SuperTabItem), Nothing)
            End Get
            Set(value As SuperTabItem)
                SelectedTabIndex = Tabs.IndexOf(value)
            End Set
        End Property

        Private Sub RecreateTabs()
            strip.Controls.Clear()
            For Each item In Tabs
                Dim tab = TryCast(item, SuperTabItem)
                If tab IsNot Nothing Then tab.Owner = Me
                strip.Controls.Add(item.GetView())
            Next
            ShowSelected()
        End Sub

        Private Sub ShowSelected()
            If _initializing Then Return
            For i = 0 To Tabs.Count - 1
                Dim tab = TryCast(Tabs(i), SuperTabItem)
                If tab Is Nothing Then Continue For
                Dim isSelected = i = _selected
                If tab.AttachedControl IsNot Nothing Then
                    tab.AttachedControl.Visible = isSelected
                    If isSelected Then tab.AttachedControl.BringToFront()
                End If
                Dim header = tab.GetView()
                header.Font = If(isSelected, If(SelectedTabFont, Font), If(TabFont, Font))
                header.BackColor = If(isSelected, Scheme.Base, Color.Transparent)
                header.ForeColor = If(isSelected, Color.White, ForeColor)
            Next
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            ' The strip goes to the end of the z-order so that docking places it before the Fill panels.
            If e.Control IsNot strip Then
                strip.SendToBack()
                ShowSelected()
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _initializing = False
            ShowSelected()
        End Sub
    End Class

    Public Class StyleManager
        Inherits Component
        Private _parameters As Metro.ColorTables.MetroColorGeneratorParameters
        ''' <summary>
        ''' ManagerStyle is only stored, while in DotNetBar it sets the look of every control the
        ''' manager styles.
        ''' </summary>
        Public Property ManagerStyle As eStyle

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub

        Public Property MetroColorParameters As Metro.ColorTables.MetroColorGeneratorParameters
            Get
                Return _parameters
            End Get
            Set(value As Metro.ColorTables.MetroColorGeneratorParameters)
                ' The colours go into the shared Scheme module, so only later scheme lookups see
                ' them; values copied once in OnCreateControl (PanelEx colours, GroupPanel title,
                ' SideNav title) stay as they were, whereas DotNetBar updates controls already
                ' shown.
                _parameters = value
                If Not value.CanvasColor.IsEmpty Then Scheme.Canvas = value.CanvasColor
                If Not value.BaseColor.IsEmpty Then Scheme.Base = value.BaseColor
            End Set
        End Property
    End Class

End Namespace
