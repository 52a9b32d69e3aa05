' Draws a read-only metric card on a SkiaSharp canvas: a title, a large value, an optional
' subtitle, an optional trend pill and an optional sparkline. Every content setter first
' normalizes its input through DRAVOLIOMetricCardPolicy and returns early when nothing changed.
' Title, value, subtitle and compactness request a size layout refresh, while trend text, tone,
' trend visibility and samples only request a repaint. Measurement reports fixed sizes to the
' shared size resolver. Render builds a DRAVOLIOMetricCardLayoutPlan from the theme, snapped
' bounds and current state, then paints the surface, accent rail, header, body and sparkline in
' that order inside the padded content rectangle.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Normative metric-card component.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMetricCard
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Shared by every instance and resolved when the type is first used; Render hands it to
        ''' the card-surface painter on each frame.
        ''' </summary>
        Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
            Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMetricCard))

        ''' <summary>
        ''' Owned by this card and reused across renders instead of being created per frame.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Holds the card's own sample values; SetTrendSamples replaces its whole contents and
        ''' DrawSparkline reads it.
        ''' </summary>
        Private ReadOnly _sparklineSamples As New List(Of Double)()

        Private _title As String = "Metric"
        Private _valueText As String = "0"
        Private _subtitle As String = String.Empty
        Private _trendText As String = String.Empty
        Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        Private _showTrend As Boolean = True
        Private _isCompact As Boolean
        ''' <summary>
        ''' Written by Render after padding and snapping, before the size check, so it holds the
        ''' latest content rectangle even when that rectangle was too small to draw into.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty

        ''' <summary>Creates a metric-card surface.</summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional valueText As String = Nothing) As DRAVOLIOMetricCard
            ' Writes the fields directly instead of using the property setters, so construction
            ' requests no layout refresh and no repaint.
            Dim surface As New DRAVOLIOMetricCard()
            surface._title = DRAVOLIOMetricCardPolicy.NormalizeTitle(title)
            surface._valueText = DRAVOLIOMetricCardPolicy.NormalizeValueText(valueText)
            Return surface
        End Function

        ''' <summary>Metric title.</summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizes before comparing, so any two inputs that normalize to the same text
                ' count as no change and trigger no layout or repaint.
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The title belongs to the size-affecting set, so a layout refresh is requested
                ' before the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMetricCard.Title")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Primary metric value text.</summary>
        Public Property ValueText As String
            Get
                Return _valueText
            End Get
            Set(value As String)
                ' Uses the same normalize, compare and refresh sequence as Title, so repeated
                ' identical values cost nothing.
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeValueText(value)
                If String.Equals(_valueText, normalized, StringComparison.Ordinal) Then Return
                _valueText = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMetricCard.ValueText")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Optional support subtitle.</summary>
        Public Property Subtitle As String
            Get
                Return _subtitle
            End Get
            Set(value As String)
                ' Subtitle changes follow the same sequence and also request a layout refresh.
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeSubtitle(value)
                If String.Equals(_subtitle, normalized, StringComparison.Ordinal) Then Return
                _subtitle = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMetricCard.Subtitle")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Optional compact trend text.</summary>
        Public Property TrendText As String
            Get
                Return _trendText
            End Get
            Set(value As String)
                ' Trend text only triggers a repaint: measurement ignores it, and the pill width
                ' is recomputed at render time from the current text.
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeTrendText(value)
                If String.Equals(_trendText, normalized, StringComparison.Ordinal) Then Return
                _trendText = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Tone used by rail, marker, sparkline, and trend chip.</summary>
        Public Property Tone As DRAVOLIOToastTone
            Get
                Return _tone
            End Get
            Set(value As DRAVOLIOToastTone)
                ' Compares the normalized tone, so a value the policy maps to the current tone is
                ' a no-op.
                Dim normalized As DRAVOLIOToastTone = DRAVOLIOMetricCardPolicy.NormalizeTone(value)
                If _tone = normalized Then Return
                _tone = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>When true, trend text shows in a compact pill.</summary>
        Public Property ShowTrend As Boolean
            Get
                Return _showTrend
            End Get
            Set(value As Boolean)
                ' Only affects what the layout plan shows at render time, so no size refresh is
                ' requested.
                If _showTrend = value Then Return
                _showTrend = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>When true, renders tighter vertical density.</summary>
        Public Property IsCompact As Boolean
            Get
                Return _isCompact
            End Get
            Set(value As Boolean)
                ' Compactness changes the desired height in MeasureIntrinsicSize (142 to 102), so
                ' a layout refresh is requested.
                If _isCompact = value Then Return
                _isCompact = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMetricCard.IsCompact")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>True when sparkline data is present.</summary>
        Public ReadOnly Property HasTrendSamples As Boolean
            Get
                ' Needs at least two points, because a single point has no segment and
                ' DrawSparkline divides by Count - 1.
                Return _sparklineSamples.Count >= 2
            End Get
        End Property

        ''' <summary>Sets all metric content fields in one step.</summary>
        Public Function SetMetric(title As String,
                                  valueText As String,
                                  Optional subtitle As String = Nothing,
                                  Optional trendText As String = Nothing,
                                  Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOMetricCard

            ' Assigns all five fields without equality checks, then always requests a refresh and
            ' a repaint. Omitted arguments pass Nothing or Info, so earlier subtitle, trend text
            ' and tone are reset. Samples, ShowTrend and IsCompact are left as they are.
            _title = DRAVOLIOMetricCardPolicy.NormalizeTitle(title)
            _valueText = DRAVOLIOMetricCardPolicy.NormalizeValueText(valueText)
            _subtitle = DRAVOLIOMetricCardPolicy.NormalizeSubtitle(subtitle)
            _trendText = DRAVOLIOMetricCardPolicy.NormalizeTrendText(trendText)
            _tone = DRAVOLIOMetricCardPolicy.NormalizeTone(tone)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMetricCard.SetMetric")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>Sets numeric metric data as formatted value text.</summary>
        Public Function SetMetricValue(value As Double, Optional suffix As String = Nothing) As DRAVOLIOMetricCard
            ' Goes through the ValueText property, so its normalization, no-op check and layout
            ' refresh all apply to the formatted text.
            ValueText = DRAVOLIOMetricCardPolicy.BuildFormattedValue(value, suffix)
            Return Me
        End Function

        ''' <summary>Sets sparkline samples.</summary>
        Public Function SetTrendSamples(samples As IEnumerable(Of Double)) As DRAVOLIOMetricCard
            ' Clears before adding, so each call replaces earlier samples rather than appending.
            ' It repaints even when the data is unchanged and requests no layout refresh, since
            ' samples never affect measured size.
            _sparklineSamples.Clear()
            _sparklineSamples.AddRange(DRAVOLIOMetricCardPolicy.NormalizeSparklineSamples(samples))
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>Clears sparkline samples.</summary>
        Public Function ClearTrendSamples() As DRAVOLIOMetricCard
            ' Returning early when the list is already empty avoids a needless repaint.
            If _sparklineSamples.Count = 0 Then Return Me
            _sparklineSamples.Clear()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>Wither-style title setter.</summary>
        Public Function WithTitle(value As String) As DRAVOLIOMetricCard
            ' Each With* method routes through its property, so normalization, no-op checks and
            ' refresh rules match direct assignment, and it returns the same instance for
            ' chaining.
            Me.Title = value
            Return Me
        End Function

        ''' <summary>Wither-style value setter.</summary>
        Public Function WithValueText(value As String) As DRAVOLIOMetricCard
            Me.ValueText = value
            Return Me
        End Function

        ''' <summary>Wither-style subtitle setter.</summary>
        Public Function WithSubtitle(value As String) As DRAVOLIOMetricCard
            Me.Subtitle = value
            Return Me
        End Function

        ''' <summary>Wither-style trend setter.</summary>
        Public Function WithTrend(value As String, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOMetricCard
            ' Also assigns Tone, so calling it without a tone resets the tone to Info.
            Me.TrendText = value
            Me.Tone = tone
            Return Me
        End Function

        ''' <summary>Wither-style tone setter.</summary>
        Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOMetricCard
            Me.Tone = value
            Return Me
        End Function

        ''' <summary>Wither-style trend visibility setter.</summary>
        Public Function WithTrendVisible(value As Boolean) As DRAVOLIOMetricCard
            Me.ShowTrend = value
            Return Me
        End Function

        ''' <summary>Wither-style compact setter.</summary>
        Public Function WithCompact(value As Boolean) As DRAVOLIOMetricCard
            Me.IsCompact = value
            Return Me
        End Function

        ''' <summary>Wither-style pre-resolution size setter.</summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOMetricCard
            ' The stored size intent is read both by MeasureIntrinsicSize and by the responsive
            ' layout resolver in Render.
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Runs a full measurement each call and keeps only the desired size; GetMinLayoutSize
        ''' repeats the same measurement for the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A missing layout context falls back to EnsureContext(Nothing) instead of failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The sizes do not depend on text content: preferred is 300 wide by 142 tall (102 when
            ' compact), and the minimum is 140 by 72.
            Dim desiredHeight As Single = If(_isCompact, 102.0F, 142.0F)
            Dim preferred As New SKSize(300.0F, desiredHeight)
            Dim min As New SKSize(140.0F, 72.0F)

            ' The maximum width is 620 with unbounded height, and a uniform 16-unit inset is
            ' passed on every side along with the fixed flags.
            Return DRAVOLIOSizeResolver.FromMeasured(preferred,
                                                min,
                                                New SKSize(620.0F, Single.PositiveInfinity),
                                                intent,
                                                resolvedContext,
                                                True,
                                                False,
                                                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Rendering is skipped silently when there is no canvas or theme context.
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Bounds are snapped using a sanitized DPI, and the size is checked again because
            ' snapping can shrink a barely valid rectangle to one pixel or less.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)

            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then
                Return
            End If

            ' The plan decides which parts appear and their pixel sizes. It combines the
            ' responsive profile (from theme, snapped bounds, size intent and the plan's
            ' thresholds) with compactness, trend visibility, trend text, subtitle and sample
            ' count.
            Dim plan As DRAVOLIOMetricCardLayoutPlan = DRAVOLIOMetricCardLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, snappedBounds, SizeIntent, DRAVOLIOMetricCardLayoutPlan.Thresholds),
                _isCompact,
                _showTrend,
                _trendText,
                _subtitle,
                _sparklineSamples.Count)
            ' The surface is painted first so every later element draws on top of it.
            _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The padded content rectangle is snapped again so text and shapes start on pixel
            ' boundaries.
            Dim contentRect As SKRect = PixelSnap.SnapRect(Inset(snappedBounds, plan.PaddingPx), dpi)
            _contentRect = contentRect
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
                Return
            End If

            ' Tone color and reading direction are resolved once and shared by all the drawing
            ' steps below.
            Dim toneColor As SKColor = DRAVOLIOMetricCardPolicy.ResolveToneColor(ctx, _tone)
            Dim isRtl As Boolean = DRAVOLIOMetricCardPolicy.ResolveRightToLeft()

            DrawAccentRail(canvas, contentRect, plan, toneColor, isRtl)
            DrawHeader(canvas, ctx, contentRect, plan, toneColor, isRtl)
            DrawBody(canvas, ctx, contentRect, plan, toneColor, isRtl)

            ' The sparkline is drawn last and occupies the bottom strip of the content rectangle.
            If plan.ShowSparkline Then
                DrawSparkline(canvas, contentRect, plan, toneColor)
            End If
        End Sub

        Private Sub DrawAccentRail(canvas As SKCanvas,
                                   content As SKRect,
                                   plan As DRAVOLIOMetricCardLayoutPlan,
                                   toneColor As SKColor,
                                   isRtl As Boolean)

            Dim railWidth As Single = plan.AccentRailWidthPx
            ' A width of zero or less means the plan turned the rail off.
            If railWidth <= 0.0F Then
                Return
            End If

            Dim railRect As SKRect
            ' In right-to-left mode the rail hugs the right edge, otherwise the left. Both are
            ' inset 2×DPI from top and bottom; for example, content from 20 to 120 at DPI 1.5
            ' gives a rail from 23 to 117.
            If isRtl Then
                railRect = New SKRect(content.Right - railWidth,
                                      content.Top + (2.0F * plan.Dpi),
                                      content.Right,
                                      content.Bottom - (2.0F * plan.Dpi))
            Else
                railRect = New SKRect(content.Left,
                                      content.Top + (2.0F * plan.Dpi),
                                      content.Left + railWidth,
                                      content.Bottom - (2.0F * plan.Dpi))
            End If

            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = toneColor.WithAlpha(CByte(218))
            }
                ' A corner radius of half the width gives the rail fully rounded ends.
                canvas.DrawRoundRect(railRect, railWidth * 0.5F, railWidth * 0.5F, fillPaint)
            End Using
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOMetricCardLayoutPlan,
                               toneColor As SKColor,
                               isRtl As Boolean)

            ' When the header is skipped, DrawBody still offsets the body by HeaderHeightPx, so
            ' that space stays reserved.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then
                Return
            End If

            Dim inset As Single = plan.TextInsetPx
            ' The header spans the content width minus the text inset on both sides, with the
            ' height set by the plan.
            Dim headerRect As New SKRect(content.Left + inset,
                                         content.Top,
                                         content.Right - inset,
                                         content.Top + plan.HeaderHeightPx)

            Dim titleRect As SKRect = headerRect

            ' The pill sits at the trailing edge, top-aligned, with its own height. The title
            ' rectangle is narrowed to stop 8×DPI short of the pill, mirrored in right-to-left
            ' mode.
            If plan.ShowTrendPill Then
                Dim trendWidth As Single = ResolveTrendPillWidth(plan)
                Dim pillRect As SKRect
                If isRtl Then
                    pillRect = New SKRect(headerRect.Left,
                                          headerRect.Top,
                                          headerRect.Left + trendWidth,
                                          headerRect.Top + plan.TrendPillHeightPx)
                    titleRect = New SKRect(pillRect.Right + (8.0F * plan.Dpi),
                                           headerRect.Top,
                                           headerRect.Right,
                                           headerRect.Bottom)
                Else
                    pillRect = New SKRect(headerRect.Right - trendWidth,
                                          headerRect.Top,
                                          headerRect.Right,
                                          headerRect.Top + plan.TrendPillHeightPx)
                    titleRect = New SKRect(headerRect.Left,
                                           headerRect.Top,
                                           pillRect.Left - (8.0F * plan.Dpi),
                                           headerRect.Bottom)
                End If

                ' The pill is painted before the title, and the two rectangles do not overlap.
                DrawTrendPill(canvas, ctx, pillRect, plan, toneColor)
            End If

            ' The title uses the Small style aligned to the reading direction. The trailing
            ' arguments are the same fixed values passed by every text call in this class.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleRect,
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOMetricCardPolicy.ResolveTitleColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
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
        ''' Estimates width from character count rather than measuring glyphs. It counts at least 2
        ''' characters at 6.6 units each (scaled by DPI and content scale) plus 22 units of padding.
        ''' The result is capped at 118×DPI×chrome scale, and the plan's minimum width is applied
        ''' after the cap, so the minimum wins if it is larger. For example, "+12.5%" at DPI 1 and
        ''' scale 1 gives 6×6.6+22 = 61.6.
        ''' </summary>
        Private Function ResolveTrendPillWidth(plan As DRAVOLIOMetricCardLayoutPlan) As Single
            Dim normalizedTrend As String = DRAVOLIOMetricCardPolicy.NormalizeTrendText(_trendText)
            Dim approxChars As Integer = Math.Max(2, normalizedTrend.Length)
            Dim textWidth As Single = (approxChars * 6.6F * plan.Dpi * plan.ResponsiveProfile.ContentScale) + (22.0F * plan.Dpi)
            Return Math.Max(plan.TrendPillMinWidthPx, Math.Min(textWidth, 118.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale))
        End Function

        Private Sub DrawTrendPill(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  rect As SKRect,
                                  plan As DRAVOLIOMetricCardLayoutPlan,
                                  toneColor As SKColor)

            Dim radius As Single = plan.TrendPillRadiusPx

            ' A faint tinted fill (alpha 32) gives the pill its background.
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = toneColor.WithAlpha(CByte(32))
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            ' The outline is at least one pixel wide and uses alpha 74, stronger than the fill.
            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = toneColor.WithAlpha(CByte(Math.Min(255, 74)))
            }
                ' The stroke rectangle is inset by half a device pixel so the outline stays inside
                ' the pill, and its radius is reduced to match, never below 1.
                canvas.DrawRoundRect(Inset(rect, 0.5F * plan.Dpi),
                                     Math.Max(1.0F, radius - (0.5F * plan.Dpi)),
                                     Math.Max(1.0F, radius - (0.5F * plan.Dpi)),
                                     strokePaint)
            End Using

            ' Trend text is centered in the pill after an 8×DPI inset on all sides, using the
            ' Micro style and a near-opaque tone color.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _trendText,
                Inset(rect, 8.0F * plan.Dpi),
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                toneColor.WithAlpha(CByte(230)),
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

        Private Sub DrawBody(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             content As SKRect,
                             plan As DRAVOLIOMetricCardLayoutPlan,
                             toneColor As SKColor,
                             isRtl As Boolean)

            Dim inset As Single = plan.TextInsetPx
            ' The body starts below the header height plus the gap. For example, top 16, header 20
            ' and gap 6 put the value at 42; a value height of 40 ends it at 82, and the subtitle
            ' begins 2×DPI lower.
            Dim bodyTop As Single = content.Top + plan.HeaderHeightPx + plan.BodyGapPx
            Dim valueRect As New SKRect(content.Left + inset,
                                        bodyTop,
                                        content.Right - inset,
                                        bodyTop + plan.ValueHeightPx)
            ' The subtitle rectangle is built even when the subtitle is hidden, because the accent
            ' marker is centered on its vertical midpoint.
            Dim subtitleRect As New SKRect(content.Left + inset,
                                           valueRect.Bottom + (2.0F * plan.Dpi),
                                           content.Right - inset,
                                           valueRect.Bottom + (2.0F * plan.Dpi) + plan.SubtitleHeightPx)

            Dim textAlign As TypographyTextPrimitives.TextAlign =
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

            ' The value uses the larger Title style and the same reading-direction alignment as
            ' the subtitle.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _valueText,
                valueRect,
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOMetricCardPolicy.ResolveValueColor(ctx),
                textAlign,
                False,
                New SKColor(),
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                New SKColor(),
                New SKColor())

            ' The plan decides subtitle visibility, for example when the subtitle is empty or
            ' space is tight.
            If plan.ShowSubtitle Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _subtitle,
                    subtitleRect,
                    plan.Dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOMetricCardPolicy.ResolveSubtitleColor(ctx),
                    textAlign,
                    False,
                    New SKColor(),
                    0.6F,
                    CByte(18),
                    CByte(0),
                    0.75F,
                    New SKColor(),
                    New SKColor())
            End If

            ' The marker is a small tinted circle, 8×DPI×chrome scale across, centered on the
            ' subtitle row at the trailing edge. The left-to-right position is built first and
            ' replaced in right-to-left mode.
            If plan.ShowAccentMarker Then
                Using markerPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = toneColor.WithAlpha(CByte(28))
                }
                    Dim markerSize As Single = 8.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale
                    Dim markerRect As New SKRect(content.Right - inset - markerSize,
                                                 subtitleRect.MidY - (markerSize * 0.5F),
                                                 content.Right - inset,
                                                 subtitleRect.MidY + (markerSize * 0.5F))

                    If isRtl Then
                        markerRect = New SKRect(content.Left + inset,
                                                subtitleRect.MidY - (markerSize * 0.5F),
                                                content.Left + inset + markerSize,
                                                subtitleRect.MidY + (markerSize * 0.5F))
                    End If

                    canvas.DrawOval(markerRect, markerPaint)
                End Using
            End If
        End Sub

        Private Sub DrawSparkline(canvas As SKCanvas,
                                  content As SKRect,
                                  plan As DRAVOLIOMetricCardLayoutPlan,
                                  toneColor As SKColor)

            ' Fewer than two samples would make the Count - 1 divisor zero, so the method returns
            ' instead.
            If _sparklineSamples.Count < 2 OrElse plan.SparklineHeightPx <= 0.0F Then
                Return
            End If

            Dim inset As Single = plan.TextInsetPx
            Dim sparklineHeight As Single = plan.SparklineHeightPx
            ' The chart shares the text's horizontal inset and is anchored to the bottom of the
            ' content rectangle.
            Dim chartRect As New SKRect(content.Left + inset,
                                        content.Bottom - sparklineHeight,
                                        content.Right - inset,
                                        content.Bottom)

            ' Charts narrower than 8 or shorter than 4 pixels are not worth drawing and are
            ' skipped.
            If chartRect.Width <= 8.0F OrElse chartRect.Height <= 4.0F Then
                Return
            End If

            ' The min and max scan is seeded with the first sample so it also works for
            ' all-negative data.
            Dim minValue As Double = _sparklineSamples(0)
            Dim maxValue As Double = _sparklineSamples(0)
            For Each item As Double In _sparklineSamples
                If item < minValue Then
                    minValue = item
                End If

                If item > maxValue Then
                    maxValue = item
                End If
            Next item
            ' The floor of 0.0001 keeps a flat series from dividing by zero; every point then
            ' normalizes to 0 and the line sits on the bottom edge.
            Dim range As Double = Math.Max(0.0001, maxValue - minValue)

            Using linePath As New SKPath(),
                  fillPath As New SKPath()

                For index As Integer = 0 To _sparklineSamples.Count - 1
                    ' Points are spaced evenly, with the first at Left and the last at Right; for
                    ' example, 5 samples in a width of 200 put index 2 at Left + 100. The y value
                    ' maps the minimum to the bottom and the maximum to the top, so samples 10 to
                    ' 30 place 20 at mid-height.
                    Dim x As Single = chartRect.Left + ((CSng(index) / CSng(_sparklineSamples.Count - 1)) * chartRect.Width)
                    Dim normalized As Single = CSng(((_sparklineSamples(index) - minValue) / range))
                    Dim y As Single = chartRect.Bottom - (normalized * chartRect.Height)

                    ' The fill path starts on the baseline under the first point, then traces the
                    ' same points as the line, so the closed shape is the area under the curve.
                    If index = 0 Then
                        linePath.MoveTo(x, y)
                        fillPath.MoveTo(x, chartRect.Bottom)
                        fillPath.LineTo(x, y)
                    Else
                        linePath.LineTo(x, y)
                        fillPath.LineTo(x, y)
                    End If
                Next index

                ' The last point's x already equals chartRect.Right, so this drops straight down
                ' to the baseline before closing.
                fillPath.LineTo(chartRect.Right, chartRect.Bottom)
                fillPath.Close()

                ' The faint fill is drawn before the stroke so the line sits on top of its own
                ' area.
                Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = toneColor.WithAlpha(CByte(22))
                }
                    canvas.DrawPath(fillPath, fillPaint)
                End Using

                Using linePaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.35F * plan.Dpi, 1.0F),
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .Color = toneColor.WithAlpha(CByte(190))
                }
                    canvas.DrawPath(linePath, linePaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shrinks all four sides by the same amount; an inset larger than half the width or height
        ''' produces an inverted rectangle, which Render checks for after padding.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx,
                              rect.Top + insetPx,
                              rect.Right - insetPx,
                              rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' The card is display-only and opts out of keyboard focus as well as pointer focus below.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the default manifest without looking at any of this card's current state.
        ''' </summary>
        Friend Function CreateMetricCardReadinessManifest() As DRAVOLIOMetricCardReadinessManifest
            Return DRAVOLIOMetricCardReadinessManifest.CreateDefault()
        End Function

    End Class

End Namespace
