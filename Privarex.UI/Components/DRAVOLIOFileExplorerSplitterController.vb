' Holds the tree/detail split ratio, the gap width and the transient hover and drag flags for the
' explorer's pane divider, and turns pointer positions into ratio updates. A caller feeds pointer
' moves to UpdateHover, a press to BeginDrag, later moves to UpdateDrag and the release to
' EndDrag. Each of these four returns True only when it changed state, and ResetInteraction or
' CancelInteraction clears all interaction state. Draw reads the same flags to pick idle, hover or
' drag styling. Ratios written through the property or a drag are clamped to 0.18–0.82.
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Production-grade pane splitter model and interaction controller.
    ''' <para>
    ''' This controller owns the logical tree/detail split ratio plus temporary hover/drag state.
    ''' It keeps splitter interaction, per-theme affordances, and drag-to-ratio math in one place so the
    ''' orchestrator and resize plumbing do not accumulate pane-specific policy. Ratio math is panel-first:
    ''' the controller works with a full live host rect, derives one visible splitter gap from
    ''' <see cref="SplitGapDip"/>, and computes the actual split against the remaining pane band.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerSplitterController

        ' #Canonical: Dedicated splitter thickness used to paint the crisp vertical pane divider.
        ' #Dependencies: ColorMath, DRAVOLIOThemeContext, DRAVOLIOFileExplorerLayoutCalculator.ResolveSplitterGripWidthPx
        Friend Const SplitterVisualWidthDip As Single = 1.0F
        ''' <summary>
        ''' The insets shorten the painted line at both ends of the usable rect. If together they
        ''' reach its height, Draw paints nothing.
        ''' </summary>
        Friend Const SplitterTopInsetDip As Single = 6.0F
        Friend Const SplitterBottomInsetDip As Single = 6.0F
        ''' <summary>
        ''' With the slop at 0, the hit area is exactly the splitter rect. A positive value would
        ''' widen it horizontally only.
        ''' </summary>
        Friend Const SplitterHoverSlopDip As Single = 0.0F

        ''' <summary>
        ''' Starts at 0.28, inside the 0.18–0.82 range that ClampTreeRatio enforces.
        ''' </summary>
        Private _treeWidthRatio As Single = 0.28F
        Private _splitGapDip As Single = 12.0F
        Private _isHover As Boolean = False
        Private _isDragging As Boolean = False
        Private _dragOffsetPx As Single = 0.0F

        Friend Property TreeWidthRatio As Single
            Get
                Return _treeWidthRatio
            End Get
            Set(value As Single)
                _treeWidthRatio = ClampTreeRatio(value)
            End Set
        End Property

        Friend Property SplitGapDip As Single
            Get
                Return _splitGapDip
            End Get
            Set(value As Single)
                Dim gap As Single = value
                ' NaN, infinite or negative gaps fall back to the default of 12. Zero is accepted.
                If Single.IsNaN(gap) OrElse Single.IsInfinity(gap) OrElse gap < 0.0F Then
                    gap = 12.0F
                End If
                _splitGapDip = gap
            End Set
        End Property

        Friend ReadOnly Property IsHover As Boolean
            Get
                Return _isHover
            End Get
        End Property

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        Friend Sub ResetInteraction()
            _isHover = False
            _isDragging = False
            _dragOffsetPx = 0.0F
        End Sub

        Friend Sub CancelInteraction()
            ResetInteraction()
        End Sub

        Friend Function HitTest(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            ' Rects no more than 1 pixel wide or high never register a hit. The dpi passes through
            ' SafeDpi before it scales the slop.
            If splitterRectPx.Width <= 1.0F OrElse splitterRectPx.Height <= 1.0F Then
                Return False
            End If

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim slopPx As Single = Math.Max(0.0F, SplitterHoverSlopDip * dpi)
            Dim hitRect As New SKRect(splitterRectPx.Left, splitterRectPx.Top, splitterRectPx.Right, splitterRectPx.Bottom)
            If slopPx > 0.0F Then
                hitRect = New SKRect(hitRect.Left - slopPx, hitRect.Top, hitRect.Right + slopPx, hitRect.Bottom)
            End If
            Return hitRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function UpdateHover(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            ' While dragging, hover is pinned True wherever the pointer is, so the divider keeps
            ' its highlight when the pointer outruns it. The call returns True only when it turns
            ' hover on.
            If _isDragging Then
                If Not _isHover Then
                    _isHover = True
                    Return True
                End If
                Return False
            End If

            ' Returns True only when the hover flag flips, so a True result means the styling Draw
            ' uses has changed.
            Dim hit As Boolean = HitTest(splitterRectPx, ptPx, dpi)
            If hit = _isHover Then
                Return False
            End If
            _isHover = hit
            Return True
        End Function

        Friend Function BeginDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not HitTest(splitterRectPx, ptPx, dpi) Then
                Return False
            End If
            _isDragging = True
            _isHover = True
            ' Records the pointer's distance from the splitter centre. UpdateDrag subtracts it, so
            ' the divider keeps its position relative to the pointer instead of jumping to centre
            ' under it. A press 2 px right of centre gives an offset of 2.
            _dragOffsetPx = ptPx.X - splitterRectPx.MidX
            Return True
        End Function

        Friend Function EndDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not _isDragging Then
                Return False
            End If
            ' Hover is recomputed at the release point, so releasing off the splitter drops the
            ' highlight at once.
            _isDragging = False
            _isHover = HitTest(splitterRectPx, ptPx, dpi)
            Return True
        End Function

        ''' <summary>
        ''' Converts pointer X into a tree width within the host width minus the grip. Example: dpi
        ''' 1, layoutScale 1, host from X 0 to 1000, and a grip width of 12 from the layout
        ''' calculator give paneBand 988 and minTree 176. A pointer at 300 with offset 2 then gives
        ''' treePx 300 − 2 − 0 − 6 = 292, which is inside 176..812, so the ratio is 292 / 988 ≈
        ''' 0.296. The new ratio is kept only if HasMeaningfulRatioChange accepts it.
        ''' </summary>
        Friend Function UpdateDrag(paneHostRectPx As SKRect, dpi As Single, ptPx As SKPoint, Optional layoutScale As Single = 1.0F) As Boolean
            If Not _isDragging Then
                Return False
            End If
            If paneHostRectPx.Width <= 1.0F OrElse paneHostRectPx.Height <= 1.0F Then
                Return False
            End If

            Dim hostRect As SKRect = paneHostRectPx
            If hostRect.Width <= 1.0F Then
                Return False
            End If

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            ' The minimum tree width scales with dpi times the normalized layout scale. The grip
            ' width is resolved from the raw layoutScale by the layout calculator.
            Dim scale As Single = dpi * NormalizeLayoutScale(layoutScale)
            Dim gripWidthPx As Single = DRAVOLIOFileExplorerLayoutCalculator.ResolveSplitterGripWidthPx(_splitGapDip, dpi, layoutScale)
            Dim halfGripPx As Single = gripWidthPx * 0.5F
            Dim paneBandPx As Single = hostRect.Width - gripWidthPx
            Dim minTreePx As Single = 176.0F * scale
            If paneBandPx <= 1.0F Then
                Return False
            End If

            Dim treePx As Single = ptPx.X - _dragOffsetPx - hostRect.Left - halfGripPx
            ' The lower clamp runs before the upper one, so when the band is narrower than two
            ' minimum widths the upper bound wins. For example, band 300 with minimum 176 gives
            ' 124, ratio ≈ 0.413, which ClampTreeRatio still keeps inside 0.18–0.82.
            treePx = Math.Max(minTreePx, treePx)
            treePx = Math.Min(paneBandPx - minTreePx, treePx)
            If paneBandPx <= 0.0F Then
                Return False
            End If

            Dim ratio As Single = ClampTreeRatio(treePx / paneBandPx)
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_treeWidthRatio, ratio) Then
                Return False
            End If
            _treeWidthRatio = ratio
            Return True
        End Function

        ''' <summary>
        ''' Paints the divider at splitterCenterX, snapped by PixelSnap.SnapHalf, between the inset
        ''' top and bottom of usableRect. Idle draws a muted line of max(1, dpi). Hover uses the
        ''' accent colour at max(1.2, 1.2 × dpi). Dragging uses the accent at alpha 210 and
        ''' max(1.35, 1.35 × dpi), so at dpi 1 the widths are 1, 1.2 and 1.35 px.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, dpi As Single, usableRect As SKRect, splitterCenterX As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse usableRect.Width <= 1.0F OrElse usableRect.Height <= 1.0F Then
                Return
            End If

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim topPx As Single = usableRect.Top + SplitterTopInsetDip * dpi
            Dim bottomPx As Single = usableRect.Bottom - SplitterBottomInsetDip * dpi
            If bottomPx <= topPx Then
                Return
            End If

            Dim centerX As Single = PixelSnap.SnapHalf(splitterCenterX)
            Dim accent As SKColor = ColorMath.WithAlpha(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandHighlight, 165.0F)
            Dim lineColor As SKColor = ColorMath.WithAlpha(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).TextColors.MutedText, 55.0F)
            Dim lineWidth As Single = Math.Max(1.0F, SplitterVisualWidthDip * dpi)

            If _isDragging Then
                lineColor = accent.WithAlpha(CByte(210))
                lineWidth = Math.Max(1.35F, 1.35F * dpi)
            ElseIf _isHover Then
                lineColor = accent
                lineWidth = Math.Max(1.2F, 1.2F * dpi)
            End If

            ' Hover and drag add a rounded glow behind the line, 5 × dpi or 7 × dpi wide with
            ' alpha 26 or 42. It is drawn first so the line sits on top.
            If _isHover OrElse _isDragging Then
                Dim glowWidthPx As Single = If(_isDragging, 7.0F * dpi, 5.0F * dpi)
                Dim glowRect As New SKRect(centerX - glowWidthPx * 0.5F, topPx, centerX + glowWidthPx * 0.5F, bottomPx)
                Using glowPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(_isDragging, CByte(42), CByte(26)))}
                    canvas.DrawRoundRect(glowRect, glowWidthPx * 0.5F, glowWidthPx * 0.5F, glowPaint)
                End Using
            End If

            Using linePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round, .StrokeWidth = lineWidth, .Color = lineColor}
                canvas.DrawLine(centerX, topPx, centerX, bottomPx, linePaint)
            End Using

            If _isHover OrElse _isDragging Then
                ' The grip is three rounded dots at −3, 0 and +3 × dpi from the centre, 24 × dpi
                ' tall and centred on usableRect.MidY rather than the inset span. Their alpha is
                ' 72% of the line's, so while dragging it is 210 × 0.72 = 151.2, rounded to 151.
                Using gripPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = lineColor.WithAlpha(CByte(Math.Min(255, Math.Max(0, CInt(lineColor.Alpha * 0.72F)))))}
                    Dim gripHeightPx As Single = 24.0F * dpi
                    Dim dotWidthPx As Single = Math.Max(2.0F, 2.4F * dpi)
                    Dim gripTopPx As Single = usableRect.MidY - gripHeightPx * 0.5F
                    For i As Integer = -1 To 1
                        Dim dotX As Single = centerX + i * (3.0F * dpi)
                        Dim dotRect As New SKRect(dotX - dotWidthPx * 0.5F, gripTopPx, dotX + dotWidthPx * 0.5F, gripTopPx + gripHeightPx)
                        canvas.DrawRoundRect(dotRect, dotWidthPx * 0.5F, dotWidthPx * 0.5F, gripPaint)
                    Next
                End Using
            End If
        End Sub

        ''' <summary>
        ''' NaN, infinite or non-positive scales become 1. Others are clamped to 0.62–1.22, so 2.0
        ''' becomes 1.22 and 0.5 becomes 0.62.
        ''' </summary>
        Private Shared Function NormalizeLayoutScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If
            Return Math.Max(0.62F, Math.Min(1.22F, value))
        End Function

        ''' <summary>
        ''' NaN or infinite input becomes 0.3 before range clamping, so a bad value lands near a
        ''' middle split rather than at an edge. Otherwise 0.1 becomes 0.18 and 0.9 becomes 0.82.
        ''' </summary>
        Private Shared Function ClampTreeRatio(value As Single) As Single
            Dim ratio As Single = value
            If Single.IsNaN(ratio) OrElse Single.IsInfinity(ratio) Then
                ratio = 0.3F
            End If
            If ratio < 0.18F Then
                ratio = 0.18F
            End If
            If ratio > 0.82F Then
                ratio = 0.82F
            End If
            Return ratio
        End Function

    End Class

End Namespace
