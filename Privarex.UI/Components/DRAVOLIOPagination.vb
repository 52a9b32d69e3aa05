' Renders and drives a page navigator control. It keeps a current page, a page count and a window
' size, turns them into a row of clickable nodes at paint time, and raises PageChanged when the
' page moves. Each Render builds a layout plan and picks one of two node lists based on the plan
' and the available width: the full list (first, previous, numbered pages with ellipses, next,
' last) or a compact one (previous, "n / total", next). It draws the chosen nodes and caches them
' with their rectangles in _lastNodes. Mouse handlers hit-test against that cache and keyboard
' handling reuses the direction recorded in the same paint, so input always reflects the most
' recent frame. Page moves from properties, Move methods, clicks and keys pass through
' SetCurrentPageInternal, which normalizes the value, starts a sliding highlight between the old
' and new page nodes, clears pointer state and raises the event.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports System.Globalization
Imports System.Windows.Forms

Namespace Components
''' <summary>
''' Both layout queries from IMASLayoutParticipant route into MeasureIntrinsicSize. That keeps the
''' preferred and minimum sizes consistent with the intrinsic size contract.
''' </summary>
Public NotInheritable Class DRAVOLIOPagination
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' One drawable slot in the row. Rect stays empty until DrawNodes positions the node, and
    ''' hit-testing only works on nodes copied into _lastNodes after that step.
    ''' </summary>
    Private Structure PageNode
        Friend Text As String
        Friend Action As PageNodeAction
        Friend Page As Integer
        Friend Enabled As Boolean
        Friend WidthPx As Single
        Friend Rect As SKRect
    End Structure

    ''' <summary>
    ''' Tells ActivateNode what a click does. None marks nodes that never navigate: the ellipsis
    ''' uses it with Page 0, and the compact summary uses it with the current page.
    ''' </summary>
    Private Enum PageNodeAction
        None
        FirstPage
        PreviousPage
        PageNumber
        NextPage
        LastPage
    End Enum

    ''' <summary>
    ''' Initialized once when the type is first used and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPagination))

    Private _currentPage As Integer = 1
    Private _totalPages As Integer = 1
    ''' <summary>
    ''' Passes through NormalizePageWindow whenever it is set. It drives both BuildVisiblePages and
    ''' the width estimate in MeasureDesiredWidthDip.
    ''' </summary>
    Private _pageWindow As Integer = 5
    ''' <summary>
    ''' Indexes into _lastNodes, not page numbers; -1 means no node. They are reset whenever the
    ''' page or the page count changes because the node list will be rebuilt.
    ''' </summary>
    Private _hoverNodeIndex As Integer = -1
    Private _pressedNodeIndex As Integer = -1
    ''' <summary>
    ''' Nodes laid out in the last paint. It starts empty so hit tests before the first Render find
    ''' nothing.
    ''' </summary>
    Private _lastNodes As PageNode() = Array.Empty(Of PageNode)()
    Private _lastLayoutPlan As DRAVOLIOPaginationLayoutPlan
    ''' <summary>
    ''' Recorded in Render so that OnKeyDown maps Left and Right to the same direction the user
    ''' currently sees.
    ''' </summary>
    Private _lastRenderedRtl As Boolean
    Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' The from and to pages and the 0..1 progress of the sliding highlight. A progress of 1 with
    ''' _hasSelectionMotion False means no animation is in flight.
    ''' </summary>
    Private _selectionMotionFromPage As Integer = -1
    Private _selectionMotionToPage As Integer = -1
    Private _selectionMotionProgress As Single = 1.0F
    Private _hasSelectionMotion As Boolean
    ''' <summary>
    ''' Guards Dispose so StopSelectionMotion and the base dispose run only once.
    ''' </summary>
    Private _disposedLocal As Boolean

#Region "Factory Methods"

    ''' <summary>
    ''' Passes totalPages first so that currentPage is normalized against the new count rather than
    ''' the default of 1. For example, Create(7, 10) applies 10 pages before asking for page 7.
    ''' </summary>
    Public Shared Function Create(
            Optional currentPage As Integer = 1,
            Optional totalPages As Integer = 1) As DRAVOLIOPagination
        Dim pagination As New DRAVOLIOPagination()
        pagination.Configure(totalPages, currentPage)
        Return pagination
    End Function

#End Region

#Region "Public API"

    Public Property CurrentPage As Integer
        Get
            Return _currentPage
        End Get
        Set(value As Integer)
            ' Goes through the same path as clicks, so assigning a new value animates the
            ' highlight and raises PageChanged. Assigning the current value does neither.
            SetCurrentPageInternal(value, True)
        End Set
    End Property

    Public Property TotalPages As Integer
        Get
            Return _totalPages
        End Get
        Set(value As Integer)
            ' A smaller count may also move the current page; see SetTotalPagesInternal.
            SetTotalPagesInternal(value, True)
        End Set
    End Property

    Public Property PageWindow As Integer
        Get
            Return _pageWindow
        End Get
        Set(value As Integer)
            ' The window changes the estimated width, so a layout refresh is requested as well as
            ' a repaint.
            Dim normalized As Integer = NormalizePageWindow(value)

            If _pageWindow <> normalized Then
                _pageWindow = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOPagination) & "." & NameOf(PageWindow))
                InvalidateVisual()
            End If
        End Set
    End Property

    Public ReadOnly Property CanMovePrevious As Boolean
        Get
            ' Page 1 is the floor, so the first-page and previous nodes are built disabled there.
            Return _currentPage > 1
        End Get
    End Property

    Public ReadOnly Property CanMoveNext As Boolean
        Get
            ' When current equals total, the next and last nodes are disabled.
            Return _currentPage < _totalPages
        End Get
    End Property

    ''' <summary>
    ''' Normalizes the count first, then the page against that count, so the pair is always
    ''' consistent. Layout refresh and repaint happen even when nothing changed, but PageChanged
    ''' fires only when either value differs. Unlike SetCurrentPageInternal, no selection animation
    ''' is started here, so the highlight moves directly.
    ''' </summary>
    Public Function Configure(
            totalPages As Integer,
            Optional currentPage As Integer = 1) As DRAVOLIOPagination
        Dim normalizedTotal As Integer = NormalizeTotalPages(totalPages)
        Dim normalizedPage As Integer = NormalizeCurrentPage(currentPage, normalizedTotal)
        Dim changed As Boolean =
            _totalPages <> normalizedTotal OrElse
            _currentPage <> normalizedPage

        _totalPages = normalizedTotal
        _currentPage = normalizedPage
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOPagination) & "." & NameOf(Configure))
        InvalidateVisual()

        If changed Then
            RaisePageChangedSafe()
        End If

        Return Me
    End Function

    Public Function MoveFirst() As DRAVOLIOPagination
        SetCurrentPageInternal(1, True)
        Return Me
    End Function

    Public Function MovePrevious() As DRAVOLIOPagination
        ' The neighbour value is passed without a range check. Values such as 0 on page 1 are left
        ' to NormalizeCurrentPage, and an unchanged result makes the call a no-op.
        SetCurrentPageInternal(_currentPage - 1, True)
        Return Me
    End Function

    Public Function MoveNext() As DRAVOLIOPagination
        SetCurrentPageInternal(_currentPage + 1, True)
        Return Me
    End Function

    Public Function MoveLast() As DRAVOLIOPagination
        SetCurrentPageInternal(_totalPages, True)
        Return Me
    End Function

    Public Function WithPageWindow(pageWindow As Integer) As DRAVOLIOPagination
        Me.PageWindow = pageWindow
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPagination
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout queries measure with the current SizeIntent. Only the chosen field of the
        ' result differs between them.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The preferred width is the estimate clamped to 320..620 DIP, and the height is fixed at 40.
    ''' For example, an estimate of 344 stays 344, and an estimate of 196 becomes 320. The minimum
    ''' is 220 by 32, and the maximum width is unbounded. A horizontal padding of 8 and a vertical
    ''' padding of 4 go to the resolver.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desiredWidth As Single = MeasureDesiredWidthDip(sizeContext)
        Dim preferred As New SKSize(
            Math.Max(320.0F, Math.Min(620.0F, desiredWidth)),
            40.0F)
        Dim minimum As New SKSize(220.0F, 32.0F)
        Dim maximum As New SKSize(Single.PositiveInfinity, 40.0F)
        Dim padding As New DRAVOLIOLayoutInset(8.0F, 4.0F, 8.0F, 4.0F)

        Return DRAVOLIOSizeResolver.FromMeasured(
            preferred,
            minimum,
            maximum,
            intent,
            sizeContext,
            True,
            False,
            padding,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    ''' <summary>
    ''' Estimates the width from a count of 32 DIP slots separated by 5 DIP gaps, plus 16 DIP of
    ''' padding. The slot count is the window plus four (first, last and two arrows), capped at the
    ''' page count, with a floor of 5. With 20 pages and a window of 5: slots = max(5, min(20, 9)) =
    ''' 9, and width = 16 + 288 + 40 = 344. With 1 page, the floor gives 5 slots, so 16 + 160 + 20 =
    ''' 196.
    ''' </summary>
    Private Function MeasureDesiredWidthDip(context As DRAVOLIOSizeContext) As Single
        Dim padding As Single = 16.0F
        Dim estimatedSlots As Integer =
            Math.Max(5, Math.Min(_totalPages, _pageWindow + 4))
        Dim gap As Single = 5.0F

        Return padding +
            estimatedSlots * 32.0F +
            Math.Max(0, estimatedSlots - 1) * gap
    End Function

    Private Shared Function CreateSizeContext(
            context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' Without a measure context, the default context from EnsureContext is used so that
        ' measurement still yields numbers.
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            pixelBounds As SKRect)
        ' Bails out on missing inputs or a near-zero area; nothing is drawn and _lastNodes keeps
        ' its previous contents.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim plan = DRAVOLIOPaginationLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
        _lastLayoutPlan = plan
        Dim dpi As Single = plan.Dpi
        ' Snapping can shrink the rectangle, so the size check is repeated on the snapped bounds.
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        DrawSurface(canvas, ctx, bounds, plan)

        ' Nodes are laid out inside the plan's padding. If the padding consumes the whole height
        ' or width, only the surface is drawn.
        Dim content As New SKRect(
            bounds.Left + plan.PaddingHorizontalPx,
            bounds.Top + plan.PaddingVerticalPx,
            bounds.Right - plan.PaddingHorizontalPx,
            bounds.Bottom - plan.PaddingVerticalPx)

        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

        ' The direction is stored before the nodes are built so that keyboard handling between
        ' paints uses the same orientation as the visible row.
        Dim isRtl As Boolean = ResolveRightToLeft()
        _lastRenderedRtl = isRtl
        Dim nodes = BuildRenderNodes(ctx, content.Width, plan, isRtl)
        DrawNodes(canvas, ctx, content, nodes, plan, isRtl)
        ' Runs after DrawNodes because the focus ring reads the _lastNodes array written there.
        DrawFocusRing(canvas, ctx, plan)
    End Sub

    ''' <summary>
    ''' Draws the translucent panel behind the row. Its corner radius is the node radius plus 2 DIP,
    ''' so the panel curve stays outside the node curves.
    ''' </summary>
    Private Sub DrawSurface(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            bounds As SKRect,
            plan As DRAVOLIOPaginationLayoutPlan)
        If plan Is Nothing Then Return

        Dim dpi As Single = plan.Dpi
        Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx + (2.0F * dpi))
        ' Alpha 18 for the fill and 34 for the outline keep the panel faint against whatever sits
        ' behind the control.
        Dim fillColor As SKColor = ResolvePanelColor(ctx).WithAlpha(CByte(18))
        Dim strokeColor As SKColor = ResolveMutedTextColor(ctx).WithAlpha(CByte(34))

        Using fill As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = fillColor
        }
            canvas.DrawRoundRect(
                bounds,
                radius,
                radius,
                fill)
        End Using

        Dim strokeRect As SKRect = bounds
        ' Insetting by half a pixel keeps the stroke, which is centred on the path, inside the
        ' bounds instead of half clipped. The stroke width never drops below 1 pixel.
        strokeRect.Inflate((-0.5F * dpi), (-0.5F * dpi))
        Using stroke As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, (1.0F * dpi)),
            .Color = strokeColor
        }
            canvas.DrawRoundRect(
                strokeRect,
                radius,
                radius,
                stroke)
        End Using
    End Sub

    ''' <summary>
    ''' Chooses which list of nodes to render. A missing plan or a plan that asks to collapse gives
    ''' the compact list directly. Otherwise the preferred list is built and kept only if its total
    ''' width fits maxWidthPx; if it does not fit, the compact list is used instead.
    ''' </summary>
    Private Function BuildRenderNodes(
            ctx As DRAVOLIOThemeContext,
            maxWidthPx As Single,
            plan As DRAVOLIOPaginationLayoutPlan,
            isRtl As Boolean) As List(Of PageNode)
        If plan Is Nothing OrElse plan.CollapseNodes Then
            ' Without a plan, the metric DPI falls back to the theme DPI, or 1 when there is no
            ' theme, passed through SafeDpi.
            Return BuildCompactNodes(ctx, If(plan Is Nothing,
                                             PixelSnap.SafeDpi(If(ctx Is Nothing,
                                                                  1.0F,
                                                                  ctx.Dpi)),
                                             plan.MetricDpi),
                                     isRtl,
                                     plan)
        End If

        Dim candidate As List(Of PageNode) =
            If(plan.PreferCompactNodes,
               BuildCompactNodes(ctx, plan.MetricDpi, isRtl, plan),
               BuildFullNodes(ctx, plan.MetricDpi, isRtl, plan))
        ' The width check includes gaps. For example, nodes of 34, 68 and 34 with a 4 px gap total
        ' 144 px.
        If CalculateNodesWidth(candidate, plan) <= maxWidthPx Then Return candidate

        Return BuildCompactNodes(ctx, plan.MetricDpi, isRtl, plan)
    End Function

    ''' <summary>
    ''' Builds first, previous, the visible page numbers, next and last. Under RTL the first and
    ''' last glyphs are swapped because DrawNodes places index 0 at the right edge, so the arrows
    ''' still point outward. Navigation nodes are enabled by CanMovePrevious or CanMoveNext, while
    ''' page number nodes are always enabled.
    ''' </summary>
    Private Function BuildFullNodes(
            ctx As DRAVOLIOThemeContext,
            dpi As Single,
            isRtl As Boolean,
            plan As DRAVOLIOPaginationLayoutPlan) As List(Of PageNode)
        Dim nodes As New List(Of PageNode)()

        nodes.Add(CreateNode(If(isRtl, "»", "«"), PageNodeAction.FirstPage, 1, CanMovePrevious, ctx, dpi, True, plan))
        nodes.Add(CreateNode(ResolvePreviousText(isRtl), PageNodeAction.PreviousPage, Math.Max(1, _currentPage - 1), CanMovePrevious, ctx, dpi, True, plan))

        For Each page As Integer In BuildVisiblePages()
            ' A 0 from BuildVisiblePages marks a gap. It becomes a disabled ellipsis node with no
            ' action, so it is neither hoverable nor clickable.
            If page = 0 Then
                nodes.Add(CreateNode("…", PageNodeAction.None, 0, False, ctx, dpi, False, plan))
            Else
                nodes.Add(CreateNode(
                    page.ToString(CultureInfo.InvariantCulture),
                    PageNodeAction.PageNumber,
                    page,
                    True,
                    ctx,
                    dpi,
                    False,
                    plan))
            End If
        Next

        nodes.Add(CreateNode(ResolveNextText(isRtl), PageNodeAction.NextPage, Math.Min(_totalPages, _currentPage + 1), CanMoveNext, ctx, dpi, True, plan))
        nodes.Add(CreateNode(If(isRtl, "«", "»"), PageNodeAction.LastPage, _totalPages, CanMoveNext, ctx, dpi, True, plan))

        Return nodes
    End Function

    ''' <summary>
    ''' The compact list is previous, a non-interactive summary such as "3 / 20", and next. It
    ''' contains no PageNumber nodes, so the sliding highlight, the active fill and the focus ring
    ''' are not drawn in this mode.
    ''' </summary>
    Private Function BuildCompactNodes(
            ctx As DRAVOLIOThemeContext,
            dpi As Single,
            isRtl As Boolean,
            plan As DRAVOLIOPaginationLayoutPlan) As List(Of PageNode)
        Dim nodes As New List(Of PageNode) From {
            CreateNode(
                ResolvePreviousText(isRtl),
                PageNodeAction.PreviousPage,
                Math.Max(1, _currentPage - 1),
                CanMovePrevious,
                ctx,
                dpi,
                True,
                plan)
        }

        ' The summary has a minimum width from the plan, or 68 DIP without one, so its width does
        ' not jump as the digit count changes.
        nodes.Add(CreateNode(
            _currentPage.ToString(CultureInfo.InvariantCulture) & " / " & _totalPages.ToString(CultureInfo.InvariantCulture),
            PageNodeAction.None,
            _currentPage,
            False,
            ctx,
            dpi,
            False,
            plan,
            If(plan Is Nothing,
               (68.0F * dpi),
               plan.SummaryNodeMinWidthPx)))

        nodes.Add(CreateNode(
            ResolveNextText(isRtl),
            PageNodeAction.NextPage,
            Math.Min(_totalPages, _currentPage + 1),
            CanMoveNext,
            ctx,
            dpi,
            True,
            plan))

        Return nodes
    End Function

    ''' <summary>
    ''' Returns page numbers to show, with 0 marking an ellipsis. Page 1 and the last page are
    ''' always present, and the window is kept full by sliding it away from the edges.
    ''' </summary>
    Private Function BuildVisiblePages() As List(Of Integer)
        Dim pages As New List(Of Integer)()

        ' With at most window + 2 pages, every page fits: the window plus the first and last page.
        ' For example, a window of 5 lists 7 pages plainly.
        If _totalPages <= _pageWindow + 2 Then
            For page As Integer = 1 To _totalPages
                pages.Add(page)
            Next

            Return pages
        End If

        ' The window is never treated as smaller than 3, and half is its integer midpoint (5 gives
        ' 2).
        Dim window As Integer = Math.Max(3, _pageWindow)
        Dim half As Integer = window \ 2
        ' The start is centred on the current page but kept after page 1, and the end is kept
        ' before the last page. The start is then recomputed from the end so that a window clamped
        ' at the right edge still holds the full count. With 20 pages and a window of 5: page 10
        ' gives 8..12, page 1 gives 2..6, and page 20 gives an end of 19 and a start pulled back
        ' to 15, so 15..19.
        Dim startPage As Integer = Math.Max(2, _currentPage - half)
        Dim endPage As Integer = Math.Min(_totalPages - 1, startPage + window - 1)
        startPage = Math.Max(2, endPage - window + 1)

        pages.Add(1)

        ' An ellipsis is added only when the window does not touch its neighbour. Page 10 of 20
        ' yields 1, 0, 8..12, 0, 20, and page 1 yields 1, 2..6, 0, 20.
        If startPage > 2 Then
            pages.Add(0)
        End If

        For page As Integer = startPage To endPage
            pages.Add(page)
        Next

        If endPage < _totalPages - 1 Then
            pages.Add(0)
        End If

        pages.Add(_totalPages)

        Return pages
    End Function

    ''' <summary>
    ''' A node is as wide as the largest of three values: the plan's base width (navigation or
    ''' page), the caller's minimum, and the measured text plus padding on both sides. For example,
    ''' "128" measuring 22 px with 10 px padding gives 42 px against a 32 px base, so 42 is used.
    ''' </summary>
    Private Function CreateNode(
            text As String,
            action As PageNodeAction,
            page As Integer,
            enabled As Boolean,
            ctx As DRAVOLIOThemeContext,
            dpi As Single,
            navigation As Boolean,
            plan As DRAVOLIOPaginationLayoutPlan,
            Optional minimumWidthPx As Single = 0.0F) As PageNode
        ' Without a plan, the base widths are 34 DIP for arrows and 32 DIP for other nodes, scaled
        ' by dpi.
        Dim width As Single =
            If(plan Is Nothing,
               If(navigation, (34.0F * dpi), (32.0F * dpi)),
               If(navigation, plan.NavigationNodeWidthPx, plan.NodeMinWidthPx))
        Dim horizontalPadding As Single =
            If(plan Is Nothing, (10.0F * dpi), plan.NodePaddingHorizontalPx)
        width = Math.Max(width, minimumWidthPx)
        width = Math.Max(width, MeasureTextWidthPx(ctx, text) + (horizontalPadding * 2.0F))

        Return New PageNode() With {
            .Text = If(text, String.Empty),
            .Action = action,
            .Page = page,
            .Enabled = enabled,
            .WidthPx = width,
            .Rect = SKRect.Empty
        }
    End Function

    ''' <summary>
    ''' Sums node widths plus one plan gap between each neighbouring pair, so there is no gap after
    ''' the last node. An empty or missing list is 0 wide.
    ''' </summary>
    Private Shared Function CalculateNodesWidth(
            nodes As List(Of PageNode),
            plan As DRAVOLIOPaginationLayoutPlan) As Single
        If nodes Is Nothing OrElse nodes.Count = 0 Then Return 0.0F

        Dim width As Single = 0.0F
        For index As Integer = 0 To nodes.Count - 1
            width += nodes(index).WidthPx
            If index < nodes.Count - 1 Then
                width += If(plan Is Nothing, 0.0F, plan.NodeGapPx)
            End If
        Next

        Return width
    End Function

    ''' <summary>
    ''' Places the nodes in a row centred in content and draws each one. Left-to-right places them
    ''' left to right; RTL starts at the right edge and moves left. The positioned copies replace
    ''' _lastNodes, which hit-testing and the focus ring read.
    ''' </summary>
    Private Sub DrawNodes(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            content As SKRect,
            nodes As List(Of PageNode),
            plan As DRAVOLIOPaginationLayoutPlan,
            isRtl As Boolean)
        ' Cleared first, so any early return leaves nothing hit-testable rather than stale
        ' rectangles.
        _lastNodes = Array.Empty(Of PageNode)()

        If nodes Is Nothing OrElse nodes.Count = 0 Then Return

        Dim output As New List(Of PageNode)()

        If plan Is Nothing Then Return

        Dim dpi As Single = plan.Dpi
        Dim totalWidth As Single = CalculateNodesWidth(nodes, plan)
        ' The centring offset is half the spare width, never negative. Content 400 px wide with a
        ' 300 px row starts at left + 50, or under RTL at right - 50. A row wider than content
        ' starts at the edge and overflows on the far side.
        Dim currentX As Single =
            If(isRtl,
               content.Right,
               content.Left + Math.Max(0.0F, (content.Width - totalWidth) * 0.5F))
        If isRtl Then
            currentX = content.Right - Math.Max(0.0F, (content.Width - totalWidth) * 0.5F)
        End If

        If isRtl Then
            Dim nodeRight As Single = currentX
            For index As Integer = 0 To nodes.Count - 1
                Dim node = nodes(index)
                node.Rect = New SKRect(
                    nodeRight - node.WidthPx,
                    content.Top,
                    nodeRight,
                    content.Bottom)

                ' output.Count equals the loop index here. That lets DrawNode compare against the
                ' hover and pressed indexes, which refer to positions in _lastNodes.
                DrawNode(canvas, ctx, node, output.Count, plan)
                output.Add(node)
                nodeRight = node.Rect.Left - plan.NodeGapPx
            Next
        Else
            Dim nodeLeft As Single = currentX
            For index As Integer = 0 To nodes.Count - 1
                Dim node = nodes(index)
                node.Rect = New SKRect(
                    nodeLeft,
                    content.Top,
                    nodeLeft + node.WidthPx,
                    content.Bottom)

                DrawNode(canvas, ctx, node, output.Count, plan)
                output.Add(node)
                nodeLeft = node.Rect.Right + plan.NodeGapPx
            Next
        End If

        ' Drawn after the loop because it needs the final rectangles of both the old and the new
        ' page node.
        DrawSelectionMotionIndicator(canvas, ctx, output, plan)
        _lastNodes = output.ToArray()
    End Sub

    ''' <summary>
    ''' Fill priority is active, then pressed, then hovered; a node in none of these states gets no
    ''' fill. Hover and press only count on enabled nodes.
    ''' </summary>
    Private Sub DrawNode(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            node As PageNode,
            nodeIndex As Integer,
            plan As DRAVOLIOPaginationLayoutPlan)
        If node.Rect.Width <= 1.0F OrElse node.Rect.Height <= 1.0F OrElse plan Is Nothing Then Return

        Dim dpi As Single = plan.Dpi
        Dim bounds As SKRect = PixelSnap.SnapRect(node.Rect, dpi)
        Dim selectionMotionActive As Boolean = IsSelectionMotionActive()
        ' While the highlight is sliding, no node draws the solid active fill, so only the moving
        ' indicator shows the selection.
        Dim isActive As Boolean =
            node.Action = PageNodeAction.PageNumber AndAlso node.Page = _currentPage AndAlso Not selectionMotionActive
        Dim isHovered As Boolean = node.Enabled AndAlso nodeIndex = _hoverNodeIndex
        Dim isPressed As Boolean = node.Enabled AndAlso nodeIndex = _pressedNodeIndex
        Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx)
        Dim accent As SKColor = ResolveAccentColor(ctx)

        Dim fillAlpha As Byte = 0

        If isActive Then
            fillAlpha = CByte(190)
        ElseIf isPressed Then
            fillAlpha = CByte(42)
        ElseIf isHovered Then
            fillAlpha = CByte(28)
        End If

        If fillAlpha > CByte(0) Then
            Using fill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(fillAlpha)
            }
                canvas.DrawRoundRect(
                    bounds,
                    radius,
                    radius,
                    fill)
            End Using
        End If

        ' Text is centred inside the node minus its horizontal padding. A node too narrow for any
        ' text after the inset keeps its fill but draws no label.
        Dim textBounds As New SKRect(
            bounds.Left + plan.NodePaddingHorizontalPx,
            bounds.Top,
            bounds.Right - plan.NodePaddingHorizontalPx,
            bounds.Bottom)
        If textBounds.Width <= 1.0F Then Return

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            node.Text,
            textBounds,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
            ResolveNodeTextColor(ctx, isActive, node.Enabled),
            TypographyTextPrimitives.TextAlign.Center,
            False,
            New SKColor(),
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            New SKColor(),
            New SKColor())
    End Sub

    ''' <summary>
    ''' Draws the sliding selection fill by interpolating between the old and new page node
    ''' rectangles. It uses the same accent and alpha 190 as the static active fill, so the end of
    ''' the motion matches the settled look.
    ''' </summary>
    Private Sub DrawSelectionMotionIndicator(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            nodes As List(Of PageNode),
            plan As DRAVOLIOPaginationLayoutPlan)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse plan Is Nothing OrElse Not IsSelectionMotionActive() OrElse nodes Is Nothing OrElse nodes.Count = 0 Then
            Return
        End If

        Dim fromRect As SKRect = FindPageNodeRect(nodes, _selectionMotionFromPage)
        Dim toRect As SKRect = FindPageNodeRect(nodes, _selectionMotionToPage)
        ' If only one page is visible in the row, the indicator sits still on that node instead of
        ' sliding in from nowhere. If neither is visible, nothing is drawn.
        If fromRect.IsEmpty AndAlso toRect.IsEmpty Then Return
        If fromRect.IsEmpty Then fromRect = toRect
        If toRect.IsEmpty Then toRect = fromRect

        Dim animatedRect As SKRect = PixelSnap.SnapRect(
            LerpRect(
                fromRect,
                toRect,
                DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)),
            plan.Dpi)
        If animatedRect.Width <= 1.0F OrElse animatedRect.Height <= 1.0F Then Return

        Using paint As New SKPaint With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveAccentColor(ctx).WithAlpha(CByte(190))
        }
            canvas.DrawRoundRect(
                animatedRect,
                PixelSnap.SafeRadius(plan.NodeRadiusPx),
                PixelSnap.SafeRadius(plan.NodeRadiusPx),
                paint)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the rectangle of the first PageNumber node for the page, or an empty rectangle. Page
    ''' values below 1, including the ellipsis 0, never match.
    ''' </summary>
    Private Shared Function FindPageNodeRect(
            nodes As List(Of PageNode),
            page As Integer) As SKRect
        If nodes Is Nothing OrElse page < 1 Then
            Return SKRect.Empty
        End If

        For Each node In nodes
            If node.Action = PageNodeAction.PageNumber AndAlso node.Page = page Then
                Return node.Rect
            End If
        Next

        Return SKRect.Empty
    End Function

    ''' <summary>
    ''' Interpolates each edge independently with clamped progress. For example, a left edge going
    ''' from 100 to 140 at progress 0.25 lands at 110.
    ''' </summary>
    Private Shared Function LerpRect(
            fromRect As SKRect,
            toRect As SKRect,
            progress As Single) As SKRect
        progress = DRAVOLIOMotionSystem.ClampProgress(progress)

        Return New SKRect(
            LerpSingle(fromRect.Left, toRect.Left, progress),
            LerpSingle(fromRect.Top, toRect.Top, progress),
            LerpSingle(fromRect.Right, toRect.Right, progress),
            LerpSingle(fromRect.Bottom, toRect.Bottom, progress))
    End Function

    Private Shared Function LerpSingle(
            fromValue As Single,
            toValue As Single,
            progress As Single) As Single
        Return fromValue + (toValue - fromValue) * progress
    End Function

    ''' <summary>
    ''' Outlines the current page node when the control has keyboard focus. Only an enabled
    ''' PageNumber node for the current page qualifies, so no ring appears in compact mode or when
    ''' that page is hidden behind an ellipsis.
    ''' </summary>
    Private Sub DrawFocusRing(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plan As DRAVOLIOPaginationLayoutPlan)
        If plan Is Nothing Then Return

        Dim dpi As Single = plan.Dpi
        If Not HasKeyboardFocus OrElse _lastNodes Is Nothing OrElse _lastNodes.Length = 0 Then Return

        Dim index As Integer

        For index = 0 To _lastNodes.Length - 1
            If _lastNodes(index).Enabled AndAlso
               _lastNodes(index).Action = PageNodeAction.PageNumber AndAlso
               _lastNodes(index).Page = _currentPage Then
                Dim bounds As SKRect = PixelSnap.SnapRect(_lastNodes(index).Rect, dpi)
                bounds.Inflate(plan.FocusInflatePx, plan.FocusInflatePx)
                Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx + plan.FocusInflatePx)
                Using focus As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = plan.FocusStrokePx,
                    .Color = ResolveAccentColor(ctx).WithAlpha(CByte(150))
                }
                    canvas.DrawRoundRect(
                        bounds,
                        radius,
                        radius,
                        focus)
                End Using

                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Repaints only when the hovered index changes, not on every move.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint)
        Dim nextHover As Integer = HitNodeIndex(ptPx)

        If nextHover <> _hoverNodeIndex Then
            _hoverNodeIndex = nextHover
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseDown(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint,
            button As Integer) As Boolean
        ' MouseButtons.Left is compared against the integer button code. Other buttons are not
        ' handled and not consumed.
        If button <> MouseButtons.Left Then Return False

        Dim index As Integer = HitNodeIndex(ptPx)
        ' Presses outside any enabled node are not consumed, so the host can handle them.
        If index < 0 Then Return False

        RequestFocus()
        _pressedNodeIndex = index
        _hoverNodeIndex = index
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' A click requires press and release on the same node index. Releasing elsewhere cancels the
    ''' press but is still reported as handled so the press is not left hanging.
    ''' </summary>
    Protected Overrides Function OnMouseUp(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint,
            button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False

        Dim pressed As Integer = _pressedNodeIndex
        _pressedNodeIndex = -1
        Dim releasedIndex As Integer = HitNodeIndex(ptPx)

        If pressed >= 0 AndAlso pressed = releasedIndex Then
            ' The node is read from _lastNodes, the same array the indexes were hit-tested
            ' against.
            ActivateNode(_lastNodes(pressed))
            InvalidateVisual()
            Return True
        End If

        If pressed >= 0 Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Skips the repaint when there is no pointer state to clear.
        If _hoverNodeIndex = -1 AndAlso _pressedNodeIndex = -1 Then Return

        ResetPointerState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Handles PageUp, PageDown, Home, End, Left and Right by asking the policy for a target page,
    ''' passing the direction from the last paint. These keys are reported as handled even when the
    ''' target equals the current page.
    ''' </summary>
    Protected Overrides Function OnKeyDown(
            ctx As DRAVOLIOThemeContext,
            keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.PageUp,
                 Keys.PageDown,
                 Keys.End,
                 Keys.Home,
                 Keys.Left,
                 Keys.Right
                SetCurrentPageInternal(
                    DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(
                        keyCode,
                        _currentPage,
                        _totalPages,
                        _lastRenderedRtl),
                    True)
                Return True
        End Select

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' With a single page there is nowhere to navigate, so keyboard focus is declined.
        Return Visible AndAlso Enabled AndAlso _totalPages > 1
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return Visible AndAlso Enabled
    End Function

    ''' <summary>
    ''' Disabled nodes are ignored. Arrow and edge actions reuse the public Move methods, so every
    ''' route ends in SetCurrentPageInternal with the same animation and event.
    ''' </summary>
    Private Sub ActivateNode(node As PageNode)
        If Not node.Enabled Then Return

        Select Case node.Action
            Case PageNodeAction.FirstPage
                MoveFirst()
            Case PageNodeAction.PreviousPage
                MovePrevious()
            Case PageNodeAction.PageNumber
                SetCurrentPageInternal(node.Page, True)
            Case PageNodeAction.NextPage
                MoveNext()
            Case PageNodeAction.LastPage
                MoveLast()
        End Select
    End Sub

    ''' <summary>
    ''' Returns the first enabled node whose rectangle contains the point, or -1. Disabled arrows,
    ''' ellipses and the compact summary can never be hovered or pressed.
    ''' </summary>
    Private Function HitNodeIndex(ptPx As SKPoint) As Integer
        If _lastNodes Is Nothing Then Return -1

        Dim index As Integer

        For index = 0 To _lastNodes.Length - 1
            If _lastNodes(index).Enabled AndAlso
               _lastNodes(index).Rect.Contains(ptPx.X, ptPx.Y) Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' The current page is renormalized against the new count, and the call is a no-op only when
    ''' neither value changes. Any running slide is stopped rather than animated, because the old
    ''' page may no longer exist in the rebuilt row.
    ''' </summary>
    Private Sub SetTotalPagesInternal(value As Integer, raiseChanged As Boolean)
        Dim normalized As Integer = NormalizeTotalPages(value)
        Dim normalizedPage As Integer = NormalizeCurrentPage(_currentPage, normalized)

        If _totalPages = normalized AndAlso _currentPage = normalizedPage Then Return

        _totalPages = normalized
        _currentPage = normalizedPage
        StopSelectionMotion()
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOPagination) & "." & NameOf(TotalPages))
        InvalidateVisual()

        If raiseChanged Then
            RaisePageChangedSafe()
        End If
    End Sub

    ''' <summary>
    ''' The normalized value is compared with the current page, so out-of-range requests that
    ''' normalize back to the current page do nothing. The previous page is captured before
    ''' assignment so the animation can start from it.
    ''' </summary>
    Private Sub SetCurrentPageInternal(value As Integer, raiseChanged As Boolean)
        Dim normalized As Integer = NormalizeCurrentPage(value, _totalPages)

        If _currentPage = normalized Then Return

        Dim previousPage As Integer = _currentPage
        _currentPage = normalized
        StartSelectionMotion(previousPage, normalized)
        ResetPointerState()
        InvalidateVisual()

        If raiseChanged Then
            RaisePageChangedSafe()
        End If
    End Sub

    ''' <summary>
    ''' Any earlier run is stopped before a new one begins, so rapid page changes restart the slide
    ''' from the previous page rather than from the indicator's in-between position.
    ''' </summary>
    Private Sub StartSelectionMotion(previousPage As Integer, nextPage As Integer)
        StopSelectionMotion()

        If previousPage < 1 OrElse nextPage < 1 OrElse previousPage = nextPage Then
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            Return
        End If

        _selectionMotionFromPage = previousPage
        _selectionMotionToPage = nextPage
        _selectionMotionProgress = 0.0F
        _hasSelectionMotion = True

        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.IndicatorMove,
            0.0F,
            1.0F)
        ' When the motion system reports that no animation is needed, completion runs immediately
        ' and the new page shows as active on the next paint.
        If Not plan.ShouldAnimate Then
            CompleteSelectionMotionFrame(Nothing)
            Return
        End If

        ' The runner repaints through InvalidateVisual, writes progress per frame, and clears the
        ' motion state on completion.
        _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            NameOf(DRAVOLIOPagination) & ".PageIndicator",
            plan,
            AddressOf InvalidateVisual,
            AddressOf ApplySelectionMotionFrame,
            AddressOf CompleteSelectionMotionFrame,
            Nothing)
        _selectionMotionRunner.Start()
    End Sub

    ''' <summary>
    ''' Progress is clamped to 0..1 before being stored; a missing frame is ignored.
    ''' </summary>
    Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return

        _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Drops the runner reference, so IsSelectionMotionActive turns false and DrawNode resumes the
    ''' solid active fill.
    ''' </summary>
    Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        _selectionMotionProgress = 1.0F
        _hasSelectionMotion = False
        _selectionMotionRunner = Nothing
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Disposes the runner and marks the motion finished. Both StartSelectionMotion and Dispose
    ''' depend on this leaving no runner behind.
    ''' </summary>
    Private Sub StopSelectionMotion()
        If _selectionMotionRunner IsNot Nothing Then
            _selectionMotionRunner.Dispose()
            _selectionMotionRunner = Nothing
        End If

        _hasSelectionMotion = False
        _selectionMotionProgress = 1.0F
    End Sub

    ''' <summary>
    ''' All three conditions must hold. A finished or stopped runner therefore never suppresses the
    ''' active fill even if the flag is still set.
    ''' </summary>
    Private Function IsSelectionMotionActive() As Boolean
        Return _hasSelectionMotion AndAlso
               _selectionMotionRunner IsNot Nothing AndAlso
               _selectionMotionRunner.IsRunning
    End Function

    Private Sub ResetPointerState()
        _hoverNodeIndex = -1
        _pressedNodeIndex = -1
    End Sub

    ''' <summary>
    ''' These wrappers forward to DRAVOLIOPaginationNavigationPolicy, so normalization, direction
    ''' and arrow glyphs are all defined by that policy.
    ''' </summary>
    Private Shared Function NormalizeTotalPages(value As Integer) As Integer
        Return DRAVOLIOPaginationNavigationPolicy.NormalizeTotalPages(value)
    End Function

    Private Shared Function NormalizeCurrentPage(value As Integer, totalPages As Integer) As Integer
        Return DRAVOLIOPaginationNavigationPolicy.NormalizeCurrentPage(value, totalPages)
    End Function

    Private Shared Function NormalizePageWindow(value As Integer) As Integer
        Return DRAVOLIOPaginationNavigationPolicy.NormalizePageWindow(value)
    End Function

    Private Shared Function ResolveRightToLeft() As Boolean
        Return DRAVOLIOPaginationNavigationPolicy.ResolveRightToLeft()
    End Function

    Private Shared Function ResolvePreviousText(isRtl As Boolean) As String
        Return DRAVOLIOPaginationNavigationPolicy.ResolvePreviousText(isRtl)
    End Function

    Private Shared Function ResolveNextText(isRtl As Boolean) As String
        Return DRAVOLIOPaginationNavigationPolicy.ResolveNextText(isRtl)
    End Function

    ''' <summary>
    ''' Measures with the Small text style used for drawing. Without typography or a paint, it falls
    ''' back to 7 px per character, for example 49 px for "12 / 40". The result is never below 1 px.
    ''' </summary>
    Private Function MeasureTextWidthPx(
            ctx As DRAVOLIOThemeContext,
            text As String) As Single
        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
            Return Math.Max(1.0F, (If(text, String.Empty).Length * 7.0F))
        End If

        Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
        If paint Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty).Length * 7.0F))

        Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
    End Function

    Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText
        End If

        ' The fallback is the fully qualified Values color, so it does not clash with other types
        ' named Color.
        Return Global.Privarex.UI.Values.Color.Text.Primary
    End Function

    Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
        Return SKColors.Gray
    End Function

    Private Shared Function ResolvePanelColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then Return ctx.SurfaceTheme.SurfaceMid
        Return SKColors.White
    End Function

    ''' <summary>
    ''' Prefers the brand primary color, then the semantic info color, then a fixed blue.
    ''' </summary>
    Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return SKColors.DodgerBlue
    End Function

    ''' <summary>
    ''' Disabled text uses the muted color at alpha 92, active text is near-opaque white over the
    ''' accent fill, and other text is primary at alpha 218. Without a theme, everything is gray.
    ''' </summary>
    Private Shared Function ResolveNodeTextColor(
            ctx As DRAVOLIOThemeContext,
            active As Boolean,
            enabled As Boolean) As SKColor
        If ctx Is Nothing Then Return SKColors.Gray
        If Not enabled Then Return ResolveMutedTextColor(ctx).WithAlpha(CByte(92))
        If active Then Return SKColors.White.WithAlpha(CByte(245))

        Return ResolvePrimaryTextColor(ctx).WithAlpha(CByte(218))
    End Function

    ''' <summary>
    ''' The page state is already updated before this runs. A handler that throws is passed to the
    ''' silencer, so the control keeps working and the exception does not escape into input
    ''' handling.
    ''' </summary>
    Private Sub RaisePageChangedSafe()
        Try
            RaiseEvent PageChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                NameOf(DRAVOLIOPagination) & ".PageChanged",
                NameOf(RaisePageChangedSafe))
        End Try
    End Sub

    Friend Shared Function CreatePaginationReadinessManifest() As DRAVOLIOPaginationReadinessManifest
        Return DRAVOLIOPaginationReadinessManifest.CreateCurrent()
    End Function

    ''' <summary>
    ''' Stops the animation before the base dispose so that the runner does not keep calling back
    ''' into a disposed control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then
            Return
        End If

        _disposedLocal = True
        StopSelectionMotion()
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Raised after the current page or page count has been updated, from setters, Configure,
    ''' clicks and keys alike.
    ''' </summary>
    Public Event PageChanged As EventHandler

End Class
End Namespace
