' Paints a chart control with SkiaSharp: a rounded gradient surface, a title, then a body chosen
' by the plan's chart kind, which is a line, sparkline, bar, pie, donut, KPI readout or an
' empty-state message. DRAVOLIOChartControlTokens holds dip layout constants and converts them to
' pixels by multiplying with the DPI scale. DRAVOLIOChartRenderer.Draw is the single entry point
' and calls the private helpers in painting order. Line, bar and pie helpers place shapes at
' coordinates carried by the plan's primitives, while scaffold, empty state and KPI text are laid
' out inside the plot rectangle the caller supplies.
Imports System.Globalization
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.General
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Visualization
Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Layout constants for the chart, all in device-independent units except GridLineCount, which
    ''' is a number of lines; callers convert the dip values with ToPx before drawing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartControlTokens

        Friend Const SurfaceInsetDip As Single = 4.0F
        Friend Const ContentInsetDip As Single = 16.0F
        Friend Const TitleHeightDip As Single = 28.0F
        Friend Const AxisLabelHeightDip As Single = 18.0F
        Friend Const GridLineCount As Integer = 4
        Friend Const SeriesPointRadiusDip As Single = 3.0F
        Friend Const LineStrokeDip As Single = 2.0F
        Friend Const SparklineStrokeDip As Single = 1.6F
        Friend Const BarRadiusDip As Single = 4.0F
        Friend Const SurfaceRadiusDip As Single = 16.0F

        ''' <summary>
        ''' Private constructor keeps the class a holder of shared members only.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Preferred control size in dip; a new value is built on each read, and converting it to
        ''' pixels is left to the caller.
        ''' </summary>
        Friend Shared ReadOnly Property DesiredSizeDip As SKSize
            Get
                Return New SKSize(360.0F, 220.0F)
            End Get
        End Property

        Friend Shared ReadOnly Property MinimumSizeDip As SKSize
            Get
                Return New SKSize(180.0F, 120.0F)
            End Get
        End Property

        ''' <summary>
        ''' Converts dip to pixels by multiplying with the scale from PixelSnap.SafeDpi, so 16 dip
        ''' at a scale of 1.5 gives 24 px when SafeDpi leaves 1.5 unchanged.
        ''' </summary>
        Friend Shared Function ToPx(valueDip As Single, dpi As Single) As Single
            Return valueDip * PixelSnap.SafeDpi(dpi)
        End Function

        Friend Shared Function ResolveSurfaceRect(
            boundsPx As SKRect,
            dpi As Single) As SKRect

            ' Negative Inflate amounts move every edge inward by 4 dip, so at scale 1 bounds
            ' (0,0,360,220) become (4,4,356,216).
            Dim inset As Single = ToPx(SurfaceInsetDip, dpi)
            Dim rect As SKRect = boundsPx
            rect.Inflate(-inset, -inset)
            Return rect

        End Function

        ''' <summary>
        ''' Plot area is the surface minus the content inset on all sides, with the title band also
        ''' taken from the top and the axis-label band from the bottom. Continuing the 360 by 220
        ''' example at scale 1 gives Left 20, Top 4+16+28=48, Right 356-16=340 and Bottom
        ''' 216-16-18=182. Very small bounds can give a negative width or height, which DrawScaffold
        ''' and DrawEmptyState skip through their size checks.
        ''' </summary>
        Friend Shared Function ResolvePlotRect(
            boundsPx As SKRect,
            dpi As Single) As SKRect

            Dim surface As SKRect = ResolveSurfaceRect(boundsPx, dpi)
            Dim content As Single = ToPx(ContentInsetDip, dpi)
            Dim title As Single = ToPx(TitleHeightDip, dpi)
            Dim axis As Single = ToPx(AxisLabelHeightDip, dpi)

            Return New SKRect(
                surface.Left + content,
                surface.Top + content + title,
                surface.Right - content,
                surface.Bottom - content - axis)

        End Function

    End Class

    ''' <summary>
    ''' Holds no fields; every helper is Shared and receives everything it needs as arguments.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartRenderer

        ''' <summary>
        ''' Validates inputs, paints the surface and title, then either the empty state or the body
        ''' for plan.ChartKind. plotRectPx is taken as given rather than recomputed from boundsPx,
        ''' so the caller must pass a rectangle that fits the bounds, such as one from
        ''' ResolvePlotRect.
        ''' </summary>
        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            boundsPx As SKRect,
            plotRectPx As SKRect,
            plan As DRAVOLIOChartRenderPlan,
            contract As DRAVOLIOResolvedComponentContract)

            ' A missing canvas or theme context ends the call silently, whereas a missing contract
            ' is a caller error and throws.
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If
            ' Bounds of one pixel or less in either direction leave nothing worth painting.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return
            End If

            ' Opens a render scope for DRAVOLIOChart naming the Surface and Border layers and
            ' requires at least one of them before anything is painted; the returned scope is not
            ' kept.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOChart)(NameOf(DRAVOLIOChartRenderer), contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Border) _
                    .RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Border)

            ' Scale is resolved once here and passed to every helper; ToPx still applies SafeDpi
            ' to it again.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim surfaceRect As SKRect = DRAVOLIOChartControlTokens.ResolveSurfaceRect(boundsPx, dpi)
            ' Surface goes first so the title and chart body paint over it.
            DrawSurface(canvas, ctx, surfaceRect, dpi)

            ' A plan without a definition still gets the literal title Chart, which DrawTitle also
            ' substitutes for a blank definition title.
            If plan IsNot Nothing AndAlso plan.Definition IsNot Nothing Then
                DrawTitle(canvas, ctx, surfaceRect, plan.Definition.Title, dpi)
            Else
                DrawTitle(canvas, ctx, surfaceRect, "Chart", dpi)
            End If

            ' A missing plan, or one not ready for a dashboard chart, shows the empty-state
            ' message under the title instead of a body.
            If plan Is Nothing OrElse plan.ReadyForDashboardChart = False Then
                DrawEmptyState(canvas, ctx, plotRectPx, dpi)
                Return
            End If

            ' Line and bar bodies sit on a grid with axes; sparkline, pie, donut and KPI bodies
            ' draw without one, and any other kind falls back to the empty state.
            Select Case plan.ChartKind
                Case DRAVOLIOChartKind.Line
                    DrawScaffold(canvas, ctx, plotRectPx, dpi, True)
                    DrawLineOrSparkline(canvas, ctx, plan, dpi, False)
                Case DRAVOLIOChartKind.Sparkline
                    DrawLineOrSparkline(canvas, ctx, plan, dpi, True)
                Case DRAVOLIOChartKind.Bar
                    DrawScaffold(canvas, ctx, plotRectPx, dpi, True)
                    DrawBars(canvas, ctx, plan, dpi)
                Case DRAVOLIOChartKind.Pie, DRAVOLIOChartKind.Donut
                    DrawPie(canvas, ctx, plan, dpi, plan.ChartKind = DRAVOLIOChartKind.Donut)
                Case DRAVOLIOChartKind.Kpi
                    DrawKpi(canvas, ctx, plan, plotRectPx, dpi)
                Case Else
                    DrawEmptyState(canvas, ctx, plotRectPx, dpi)
            End Select

        End Sub

        ''' <summary>
        ''' Fills the rectangle with a top-to-bottom gradient and outlines it with a hairline, both
        ''' as rounded rectangles of 16 dip radius with a 1 px floor; fixed light colours stand in
        ''' when no frame theme resolves.
        ''' </summary>
        Private Shared Sub DrawSurface(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rect As SKRect,
            dpi As Single)

            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return
            End If

            Dim frame As IMASFrameSurfaceTheme = ResolveFrameTheme(ctx)
            Dim top As SKColor = If(frame Is Nothing, New SKColor(248, 250, 252, 255), frame.SurfaceTop)
            Dim bot As SKColor = If(frame Is Nothing, New SKColor(235, 240, 248, 255), frame.SurfaceBot)
            Dim border As SKColor = If(frame Is Nothing, New SKColor(190, 200, 214, 160), frame.BorderHairline)
            Dim radius As Single = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.SurfaceRadiusDip, dpi))
            ' Gradient end points, fill and outline all use this one snapped rectangle, so the
            ' outline lines up exactly with the fill edge.
            Dim snapped As SKRect = PixelSnap.SnapRectHalf(rect)

            ' Null colour positions spread the two colours evenly from top to bottom, and Clamp
            ' keeps the edge colours beyond the end points.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(snapped.Left, snapped.Top),
                    New SKPoint(snapped.Left, snapped.Bottom),
                    New SKColor() {top, bot},
                    Nothing,
                    SKShaderTileMode.Clamp)

                Using fill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader}

                    ' Outline width follows the DPI scale with a 1 px floor, e.g. 1.5 px at scale
                    ' 1.5.
                    Using stroke As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .Color = border,
                        .StrokeWidth = Math.Max(1.0F, dpi)}

                        ' Fill before stroke so the outline stays visible on top of the gradient.
                        canvas.DrawRoundRect(snapped, radius, radius, fill)
                        canvas.DrawRoundRect(snapped, radius, radius, stroke)
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Draws the title near the top-left of the surface; without typography or a resolved paint
        ''' no title appears.
        ''' </summary>
        Private Shared Sub DrawTitle(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            surfaceRect As SKRect,
            title As String,
            dpi As Single)

            If ctx.Typography Is Nothing Then
                Return
            End If

            ' Null, empty or whitespace-only titles become Chart after trimming.
            Dim text As String = If(title, String.Empty).Trim()
            If text.Length = 0 Then
                text = "Chart"
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolvePrimaryText(ctx))
            If paint Is Nothing Then
                Return
            End If

            ' Left edge matches the plot area's content inset, and the text sits 23 dip below the
            ' surface top, above the plot area that starts 44 dip below it.
            Dim x As Single = surfaceRect.Left + DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.ContentInsetDip, dpi)
            Dim y As Single = surfaceRect.Top + DRAVOLIOChartControlTokens.ToPx(23.0F, dpi)
            DRAVOLIOShapedText.Draw(canvas, text, x, y, paint)

        End Sub

        ''' <summary>
        ''' Shows a fixed message in muted text at the middle of the plot area, skipped for a
        ''' degenerate rectangle or missing typography.
        ''' </summary>
        Private Shared Sub DrawEmptyState(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plotRect As SKRect,
            dpi As Single)

            If ctx.Typography Is Nothing OrElse plotRect.Width <= 1.0F OrElse plotRect.Height <= 1.0F Then
                Return
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            If paint Is Nothing Then
                Return
            End If

            Dim label As String = "No chart data"
            Dim width As Single = DRAVOLIOShapedText.MeasureWidth(label, paint)
            ' Centres the message horizontally; when it is wider than the plot area, Max pins it
            ' to the left edge instead of letting it start left of the plot.
            Dim x As Single = plotRect.Left + Math.Max(0.0F, (plotRect.Width - width) / 2.0F)
            Dim y As Single = plotRect.Top + (plotRect.Height / 2.0F)
            DRAVOLIOShapedText.Draw(canvas, label, x, y, paint)

        End Sub

        ''' <summary>
        ''' Draws evenly spaced horizontal grid lines and, when drawAxis is set, bottom and left
        ''' axis lines, with anti-aliasing off so the hairlines stay sharp.
        ''' </summary>
        Private Shared Sub DrawScaffold(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plotRect As SKRect,
            dpi As Single,
            drawAxis As Boolean)

            If plotRect.Width <= 1.0F OrElse plotRect.Height <= 1.0F Then
                Return
            End If

            Dim frame As IMASFrameSurfaceTheme = ResolveFrameTheme(ctx)
            ' Grid lines use the separator colour passed through ColorMath.WithAlpha with 110,
            ' while the axis uses the border hairline colour unchanged.
            Dim separator As SKColor = If(frame Is Nothing, New SKColor(174, 184, 198, 120), frame.SeparatorHairline)
            Dim axis As SKColor = If(frame Is Nothing, New SKColor(160, 170, 184, 180), frame.BorderHairline)
            Dim hairline As Single = Math.Max(1.0F, dpi)

            Using gridPaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .Color = ColorMath.WithAlpha(separator, 110),
                .StrokeWidth = hairline},
                axisPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Stroke,
                    .Color = axis,
                    .StrokeWidth = hairline}

                ' Four lines split the height into five equal bands, so with Top 48 and Height 134
                ' the step is 26.8 and the first line falls at 74.8.
                For i As Integer = 1 To DRAVOLIOChartControlTokens.GridLineCount
                    Dim y As Single = plotRect.Top + ((plotRect.Height / (DRAVOLIOChartControlTokens.GridLineCount + 1)) * i)
                    ' Rounding then adding half a pixel centres a one-pixel line on a single pixel
                    ' row, so 74.8 becomes 75.5; Math.Round rounds halves to even, so 74.5 would
                    ' become 74.
                    y = CSng(Math.Round(CDbl(y))) + 0.5F
                    canvas.DrawLine(plotRect.Left, y, plotRect.Right, y, gridPaint)
                Next

                ' Axes are drawn after the grid so they sit on top where lines meet.
                If drawAxis Then
                    canvas.DrawLine(plotRect.Left, plotRect.Bottom, plotRect.Right, plotRect.Bottom, axisPaint)
                    canvas.DrawLine(plotRect.Left, plotRect.Top, plotRect.Left, plotRect.Bottom, axisPaint)
                End If
            End Using

        End Sub

        ''' <summary>
        ''' Paints each Bar primitive as a rounded rectangle at the primitive's own coordinates and
        ''' ignores every other kind.
        ''' </summary>
        Private Shared Sub DrawBars(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plan As DRAVOLIOChartRenderPlan,
            dpi As Single)

            ' Counts only bars, so interleaved non-bar primitives do not shift the colour
            ' sequence; the seventh bar reuses the first colour.
            Dim barIndex As Integer = 0
            For Each primitive As DRAVOLIOChartVisualPrimitive In plan.Primitives
                If primitive.Kind <> DRAVOLIOChartVisualPrimitiveKind.Bar Then
                    Continue For
                End If

                ' Double geometry is narrowed to Single, with Width and Height extending right and
                ' down from X and Y.
                Dim rect As New SKRect(
                    CSng(primitive.X),
                    CSng(primitive.Y),
                    CSng(primitive.X + primitive.Width),
                    CSng(primitive.Y + primitive.Height))
                Dim r As Single = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.BarRadiusDip, dpi))
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolveSeriesColor(ctx, barIndex)}
                    canvas.DrawRoundRect(PixelSnap.SnapRectHalf(rect), r, r, paint)
                End Using

                barIndex += 1
            Next

        End Sub

        ''' <summary>
        ''' Draws every line or sparkline segment in the first series colour and, for non-sparkline
        ''' charts, a filled dot at each LinePoint.
        ''' </summary>
        Private Shared Sub DrawLineOrSparkline(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plan As DRAVOLIOChartRenderPlan,
            dpi As Single,
            sparkline As Boolean)

            ' Line strokes are 2 dip and sparkline strokes 1.6 dip, floored at 1 px, so at scale
            ' 1.5 they become 3 px and 2.4 px.
            Dim stroke As Single = If(sparkline, DRAVOLIOChartControlTokens.SparklineStrokeDip, DRAVOLIOChartControlTokens.LineStrokeDip)
            Dim strokePx As Single = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(stroke, dpi))
            Dim pointPx As Single = DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.SeriesPointRadiusDip, dpi)
            Dim primitives As DRAVOLIOChartVisualPrimitive() = plan.Primitives
            Dim color As SKColor = ResolveSeriesColor(ctx, 0)

            Using linePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .Color = color,
                .StrokeWidth = strokePx,
                .StrokeCap = SKStrokeCap.Round},
                pointPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = color}

                For Each primitive As DRAVOLIOChartVisualPrimitive In primitives
                    ' Both segment kinds are drawn in either mode, so which segments appear
                    ' depends on the primitives in the plan.
                    If primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.LineSegment OrElse primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.SparklineSegment Then
                        canvas.DrawLine(CSng(primitive.X), CSng(primitive.Y), CSng(primitive.X2), CSng(primitive.Y2), linePaint)
                    End If
                Next

                ' Points are drawn in a second pass so they sit on top of every segment rather
                ' than under later ones.
                If sparkline = False Then
                    For Each primitive As DRAVOLIOChartVisualPrimitive In primitives
                        If primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.LinePoint Then
                            canvas.DrawCircle(CSng(primitive.X), CSng(primitive.Y), pointPx, pointPaint)
                        End If
                    Next
                End If
            End Using

        End Sub

        ''' <summary>
        ''' Draws DonutSlice primitives for a donut and PieSlice primitives for a pie; each slice
        ''' carries its own centre, radii and angles in degrees, and its colour comes from its
        ''' position among matching slices.
        ''' </summary>
        Private Shared Sub DrawPie(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plan As DRAVOLIOChartRenderPlan,
            dpi As Single,
            donut As Boolean)

            Dim sliceIndex As Integer = 0
            For Each primitive As DRAVOLIOChartVisualPrimitive In plan.Primitives
                If donut AndAlso primitive.Kind <> DRAVOLIOChartVisualPrimitiveKind.DonutSlice Then
                    Continue For
                End If
                If donut = False AndAlso primitive.Kind <> DRAVOLIOChartVisualPrimitiveKind.PieSlice Then
                    Continue For
                End If

                Dim cx As Single = CSng(primitive.X)
                Dim cy As Single = CSng(primitive.Y)
                ' Radius is held to at least 1 px so the bounding rectangle never collapses.
                Dim outerRadius As Single = CSng(Math.Max(1.0R, primitive.OuterRadius))
                Dim outer As New SKRect(cx - outerRadius, cy - outerRadius, cx + outerRadius, cy + outerRadius)
                Dim color As SKColor = ResolveSeriesColor(ctx, sliceIndex)

                If donut Then
                    ' A donut slice is a stroked arc whose stroke width is the ring thickness,
                    ' centred midway between the radii: outer 80 and inner 50 give a stroke of 30
                    ' on radius 65, covering 50 to 80, and an inner radius reaching the outer one
                    ' shrinks the stroke to 1 px.
                    Dim innerRadius As Single = CSng(Math.Max(0.0R, primitive.InnerRadius))
                    Dim strokeWidth As Single = Math.Max(1.0F, outerRadius - innerRadius)
                    Dim ringRadius As Single = innerRadius + (strokeWidth / 2.0F)
                    Dim ring As New SKRect(cx - ringRadius, cy - ringRadius, cx + ringRadius, cy + ringRadius)
                    ' Butt caps end each arc exactly at its angles, so neighbouring slices do not
                    ' overlap.
                    Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .Color = color,
                        .StrokeWidth = strokeWidth,
                        .StrokeCap = SKStrokeCap.Butt}
                        canvas.DrawArc(ring, CSng(primitive.StartAngleDegrees), CSng(primitive.SweepAngleDegrees), False, paint)
                    End Using
                Else
                    Using path As New SKPath()
                        Using paint As New SKPaint() With {
                            .IsAntialias = True,
                            .Style = SKPaintStyle.Fill,
                            .Color = color}
                            ' A pie slice is a wedge: the path starts at the centre, ArcTo without
                            ' forceMoveTo adds a straight edge to the arc start, and Close adds
                            ' the edge back to the centre.
                            path.MoveTo(cx, cy)
                            path.ArcTo(outer, CSng(primitive.StartAngleDegrees), CSng(primitive.SweepAngleDegrees), False)
                            path.Close()
                            canvas.DrawPath(path, paint)
                        End Using
                    End Using
                End If

                sliceIndex += 1
            Next

        End Sub

        ''' <summary>
        ''' Shows the first KpiValue as a label above and a formatted value below the vertical
        ''' centre of the plot area, plus the first KpiTrend further down, each centred horizontally
        ''' and pinned left when too wide.
        ''' </summary>
        Private Shared Sub DrawKpi(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            plan As DRAVOLIOChartRenderPlan,
            plotRect As SKRect,
            dpi As Single)

            If ctx.Typography Is Nothing Then
                Return
            End If

            ' Without a KpiValue primitive nothing is drawn, not even the trend.
            Dim value As DRAVOLIOChartVisualPrimitive = plan.Primitives.
                FirstOrDefault(Function(item) item.Kind = DRAVOLIOChartVisualPrimitiveKind.KpiValue)
            If value Is Nothing Then
                Return
            End If

            Dim labelPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            Dim valuePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolveSeriesColor(ctx, 0))
            Dim trendPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryText(ctx))
            ' All three paints must resolve before any text is drawn, so the readout appears whole
            ' or not at all.
            If labelPaint Is Nothing OrElse valuePaint Is Nothing OrElse trendPaint Is Nothing Then
                Return
            End If

            Dim label As String = If(value.Label, String.Empty)
            Dim text As String = FormatValue(value.Value)
            Dim labelW As Single = DRAVOLIOShapedText.MeasureWidth(label, labelPaint)
            Dim valueW As Single = DRAVOLIOShapedText.MeasureWidth(text, valuePaint)
            Dim labelX As Single = plotRect.Left + Math.Max(0.0F, (plotRect.Width - labelW) / 2.0F)
            Dim valueX As Single = plotRect.Left + Math.Max(0.0F, (plotRect.Width - valueW) / 2.0F)
            Dim baseline As Single = plotRect.Top + (plotRect.Height / 2.0F)
            ' Offsets from the centre are 18 dip up for the label, 8 dip down for the value and 30
            ' dip down for the trend.
            DRAVOLIOShapedText.Draw(canvas, label, labelX, baseline - DRAVOLIOChartControlTokens.ToPx(18.0F, dpi), labelPaint)
            DRAVOLIOShapedText.Draw(canvas, text, valueX, baseline + DRAVOLIOChartControlTokens.ToPx(8.0F, dpi), valuePaint)

            Dim trend As DRAVOLIOChartVisualPrimitive = plan.Primitives.
                FirstOrDefault(Function(item) item.Kind = DRAVOLIOChartVisualPrimitiveKind.KpiTrend)
            If trend IsNot Nothing Then
                ' Zero and positive trends get an explicit plus; negative ones get their minus
                ' from formatting, so 2.5 shows +2.5 and -1.234 shows -1.23.
                Dim trendText As String = If(trend.Value >= 0.0R, "+", String.Empty) & FormatValue(trend.Value)
                Dim trendW As Single = DRAVOLIOShapedText.MeasureWidth(trendText, trendPaint)
                Dim trendX As Single = plotRect.Left + Math.Max(0.0F, (plotRect.Width - trendW) / 2.0F)
                DRAVOLIOShapedText.Draw(canvas, trendText, trendX, baseline + DRAVOLIOChartControlTokens.ToPx(30.0F, dpi), trendPaint)
            End If

        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no context or theme, which makes each caller use its fixed
        ''' fallback colours.
        ''' </summary>
        Private Shared Function ResolveFrameTheme(ctx As DRAVOLIOThemeContext) As IMASFrameSurfaceTheme
            Return If(ctx Is Nothing OrElse ctx.Theme Is Nothing,
                      Nothing,
                      DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface)
        End Function

        ''' <summary>
        ''' Fixed dark and mid-grey fallbacks apply when the context has no text colour theme.
        ''' </summary>
        Private Shared Function ResolvePrimaryText(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, New SKColor(38, 46, 60, 255))
        End Function

        Private Shared Function ResolveMutedText(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, New SKColor(88, 98, 114, 255))
        End Function

        ''' <summary>
        ''' Picks from a six-entry palette, the brand colours when a brand theme exists and a fixed
        ''' set otherwise.
        ''' </summary>
        Private Shared Function ResolveSeriesColor(ctx As DRAVOLIOThemeContext, index As Integer) As SKColor
            Dim brand As IMASBrandTheme = If(ctx Is Nothing, Nothing, ctx.BrandTheme)
            Dim colors As SKColor() = If(brand Is Nothing,
                New SKColor() {
                    New SKColor(70, 128, 220, 255),
                    New SKColor(65, 180, 155, 255),
                    New SKColor(245, 165, 65, 255),
                    New SKColor(145, 105, 220, 255),
                    New SKColor(220, 95, 110, 255),
                    New SKColor(100, 110, 125, 255)
                },
                New SKColor() {
                    brand.BrandPrimary,
                    brand.BrandSecondary,
                    brand.BrandHighlight,
                    brand.BrandPrimaryStrong,
                    brand.BrandSecondarySoft,
                    brand.BrandSilver
                })
            ' Mod wraps the index and Abs handles negatives, so 7 gives 1 and -1 gives 1, because
            ' -1 Mod 6 is -1.
            Dim safeIndex As Integer = Math.Abs(index Mod colors.Length)
            Dim color As SKColor = colors(safeIndex)
            ' A fully transparent entry would hide the series, so it is swapped for the first
            ' fallback blue.
            Return If(color.Alpha = 0, New SKColor(70, 128, 220, 255), color)
        End Function

        ''' <summary>
        ''' Up to two decimals with trailing zeros dropped and invariant culture, so the separator
        ''' is always a dot and no grouping appears: 3 gives 3 and 1234.567 gives 1234.57.
        ''' </summary>
        Private Shared Function FormatValue(value As Double) As String
            Return value.ToString("0.##", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
