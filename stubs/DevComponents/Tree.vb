' Stand-in for DevComponents TreeGX (DevComponents.Tree): a tree drawn as a top-to-bottom diagram of boxed nodes joined by connector lines.
Namespace DevComponents.Tree

    Public Enum eColorSchemePart
        None
        BarBackground
        BarBackground2
        BarDockedBorder
        ItemHotBackground2
    End Enum

    Public Enum eCornerType
        Square
        Rounded
    End Enum

    Public Enum eDiagramFlow
        LeftToRight
        TopToBottom
    End Enum

    Public Enum eNodeLayout
        Map
        Diagram
    End Enum

    Public Enum eStyleBorderType
        None
        Solid
    End Enum

    Public Class ElementStyle
        Public Property Name As String
        Public Property Font As Font
        Public Property TextColor As Color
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
        Public Property CornerType As eCornerType
        Public Property CornerDiameter As Integer
        Public Property PaddingTop As Integer
        Public Property PaddingBottom As Integer
        Public Property PaddingLeft As Integer
        Public Property PaddingRight As Integer
    End Class

    Public Class NodeConnector
        Public Property LineWidth As Integer = 1
        Public Property LineColor As Color = Color.Empty
    End Class

    Public Class NodeCollection
        Inherits Collection(Of Node)
        Friend Event Changed As EventHandler

        Public Sub AddRange(nodes As Node())
            For Each n In nodes
                Add(n)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Node)
            MyBase.InsertItem(index, item)
            AddHandler item.Nodes.Changed, Sub() RaiseEvent Changed(Me, EventArgs.Empty)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class Node
        Public Property Name As String
        Public Property Text As String = ""
        Public Property Expanded As Boolean
        Public Property Tag As Object
        Public ReadOnly Property Nodes As New NodeCollection

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    ''' <summary>
    ''' The stub handles no mouse or keyboard input, so users cannot select nodes or expand them as
    ''' in TreeGX; only Expanded set in code shows children.
    ''' </summary>
    Public Class TreeGX
        Inherits ScrollableControl
        Implements ISupportInitialize
        Private Const Gap As Integer = 16
        Private _suspendPaint As Boolean
        Public ReadOnly Property Nodes As New NodeCollection
        Public ReadOnly Property Styles As New List(Of ElementStyle)
        Public Property NodeStyle As ElementStyle
        Public Property NodesConnector As NodeConnector
        Public Property RootConnector As NodeConnector
        ''' <summary>
        ''' Never read: the stub always draws the diagram layout, while TreeGX can also lay nodes
        ''' out as a map.
        ''' </summary>
        Public Property LayoutType As eNodeLayout
        Public Property DiagramLayoutFlow As eDiagramFlow
        Public Property PathSeparator As String = "\"
        Public Property LicenseKey As String
        Public Property CommandBackColorGradientAngle As Integer
        Public Property CommandMouseOverBackColor2SchemePart As eColorSchemePart
        Public Property CommandMouseOverBackColorGradientAngle As Integer
        Public Property ExpandLineColorSchemePart As eColorSchemePart

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
            AddHandler Nodes.Changed, Sub() Invalidate()
        End Sub

        Public Property SuspendPaint As Boolean
            Get
                Return _suspendPaint
            End Get
            Set(value As Boolean)
                _suspendPaint = value
                If Not value Then Invalidate()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _suspendPaint = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            SuspendPaint = False
        End Sub

        Private Shared Function Resolve(part As eColorSchemePart) As Color
            Select Case part
                Case eColorSchemePart.BarBackground : Return DotNetBar.Scheme.Canvas
                Case eColorSchemePart.BarBackground2, eColorSchemePart.ItemHotBackground2 : Return DotNetBar.Scheme.Blend(DotNetBar.Scheme.Canvas, DotNetBar.Scheme.Base, 0.2)
                Case eColorSchemePart.BarDockedBorder : Return DotNetBar.Scheme.Base
                Case Else : Return Color.Empty
            End Select
        End Function

        Private Function BoxSize(g As Graphics, n As Node) As Size
            Dim s = If(NodeStyle, New ElementStyle)
            Dim t = TextRenderer.MeasureText(g, n.Text, If(s.Font, Font))
            Return New Size(t.Width + s.PaddingLeft + s.PaddingRight + 2, t.Height + s.PaddingTop + s.PaddingBottom + 2)
        End Function

        Private Function Children(n As Node) As IList(Of Node)
            Return If(n.Expanded, n.Nodes, New List(Of Node))
        End Function

        ' Width of a node's subtree along the cross axis of the flow.
        Private Function Extent(g As Graphics, n As Node) As Integer
            Dim box = BoxSize(g, n)
            Dim own = If(DiagramLayoutFlow = eDiagramFlow.TopToBottom, box.Width, box.Height)
            Dim kids = Children(n)
            If kids.Count = 0 Then Return own
            Return Math.Max(own, kids.Sum(Function(c) Extent(g, c)) + Gap * (kids.Count - 1))
        End Function

        Private Function DrawNode(g As Graphics, n As Node, cross As Integer, depth As Integer) As Rectangle
            Dim box = BoxSize(g, n)
            Dim topDown = DiagramLayoutFlow = eDiagramFlow.TopToBottom
            Dim span = Extent(g, n)
            Dim r = If(topDown, New Rectangle(cross + (span - box.Width) \ 2, depth, box.Width, box.Height), New Rectangle(depth, cross + (span - box.Height) \ 2, box.Width, box.Height))
            Dim kids = Children(n)
            Dim total = kids.Sum(Function(c) Extent(g, c)) + Gap * Math.Max(0, kids.Count - 1)
            Dim pos = cross + (span - total) \ 2
            Dim connector = If(NodesConnector, New NodeConnector)
            For Each c In kids
                Dim child = DrawNode(g, c, pos, If(topDown, r.Bottom, r.Right) + Gap * 2)
                Using p As New Pen(If(connector.LineColor.IsEmpty, Resolve(ExpandLineColorSchemePart), connector.LineColor), connector.LineWidth)
                    If topDown Then g.DrawLine(p, r.Left + r.Width \ 2, r.Bottom, child.Left + child.Width \ 2, child.Top) Else g.DrawLine(p, r.Right, r.Top + r.Height \ 2, child.Left, child.Top + child.Height \ 2)
                End Using
                pos += Extent(g, c) + Gap
            Next
            Dim s = If(NodeStyle, New ElementStyle)
            Using back As New SolidBrush(If(Resolve(s.BackColorSchemePart).IsEmpty, BackColor, Resolve(s.BackColorSchemePart))), border As New Pen(If(Resolve(s.BorderColorSchemePart).IsEmpty, ForeColor, Resolve(s.BorderColorSchemePart)))
                g.FillRectangle(back, r)
                ' Only BorderTop decides whether a border is drawn, and then all four sides share
                ' one colour, one pixel width and square corners; TreeGX applies each side's own
                ' setting and width and honours CornerType and CornerDiameter.
                If s.BorderTop <> eStyleBorderType.None OrElse NodeStyle Is Nothing Then g.DrawRectangle(border, r)
            End Using
            TextRenderer.DrawText(g, n.Text, If(s.Font, Font), r, If(s.TextColor.IsEmpty, ForeColor, s.TextColor), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Return r
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _suspendPaint Then Return
            ' AutoScroll is never turned on and no scroll size is set from the drawn diagram, so
            ' the stub shows no scroll bars for a diagram larger than the control, unlike TreeGX.
            e.Graphics.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)
            Dim cross = Gap
            For Each n In Nodes
                DrawNode(e.Graphics, n, cross, Gap)
                cross += Extent(e.Graphics, n) + Gap
            Next
        End Sub
    End Class

End Namespace
