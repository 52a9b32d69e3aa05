Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Measure half of one layout pass: the desired logical size of a node, padding and margins
    ''' included, for a given available size (an axis may be infinite). Controls are measured
    ''' through DRAVOLIOIntrinsicSizeRegistry in the pass's integration context.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutMeasureEngine

        ''' <summary>
        ''' Computes the desired logical size of a layout tree from the bottom up. Measure takes the
        ''' node's padding off the available size, hands the inner size to a routine chosen by Kind,
        ''' then adds the padding back. Each container routine collects its visible children and
        ''' measures each one again through Measure, usually with one axis unbounded, then combines
        ''' the sizes with the node's spacing. Control nodes are sized by
        ''' DRAVOLIOIntrinsicSizeRegistry using this pass's integration context and diagnostics. The
        ''' fallback set is the only state that changes, so an instance that is used for a whole
        ''' pass reports each fallback control once in that pass.
        ''' </summary>
        Private ReadOnly _context As DRAVOLIOLayoutContext

        ''' <summary>
        ''' Controls already reported as measured by fallback in this pass, so each is reported
        ''' once.
        ''' </summary>
        Private ReadOnly _reportedFallbacks As New HashSet(Of Controls.DRAVOLIOControlBase)()

        ''' <summary>
        ''' A Nothing context is replaced by one with empty bounds, the Empty integration context
        ''' and no diagnostics, so later code never checks _context itself but still has to check
        ''' Diagnostics.
        ''' </summary>
        Friend Sub New(context As DRAVOLIOLayoutContext)
            _context = If(context, New DRAVOLIOLayoutContext(SKRect.Empty, Nothing, Nothing))
        End Sub

        Friend ReadOnly Property Context As DRAVOLIOLayoutContext
            Get
                Return _context
            End Get
        End Property

        ''' <summary>
        ''' Worked example: available 200x∞ with padding 8 on every side gives an inner size of
        ''' 184x∞; content of 100x40 then returns 116x56.
        ''' </summary>
        Friend Function Measure(node As DRAVOLIOLayoutNode, available As SKSize) As SKSize
            If node Is Nothing OrElse IsCollapsed(node) Then Return SKSize.Empty

            ' Deflate keeps an infinite axis infinite, so an unbounded parent axis stays unbounded
            ' for the content.
            Dim inner As SKSize = Deflate(available, node.Padding)
            Dim content As SKSize
            Select Case node.Kind
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control
                    Dim result As DRAVOLIOSizeResult = ResolveControlSize(node, inner)
                    ' A Nothing result from the registry counts as zero content, and the padding
                    ' (the control's margin) is still added below.
                    content = If(result Is Nothing, SKSize.Empty, result.DesiredSize)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow
                    content = MeasureFlow(node, inner)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid
                    content = MeasureGrid(node, inner)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid
                    content = MeasureTileGrid(node, inner)
                Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane
                    content = MeasureSplitPane(node, inner)
                Case Else
                    ' MaxContentWidth only narrows the width handed to a Page's children, and
                    ' Math.Min also turns an infinite width into the cap.
                    If node.Kind = DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page AndAlso node.MaxContentWidth > 0.0F Then
                        inner = New SKSize(Math.Min(inner.Width, node.MaxContentWidth), inner.Height)
                    End If
                    content = If(node.Orientation = DRAVOLIOLayoutOrientation.Horizontal, MeasureHorizontal(node, inner), MeasureVertical(node, inner))
            End Select

            ' Padding is added even when the content is empty, so a container with no visible
            ' children still reports its padding.
            Return New SKSize(content.Width + node.Padding.Horizontal, content.Height + node.Padding.Vertical)
        End Function

        ''' <summary>
        ''' A Control node whose control is Nothing or not Visible takes no space and gets no slot.
        ''' </summary>
        Friend Shared Function IsCollapsed(node As DRAVOLIOLayoutNode) As Boolean
            If node Is Nothing Then Return True
            ' Containers never collapse, even when every child is hidden; they still measure to
            ' their padding.
            If Not node.IsControl Then Return False
            Return node.Control Is Nothing OrElse Not node.Control.Visible
        End Function

        ''' <summary>
        ''' Measures the control of a Control node against the given space (margin already
        ''' removed). A fallback size is reported once per control as a warning.
        ''' </summary>
        Friend Function ResolveControlSize(node As DRAVOLIOLayoutNode, available As SKSize) As DRAVOLIOSizeResult
            If node Is Nothing OrElse node.Control Is Nothing Then Return Nothing
            Dim sizeContext As New DRAVOLIOSizeContext(available, _context.IntegrationContext, _context.Diagnostics)
            Dim result As DRAVOLIOSizeResult = DRAVOLIOIntrinsicSizeRegistry.Resolve(node.Control, node.ResolveSizeIntent(), sizeContext)
            ' The set's Add is evaluated last, so a control is recorded only when a warning is
            ' actually written, and Add returning False for a control already in the set
            ' suppresses repeats caused by measuring it again, for example for tile sizes or split
            ' panes.
            If result IsNot Nothing AndAlso result.IsFallback AndAlso _context.Diagnostics IsNot Nothing AndAlso _reportedFallbacks.Add(node.Control) Then
                _context.Diagnostics.AddWarning("DRAVOLIOLayout.IntrinsicFallbackSize",
                                                "A control gave no usable intrinsic size, so the generic fallback size was used.",
                                                "Type=" & node.Control.GetType().Name & "; Size=" & result.DesiredSize.Width.ToString(CultureInfo.InvariantCulture) & "x" & result.DesiredSize.Height.ToString(CultureInfo.InvariantCulture))
            End If
            Return result
        End Function

        ''' <summary>
        ''' The children that take space, in order.
        ''' </summary>
        Friend Shared Function VisibleChildren(node As DRAVOLIOLayoutNode) As List(Of DRAVOLIOLayoutNode)
            Dim visible As New List(Of DRAVOLIOLayoutNode)()
            If node Is Nothing Then Return visible
            For Each child As DRAVOLIOLayoutNode In node.Children
                ' Collapsed children are dropped here, so no container counts spacing for them.
                If Not IsCollapsed(child) Then visible.Add(child)
            Next
            Return visible
        End Function

        ''' <summary>
        ''' Measures each child against the same space, then applies the group sizing mode:
        ''' EqualWidth gives every child the widest width, EqualSize also the tallest height.
        ''' </summary>
        Friend Function MeasureChildren(children As IList(Of DRAVOLIOLayoutNode), available As SKSize, mode As DRAVOLIOLayoutGroupSizingMode) As SKSize()
            ' Every child is measured against the same available size; with zero children the
            ' array is empty.
            Dim sizes(children.Count - 1) As SKSize
            Dim maxWidth As Single = 0.0F
            Dim maxHeight As Single = 0.0F
            For i As Integer = 0 To children.Count - 1
                sizes(i) = Measure(children(i), available)
                maxWidth = Math.Max(maxWidth, sizes(i).Width)
                maxHeight = Math.Max(maxHeight, sizes(i).Height)
            Next
            ' Example: sizes 40x20 and 60x30 become 60x20 and 60x30 under EqualWidth, and 60x30
            ' twice under EqualSize. The maxima are taken before any size is changed.
            If mode = DRAVOLIOLayoutGroupSizingMode.EqualWidth OrElse mode = DRAVOLIOLayoutGroupSizingMode.EqualSize Then
                For i As Integer = 0 To sizes.Length - 1
                    sizes(i) = New SKSize(maxWidth, If(mode = DRAVOLIOLayoutGroupSizingMode.EqualSize, maxHeight, sizes(i).Height))
                Next
            End If
            Return sizes
        End Function

        Private Function MeasureVertical(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            ' Children get the fixed inner width and an unbounded height, so they report their
            ' natural height. Example: heights 20, 30 and 25 with spacing 8 give 75 + 16 = 91.
            Dim sizes As SKSize() = MeasureChildren(children, New SKSize(inner.Width, Single.PositiveInfinity), node.GroupSizingMode)
            Return New SKSize(sizes.Max(Function(s) s.Width), sizes.Sum(Function(s) s.Height) + node.Spacing * (sizes.Length - 1))
        End Function

        Private Function MeasureHorizontal(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            ' This mirrors MeasureVertical: the height is fixed, the width is unbounded, widths
            ' are summed and the tallest height is kept.
            Dim sizes As SKSize() = MeasureChildren(children, New SKSize(Single.PositiveInfinity, inner.Height), node.GroupSizingMode)
            Return New SKSize(sizes.Sum(Function(s) s.Width) + node.Spacing * (sizes.Length - 1), sizes.Max(Function(s) s.Height))
        End Function

        Private Function MeasureFlow(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            Dim sizes As SKSize() = MeasureChildren(children, New SKSize(inner.Width, Single.PositiveInfinity), node.GroupSizingMode)
            ' Each row's width is the sum of its children plus the gaps between them. The total
            ' width is the widest row, and the total height is the tallest child of each row plus
            ' the spacing between rows.
            Dim rows As List(Of List(Of Integer)) = BuildFlowRows(sizes, inner.Width, node.Spacing)
            Dim width As Single = 0.0F
            Dim height As Single = 0.0F
            For Each row As List(Of Integer) In rows
                width = Math.Max(width, row.Sum(Function(i) sizes(i).Width) + node.Spacing * (row.Count - 1))
                height += row.Max(Function(i) sizes(i).Height)
            Next
            Return New SKSize(width, height + node.Spacing * (rows.Count - 1))
        End Function

        ''' <summary>
        ''' Splits child indexes into rows that fit the width; every row holds at least one child.
        ''' </summary>
        Friend Shared Function BuildFlowRows(sizes As SKSize(), width As Single, gap As Single) As List(Of List(Of Integer))
            ' Rows are filled greedily in child order. Example: width 100, gap 10 and widths 40,
            ' 40, 40 give 40, then 40+10+40 = 90, which fits, then 140, which does not, so the
            ' rows are [0,1] and [2]. An infinite width yields one row, and empty sizes yield no
            ' rows.
            Dim rows As New List(Of List(Of Integer))()
            Dim current As New List(Of Integer)()
            Dim x As Single = 0.0F
            For i As Integer = 0 To sizes.Length - 1
                Dim needed As Single = If(current.Count = 0, sizes(i).Width, x + gap + sizes(i).Width)
                ' The first child of a row is never tested against the width, so a child wider
                ' than the width still gets a row of its own.
                If current.Count > 0 AndAlso needed > width Then
                    rows.Add(current)
                    current = New List(Of Integer)()
                    needed = sizes(i).Width
                End If
                current.Add(i)
                x = needed
            Next
            If current.Count > 0 Then rows.Add(current)
            Return rows
        End Function

        Private Function MeasureGrid(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            Dim columns As Integer = node.Columns
            ' Columns is at least 1 from the node constructor, so ResolveCellWidth never divides
            ' by zero.
            Dim cellWidth As Single = ResolveCellWidth(inner.Width, columns, node.Spacing)
            Dim sizes As SKSize() = MeasureChildren(children, New SKSize(cellWidth, Single.PositiveInfinity), node.GroupSizingMode)
            ' When the width is unbounded, the cell width becomes the widest child, so the grid
            ' reports a finite width.
            If Single.IsInfinity(cellWidth) Then cellWidth = sizes.Max(Function(s) s.Width)
            Dim rowHeights As List(Of Single) = ResolveGridRowHeights(sizes, columns)
            ' The width always counts every column, even when there are fewer children than
            ' columns.
            Return New SKSize(cellWidth * columns + node.Spacing * (columns - 1), rowHeights.Sum() + node.Spacing * (rowHeights.Count - 1))
        End Function

        ''' <summary>
        ''' Equal columns sharing the width after the gaps; infinite when the width is.
        ''' </summary>
        Friend Shared Function ResolveCellWidth(width As Single, columns As Integer, gap As Single) As Single
            If Single.IsInfinity(width) Then Return Single.PositiveInfinity
            ' Example: width 300, 3 columns and gap 12 give (300 - 24) / 3 = 92. Gaps wider than
            ' the width clamp the result to 0.
            Return Math.Max(0.0F, (width - gap * (columns - 1)) / columns)
        End Function

        Friend Shared Function ResolveGridRowHeights(sizes As SKSize(), columns As Integer) As List(Of Single)
            Dim heights As New List(Of Single)()
            For i As Integer = 0 To sizes.Length - 1
                ' A new row starts at each multiple of columns, and its height is the tallest
                ' child in it. Example: 2 columns with heights 10, 20 and 15 give [20, 15].
                If i Mod columns = 0 Then heights.Add(0.0F)
                heights(heights.Count - 1) = Math.Max(heights(heights.Count - 1), sizes(i).Height)
            Next
            Return heights
        End Function

        Private Function MeasureTileGrid(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            Dim tile As SKSize = ResolveTileSize(node, children)
            Dim columns As Integer = ResolveTileColumns(node, inner.Width, tile.Width, children.Count)
            ' Dividing Integers with / yields a Double, so Ceiling rounds partial rows up: 5
            ' children in 2 columns give 3 rows.
            Dim rows As Integer = CInt(Math.Ceiling(children.Count / columns))
            Return New SKSize(tile.Width * columns + node.Spacing * (columns - 1), tile.Height * rows + node.Spacing * (rows - 1))
        End Function

        ''' <summary>
        ''' The node's tile size; an axis given as 0 takes the largest measured child.
        ''' </summary>
        Friend Function ResolveTileSize(node As DRAVOLIOLayoutNode, children As IList(Of DRAVOLIOLayoutNode)) As SKSize
            Dim width As Single = node.ItemWidth
            Dim height As Single = node.ItemHeight
            ' Measuring with EqualSize makes every entry the largest width and height, so sizes(0)
            ' holds the maximum over all children. When a fixed width is given, children are
            ' measured at that width, so their heights match the tile width. Callers pass a
            ' non-empty list.
            If width <= 0.0F OrElse height <= 0.0F Then
                Dim sizes As SKSize() = MeasureChildren(children, New SKSize(If(width > 0.0F, width, Single.PositiveInfinity), Single.PositiveInfinity), DRAVOLIOLayoutGroupSizingMode.EqualSize)
                If width <= 0.0F Then width = sizes(0).Width
                If height <= 0.0F Then height = sizes(0).Height
            End If
            Return New SKSize(width, height)
        End Function

        ''' <summary>
        ''' As many tiles as fit the width, kept between the node's minimum and maximum column
        ''' counts and never more than there are children (but at least 1).
        ''' </summary>
        Friend Shared Function ResolveTileColumns(node As DRAVOLIOLayoutNode, width As Single, tileWidth As Single, childCount As Integer) As Integer
            Dim columns As Integer
            ' An unbounded width or a zero tile width puts every child in one row.
            If Single.IsInfinity(width) OrElse tileWidth <= 0.0F Then
                columns = childCount
            Else
                ' n tiles fit when n*tile + (n-1)*spacing <= width, which is the same as n <=
                ' (width + spacing) / (tile + spacing). Example: 500 and 100 with spacing 10 give
                ' floor(510 / 110) = 4.
                columns = CInt(Math.Floor((width + node.Spacing) / (tileWidth + node.Spacing)))
            End If
            If node.MaxColumns > 0 Then columns = Math.Min(columns, node.MaxColumns)
            columns = Math.Min(columns, Math.Max(1, childCount))
            ' Node.Columns, capped at the child count, is applied last as a minimum, so it wins
            ' over MaxColumns when the two conflict.
            Return Math.Max(Math.Max(1, Math.Min(node.Columns, Math.Max(1, childCount))), columns)
        End Function

        Private Function MeasureSplitPane(node As DRAVOLIOLayoutNode, inner As SKSize) As SKSize
            Dim children As List(Of DRAVOLIOLayoutNode) = VisibleChildren(node)
            If children.Count = 0 Then Return SKSize.Empty
            ' A single pane takes the whole inner size with no gap.
            If children.Count = 1 Then Return Measure(children(0), inner)
            If IsSideBySide(node, inner.Width) Then
                Dim primaryWidth As Single = ResolvePrimaryWidth(node, children(0), inner.Width)
                Dim primary As SKSize = Measure(children(0), New SKSize(primaryWidth, inner.Height))
                Dim secondaryWidth As Single = If(Single.IsInfinity(inner.Width), Single.PositiveInfinity, Math.Max(0.0F, inner.Width - node.Spacing - primaryWidth))
                Dim secondary As SKSize = Measure(children(1), New SKSize(secondaryWidth, inner.Height))
                ' The width uses the resolved primary width rather than the primary's measured
                ' width, so the primary pane reports its clamped width.
                Return New SKSize(primaryWidth + node.Spacing + secondary.Width, Math.Max(primary.Height, secondary.Height))
            End If
            ' When stacked, both panes get the full width and an unbounded height and are joined
            ' by one spacing; only the first two visible children take part.
            Dim first As SKSize = Measure(children(0), New SKSize(inner.Width, Single.PositiveInfinity))
            Dim second As SKSize = Measure(children(1), New SKSize(inner.Width, Single.PositiveInfinity))
            Return New SKSize(Math.Max(first.Width, second.Width), first.Height + node.Spacing + second.Height)
        End Function

        ''' <summary>
        ''' Side by side when the width holds both panes at the primary minimum plus the gap.
        ''' </summary>
        Friend Shared Function IsSideBySide(node As DRAVOLIOLayoutNode, width As Single) As Boolean
            ' Example: MinPrimaryLength 200 and spacing 16 need a width of at least 416.
            Return Single.IsInfinity(width) OrElse width >= node.MinPrimaryLength * 2.0F + node.Spacing
        End Function

        ''' <summary>
        ''' The primary pane's measured width clamped to the node's range, leaving the secondary
        ''' pane at least the minimum.
        ''' </summary>
        Friend Function ResolvePrimaryWidth(node As DRAVOLIOLayoutNode, primary As DRAVOLIOLayoutNode, width As Single) As Single
            ' The primary is measured at MaxPrimaryLength and clamped to [Min, Max], then limited
            ' so the secondary keeps MinPrimaryLength. Example: measured 150, min 200 and max 320
            ' give 200; at width 400 with spacing 16 the limit is 184, so the result is 184.
            Dim measured As Single = Measure(primary, New SKSize(node.MaxPrimaryLength, Single.PositiveInfinity)).Width
            Dim primaryWidth As Single = Math.Min(Math.Max(measured, node.MinPrimaryLength), node.MaxPrimaryLength)
            If Not Single.IsInfinity(width) Then primaryWidth = Math.Max(0.0F, Math.Min(primaryWidth, width - node.Spacing - node.MinPrimaryLength))
            Return primaryWidth
        End Function

        Private Shared Function Deflate(size As SKSize, inset As DRAVOLIOLayoutInset) As SKSize
            Return New SKSize(DeflateLength(size.Width, inset.Horizontal), DeflateLength(size.Height, inset.Vertical))
        End Function

        ''' <summary>
        ''' Infinity stays infinite; NaN and lengths consumed by the inset become 0.
        ''' </summary>
        Private Shared Function DeflateLength(length As Single, inset As Single) As Single
            ' Negative infinity also ends at 0 through the Math.Max below.
            If Single.IsPositiveInfinity(length) Then Return Single.PositiveInfinity
            If Single.IsNaN(length) Then Return 0.0F
            Return Math.Max(0.0F, length - inset)
        End Function

    End Class

End Namespace
