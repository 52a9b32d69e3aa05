' Draws the visible rows of a list popup onto a Skia canvas, then lets ListSeparatorRenderer draw
' the row boundaries over them. RenderRows is the entry point. It checks its inputs and normalizes
' DPI and row height, then takes one of two paths. If a non-empty realization plan is given, each
' requested row is placed by its own offset and height. Otherwise the scroll adapter's visible
' range is laid out with a uniform row height. Both paths share the same row-state priority and
' the same text lookup, which never throws.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components.ListPopup
    Friend NotInheritable Class ListRenderEngine
        ''' <summary>
        ''' The constructor is private, so the class exposes only shared members and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Sub RenderRows(contract As DRAVOLIOResolvedComponentContract,
                                     canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     itemCount As Integer,
                                     getText As Func(Of Integer, String),
                                     contentRect As SKRect,
                                     rowPainter As ListRowPainter,
                                     scroll As SkiaScrollAdapter,
                                     dpi As Single,
                                     rowHeight As Single,
                                     hoverIndex As Integer,
                                     selectedIndex As Integer,
                                     pressedIndex As Integer,
                                     Optional realizationPlan As DRAVOLIOVirtualizationRealizationPlan = Nothing)
            ' A missing canvas, theme context, painter, scroll adapter or text delegate skips the
            ' frame silently, but a missing contract is treated as a caller error and throws.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If rowPainter Is Nothing OrElse scroll Is Nothing OrElse getText Is Nothing Then Return

            ' Rects one pixel wide or high, or smaller, are skipped.
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return

            ' The contract is checked before any row metrics are built from it.
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)
            ' Clamping to at least 1 keeps the row loop advancing and keeps the range calculation
            ' away from a zero height.
            rowHeight = Math.Max(1.0F, rowHeight)

            ' A negative count is treated as an empty list, so nothing is drawn.
            Dim safeItemCount As Integer = Math.Max(0, itemCount)
            If safeItemCount = 0 Then Return

            ' An empty plan falls through to the uniform-height path below, so realization is
            ' opt-in per call.
            If realizationPlan IsNot Nothing AndAlso Not realizationPlan.IsEmpty Then
                RenderVirtualizedRows(contract, canvas, ctx, safeItemCount, getText,
                                      contentRect, rowPainter, scroll, dpi, rowHeight,
                                      hoverIndex, selectedIndex, pressedIndex, realizationPlan)
                Return
            End If

            Dim range As SkiaScrollAdapter.VisibleRange = scroll.GetVisibleRange(rowHeight, safeItemCount)
            If range Is Nothing Then Return

            ' A negative first index or an inverted range means there is nothing sensible to draw.
            If range.FirstIndex < 0 OrElse range.LastIndex < range.FirstIndex Then Return

            ' Rows are stacked from the range's start Y. For example, StartY -12 and rowHeight 30
            ' put rows at -12, 18, 48 and so on, so the first row can be partly scrolled off.
            Dim y As Single = range.StartY
            For index As Integer = range.FirstIndex To range.LastIndex
                Dim state As DRAVOLIOInteractionState = ResolveRowState(index, hoverIndex, selectedIndex, pressedIndex)
                Dim row As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(contract, contentRect, y, rowHeight, dpi, index, safeItemCount)
                Dim text As String = SafeGetText(getText, index)
                rowPainter.DrawRow(canvas, ctx, row, dpi, text, state, contract)
                y += rowHeight
            Next

            ' Boundaries are drawn after every row so they sit on top of the row fills. The
            ' predicate flags rows in any hover, selected or pressed state so the separator
            ' renderer can treat them differently.
            ListSeparatorRenderer.DrawBoundaries(canvas,
                                                ctx,
                                                contentRect,
                                                range.FirstIndex,
                                                range.RowsToDraw,
                                                range.StartY,
                                                rowHeight,
                                                safeItemCount,
                                                dpi,
                                                Function(index) index = hoverIndex OrElse
                                                                 index = selectedIndex OrElse
                                                                 index = pressedIndex)
        End Sub

        ''' <summary>
        ''' Each row's position comes from the plan's per-item offset and extent, shifted by the
        ''' current scroll offset, rather than from a fixed grid.
        ''' </summary>
        Private Shared Sub RenderVirtualizedRows(contract As DRAVOLIOResolvedComponentContract,
                                                 canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 itemCount As Integer,
                                                 getText As Func(Of Integer, String),
                                                 contentRect As SKRect,
                                                 rowPainter As ListRowPainter,
                                                 scroll As SkiaScrollAdapter,
                                                 dpi As Single,
                                                 fallbackRowHeight As Single,
                                                 hoverIndex As Integer,
                                                 selectedIndex As Integer,
                                                 pressedIndex As Integer,
                                                 realizationPlan As DRAVOLIOVirtualizationRealizationPlan)
            ' A value of -1 means no row has been drawn yet. It is replaced by the first request,
            ' in plan order, that passes the visibility test.
            Dim firstVisibleIndex As Integer = -1
            Dim firstVisibleY As Single = contentRect.Top
            Dim visibleRowCount As Integer = 0

            For Each request As DRAVOLIOVirtualizationItemRequest In realizationPlan.Requests
                ' Null requests and indices outside 0 to itemCount-1 are ignored, so a stale plan
                ' cannot draw rows that no longer exist.
                If request Is Nothing OrElse request.Index < 0 OrElse request.Index >= itemCount Then Continue For

                ' A non-positive extent falls back to the uniform height. For example, an extent
                ' of 0 with a fallback of 28 gives 28, and the result is never below 1.
                Dim rowHeight As Single = Math.Max(1.0F, If(request.ExtentPx > 0.0F, request.ExtentPx, fallbackRowHeight))
                ' For example, Top 10, OffsetPx 120 and scroll offset 100 give rowTop 30.
                Dim rowTop As Single = contentRect.Top + request.OffsetPx - scroll.Offset
                ' A one-pixel tolerance on each side keeps rows that only touch the content edges.
                If rowTop + rowHeight < contentRect.Top - 1.0F OrElse rowTop > contentRect.Bottom + 1.0F Then Continue For

                If firstVisibleIndex < 0 Then
                    firstVisibleIndex = request.Index
                    firstVisibleY = rowTop
                End If

                Dim state As DRAVOLIOInteractionState = ResolveRowState(request.Index, hoverIndex, selectedIndex, pressedIndex)
                Dim row As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(contract, contentRect, rowTop, rowHeight, dpi, request.Index, itemCount)
                Dim text As String = SafeGetText(getText, request.Index)
                rowPainter.DrawRow(canvas, ctx, row, dpi, text, state, contract)
                visibleRowCount += 1
            Next

            ' If no request landed inside the viewport, no separators are drawn.
            If firstVisibleIndex < 0 OrElse visibleRowCount <= 0 Then Return

            ' Separator spacing here uses the fallback height, starting from the Y of the first
            ' drawn row.
            ListSeparatorRenderer.DrawBoundaries(canvas,
                                                 ctx,
                                                 contentRect,
                                                 firstVisibleIndex,
                                                 visibleRowCount,
                                                 firstVisibleY,
                                                 fallbackRowHeight,
                                                 itemCount,
                                                 dpi,
                                                 Function(index) index = hoverIndex OrElse
                                                                 index = selectedIndex OrElse
                                                                 index = pressedIndex)
        End Sub

        ''' <summary>
        ''' Pressed wins over selected, and selected wins over hovered. For example, index 4 that is
        ''' both selected and hovered resolves to Selected. Indices such as -1 match no real row and
        ''' yield None.
        ''' </summary>
        Private Shared Function ResolveRowState(index As Integer,
                                                hoverIndex As Integer,
                                                selectedIndex As Integer,
                                                pressedIndex As Integer) As DRAVOLIOInteractionState
            If index = pressedIndex Then Return DRAVOLIOInteractionState.Pressed
            If index = selectedIndex Then Return DRAVOLIOInteractionState.Selected
            If index = hoverIndex Then Return DRAVOLIOInteractionState.Hovered
            Return DRAVOLIOInteractionState.None
        End Function

        ''' <summary>
        ''' Rendering never fails because of item text. A null result becomes an empty string, and
        ''' an exception is passed to the render-fallback silencer, after which an empty string is
        ''' drawn instead.
        ''' </summary>
        Private Shared Function SafeGetText(getText As Func(Of Integer, String), index As Integer) As String
            Try
                Return If(getText(index), String.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
                                                          Nothing,
                                                          "SafeGetText")
                Return String.Empty
            End Try
        End Function
    End Class
End Namespace
