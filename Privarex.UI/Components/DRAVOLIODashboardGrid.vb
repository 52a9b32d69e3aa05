' Draws a card-styled dashboard of metric tiles with SkiaSharp and keeps the selection, hover,
' press and scroll state that drives that drawing. Widgets live in an ordered list plus a
' key-to-position map. The public add, clear, move, resize, restore and provider-refresh calls
' edit these structures, request a layout refresh where size may change, invalidate and raise
' change events. Render rebuilds the hit rectangles on each pass that reaches the widget area. The
' mouse, wheel and keyboard handlers then read those rectangles and the column and visible counts
' recorded during that pass. A timeline runner slides the selection highlight between tiles, and
' child controls hosted inside tile bodies are positioned while tiles are drawn.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Multi-span dashboard container for responsive visual widgets.
    ''' It arranges widget surfaces in columns/rows with snapped rectangles and owns only grid selection/viewport state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODashboardGrid
        Inherits DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Mutable per-widget record. The key is fixed at construction, while title, value, caption
        ''' and spans are settable in place, as ResizeWidget does with the spans.
        ''' </summary>
        Private NotInheritable Class DashboardWidgetState

            Friend Sub New(key As String, title As String, valueText As String, caption As String, spanColumns As Integer, spanRows As Integer)
                Me.Key = key
                Me.Title = title
                Me.ValueText = valueText
                Me.Caption = caption
                Me.SpanColumns = spanColumns
                Me.SpanRows = spanRows
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property ValueText As String
            Friend Property Caption As String
            Friend Property SpanColumns As Integer
            Friend Property SpanRows As Integer
        End Class

        ''' <summary>
        ''' Pairs a widget's position in _widgets with the snapped rectangle it was drawn at in the
        ''' last render. HitTest, the hover and press handlers and the selection overlay all look
        ''' tiles up through these pairs.
        ''' </summary>
        Private NotInheritable Class DashboardWidgetHit

            Friend Sub New(index As Integer, rect As SKRect)
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Registration order is display order. The layout loop places widgets in list order, and
        ''' keyboard movement, paging and MoveWidget all work on list positions.
        ''' </summary>
        Private ReadOnly _widgets As New List(Of DashboardWidgetState)()
        ''' <summary>
        ''' Maps each key to its position in _widgets. Any change to the order of _widgets must be
        ''' followed by a rebuild, as MoveWidget does, or key lookups return the wrong tile.
        ''' </summary>
        Private ReadOnly _widgetIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Refilled during each render from the tiles actually drawn. Widgets outside the viewport,
        ''' or too short to draw, have no entry and cannot be hovered, clicked or used as slide
        ''' endpoints.
        ''' </summary>
        Private ReadOnly _hits As New List(Of DashboardWidgetHit)()
        Private _title As String = "Dashboard"
        ''' <summary>
        ''' -1 means no selection. AddWidget and the restore path move it to 0 as soon as one widget
        ''' exists.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Position in _widgets of the first widget the layout loop considers, so scrolling moves
        ''' by widget rather than by row.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' How many widgets the viewport holds. It is written by each render that lays out widgets
        ''' and by SetDiagnosticWidgetViewportCapacity. Scroll limits, paging and every
        ''' EnsureVisibleIndex call use this last value until the next render.
        ''' </summary>
        Private _lastVisibleCount As Integer = 12
        ''' <summary>
        ''' Column count from the last render, used to move the selection by one row.
        ''' </summary>
        Private _lastColumnCount As Integer = 2
        Private _contentRect As SKRect = SKRect.Empty
        Private _widgetsRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Creates one visual dashboard grid.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIODashboardGrid
            ' Sets the field directly rather than through Title, so no layout refresh is requested
            ' for the initial title.
            Return New DRAVOLIODashboardGrid() With {
                ._title = DRAVOLIODashboardGridPolicy.NormalizeTitle(title)
            }
        End Function

        ''' <summary>
        ''' Raised only when the public surface consumes the change; no hidden provider refresh or business refresh loop is introduced.
        ''' </summary>
        Public Event DashboardGridChanged As EventHandler

        ''' <summary>
        ''' Raised only when the public surface consumes the change; no hidden provider refresh or business refresh loop is introduced.
        ''' </summary>
        Public Event SelectedWidgetChanged As EventHandler

        ''' <summary>
        ''' Public dashboard title displayed above the widgets.
        ''' </summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The comparison is made after normalization, so assigning a value that normalizes
                ' to the current title returns without requesting layout or a redraw.
                Dim normalized = DRAVOLIODashboardGridPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODashboardGrid) & "." & NameOf(Title))
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Number of dashboard widgets currently registered.</summary>
        Public ReadOnly Property ItemCount As Integer
            Get
                Return _widgets.Count
            End Get
        End Property

        ''' <summary>Selected widget index or -1 when nothing is selected.</summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        ''' <summary>Selected widget key, or an empty string when nothing is selected.</summary>
        Public ReadOnly Property SelectedWidgetKey As String
            Get
                ' Guards against a stale index as well as -1, returning an empty string in both
                ' cases.
                If _selectedIndex < 0 OrElse _selectedIndex >= _widgets.Count Then
                    Return String.Empty
                End If

                Return _widgets(_selectedIndex).Key
            End Get
        End Property

        ''' <summary>Compact summary used by footer text and diagnostics to validate visual widget grouping.</summary>
        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIODashboardGridPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>Returns the currently registered widget keys.</summary>
        Public Function GetWidgetKeys() As IReadOnlyList(Of String)
            ' Keys are copied into a new list, so the returned collection does not follow later
            ' additions, moves or clears.
            Dim keys As New List(Of String)()
            For Each item In _widgets
                keys.Add(item.Key)
            Next
            Return New ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Function

        ''' <summary>
        ''' Adds a visual widget surface. Duplicate keys are ignored to preserve reliable selection and hit-testing.
        ''' </summary>
        Public Function AddWidget(widgetKey As String, title As String, valueText As String, Optional caption As String = Nothing, Optional spanColumns As Integer = 1, Optional spanRows As Integer = 1) As DRAVOLIODashboardGrid
            ' Calls beyond the 64-widget cap return the grid unchanged and raise no event.
            ' Restores and provider refreshes pass their own higher limits.
            If _widgets.Count >= 64 Then
                Return Me
            End If

            ' The duplicate check runs on the normalized key. Two raw keys that normalize to the
            ' same value therefore count as duplicates, and the second call is ignored silently.
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", _widgets.Count + 1)
            If FindWidgetIndex(key) >= 0 Then
                Return Me
            End If

            ' The map entry is added before the list append, so the stored position equals the
            ' index the new widget receives.
            _widgetIndexByKey.Add(key, _widgets.Count)
            _widgets.Add(New DashboardWidgetState(
                key,
                DRAVOLIODashboardGridPolicy.NormalizeWidgetTitle(title),
                DRAVOLIODashboardGridPolicy.NormalizeValue(valueText),
                DRAVOLIODashboardGridPolicy.NormalizeCaption(caption),
                DRAVOLIODashboardGridPolicy.ClampSpan(spanColumns, 2),
                DRAVOLIODashboardGridPolicy.ClampSpan(spanRows, 2)))

            ' The first added widget becomes selected without raising SelectedWidgetChanged; only
            ' DashboardGridChanged fires here.
            If _selectedIndex < 0 Then
                _selectedIndex = 0
            End If

            ' A running selection slide is cancelled before the layout changes.
            StopSelectionMotion()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODashboardGrid) & "." & NameOf(AddWidget))
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Clears registered widgets and selection.</summary>
        Public Function ClearWidgets() As DRAVOLIODashboardGrid
            ' Provider states and messages are cleared together with the widgets. Hosted children
            ' are unregistered but not disposed, because disposeChildren defaults to False.
            _widgets.Clear()
            _widgetIndexByKey.Clear()
            _hits.Clear()
            _widgetProviderStates.Clear()
            _widgetProviderMessages.Clear()
            ClearHostedWidgetContent()
            ' Selection, hover and press all reset to -1 and the viewport returns to the top.
            ' SelectedWidgetChanged is not raised, even when a widget had been selected.
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            StopSelectionMotion()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODashboardGrid) & "." & NameOf(ClearWidgets))
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Selects a registered widget by key and makes it visible inside the current viewport.</summary>
        Public Function SelectWidget(widgetKey As String) As Boolean
            ' An unknown key returns False and leaves the selection untouched. A known key is
            ' selected and scrolled into view, and SelectedWidgetChanged fires when the index
            ' changes.
            Dim index = FindWidgetIndex(widgetKey)
            If index < 0 Then
                Return False
            End If

            SetSelectedIndex(index, True)
            Return True
        End Function

        ''' <summary>Moves selection to the previous widget in the current grouping order.</summary>
        Public Function MovePrevious() As DRAVOLIODashboardGrid
            MoveBy(-1)
            Return Me
        End Function

        ''' <summary>Moves selection to the next widget in the current grouping order.</summary>
        Public Function MoveNext() As DRAVOLIODashboardGrid
            MoveBy(1)
            Return Me
        End Function

        ''' <summary>Applies the public title and keeps intrinsic-size refresh reasons explicit.</summary>
        Public Function WithTitle(value As String) As DRAVOLIODashboardGrid
            Me.Title = value
            Return Me
        End Function

        ''' <summary>Applies common size intent through the same intrinsic size provider consumed by layout systems.</summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODashboardGrid
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize
            ' Preferred and minimum sizes both come from one MeasureIntrinsicSize call with the
            ' current SizeIntent; they differ only in which field of the result is returned.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return Me.GetMinLayoutSize(context)
        End Function

        Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context is replaced with whatever EnsureContext returns for
            ' Nothing, so layout callers may pass Nothing.
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Fixed metrics: 760 by 520 by default, no smaller than 260 by 200, at most 1280 wide
            ' with unbounded height, and 16 of padding on every side. The widget count has no
            ' effect on the measured size.
            Dim defaultDesiredSize As New SKSize(760.0F, 520.0F)
            Dim minimumSize As New SKSize(260.0F, 200.0F)
            Dim maximumDesiredSize As New SKSize(1280.0F, Single.PositiveInfinity)
            Dim baseContentPadding As New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(defaultDesiredSize, minimumSize, maximumDesiredSize, intent, sizeContext, True, True, baseContentPadding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return Me.MeasureIntrinsicSize(context, intent)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Bounds of one pixel or less skip drawing entirely. In that case _hits and the
            ' recorded column and visible counts keep their values from the previous render.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Bounds are snapped at the sanitized DPI and checked again, because snapping can
            ' shrink a barely valid rectangle below the one-pixel limit.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            ' Every padding, header, footer, cell, gap and visibility value used below comes from
            ' this plan. The plan is resolved from the theme, the snapped bounds and the size
            ' intent against the plan's thresholds.
            Dim plan = DRAVOLIODashboardGridLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIODashboardGridLayoutPlan.Thresholds))

            ' The grid root is a card-like rounded surface with padding.
            ' Every child area below receives snapped rectangles derived from plan.PaddingPx, headerHeight and footerHeight.
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, ArchitectureContract, DRAVOLIOCardVisualStyle.Secondary)
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
                Return
            End If

            ' Hit rectangles are cleared only after the content area proves usable. DrawWidgets
            ' then refills them before the overlay and the input handlers read them.
            _hits.Clear()
            Dim isRightToLeft = DRAVOLIODashboardGridPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIODashboardGridPolicy.ResolveAccentColor(ctx)
            DrawHeader(canvas, ctx, _contentRect, plan, isRightToLeft)
            DrawWidgets(canvas, ctx, _contentRect, plan, accent, isRightToLeft)
            ' Runs after DrawWidgets so it reads this frame's hit rectangles, and it paints the
            ' moving highlight over the tiles already drawn.
            DrawWidgetSelectionMotionOverlay(canvas, plan, accent, isRightToLeft)
            DrawFooter(canvas, ctx, _contentRect, plan, isRightToLeft)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, isRtl As Boolean)
            ' Drawing needs both the flag and a positive height. DrawWidgets subtracts
            ' HeaderHeightPx regardless of ShowHeader, so a hidden header with a nonzero height
            ' still reserves its space.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then
                Return
            End If

            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, headerRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIODashboardGridPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            If plan.ShowSummary Then
                ' The summary takes at most 280 per DPI unit or 48 percent of the header width.
                ' For a 600-pixel header at DPI 1 that is min(280, 288) = 280, and at DPI 1.5 it
                ' is min(420, 288) = 288. It shares the row with the title and sits on the
                ' trailing side.
                Dim summaryWidth = Math.Min(280.0F * plan.Dpi, headerRect.Width * 0.48F)
                Dim summaryRect = If(isRtl,
                    New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                    New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        Private Sub DrawWidgets(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' The widget area starts one cell gap below the header and ends one gap above the
            ' footer.
            Dim widgetTop = content.Top + plan.HeaderHeightPx + plan.CellGapPx
            Dim widgetBottom = content.Bottom - plan.FooterHeightPx - plan.CellGapPx
            _widgetsRect = PixelSnap.SnapRect(New SKRect(content.Left, widgetTop, content.Right, widgetBottom), plan.Dpi)
            If _widgetsRect.Width <= 1.0F OrElse _widgetsRect.Height <= 1.0F Then
                Return
            End If

            If _widgets.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No dashboard widgets yet", _widgetsRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx).WithAlpha(CByte(132)), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            ' The column count depends on the actual widget-area width. Resizing the control can
            ' therefore change the columns, and with them the Up/Down step size.
            Dim columns = plan.ResolveColumnCount(_widgetsRect.Width)
            Dim gap = plan.CellGapPx
            ' Gaps sit only between columns. A 500-pixel width with 2 columns and a 10-pixel gap
            ' gives (500 - 10) / 2 = 245 per cell.
            Dim cellWidth = (_widgetsRect.Width - ((columns - 1) * gap)) / columns
            Dim cellHeight = plan.CellHeightPx
            ' Adding one gap to the height lets the last row fit without a trailing gap. Height
            ' 300, cell 140 and gap 10 give floor(310 / 150) = 2 rows. At least one row is counted
            ' even when none fits.
            Dim visibleRows = Math.Max(1, CInt(Math.Floor((_widgetsRect.Height + gap) / (cellHeight + gap))))
            Dim previousVisibleCount = _lastVisibleCount
            ' Capacity is rows times columns, capped by the plan's MaxVisibleWidgets and kept at
            ' least 1. It counts single-cell slots, so tiles with larger spans can fill the rows
            ' before this many widgets are drawn.
            _lastVisibleCount = Math.Max(1, Math.Min(plan.MaxVisibleWidgets, visibleRows * columns))
            _lastColumnCount = columns
            ' A new visible count brings the selection back into view. Otherwise the viewport is
            ' only bounded to the valid scroll range, so a top index set by the wheel or by
            ' ResetWidgetViewport is kept.
            If _lastVisibleCount <> previousVisibleCount Then
                _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, _lastVisibleCount)
            Else
                _topIndex = Math.Min(Math.Max(0, _topIndex), ResolveWidgetViewportMaxTop())
            End If

            ' Cursor for the packing loop: occupied is the next column to try in the current row,
            ' and rowIndex is that row. Both are measured from the leading edge, before any
            ' right-to-left mirroring.
            Dim occupied = 0
            Dim rowIndex = 0
            ' First free row of each column, so cells below a multi-row tile stay reserved.
            Dim rowsBusyUntil(columns - 1) As Integer
            ' Only the window from _topIndex through at most _lastVisibleCount widgets is
            ' considered, ending at the last widget when fewer remain.
            Dim lastIndex = Math.Min(_widgets.Count - 1, _topIndex + _lastVisibleCount - 1)
            For index = _topIndex To lastIndex
                Dim item = _widgets(index)
                ' A span wider than the current column count is reduced to fit, so a two-column
                ' tile becomes one column in a one-column layout. Row spans are not reduced.
                Dim span = Math.Min(item.SpanColumns, columns)
                ' Searches rightward for the first run of free columns, wrapping to the next row
                ' when the span would overflow. With 2 columns: A spans 2 columns and fills row 0;
                ' B spans 2 rows, takes row 1 column 0 and reserves column 0 through row 2; C
                ' lands in row 1 column 1; D finds row 2 column 0 reserved and lands in row 2
                ' column 1.
                Do
                    If occupied + span > columns Then
                        occupied = 0
                        rowIndex += 1
                    End If

                    If Not IsColumnSpanBusy(rowsBusyUntil, occupied, span, rowIndex) Then
                        Exit Do
                    End If

                    occupied += 1
                Loop

                ' Packing stops at the first widget that would start below the visible rows. The
                ' remaining widgets in the window are neither drawn nor hit-testable in this
                ' frame.
                If rowIndex >= visibleRows Then
                    Exit For
                End If

                ' Mirroring happens only here, when the packed column becomes a screen position.
                ' With 3 columns, occupied 0 and span 2, the tile starts at column 1, so its
                ' trailing edge touches the right side.
                Dim column = If(isRtl, columns - occupied - span, occupied)
                Dim left = _widgetsRect.Left + (column * (cellWidth + gap))
                Dim top = _widgetsRect.Top + (rowIndex * (cellHeight + gap))
                Dim width = (span * cellWidth) + ((span - 1) * gap)
                Dim height = (item.SpanRows * cellHeight) + ((item.SpanRows - 1) * gap)
                ' Tiles are clipped to the widget area on the right and bottom, so a multi-row
                ' tile in the last visible row shows only its top part.
                Dim rect = PixelSnap.SnapRect(New SKRect(left, top, Math.Min(_widgetsRect.Right, left + width), Math.Min(_widgetsRect.Bottom, top + height)), plan.Dpi)
                ' Tiles clipped to 8 per DPI unit or less are not drawn and get no hit rectangle,
                ' but the loop still reserves their cells.
                If rect.Height > 8.0F * plan.Dpi Then
                    DrawWidget(canvas, ctx, item, index, rect, plan, accent, isRtl)
                End If

                ' Each column is marked busy up to the row after the tile's last row, which
                ' matches IsColumnSpanBusy's greater-than test.
                For busyColumn = occupied To occupied + span - 1
                    rowsBusyUntil(busyColumn) = rowIndex + item.SpanRows
                Next
                occupied += span
                If occupied >= columns Then
                    occupied = 0
                    rowIndex += 1
                End If
            Next
        End Sub

        Private Sub DrawWidget(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, item As DashboardWidgetState, index As Integer, rect As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' During a selection slide, the destination tile's own selected fill is dropped so
            ' that only the moving overlay shows the highlight.
            Dim selected As Boolean = index = _selectedIndex AndAlso Not ShouldSuppressWidgetSelectionFill(index)
            Dim hover = index = _hoverIndex
            Dim pressed = index = _pressedIndex
            ' Later assignments win: pressed beats hover, and hover beats selected. A hovered
            ' selected tile therefore shows alpha 38 rather than 72.
            Dim background = accent.WithAlpha(26)
            If selected Then
                background = accent.WithAlpha(72)
            End If
            If hover Then
                background = accent.WithAlpha(38)
            End If
            If pressed Then
                background = accent.WithAlpha(56)
            End If

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = background
            }
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, fill)
            End Using

            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = accent.WithAlpha(48)
            }
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, stroke)
            End Using

            If plan.ShowAccentRail Then
                DrawAccentRail(canvas, rect, plan, accent, isRtl)
            End If

            ' Text and hosted content share this inner rectangle, inset by the plan's widget
            ' padding on all four sides.
            Dim contentRect = Inset(rect, plan.WidgetPaddingPx)
            Dim align = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            ' At DPI 1 and content scale 1 the title band is 22 pixels tall. The value band then
            ' runs from 4 to 36 pixels below it, making it 32 pixels tall.
            Dim titleRect As New SKRect(contentRect.Left, contentRect.Top, contentRect.Right, contentRect.Top + (22.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' The value band's top offset scales with DPI only, while its bottom edge also scales
            ' with ContentScale.
            Dim valueRect As New SKRect(contentRect.Left, titleRect.Bottom + (4.0F * plan.Dpi), contentRect.Right, titleRect.Bottom + (36.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveProviderWidgetValueText(item), valueRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIODashboardGridPolicy.ResolvePrimaryTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            If plan.ShowCaption Then
                ' The caption takes whatever height remains down to the inner bottom edge, which
                ' can be zero or negative on short tiles.
                Dim captionRect As New SKRect(contentRect.Left, valueRect.Bottom + (4.0F * plan.Dpi), contentRect.Right, contentRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveProviderWidgetCaption(item), captionRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            ' The hit rectangle is the whole tile, padding and rail included. Hosted content is
            ' repositioned only for tiles drawn in this pass.
            _hits.Add(New DashboardWidgetHit(index, rect))
            PlaceHostedWidgetContent(item.Key, contentRect, plan.Dpi)
        End Sub

        Private Sub DrawAccentRail(canvas As SKCanvas, rect As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            Dim railWidth = plan.AccentRailWidthPx
            ' The rail is inset 12 per DPI unit from the top and bottom and sits on the leading
            ' edge: left in left-to-right layouts, right in right-to-left ones.
            Dim railRect = If(isRtl,
                New SKRect(rect.Right - railWidth, rect.Top + (12.0F * plan.Dpi), rect.Right, rect.Bottom - (12.0F * plan.Dpi)),
                New SKRect(rect.Left, rect.Top + (12.0F * plan.Dpi), rect.Left + railWidth, rect.Bottom - (12.0F * plan.Dpi)))
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(104)
            }
                ' A corner radius equal to the rail width fully rounds the rail's ends.
                canvas.DrawRoundRect(railRect, railWidth, railWidth, paint)
            End Using
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, isRtl As Boolean)
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then
                Return
            End If

            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual dashboard grid only • application owns data and refresh", footerRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Hover follows the first hit rectangle that contains the point, and a redraw is
            ' requested only when the hovered index changes.
            Dim hit = HitTest(ptPx)
            Dim newHover = If(hit Is Nothing, -1, hit.Index)
            If newHover <> _hoverIndex Then
                _hoverIndex = newHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            Dim hit = HitTest(ptPx)
            If hit Is Nothing Then
                ' A left press on empty space inside the content area is still reported as
                ' handled; presses outside that area are not.
                Return _contentRect.Contains(ptPx.X, ptPx.Y)
            End If

            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' The pressed index is cleared before hit-testing, so every left release ends the
            ' press whether or not it selects a tile.
            Dim pressedWidget = _pressedIndex
            _pressedIndex = -1
            Dim hit = HitTest(ptPx)
            ' Selection requires the press and the release to land on the same tile. A release
            ' elsewhere, or one with no matching press, only redraws.
            If hit IsNot Nothing AndAlso hit.Index = pressedWidget Then
                SetSelectedIndex(hit.Index, True)
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            _hoverIndex = -1
            ' Leaving the control drops both hover and press, so a drag that leaves and returns
            ' cannot complete a click.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The wheel is claimed only over the widget area, and only while there are more
            ' widgets than the viewport holds.
            Return Visible AndAlso Enabled AndAlso _widgetsRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableWidgetViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            ' Even over the widget area, the wheel is refused once the viewport is already at its
            ' end in the requested direction.
            Return CanScrollWidgetViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollWidgetViewport(delta) Then
                Return
            End If

            ' A negative delta scrolls down by one widget and a positive one scrolls up by one,
            ' whatever the delta's size. The selection does not move.
            If delta < 0 Then
                _topIndex = Math.Min(ResolveWidgetViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _widgets.Count = 0 Then
                Return False
            End If

            Select Case keyCode
                Case Keys.Left
                    ' Left and Right swap in right-to-left layouts so the arrow follows the screen
                    ' direction.
                    MoveBy(If(DRAVOLIODashboardGridPolicy.ResolveRightToLeft(), 1, -1))
                    Return True
                Case Keys.Right
                    MoveBy(If(DRAVOLIODashboardGridPolicy.ResolveRightToLeft(), -1, 1))
                    Return True
                Case Keys.Up
                    ' Up and Down step by the column count from the last render, which matches one
                    ' visual row when all tiles are single-span.
                    MoveBy(-Math.Max(1, _lastColumnCount))
                    Return True
                Case Keys.Down
                    MoveBy(Math.Max(1, _lastColumnCount))
                    Return True
                Case Keys.Home
                    SetSelectedIndex(0, True)
                    Return True
                Case Keys.End
                    SetSelectedIndex(_widgets.Count - 1, True)
                    Return True
                Case Keys.PageUp
                    ' Paging steps by the last visible count, and MoveBy clamps the result to the
                    ' list.
                    MoveBy(-Math.Max(1, _lastVisibleCount))
                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1, _lastVisibleCount))
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Sub MoveBy(delta As Integer)
            If _widgets.Count = 0 Then
                Return
            End If

            ' The offset result is passed through ClampIndex with the widget count before
            ' selecting. The selection event fires if the index changes.
            SetSelectedIndex(DRAVOLIODashboardGridPolicy.ClampIndex(_selectedIndex + delta, _widgets.Count), True)
        End Sub

        Private Function HasScrollableWidgetViewport() As Boolean
            ' For example, 20 widgets with a visible count of 6 is scrollable; 6 widgets is not.
            Return _widgets.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveWidgetViewportMaxTop() As Integer
            ' The last top index that still fills the viewport: 20 widgets with 6 visible gives
            ' 14.
            Return Math.Max(0, _widgets.Count - Math.Max(1, _lastVisibleCount))
        End Function

        Private Function CanScrollWidgetViewport(delta As Integer) As Boolean
            If Not HasScrollableWidgetViewport() Then
                Return False
            End If

            Dim maxTop = ResolveWidgetViewportMaxTop()
            If delta < 0 Then
                ' A negative delta means scroll down and is allowed while the top is below the
                ' maximum. A positive delta means scroll up and is allowed while the top is above
                ' 0. A delta of zero is refused.
                Return _topIndex < maxTop
            End If

            If delta > 0 Then
                Return _topIndex > 0
            End If

            Return False
        End Function


        Private Sub SetSelectedIndex(index As Integer, shouldRaiseSelectionEvent As Boolean)
            ' A negative result from ClampIndex clears the selection and stops any slide without
            ' raising an event.
            Dim clampedIndex = DRAVOLIODashboardGridPolicy.ClampIndex(index, _widgets.Count)
            If clampedIndex < 0 Then
                StopSelectionMotion()
                _selectedIndex = -1
                Return
            End If

            Dim previousIndex = _selectedIndex
            ' The viewport is moved to the selection even when the index is unchanged, so
            ' reselecting a widget that was scrolled away brings it back into view.
            Dim changed = clampedIndex <> _selectedIndex
            _selectedIndex = clampedIndex
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, _lastVisibleCount)
            If changed Then
                StartSelectionMotion(previousIndex, clampedIndex)
            End If

            InvalidateVisual()
            ' The event fires only on an actual change and only when the caller asks for it; the
            ' redraw is requested in either case.
            If Not changed OrElse Not shouldRaiseSelectionEvent Then
                Return
            End If

            RaiseSelectedWidgetChangedSafe()
        End Sub

        Private Function FindWidgetIndex(widgetKey As String) As Integer
            ' The raw key is normalized before the ordinal dictionary lookup, and an unknown key
            ' gives -1.
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            Dim indexValue As Integer = -1
            If _widgetIndexByKey.TryGetValue(key, indexValue) Then
                Return indexValue
            End If

            Return -1
        End Function

        Private Overloads Function HitTest(point As SKPoint) As DashboardWidgetHit
            ' The first match wins, in the order the tiles were drawn.
            For Each hit In _hits
                If hit.Rect.Contains(point.X, point.Y) Then
                    Return hit
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' A column is busy at rowIndex while its first free row is greater than rowIndex. One busy
        ''' column anywhere in the span rejects the whole position.
        ''' </summary>
        Private Shared Function IsColumnSpanBusy(rowsBusyUntil As Integer(), firstColumn As Integer, span As Integer, rowIndex As Integer) As Boolean
            For column = firstColumn To firstColumn + span - 1
                If rowsBusyUntil(column) > rowIndex Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Sub RaiseDashboardGridChangedSafe()
            ' Handler exceptions are caught and passed to the silencer, so a failing subscriber
            ' does not abort the mutation that raised the event.
            Try
                RaiseEvent DashboardGridChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIODashboardGrid) & "." & NameOf(DashboardGridChanged), NameOf(RaiseDashboardGridChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedWidgetChangedSafe()
            Try
                RaiseEvent SelectedWidgetChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIODashboardGrid) & "." & NameOf(SelectedWidgetChanged), NameOf(RaiseSelectedWidgetChangedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' Returns the manifest's default whatever this grid's state is.
        ''' </summary>
        Friend Function CreateDashboardGridReadinessManifest() As DRAVOLIODashboardGridReadinessManifest
            Return DRAVOLIODashboardGridReadinessManifest.CreateDefault()
        End Function

#Region "Dashboard selection motion"
        ''' <summary>
        ''' Slide state: the indices of the tiles the highlight moves between, the progress from 0
        ''' to 1, and an active flag. All of it is reset on stop or completion.
        ''' </summary>
        Private _selectionMotionRunner As Motion.DRAVOLIOMotionTimelineRunner
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean

        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            ' Any earlier runner is disposed first. A quick second selection therefore slides from
            ' the previously selected tile's rectangle, not from where the interrupted highlight
            ' had reached.
            StopSelectionMotion()
            ' A slide needs two distinct valid ends. The first selection after clearing, or
            ' selecting nothing, just shows the normal selected fill.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromIndex = previousIndex
            _selectionMotionToIndex = nextIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True
            Dim plan = Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(Motion.DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            ' When the motion system declines to animate, completion runs at once and the
            ' destination tile draws its ordinary selected fill.
            If Not plan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner calls back into InvalidateVisual, ApplySelectionMotionFrame and
            ' CompleteSelectionMotionFrame, so all animation state stays on this control.
            _selectionMotionRunner = Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                NameOf(DRAVOLIODashboardGrid) & ".Selection",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame,
                Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As Motion.DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            ' Frame values are clamped into the progress range before the overlay reads them.
            _selectionMotionProgress = Motion.DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasSelectionMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As Motion.DRAVOLIOMotionFrame)
            ' Completion clears the runner reference without disposing the runner.
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionFromIndex = -1
            _selectionMotionToIndex = -1
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            _selectionMotionFromIndex = -1
            _selectionMotionToIndex = -1
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' All three conditions must hold. After completion the runner is Nothing, so the
            ' overlay stops and the destination tile regains its own fill.
            Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
        End Function

        Private Function ShouldSuppressWidgetSelectionFill(index As Integer) As Boolean
            Return IsSelectionMotionActive() AndAlso index = _selectionMotionToIndex
        End Function

        Private Sub DrawWidgetSelectionMotionOverlay(canvas As SKCanvas, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsSelectionMotionActive() Then
                Return
            End If

            ' Both ends come from this frame's hit rectangles, so the slide is drawn only while
            ' both tiles are on screen.
            Dim fromRect = ResolveVisibleWidgetRect(_selectionMotionFromIndex)
            Dim toRect = ResolveVisibleWidgetRect(_selectionMotionToIndex)
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then
                Return
            End If

            Dim progress = Motion.DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
            ' Each edge moves linearly: from a left edge of 0 to one of 100, progress 0.25 gives
            ' 25.
            Dim rect = LerpRect(fromRect, toRect, progress)
            rect = PixelSnap.SnapRect(rect, plan.Dpi)

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(72)
            }
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, fill)
            End Using

            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = accent.WithAlpha(48)
            }
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, stroke)
            End Using

            ' The rail is repeated on the overlay with the same geometry as DrawAccentRail, so the
            ' sliding highlight matches a selected tile.
            If plan.ShowAccentRail Then
                Dim railWidth = plan.AccentRailWidthPx
                Dim railRect = If(isRtl,
                    New SKRect(rect.Right - railWidth, rect.Top + (12.0F * plan.Dpi), rect.Right, rect.Bottom - (12.0F * plan.Dpi)),
                    New SKRect(rect.Left, rect.Top + (12.0F * plan.Dpi), rect.Left + railWidth, rect.Bottom - (12.0F * plan.Dpi)))
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(104)
                }
                    canvas.DrawRoundRect(railRect, railWidth, railWidth, paint)
                End Using
            End If
        End Sub

        Private Function ResolveVisibleWidgetRect(index As Integer) As SKRect
            If index < 0 Then
                Return SKRect.Empty
            End If

            For Each hit In _hits
                If hit IsNot Nothing AndAlso hit.Index = index Then
                    Return hit.Rect
                End If
            Next

            Return SKRect.Empty
        End Function

        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            Dim t = Motion.DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(
                fromRect.Left + ((toRect.Left - fromRect.Left) * t),
                fromRect.Top + ((toRect.Top - fromRect.Top) * t),
                fromRect.Right + ((toRect.Right - fromRect.Right) * t),
                fromRect.Bottom + ((toRect.Bottom - fromRect.Bottom) * t))
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The selection runner is disposed before base disposal, so the running timeline is
            ' released along with the control.
            StopSelectionMotion()
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Dashboard grid state + diagnostics contracts"

        ''' <summary>Creates the DashboardGrid state snapshot used by host save/restore layers.</summary>
        Public Function CreateLayoutSnapshot() As DRAVOLIODashboardGridLayoutSnapshot
            ' Widget state is copied verbatim, spans included. Provider refresh states and hosted
            ' content are not part of the snapshot.
            Dim widgets As New List(Of DRAVOLIODashboardGridWidgetSnapshot)()
            For Each item In _widgets
                widgets.Add(New DRAVOLIODashboardGridWidgetSnapshot(item.Key, item.Title, item.ValueText, item.Caption, item.SpanColumns, item.SpanRows))
            Next

            ' The leading 1 is the snapshot's first constructor argument. It is passed alongside
            ' the title, the selected key, the current top index and the widget list.
            Return New DRAVOLIODashboardGridLayoutSnapshot(1, _title, SelectedWidgetKey, _topIndex, widgets)
        End Function

        ''' <summary>Restores the public DashboardGrid state snapshot.</summary>
        Public Function RestoreLayoutSnapshot(snapshot As DRAVOLIODashboardGridLayoutSnapshot) As Boolean
            Return RestoreLayoutSnapshotCore(snapshot, 64, NameOf(DRAVOLIODashboardGrid) & "." & NameOf(RestoreLayoutSnapshot))
        End Function

        Private Function RestoreLayoutSnapshotCore(snapshot As DRAVOLIODashboardGridLayoutSnapshot, maxWidgets As Integer, refreshReason As String) As Boolean
            If snapshot Is Nothing Then
                Return False
            End If

            ' Old widgets and hit rectangles are cleared before the snapshot is read, so a restore
            ' replaces the grid rather than merging into it. Provider states are left as they
            ' were.
            Dim widgetLimit = Math.Max(0, maxWidgets)
            _widgets.Clear()
            _widgetIndexByKey.Clear()
            _hits.Clear()
            _hoverIndex = -1
            _pressedIndex = -1

            ' Snapshot entries are used as given, without the key normalization and span clamping
            ' that AddWidget applies. Null entries are skipped, and the first entry wins when keys
            ' repeat.
            For Each widget In snapshot.Widgets
                If widget Is Nothing Then
                    Continue For
                End If

                If _widgets.Count >= widgetLimit Then
                    Exit For
                End If

                If _widgetIndexByKey.ContainsKey(widget.Key) Then
                    Continue For
                End If

                _widgetIndexByKey.Add(widget.Key, _widgets.Count)
                _widgets.Add(New DashboardWidgetState(widget.Key, widget.Title, widget.ValueText, widget.Caption, widget.SpanColumns, widget.SpanRows))
            Next

            ' Hosted content whose widget key is gone is released back to the caller.
            For Each hostedKey In New List(Of String)(_hostedWidgetContent.Keys)
                ' Hosted children are unregistered here but not disposed.
                If Not _widgetIndexByKey.ContainsKey(hostedKey) Then UnhostWidgetContent(hostedKey)
            Next

            ' The selection is resolved by key, falling back to the first widget when the saved
            ' key is missing or unknown.
            _title = DRAVOLIODashboardGridPolicy.NormalizeTitle(snapshot.Title)
            _selectedIndex = FindWidgetIndex(snapshot.SelectedWidgetKey)
            If _selectedIndex < 0 AndAlso _widgets.Count > 0 Then
                _selectedIndex = 0
            End If

            ' The saved top is clamped using the visible count from the last render: 20 widgets, 6
            ' visible and a saved top of 18 give 14. It is then moved as needed to show the
            ' selection.
            _topIndex = Math.Min(Math.Max(0, snapshot.TopIndex), ResolveWidgetViewportMaxTop())
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, Math.Max(1, _lastVisibleCount))
            RequestSizeLayoutRefreshForSizeAffectingChange(If(String.IsNullOrWhiteSpace(refreshReason), NameOf(DRAVOLIODashboardGrid) & "." & NameOf(RestoreLayoutSnapshot), refreshReason))
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            ' Both events fire on every successful restore, even when nothing changed.
            RaiseSelectedWidgetChangedSafe()
            Return True
        End Function

        ''' <summary>Moves one registered DashboardGrid widget without owning application data or shell modes.</summary>
        Public Function MoveWidget(widgetKey As String, targetIndex As Integer) As Boolean
            Dim sourceIndex = FindWidgetIndex(widgetKey)
            If sourceIndex < 0 Then
                Return False
            End If

            Dim clampedTargetIndex = DRAVOLIODashboardGridPolicy.ClampIndex(targetIndex, _widgets.Count)
            If clampedTargetIndex < 0 OrElse clampedTargetIndex = sourceIndex Then
                Return False
            End If

            ' The selected key is captured first so that the selection follows its widget by key
            ' after the reorder.
            Dim selectedKey = SelectedWidgetKey
            Dim item = _widgets(sourceIndex)
            ' The widget is removed, then inserted at the clamped target. Moving "a" in [a, b, c,
            ' d] to index 2 gives [b, c, a, d].
            _widgets.RemoveAt(sourceIndex)
            _widgets.Insert(clampedTargetIndex, item)
            RebuildWidgetIndex()
            _selectedIndex = FindWidgetIndex(selectedKey)
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, Math.Max(1, _lastVisibleCount))
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODashboardGrid) & "." & NameOf(MoveWidget))
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return True
        End Function

        ''' <summary>Resizes one registered DashboardGrid widget using bounded span values.</summary>
        Public Function ResizeWidget(widgetKey As String, spanColumns As Integer, spanRows As Integer) As Boolean
            Dim index = FindWidgetIndex(widgetKey)
            If index < 0 Then
                Return False
            End If

            Dim item = _widgets(index)
            ' Spans are clamped with the same maximum as AddWidget before the comparison. A
            ' request that clamps to the current spans therefore returns False and raises no
            ' event.
            Dim nextColumns = DRAVOLIODashboardGridPolicy.ClampSpan(spanColumns, 2)
            Dim nextRows = DRAVOLIODashboardGridPolicy.ClampSpan(spanRows, 2)
            If item.SpanColumns = nextColumns AndAlso item.SpanRows = nextRows Then
                Return False
            End If

            item.SpanColumns = nextColumns
            item.SpanRows = nextRows
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODashboardGrid) & "." & NameOf(ResizeWidget))
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return True
        End Function

        ''' <summary>Resets the DashboardGrid widget viewport without owning data refresh or provider persistence.</summary>
        Public Function ResetWidgetViewport() As DRAVOLIODashboardGrid
            ' Only the top index is reset. The selection is not brought back into view.
            _topIndex = 0
            ' The selection is clamped only when widgets exist; with an empty list it stays -1.
            ' Later renders keep this top index unless the visible count changes.
            If _widgets.Count > 0 Then
                _selectedIndex = DRAVOLIODashboardGridPolicy.ClampIndex(_selectedIndex, _widgets.Count)
            End If
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>Returns whether DashboardGrid exposes host-owned state for save/restore without exceptions.</summary>
        Friend Function HasLayoutSnapshotForTests() As Boolean
            ' Test helper that returns True when the snapshot holds one entry per registered
            ' widget.
            Dim snapshot = CreateLayoutSnapshot()
            Return snapshot IsNot Nothing AndAlso snapshot.Widgets.Count = _widgets.Count
        End Function

        Private Sub RebuildWidgetIndex()
            ' When a key repeats in the list, the rebuild keeps its first position.
            _widgetIndexByKey.Clear()
            For index = 0 To _widgets.Count - 1
                Dim key = _widgets(index).Key
                If Not _widgetIndexByKey.ContainsKey(key) Then
                    _widgetIndexByKey.Add(key, index)
                End If
            Next
        End Sub

        ''' <summary>Creates a bounded widget-window snapshot so large dashboards keep stable IDs without realizing every widget.</summary>
        Friend Function CreateWidgetWindowSnapshot(Optional requestedViewportCapacity As Integer = 0) As DRAVOLIODashboardGridWidgetWindowSnapshot
            ' The capacity is at most 12 and, when widgets exist, no more than the widget count.
            Dim capacity = ResolveDiagnosticWidgetViewportCapacity(requestedViewportCapacity)
            If _widgets.Count <= 0 Then
                Return New DRAVOLIODashboardGridWidgetWindowSnapshot(0, -1, 0, capacity, String.Empty, 0, Array.Empty(Of String)())
            End If

            ' Building a window snapshot moves the real viewport so that it includes the
            ' selection.
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, capacity)
            Dim firstIndex = Math.Max(0, Math.Min(_topIndex, _widgets.Count - 1))
            ' With 64 widgets, a capacity of 6 and a first index of 8, the window covers positions
            ' 8 through 13.
            Dim lastIndex = Math.Min(_widgets.Count - 1, firstIndex + capacity - 1)
            Dim keys As New List(Of String)()
            For index = firstIndex To lastIndex
                Dim item = _widgets(index)
                If item IsNot Nothing Then
                    keys.Add(item.Key)
                End If
            Next

            Return New DRAVOLIODashboardGridWidgetWindowSnapshot(firstIndex, lastIndex, _widgets.Count, capacity, SelectedWidgetKey, _topIndex, keys)
        End Function

        ''' <summary>Returns the currently realized stable widget keys for large-data diagnostics.</summary>
        Friend Function GetRealizedWidgetKeys(Optional requestedViewportCapacity As Integer = 0) As IReadOnlyList(Of String)
            Dim snapshot = CreateWidgetWindowSnapshot(requestedViewportCapacity)
            Dim result As New List(Of String)()
            For Each key In snapshot.RealizedWidgetKeys
                result.Add(key)
            Next
            Return New ObjectModel.ReadOnlyCollection(Of String)(result.ToArray())
        End Function

        ''' <summary>Determines whether a large dashboard is using real window/viewport/virtualization policy.</summary>
        Friend Function HasBoundedWidgetWindow(totalWidgetThreshold As Integer, maxRealizedWidgets As Integer) As Boolean
            Dim snapshot = CreateWidgetWindowSnapshot(maxRealizedWidgets)
            Dim cap = Math.Max(1, maxRealizedWidgets)
            Return snapshot.TotalWidgets >= Math.Max(1, totalWidgetThreshold) AndAlso
                   snapshot.RealizedWidgetCount <= cap AndAlso
                   snapshot.IsBounded AndAlso
                   snapshot.CoversPartialDashboard
        End Function

        ''' <summary>Sets the bounded diagnostic widget-window capacity used by large-scale DashboardGrid proof paths.</summary>
        Friend Function SetDiagnosticWidgetViewportCapacity(capacity As Integer) As Boolean
            ' The capacity is clamped to the range 1 through 12, so 0 becomes 1 and 40 becomes 12.
            ' The next render that lays out widgets recomputes the count from the control size and
            ' replaces this value.
            Dim normalizedCapacity = Math.Max(1, Math.Min(Math.Max(1, capacity), 12))
            If _lastVisibleCount = normalizedCapacity Then
                Return True
            End If

            _lastVisibleCount = normalizedCapacity
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, _lastVisibleCount)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>Ensures a stable widget key remains visible through selection policy rather than viewport index assumptions.</summary>
        Friend Function EnsureWidgetVisible(widgetKey As String) As Boolean
            Dim index = FindWidgetIndex(widgetKey)
            If index < 0 Then
                Return False
            End If

            ' Selects without raising SelectedWidgetChanged. The result compares the selected key
            ' with the normalized requested key.
            SetSelectedIndex(index, False)
            Return String.Equals(SelectedWidgetKey, DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1), StringComparison.Ordinal)
        End Function

        ''' <summary>Restores a large dashboard snapshot without applying the normal eager layout cap.</summary>
        Friend Function RestoreLayoutSnapshotForLargeLayoutProof(snapshot As DRAVOLIODashboardGridLayoutSnapshot) As Boolean
            ' Same restore path as RestoreLayoutSnapshot, but with a 1000-widget limit instead of
            ' 64.
            Return RestoreLayoutSnapshotCore(snapshot, 1000, NameOf(DRAVOLIODashboardGrid) & "." & NameOf(RestoreLayoutSnapshotForLargeLayoutProof))
        End Function

        Private Function ResolveDiagnosticWidgetViewportCapacity(requestedViewportCapacity As Integer) As Integer
            Dim currentCapacity = Math.Max(1, _lastVisibleCount)
            ' A request of 20 with 5 widgets gives 5, and with no widgets it gives 12. A request
            ' of 0 or less uses the last visible count.
            Dim requested = If(requestedViewportCapacity > 0, requestedViewportCapacity, currentCapacity)
            If _widgets.Count <= 0 Then
                Return Math.Max(1, Math.Min(requested, 12))
            End If

            Return Math.Max(1, Math.Min(requested, Math.Min(_widgets.Count, 12)))
        End Function

        ''' <summary>Refreshes widgets from a public provider-like surface and rebuilds the bounded widget window.</summary>
        Friend Function RefreshWidgetsFromProvider(records As IEnumerable(Of DRAVOLIODashboardGridProviderRecord), Optional reason As String = "") As Boolean
            If records Is Nothing Then
                Return False
            End If

            ' Captured before anything changes, so a selection whose key survives the refresh is
            ' kept.
            Dim selectedKey = SelectedWidgetKey
            Dim normalizedRecords As New List(Of DRAVOLIODashboardGridWidgetSnapshot)()
            Dim providerStates As New Dictionary(Of String, DRAVOLIODashboardWidgetRefreshState)(StringComparer.Ordinal)
            Dim providerMessages As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' Uniqueness is checked ignoring case even though the widget map is ordinal. The
            ' second of two keys that differ only in case therefore gets a numeric suffix.
            Dim usedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' The flag stays set for the whole refresh, including the events raised by the
            ' restore. The Finally block resets it on every exit.
            _widgetProviderIsRefreshing = True
            Try
                For Each record In records
                    If record Is Nothing OrElse Not record.IsStructurallyValid Then
                        Continue For
                    End If

                    If normalizedRecords.Count >= 1000 Then
                        Exit For
                    End If

                    ' The positions passed for fallback keys count accepted records from 1, with
                    ' invalid records skipped.
                    Dim key = ResolveUniqueProviderWidgetKey(record.Key, normalizedRecords.Count + 1, usedKeys)
                    normalizedRecords.Add(New DRAVOLIODashboardGridWidgetSnapshot(key, record.Title, record.ValueText, record.Caption, record.SpanColumns, record.SpanRows))
                    ' States and messages are keyed by the final unique key so that they match the
                    ' restored widgets.
                    providerStates(key) = record.RefreshState
                    providerMessages(key) = DRAVOLIODashboardGridPolicy.NormalizeCaption(record.RefreshMessage)
                Next

                ' If nothing was selected, the first accepted record becomes the selection target.
                If selectedKey.Length = 0 AndAlso normalizedRecords.Count > 0 Then
                    selectedKey = normalizedRecords(0).Key
                End If

                ' Records go through the snapshot restore with the current title and top index.
                ' Selection fallback, viewport clamping and hosted-content release therefore
                ' behave exactly as in a restore.
                Dim snapshot As New DRAVOLIODashboardGridLayoutSnapshot(1, _title, selectedKey, _topIndex, normalizedRecords)
                If Not RestoreLayoutSnapshotCore(snapshot, 1000, NameOf(DRAVOLIODashboardGrid) & ".ProviderRefresh") Then
                    Return False
                End If

                ' The provider maps are replaced only after the restore succeeds, so handlers of
                ' the restore's events still see the previous states, messages and revision.
                _widgetProviderStates.Clear()
                _widgetProviderMessages.Clear()
                For Each pair In providerStates
                    _widgetProviderStates(pair.Key) = pair.Value
                Next

                For Each pair In providerMessages
                    _widgetProviderMessages(pair.Key) = pair.Value
                Next

                ' The revision grows by one per successful refresh, and an empty reason is
                ' recorded as "ProviderRefresh".
                _widgetProviderRefreshRevision += 1
                _widgetProviderLastReason = DRAVOLIODashboardGridPolicy.NormalizeText(If(reason, String.Empty))
                If _widgetProviderLastReason.Length = 0 Then
                    _widgetProviderLastReason = "ProviderRefresh"
                End If

                InvalidateVisual()
                Return True
            Finally
                _widgetProviderIsRefreshing = False
            End Try
        End Function

        ''' <summary>
        ''' Refresh state and message per widget key. They are filled only by
        ''' RefreshWidgetsFromProvider and emptied by ClearWidgets, and a key absent here reads as
        ''' Ready.
        ''' </summary>
        Private ReadOnly _widgetProviderStates As New Dictionary(Of String, DRAVOLIODashboardWidgetRefreshState)(StringComparer.Ordinal)
        Private ReadOnly _widgetProviderMessages As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Private _widgetProviderRefreshRevision As Integer
        Private _widgetProviderIsRefreshing As Boolean
        Private _widgetProviderLastReason As String = String.Empty

        ''' <summary>Creates an immutable provider-refresh snapshot for DashboardGrid diagnostics.</summary>
        Friend Function CreateProviderRefreshSnapshot() As DRAVOLIODashboardGridProviderRefreshSnapshot
            ' Faulted widgets are listed separately, in list order, alongside the full key list.
            Dim keys As New List(Of String)()
            Dim errorKeys As New List(Of String)()
            For Each item In _widgets
                If item Is Nothing Then
                    Continue For
                End If

                keys.Add(item.Key)
                If ResolveProviderRefreshState(item.Key) = DRAVOLIODashboardWidgetRefreshState.Faulted Then
                    errorKeys.Add(item.Key)
                End If
            Next

            Return New DRAVOLIODashboardGridProviderRefreshSnapshot(
                _widgetProviderRefreshRevision,
                _widgetProviderLastReason,
                _widgetProviderIsRefreshing,
                SelectedWidgetKey,
                _widgets.Count,
                errorKeys,
                keys)
        End Function

        ''' <summary>Verifies that a public provider can refresh DashboardGrid widgets while preserving a valid selected key.</summary>
        Friend Function HasWidgetProviderRefreshContractForTests() As Boolean
            ' Test helper that replaces the grid's widgets with these four records, where risk is
            ' faulted and queue is loading.
            Dim initial As New List(Of DRAVOLIODashboardGridProviderRecord) From {
                New DRAVOLIODashboardGridProviderRecord("sales", "Sales", "42", "Ready", 1, 1, DRAVOLIODashboardWidgetRefreshState.Ready, Nothing),
                New DRAVOLIODashboardGridProviderRecord("traffic", "Traffic", "128", "Ready", 1, 1, DRAVOLIODashboardWidgetRefreshState.Ready, Nothing),
                New DRAVOLIODashboardGridProviderRecord("risk", "Risk", "--", "Provider failed", 1, 1, DRAVOLIODashboardWidgetRefreshState.Faulted, "Provider failed"),
                New DRAVOLIODashboardGridProviderRecord("queue", "Queue", "7", "Loading", 1, 1, DRAVOLIODashboardWidgetRefreshState.Loading, "Refreshing")
            }

            If Not RefreshWidgetsFromProvider(initial, "Initial provider proof") Then
                Return False
            End If

            If Not SelectWidget("traffic") Then
                Return False
            End If

            ' After the first refresh, the snapshot must report provider state and an error state;
            ' the error comes from the faulted risk record.
            Dim snapshot = CreateProviderRefreshSnapshot()
            If snapshot Is Nothing OrElse Not snapshot.IsStructurallyValid OrElse
                    Not snapshot.HasProviderState OrElse Not snapshot.HasErrorState OrElse
                    Not snapshot.ContainsWidgetKey("risk") Then
                Return False
            End If

            ' The second set drops queue and marks risk ready. The error state must clear, the
            ' traffic selection must survive by key, and the revision must increase.
            Dim rebuilt As New List(Of DRAVOLIODashboardGridProviderRecord) From {
                New DRAVOLIODashboardGridProviderRecord("sales", "Sales", "43", "Updated", 1, 1, DRAVOLIODashboardWidgetRefreshState.Ready, Nothing),
                New DRAVOLIODashboardGridProviderRecord("traffic", "Traffic", "144", "Selected key should survive", 1, 1, DRAVOLIODashboardWidgetRefreshState.Ready, Nothing),
                New DRAVOLIODashboardGridProviderRecord("risk", "Risk", "0", "Recovered", 1, 1, DRAVOLIODashboardWidgetRefreshState.Ready, Nothing)
            }
            If Not RefreshWidgetsFromProvider(rebuilt, "Second provider proof") Then
                Return False
            End If

            Dim second = CreateProviderRefreshSnapshot()
            Return second IsNot Nothing AndAlso second.IsStructurallyValid AndAlso
                   second.HasProviderState AndAlso Not second.HasErrorState AndAlso
                   String.Equals(SelectedWidgetKey, "traffic", StringComparison.Ordinal) AndAlso
                   second.Revision > snapshot.Revision
        End Function

        Private Function ResolveProviderWidgetValueText(item As DashboardWidgetState) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            ' Faulted and loading widgets show fixed words instead of their value, so the risk
            ' record above shows "Error" rather than "--".
            Select Case ResolveProviderRefreshState(item.Key)
                Case DRAVOLIODashboardWidgetRefreshState.Faulted
                    Return "Error"
                Case DRAVOLIODashboardWidgetRefreshState.Loading
                    Return "Loading"
                Case Else
                    Return item.ValueText
            End Select
        End Function

        Private Function ResolveProviderWidgetCaption(item As DashboardWidgetState) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            Dim message = String.Empty
            ' A non-empty provider message overrides the caption; otherwise the widget's own
            ' caption is shown.
            If _widgetProviderMessages.TryGetValue(item.Key, message) AndAlso message.Length > 0 Then
                Return message
            End If

            Return item.Caption
        End Function

        Private Function ResolveProviderRefreshState(widgetKey As String) As DRAVOLIODashboardWidgetRefreshState
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            Dim state = DRAVOLIODashboardWidgetRefreshState.Ready
            ' Unknown keys, and widgets never refreshed from a provider, read as Ready, so their
            ' value text is shown.
            If _widgetProviderStates.TryGetValue(key, state) Then
                Return state
            End If

            Return DRAVOLIODashboardWidgetRefreshState.Ready
        End Function

        Private Shared Function ResolveUniqueProviderWidgetKey(rawKey As String, index As Integer, usedKeys As HashSet(Of String)) As String
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(rawKey, "widget", index)
            If usedKeys Is Nothing Then
                Return key
            End If

            If Not usedKeys.Contains(key) Then
                usedKeys.Add(key)
                Return key
            End If

            ' Collisions get suffixes starting at 2: "sales", then "sales-2", then "sales-3".
            Dim suffix = 2
            Dim baseKey = key
            ' The base is cut to 56 characters, which keeps base, dash and a suffix of at most
            ' five digits within 62 characters.
            If baseKey.Length > 56 Then
                baseKey = baseKey.Substring(0, 56)
            End If

            Do
                Dim candidate = baseKey & "-" & suffix.ToString(Globalization.CultureInfo.InvariantCulture)
                If Not usedKeys.Contains(candidate) Then
                    usedKeys.Add(candidate)
                    Return candidate
                End If

                suffix += 1
            Loop While suffix < 100000

            ' After 99998 failed suffixes, the key falls back to a normalized "widget" key that is
            ' not added to usedKeys.
            Return DRAVOLIODashboardGridPolicy.NormalizeKey("widget", "widget", index)
        End Function


        ''' <summary>Creates a provider-adapter policy snapshot without exposing a public storage/provider adapter.</summary>
        Friend Function CreateProviderAdapterPolicySnapshot() As DRAVOLIODashboardGridProviderAdapterPolicySnapshot
            ' All values here are constants except the flag from
            ' HasWidgetProviderRefreshContractPath, so nothing depends on the grid's widgets.
            Return New DRAVOLIODashboardGridProviderAdapterPolicySnapshot(
                1,
                "dashboardgrid",
                "DashboardGrid.PublicProviderAdapter",
                DRAVOLIODashboardGridProviderAdapterPolicyMode.InternalProjectionOnly,
                False,
                DRAVOLIODashboardGridPolicy.HasWidgetProviderRefreshContractPath(),
                False,
                False,
                True,
                True,
                "DashboardGrid exposes only an internal provider-refresh projection contract for its promoted visual dashboard boundary; public provider/write-back adapters remain intentionally outside this ProductionReady surface.")
        End Function

        Friend Function HasProviderAdapterPolicyForTests() As Boolean
            Dim snapshot = CreateProviderAdapterPolicySnapshot()
            ' Test helper that checks the policy flags, then runs the provider refresh proof,
            ' which replaces the current widgets.
            If snapshot Is Nothing OrElse Not snapshot.IsClosedPreviewPolicy Then
                Return False
            End If

            If snapshot.ExposesPublicProviderAdapter OrElse snapshot.OwnsExternalStorage OrElse snapshot.OwnsShellRefreshLoop Then
                Return False
            End If

            Return HasWidgetProviderRefreshContractForTests()
        End Function

        ''' <summary>Creates a keyboard-resize threshold snapshot proving bounded span/viewport controls.</summary>
        Friend Function CreateKeyboardResizeThresholdSnapshot() As DRAVOLIODashboardGridKeyboardResizeThresholdSnapshot
            ' Only a selection index that is valid for the current list yields a widget; otherwise
            ' the key is empty and the spans read as 1 by 1.
            Dim selectedWidget As DashboardWidgetState = Nothing
            If _selectedIndex >= 0 AndAlso _selectedIndex < _widgets.Count Then
                selectedWidget = _widgets(_selectedIndex)
            End If

            Dim selectedWidgetKey = If(selectedWidget Is Nothing, String.Empty, selectedWidget.Key)
            ' The viewport capacity is the last visible count limited to 12. Building the window
            ' moves the top index so that it shows the selection.
            Dim viewportWindow = CreateWidgetWindowSnapshot(Math.Max(1, Math.Min(_lastVisibleCount, 12)))
            Dim hostedSnapshot = CreateHostedWidgetContentSnapshot()
            Dim selectedSpanColumns = If(selectedWidget Is Nothing, 1, selectedWidget.SpanColumns)
            Dim selectedSpanRows = If(selectedWidget Is Nothing, 1, selectedWidget.SpanRows)
            Dim notes = "DashboardGrid keyboard resize thresholds: selected widget span " &
                selectedSpanColumns.ToString(Globalization.CultureInfo.InvariantCulture) & "×" &
                selectedSpanRows.ToString(Globalization.CultureInfo.InvariantCulture) & ", bounded by MaxSpanColumns/MaxSpanRows."

            ' The literal 1s and 2s after the spans mirror the maximum of 2 passed to ClampSpan
            ' throughout this class.
            Return New DRAVOLIODashboardGridKeyboardResizeThresholdSnapshot(
                1,
                "DashboardGrid.KeyboardResizeThresholds",
                selectedWidgetKey,
                _widgets.Count,
                viewportWindow.RequestedViewportCapacity,
                viewportWindow.RealizedWidgetCount,
                If(hostedSnapshot Is Nothing, 0, hostedSnapshot.HostedSlotCount),
                selectedSpanColumns,
                selectedSpanRows,
                1,
                2,
                1,
                2,
                True,
                notes)
        End Function

        ''' <summary>Applies one DashboardGrid keyboard resize command through the same bounded public resize API.</summary>
        Friend Function ApplyKeyboardResizeCommand(command As DRAVOLIODashboardGridKeyboardResizeCommand) As Boolean
            If _selectedIndex < 0 OrElse _selectedIndex >= _widgets.Count Then
                Return False
            End If

            Dim selectedWidget = _widgets(_selectedIndex)
            If selectedWidget Is Nothing Then
                Return False
            End If

            ' Each command adjusts the current spans by one step. Unrecognized commands return
            ' False before anything changes.
            Dim nextColumns = selectedWidget.SpanColumns
            Dim nextRows = selectedWidget.SpanRows
            Select Case command
                Case DRAVOLIODashboardGridKeyboardResizeCommand.IncreaseSpanColumns
                    nextColumns += 1
                Case DRAVOLIODashboardGridKeyboardResizeCommand.DecreaseSpanColumns
                    nextColumns -= 1
                Case DRAVOLIODashboardGridKeyboardResizeCommand.IncreaseSpanRows
                    nextRows += 1
                Case DRAVOLIODashboardGridKeyboardResizeCommand.DecreaseSpanRows
                    nextRows -= 1
                Case DRAVOLIODashboardGridKeyboardResizeCommand.ResetToSingleSpan
                    nextColumns = 1
                    nextRows = 1
                Case Else
                    Return False
            End Select

            ' Clamping comes first, so increasing a span already at the maximum returns False
            ' instead of calling ResizeWidget.
            nextColumns = DRAVOLIODashboardGridPolicy.ClampSpan(nextColumns, 2)
            nextRows = DRAVOLIODashboardGridPolicy.ClampSpan(nextRows, 2)
            If selectedWidget.SpanColumns = nextColumns AndAlso selectedWidget.SpanRows = nextRows Then
                Return False
            End If

            Return ResizeWidget(selectedWidget.Key, nextColumns, nextRows)
        End Function

        ''' <summary>Verifies DashboardGrid keyboard resize thresholds and bounded diagnostics.</summary>
        Friend Function HasKeyboardResizeThresholdsForTests() As Boolean
            ' Test helper. When fewer than 64 widgets exist, it clears the grid, hosted content
            ' included, and registers 64 single-span widgets.
            If _widgets.Count < 64 Then
                ClearWidgets()
                For index = 0 To 63
                    AddWidget("dash-threshold-" & index.ToString(Globalization.CultureInfo.InvariantCulture),
                              "Threshold " & index.ToString(Globalization.CultureInfo.InvariantCulture),
                              index.ToString(Globalization.CultureInfo.InvariantCulture),
                              "Keyboard threshold proof",
                              1,
                              1)
                Next
            End If

            ' Falls back to the first widget when the expected key is absent, which covers grids
            ' that already held 64 or more widgets.
            Dim targetKey = "dash-threshold-10"
            If FindWidgetIndex(targetKey) < 0 Then
                targetKey = If(_widgets.Count > 0, _widgets(0).Key, String.Empty)
            End If

            If targetKey.Length = 0 OrElse Not SelectWidget(targetKey) Then
                Return False
            End If

            ' Forces a six-widget viewport so the window and threshold snapshots cover only part
            ' of the dashboard.
            If Not SetDiagnosticWidgetViewportCapacity(6) Then
                Return False
            End If

            ' A button is hosted in the target tile and placed at a fixed rectangle, so the
            ' snapshot counts one hosted slot.
            Dim child As DRAVOLIOControlBase = DRAVOLIOButton.Create("Hosted dashboard threshold")
            If Not HostWidgetContent(targetKey, child) Then
                Return False
            End If

            PlaceHostedWidgetContent(targetKey, New SKRect(0.0F, 0.0F, 180.0F, 96.0F), 1.0F)

            Dim thresholdSnapshot = CreateKeyboardResizeThresholdSnapshot()
            If thresholdSnapshot Is Nothing OrElse Not thresholdSnapshot.IsProductionThresholdEvidence Then
                Return False
            End If

            ' The sequence increases columns, increases rows, then resets, and each step is
            ' checked against the span from the previous snapshot.
            If Not ApplyKeyboardResizeCommand(DRAVOLIODashboardGridKeyboardResizeCommand.IncreaseSpanColumns) Then
                Return False
            End If

            Dim splitSnapshot = CreateKeyboardResizeThresholdSnapshot()
            If splitSnapshot Is Nothing OrElse Not splitSnapshot.IsProductionThresholdEvidence OrElse
               splitSnapshot.SelectedSpanColumns <= thresholdSnapshot.SelectedSpanColumns Then
                Return False
            End If

            If Not ApplyKeyboardResizeCommand(DRAVOLIODashboardGridKeyboardResizeCommand.IncreaseSpanRows) Then
                Return False
            End If

            Dim rowSnapshot = CreateKeyboardResizeThresholdSnapshot()
            If rowSnapshot Is Nothing OrElse Not rowSnapshot.IsProductionThresholdEvidence OrElse
               rowSnapshot.SelectedSpanRows <= splitSnapshot.SelectedSpanRows Then
                Return False
            End If

            If Not ApplyKeyboardResizeCommand(DRAVOLIODashboardGridKeyboardResizeCommand.ResetToSingleSpan) Then
                Return False
            End If

            Dim resetSnapshot = CreateKeyboardResizeThresholdSnapshot()
            ' The hosted button is unhosted and disposed before the final span checks are
            ' combined.
            Return UnhostWidgetContent(targetKey, True) AndAlso
                   resetSnapshot IsNot Nothing AndAlso resetSnapshot.IsProductionThresholdEvidence AndAlso
                   resetSnapshot.SelectedSpanColumns = 1 AndAlso
                   resetSnapshot.SelectedSpanRows = 1
        End Function


        ' Manual hosting remains an explicit DashboardGrid API. No hidden facade is exposed.
#Region "Dashboard widget hosting + scenario"
        ''' <summary>
        ''' Hosted child per widget key. A child is registered with this control while hosted and
        ''' unregistered when released.
        ''' </summary>
        Private ReadOnly _hostedWidgetContent As New Dictionary(Of String, DRAVOLIOControlBase)(StringComparer.Ordinal)
        ''' <summary>
        ''' Incremented on every successful host, unhost or non-empty clear, and copied into each
        ''' hosted-content snapshot.
        ''' </summary>
        Private _hostedWidgetLifecycleGeneration As Integer

        Friend Function HostWidgetContent(widgetKey As String, child As DRAVOLIOControlBase) As Boolean
            If child Is Nothing Then
                Return False
            End If

            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            If FindWidgetIndex(key) < 0 Then
                Return False
            End If

            Dim current As DRAVOLIOControlBase = Nothing
            ' Re-hosting the same child does nothing and returns True. A different child replaces
            ' the old one, which is unregistered but not disposed.
            If _hostedWidgetContent.TryGetValue(key, current) Then
                If ReferenceEquals(current, child) Then
                    Return True
                End If

                If current IsNot Nothing Then
                    UnregisterChild(current)
                End If
                _hostedWidgetContent.Remove(key)
            End If

            RegisterChild(child)
            ' A blank child name is replaced with one built from the widget key.
            If String.IsNullOrWhiteSpace(child.Name) Then
                child.Name = "DashboardWidgetHost_" & key
            End If

            _hostedWidgetContent.Add(key, child)
            _hostedWidgetLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Releases one widget host without affecting widget metadata, selection, application data, or a hidden host-specific control kind.
        ''' </summary>
        Friend Function UnhostWidgetContent(widgetKey As String, Optional disposeChild As Boolean = False) As Boolean
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            Dim child As DRAVOLIOControlBase = Nothing
            If Not _hostedWidgetContent.TryGetValue(key, child) Then
                Return False
            End If

            ' The child is removed from the map before it is unregistered, and it is disposed only
            ' when disposeChild is True.
            _hostedWidgetContent.Remove(key)
            If child IsNot Nothing Then
                UnregisterChild(child)
                If disposeChild Then
                    child.Dispose()
                End If
            End If

            _hostedWidgetLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function ClearHostedWidgetContent(Optional disposeChildren As Boolean = False) As Boolean
            ' Clearing an empty map returns True without bumping the generation.
            If _hostedWidgetContent.Count = 0 Then
                Return True
            End If

            ' Children are copied out and the map is cleared before any child is unregistered.
            Dim children = New List(Of DRAVOLIOControlBase)(_hostedWidgetContent.Values)
            _hostedWidgetContent.Clear()
            For Each child In children
                If child Is Nothing Then
                    Continue For
                End If

                UnregisterChild(child)
                If disposeChildren Then
                    child.Dispose()
                End If
            Next
            _hostedWidgetLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function CreateHostedWidgetContentSnapshot() As DRAVOLIOHostedContentContractSnapshot
            Dim slots As New List(Of DRAVOLIOHostedContentSlotSnapshot)()
            ' One slot per registered widget, whether or not a child is hosted, in list order.
            For Each item In _widgets
                If item Is Nothing Then
                    Continue For
                End If

                Dim child As DRAVOLIOControlBase = Nothing
                _hostedWidgetContent.TryGetValue(item.Key, child)
                slots.Add(DRAVOLIOHostedContentContractPolicy.CreateSnapshot(
                    "dashboardgrid",
                    item.Key,
                    DRAVOLIOHostedContentSlotKind.DashboardWidget,
                    child,
                    child IsNot Nothing AndAlso child.Visible,
                    If(child Is Nothing, SKRect.Empty, child.BoundsLogical),
                    ResolveHostedContentClip(child),
                    _hostedWidgetLifecycleGeneration))
            Next

            Return New DRAVOLIOHostedContentContractSnapshot("dashboardgrid", _hostedWidgetLifecycleGeneration, slots)
        End Function

        Friend Function HasWidgetHostingContractForTests() As Boolean
            If _widgets.Count = 0 Then
                Return False
            End If

            ' Test helper that hosts a button on the first widget, checks that it appears as a
            ' visible slot, then unhosts and disposes it.
            Dim key = _widgets(0).Key
            Dim child As DRAVOLIOControlBase = DRAVOLIOButton.Create("Hosted widget")
            If Not HostWidgetContent(key, child) Then
                Return False
            End If

            PlaceHostedWidgetContent(key, New SKRect(0.0F, 0.0F, 160.0F, 64.0F), 1.0F)
            Dim hostedSnapshot = CreateHostedWidgetContentSnapshot()
            Dim hostedOk = hostedSnapshot IsNot Nothing AndAlso
                           hostedSnapshot.IsStructurallyValid AndAlso
                           hostedSnapshot.HasHostedSlot(key) AndAlso
                           hostedSnapshot.HasVisibleHostedSlot(key) AndAlso
                           hostedSnapshot.HostedSlotCount >= 1

            Dim releasedOk = UnhostWidgetContent(key, True)
            Dim releasedSnapshot = CreateHostedWidgetContentSnapshot()
            Return hostedOk AndAlso releasedOk AndAlso
                   releasedSnapshot IsNot Nothing AndAlso
                   Not releasedSnapshot.HasHostedSlot(key)
        End Function

        Private Sub PlaceHostedWidgetContent(widgetKey As String, boundsPx As SKRect, dpi As Single)
            Dim key = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            Dim child As DRAVOLIOControlBase = Nothing
            ' Widgets without hosted content are skipped. This runs from DrawWidget with the
            ' tile's inner padded rectangle.
            If Not _hostedWidgetContent.TryGetValue(key, child) Then
                Return
            End If

            ' Widget-local hosted content belongs to the widget body and must clip at the outer grid/shell viewport, not at widget cards.
            DRAVOLIOHostedContentContractPolicy.PlaceChild(child, boundsPx, dpi, _widgetsRect)
        End Sub

        Private Shared Function ResolveHostedContentClip(child As DRAVOLIOControlBase) As SKRect?
            If child Is Nothing Then
                Return Nothing
            End If

            ' A Nothing child yields a null clip.
            Return child.ClipBoundsLogicalInternal
        End Function

#End Region

#End Region


    End Class
End Namespace
