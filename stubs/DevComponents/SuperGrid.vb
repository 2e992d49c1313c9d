' Stand-in for DevComponents SuperGrid (DevComponents.DotNetBar.SuperGrid): a grid control over a DataGridView with the PrimaryGrid, column and style settings the designers set.
Namespace DevComponents.DotNetBar.SuperGrid

    Public Enum ActiveRowIndicatorStyle
        [Default]
        None
    End Enum

    Public Enum CellDragBehavior
        [Default]
        None
    End Enum

    Public Enum ColumnAutoSizeMode
        NotSet
        None
        AllCells
        Fill
    End Enum

    Public Enum ColumnHeaderClickBehavior
        SortAndReorder
        None
    End Enum

    Public Enum ExpandButtonType
        [Default]
        None
    End Enum

    Public Enum FilterLevel
        Root
        Column
    End Enum

    Public Enum FilterMatchType
        None
        ExtendedCustom
    End Enum

    Public Enum GridLines
        Both
        Horizontal
        Vertical
        None
    End Enum

    Public Enum GroupHeaderClickBehavior
        [Default]
        SortAndGroup
    End Enum

    Public Enum ImageVisibility
        NotSet
        Always
        Never
    End Enum

    Public Enum RelativeSelection
        None
        First
        [Next]
    End Enum

    Public Enum RowHeaderVisibility
        PanelControlled
        ShowAlways
        ActiveRowPointer
    End Enum

    Public Enum SelectionGranularity
        Cell
        Row
    End Enum

    Public Enum SortCycle
        NotSet
        Ascending
        AscDesc
    End Enum

    Public Enum SortIndicator
        None
        Ascending
        Descending
    End Enum

    Public Enum TabSelection
        Cell
        Row
        Column
    End Enum

    ''' <summary>Editor types a GridColumn names; a check box editor gives a check box column.</summary>
    Public Class GridCheckBoxXEditControl
        Inherits CheckBox
    End Class

    Public Class GridDateTimeInputEditControl
        Inherits DateTimePicker
    End Class

    ''' <summary>A caption, title, header, column header or filter row of the grid.</summary>
    Public Class GridPart
        Public Property Text As String = ""
        Public Property Visible As Boolean = True
        Public Property RowHeight As Integer
        Public Property FilterImageVisibility As ImageVisibility
        Public Property FilterImage As Image
        Public Property ShowPanelFilterExpr As Boolean
    End Class

    Public Class FilterColors
        Public Property SysFunction As Color
    End Class

    Public Class GridColumn
        Private _width As Integer = 100
        Private _visible As Boolean = True
        Private _headerText As String
        Friend Panel As GridPanel
        Public Property Name As String = ""
        Public Property DataPropertyName As String
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property AutoSizeMode As ColumnAutoSizeMode
        Public Property EditorType As Type
        Public Property MarkRowDirtyOnCellValueChange As Boolean = True
        Public Property SortCycle As SortCycle
        Public Property SortIndicator As SortIndicator
        Public ReadOnly Property CellStyles As New Style.CellVisualStyles

        Public Property HeaderText As String
            Get
                Return If(_headerText, Name)
            End Get
            Set(value As String)
                _headerText = value
                Panel?.Refresh()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value
                Panel?.Refresh()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Panel?.Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Only a check box editor gives a check box column, and every other EditorType gives a
        ''' plain text column, while SuperGrid hosts the named editor control in the cell for
        ''' editing.
        ''' </summary>
        Friend Function CreateColumn(readOnlyColor As Color) As DataGridViewColumn
            Dim c As DataGridViewColumn = If(GetType(CheckBox).IsAssignableFrom(If(EditorType, GetType(Object))), New DataGridViewCheckBoxColumn(), New DataGridViewTextBoxColumn())
            c.Name = Name
            c.HeaderText = HeaderText
            c.DataPropertyName = DataPropertyName
            c.Width = Math.Max(Width, 5)
            c.Visible = Visible
            c.ReadOnly = [ReadOnly] OrElse Not AllowEdit
            ' The lookup follows the order of the ColumnAutoSizeMode members, so NotSet maps to
            ' NotSet and Fill maps to Fill; SuperGrid applies its own sizing rules instead of the
            ' DataGridView modes.
            c.AutoSizeMode = {DataGridViewAutoSizeColumnMode.NotSet, DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.AllCells, DataGridViewAutoSizeColumnMode.Fill}(CInt(AutoSizeMode))
            c.SortMode = If(SortCycle = SortCycle.NotSet, DataGridViewColumnSortMode.NotSortable, DataGridViewColumnSortMode.Automatic)
            If GetType(DateTimePicker).IsAssignableFrom(If(EditorType, GetType(Object))) Then c.DefaultCellStyle.Format = "g"
            Dim cellStyle = CellStyles.Default
            If cellStyle.Alignment <> Style.Alignment.NotSet Then c.DefaultCellStyle.Alignment = CType([Enum].Parse(GetType(DataGridViewContentAlignment), cellStyle.Alignment.ToString()), DataGridViewContentAlignment)
            If cellStyle.Margin IsNot Nothing Then c.DefaultCellStyle.Padding = New Padding(cellStyle.Margin.Left, cellStyle.Margin.Top, cellStyle.Margin.Right, cellStyle.Margin.Bottom)
            If c.ReadOnly AndAlso Not readOnlyColor.IsEmpty Then c.DefaultCellStyle.ForeColor = readOnlyColor
            Return c
        End Function
    End Class

    Public Class GridColumnCollection
        Inherits Collection(Of GridColumn)
        Private ReadOnly panel As GridPanel

        Friend Sub New(panel As GridPanel)
            Me.panel = panel
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As GridColumn
            Get
                Return Items.FirstOrDefault(Function(c) c.Name = name)
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            item.Panel = panel
            MyBase.InsertItem(index, item)
            panel.Refresh()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            panel.Refresh()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            panel.Refresh()
        End Sub
    End Class

    Public Class GridCell
        Private _value As Object
        Friend Row As GridRow

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            _value = value
        End Sub

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                _value = value
                Row?.Refresh()
            End Set
        End Property
    End Class

    ''' <summary>An unbound row; its cells follow the column order.</summary>
    Public Class GridRow
        Friend Panel As GridPanel
        Public ReadOnly Property Cells As New List(Of GridCell)
        Public Property Tag As Object
        Public Property DataItem As Object

        Public Sub New(ParamArray values As Object())
            For Each v In values
                Cells.Add(New GridCell(v) With {.Row = Me})
            Next
        End Sub

        Public ReadOnly Property Cell(columnName As String) As GridCell
            Get
                Dim index = Panel.Columns.IndexOf(Panel.Columns(columnName))
                Return If(index >= 0 AndAlso index < Cells.Count, Cells(index), Nothing)
            End Get
        End Property

        Friend Function Values() As Object()
            Return Cells.Select(Function(c) c.Value).ToArray()
        End Function

        Friend Sub Refresh()
            Panel?.RefreshRow(Me)
        End Sub
    End Class

    Public Class GridRowCollection
        Inherits Collection(Of GridRow)
        Private ReadOnly panel As GridPanel

        Friend Sub New(panel As GridPanel)
            Me.panel = panel
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridRow)
            item.Panel = panel
            MyBase.InsertItem(index, item)
            panel.InsertRow(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            panel.Refresh()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            panel.Refresh()
        End Sub
    End Class

    ''' <summary>The grid's settings, columns and rows, applied to the DataGridView of its control.</summary>
    Public Class GridPanel
        Private ReadOnly owner As SuperGridControl
        Private _dataSource As Object
        Public ReadOnly Property Columns As GridColumnCollection
        Public ReadOnly Property Rows As GridRowCollection
        Public ReadOnly Property Caption As New GridPart With {.Visible = False}
        Public ReadOnly Property Title As New GridPart With {.Visible = False}
        Public ReadOnly Property Header As New GridPart
        Public ReadOnly Property ColumnHeader As New GridPart
        Public ReadOnly Property Filter As New GridPart With {.Visible = False}
        Public Property DefaultVisualStyles As New Style.DefaultVisualStyles
        Public Property ActiveRowIndicatorStyle As ActiveRowIndicatorStyle
        Public Property AllowRowResize As Boolean
        Public Property AutoGenerateColumns As Boolean
        Public Property AutoSelectDeleteBoundRows As Boolean = True
        Public Property AutoSelectNewBoundRows As Boolean = True
        Public Property CellDragBehavior As CellDragBehavior
        Public Property ColumnHeaderClickBehavior As ColumnHeaderClickBehavior
        ''' <summary>
        ''' Stored only, like FilterLevel, FilterMatchType and the Filter part: the stub shows no
        ''' filter row or filter menus, while SuperGrid uses these settings to enable column
        ''' filtering.
        ''' </summary>
        Public Property EnableColumnFiltering As Boolean
        Public Property EnableFiltering As Boolean
        Public Property EnableSelectionBuffering As Boolean = True
        Public Property EnterKeySelectsNextRow As Boolean = True
        Public Property ExpandButtonType As ExpandButtonType
        Public Property FilterLevel As FilterLevel
        Public Property FilterMatchType As FilterMatchType
        Public Property GridLines As GridLines
        Public Property GroupHeaderClickBehavior As GroupHeaderClickBehavior
        ''' <summary>
        ''' Grouping settings such as this one and IndentGroups are never read, so the stub shows no
        ''' group rows, which SuperGrid can show.
        ''' </summary>
        Public Property GroupRowHeaderVisibility As RowHeaderVisibility
        Public Property IndentGroups As Boolean = True
        Public Property InitialSelection As RelativeSelection
        Public Property MultiSelect As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public Property SelectionGranularity As SelectionGranularity
        Public Property ShowColumnHeader As Boolean = True
        ''' <summary>
        ''' Never read: the stub shows no dirty-row marker, and the same holds for
        ''' MarkRowDirtyOnCellValueChange.
        ''' </summary>
        Public Property ShowRowDirtyMarker As Boolean = True
        Public Property ShowRowHeaders As Boolean = True

        Friend Sub New(owner As SuperGridControl)
            Me.owner = owner
            Columns = New GridColumnCollection(Me)
            Rows = New GridRowCollection(Me)
        End Sub

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Refresh()
            End Set
        End Property

        ''' <summary>Applies settings, columns and rows to the grid once the control exists.</summary>
        Public Sub Refresh()
            Dim g = owner.Grid
            If Not owner.Created Then Return
            owner.ShowCaption(If(Caption.Visible AndAlso Caption.Text <> "", Caption.Text, Nothing))
            g.DataSource = Nothing
            g.Rows.Clear()
            g.Columns.Clear()
            g.ColumnHeadersVisible = ShowColumnHeader AndAlso ColumnHeader.Visible
            If ColumnHeader.RowHeight >= 4 Then
                g.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                g.ColumnHeadersHeight = ColumnHeader.RowHeight
            End If
            g.RowHeadersVisible = ShowRowHeaders
            g.MultiSelect = MultiSelect
            g.SelectionMode = If(SelectionGranularity = SelectionGranularity.Row, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            g.ReadOnly = [ReadOnly]
            g.AllowUserToResizeRows = AllowRowResize
            g.CellBorderStyle = {DataGridViewCellBorderStyle.Single, DataGridViewCellBorderStyle.SingleHorizontal, DataGridViewCellBorderStyle.SingleVertical, DataGridViewCellBorderStyle.None}(CInt(GridLines))
            g.AutoGenerateColumns = AutoGenerateColumns OrElse Columns.Count = 0
            Dim readOnlyColor = DefaultVisualStyles.CellStyles.ReadOnly.TextColor
            If readOnlyColor.IsEmpty Then readOnlyColor = owner.DefaultVisualStyles.CellStyles.ReadOnly.TextColor
            For Each c In Columns
                g.Columns.Add(c.CreateColumn(readOnlyColor))
            Next
            If _dataSource IsNot Nothing Then
                g.DataSource = _dataSource
            ElseIf g.Columns.Count > 0 Then
                For Each r In Rows
                    g.Rows.Add(r.Values())
                Next
            End If
        End Sub

        Friend Sub InsertRow(index As Integer, row As GridRow)
            Dim g = owner.Grid
            If owner.Created AndAlso _dataSource Is Nothing AndAlso g.Columns.Count > 0 Then g.Rows.Insert(index, row.Values()) Else Refresh()
        End Sub

        Friend Sub RefreshRow(row As GridRow)
            Dim index = Rows.IndexOf(row)
            Dim g = owner.Grid
            If index >= 0 AndAlso index < g.Rows.Count AndAlso _dataSource Is Nothing Then g.Rows(index).SetValues(row.Values())
        End Sub
    End Class

    ''' <summary>
    ''' Renders through a WinForms DataGridView with a caption label on top, while SuperGrid paints
    ''' its own grid; settings that Refresh never reads have no effect here.
    ''' </summary>
    Public Class SuperGridControl
        Inherits Control
        Private ReadOnly captionLabel As New Label With {.Dock = DockStyle.Top, .Height = 22, .Visible = False, .TextAlign = ContentAlignment.MiddleLeft}
        Friend ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .BorderStyle = BorderStyle.None, .BackgroundColor = Color.White}
        Public ReadOnly Property PrimaryGrid As GridPanel
        Public ReadOnly Property DefaultVisualStyles As New Style.DefaultVisualStyles
        Public ReadOnly Property FilterExprColors As New FilterColors
        Public Property FilterUseExtendedCustomDialog As Boolean
        ''' <summary>
        ''' Stored only; the stub makes no license check.
        ''' </summary>
        Public Property LicenseKey As String
        Public Property ShowCustomFilterHelp As Boolean = True
        Public Property SizingStyle As Style.StyleType
        Public Property TabSelection As TabSelection

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            PrimaryGrid = New GridPanel(Me)
            Controls.Add(Grid)
            Controls.Add(captionLabel)
        End Sub

        Friend Sub ShowCaption(text As String)
            captionLabel.Text = text
            captionLabel.Visible = text IsNot Nothing
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            Grid.Font = Font
            PrimaryGrid.Refresh()
        End Sub
    End Class

End Namespace

Namespace DevComponents.DotNetBar.SuperGrid.Style

    Public Enum Alignment
        NotSet
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Enum StyleType
        [Default]
        MouseOver
        Selected
        [ReadOnly]
    End Enum

    Public Class Padding
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer

        Public Sub New()
        End Sub

        Public Sub New(left As Integer, top As Integer, right As Integer, bottom As Integer)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub
    End Class

    Public Class CellVisualStyle
        Public Property Alignment As Alignment
        Public Property Margin As Padding
        Public Property TextColor As Color
    End Class

    Public Class CellVisualStyles
        Public ReadOnly Property [Default] As New CellVisualStyle
        Public ReadOnly Property [ReadOnly] As New CellVisualStyle
    End Class

    Public Class DefaultVisualStyles
        Public Property CellStyles As New CellVisualStyles
    End Class

End Namespace
