' Draws a visible tooltip onto a Skia canvas in three passes: the pointer arrow, then the panel
' body, then the wrapped text, so the panel overlaps the arrow's base. Render asks the owning
' tooltip for its text, panel and text rectangles, opacity, placement, anchor and wrapped lines,
' and returns early when any of these is empty or invalid. The body is drawn by the
' surface-material gateway when that succeeds; otherwise a local gradient with two border strokes
' is used. Theme colors fall back to fixed defaults when they are missing or fully transparent,
' and every color is scaled by the current opacity. Two paints are reused across calls and
' released by Dispose.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' The fill and stroke paints are created once and changed on each draw. Shader, color and
    ''' stroke width are set right before each use, so no draw depends on settings left by an
    ''' earlier one.
    ''' </summary>
    Friend NotInheritable Class TooltipRenderer
        Implements IDisposable

#Region "Fields"

        Private ReadOnly _fillPaint As SKPaint
        Private ReadOnly _strokePaint As SKPaint
        ''' <summary>
        ''' Once this is set, Render draws nothing and a second Dispose returns at once.
        ''' </summary>
        Private _disposed As Boolean

#End Region

#Region "Construction"

        Public Sub New()
            _fillPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }

            _strokePaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round
            }
        End Sub

#End Region

#Region "Render"

        ''' <summary>
        ''' The checks run from cheapest to most costly, so a hidden, empty or fully faded tooltip
        ''' never reaches theme lookup or path building.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                      ctx As DRAVOLIOThemeContext,
                      dpi As Single,
                      owner As DRAVOLIOTooltip)

            If _disposed Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Exit Sub
            If Not owner.Visible OrElse Not owner.HasVisibleTooltip Then Exit Sub

            ' The sanitized DPI is what reaches the radius policy, the surface gateway and text
            ' wrapping.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim tooltipText As String = owner.GetVisibleTooltipText()
            If String.IsNullOrWhiteSpace(tooltipText) Then Exit Sub

            Dim panelRect As SKRect = owner.GetVisiblePanelRectPx(ctx)
            ' A rectangle one pixel or less in either direction counts as nothing to draw, and the
            ' same rule is applied to the text rectangle below.
            If panelRect.IsEmpty OrElse panelRect.Width <= 1 OrElse panelRect.Height <= 1 Then Exit Sub

            Dim textRect As SKRect = owner.GetVisibleTextRectPx(ctx)
            If textRect.IsEmpty OrElse textRect.Width <= 1 OrElse textRect.Height <= 1 Then Exit Sub

            ' Opacity is bounded to 0–1, with NaN or infinity read as 0. Any value at or below
            ' 0.001 skips drawing entirely.
            Dim opacity As Single = Clamp01(owner.GetVisibleOpacity())
            If opacity <= 0.001F Then Exit Sub

            ' Only the panel is snapped to half pixels. The text rectangle and the arrow anchor
            ' keep their raw positions, while the arrow base follows the snapped panel edge.
            panelRect = PixelSnap.SnapRectHalf(panelRect)

            Dim radius As Single = PixelSnap.SafeRadius(DRAVOLIOTooltipVisualPolicy.ResolvePanelRadiusPx(panelRect, dpi))
            Dim tooltipTheme As IMASTooltipTheme = ctx.TooltipTheme
            Dim surface As DRAVOLIOTooltipSurfaceTheme = If(tooltipTheme Is Nothing, Nothing, tooltipTheme.Surface)

            ' Without theme values, the arrow borrows the panel's bottom color and outer border
            ' color, so it blends into the panel's lower edge and outline.
            Dim surfaceTop As SKColor = ResolveSurfaceTop(surface)
            Dim surfaceBottom As SKColor = ResolveSurfaceBottom(surface)
            Dim borderOuter As SKColor = ResolveBorderOuter(surface)
            Dim borderInner As SKColor = ResolveBorderInner(surface)
            Dim arrowFill As SKColor = ResolveArrowFill(surface, surfaceBottom)
            Dim arrowStroke As SKColor = ResolveArrowStroke(surface, borderOuter)

            ' The arrow goes first so the panel drawn next lies over the arrow's base, which
            ' starts half a pixel inside the panel edge.
            DrawArrow(canvas,
                  ctx,
                  owner,
                  panelRect,
                  opacity,
                  arrowFill,
                  arrowStroke)

            ' The gateway gets the first chance to draw the body with the owner's material at
            ' frame level 3. The local gradient panel is drawn only when the gateway returns
            ' False.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingTooltipSurface(canvas,
                                                                            ctx,
                                                                            panelRect,
                                                                            owner.SurfaceMaterial,
                                                                            dpi,
                                                                            radius,
                                                                            opacity,
                                                                            4,
                                                                            3,
                                                                            DRAVOLIOSurfaceFrameStrength.Level3) Then
                DrawPanel(canvas,
                      panelRect,
                      radius,
                      opacity,
                      surfaceTop,
                      surfaceBottom,
                      borderOuter,
                      borderInner)
            End If

            DrawWrappedText(canvas,
                            ctx,
                            dpi,
                            owner,
                            tooltipTheme,
                            textRect,
                            opacity)
        End Sub

        ''' <summary>
        ''' Fallback body: a vertical gradient fill, a one-pixel outer border and a fainter inner
        ''' border, all scaled by opacity.
        ''' </summary>
        Private Sub DrawPanel(canvas As SKCanvas,
                              panelRect As SKRect,
                              radius As Single,
                              opacity As Single,
                              topColor As SKColor,
                              bottomColor As SKColor,
                              outerBorder As SKColor,
                              innerBorder As SKColor)

            If canvas Is Nothing Then Exit Sub

            ' The gradient runs from top color to bottom color along the panel's height. The paint
            ' color is set to opaque white so that a color left over from an earlier draw does not
            ' change the shader's alpha.
            Using gradient As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(panelRect.Left, panelRect.Top),
                New SKPoint(panelRect.Left, panelRect.Bottom),
                {ScaleAlpha(topColor, opacity), ScaleAlpha(bottomColor, opacity)},
                Nothing,
                SKShaderTileMode.Clamp)

                _fillPaint.Shader = gradient
                _fillPaint.Color = SKColors.White
                canvas.DrawRoundRect(panelRect, radius, radius, _fillPaint)
                ' The shader is cleared before the Using block disposes it, so the shared paint
                ' never keeps a disposed shader.
                _fillPaint.Shader = Nothing
            End Using

            _strokePaint.StrokeWidth = 1.0F
            _strokePaint.Color = ScaleAlpha(outerBorder, opacity)
            canvas.DrawRoundRect(panelRect, radius, radius, _strokePaint)

            ' The inner border sits one pixel inside, with the radius reduced by one (never below
            ' 1) and the alpha at 65% of opacity. Panels two pixels or less across skip it.
            Dim innerRect As SKRect = panelRect
            innerRect.Inflate(-1.0F, -1.0F)
            If innerRect.Width > 1.0F AndAlso innerRect.Height > 1.0F Then
                _strokePaint.StrokeWidth = 1.0F
                _strokePaint.Color = ScaleAlpha(innerBorder, opacity * 0.65F)
                canvas.DrawRoundRect(innerRect, Math.Max(1.0F, radius - 1.0F), Math.Max(1.0F, radius - 1.0F), _strokePaint)
            End If
        End Sub

        Private Sub DrawArrow(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              owner As DRAVOLIOTooltip,
                              panelRect As SKRect,
                              opacity As Single,
                              arrowFill As SKColor,
                              arrowStroke As SKColor)

            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If owner Is Nothing Then Exit Sub

            Dim placement As DRAVOLIOTooltip.TooltipPlacement = owner.GetVisiblePlacement()
            Dim anchorPx As SKPoint = owner.GetVisibleAnchorPx(ctx)

            ' The owner supplies the half-base, and the depth is 90% of it, at least 4 px. For
            ' example, a half-base of 7 gives a depth of 6.3, and a half-base of 3 gives a depth
            ' of 4.
            Dim arrowHalfBase As Single = owner.GetArrowSizePx(ctx)
            Dim arrowDepth As Single = Math.Max(4.0F, arrowHalfBase * 0.9F)

            Using path As SKPath = BuildArrowPath(placement, panelRect, anchorPx, arrowHalfBase, arrowDepth)
                If path Is Nothing Then Exit Sub

                _fillPaint.Shader = Nothing
                _fillPaint.Color = ScaleAlpha(arrowFill, opacity)
                _strokePaint.Color = ScaleAlpha(arrowStroke, opacity)
                _strokePaint.StrokeWidth = 1.0F

                canvas.DrawPath(path, _fillPaint)
                canvas.DrawPath(path, _strokePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Builds a closed wedge from two quadratic curves that meet at the tip. Both curves share
        ''' a control point on the center line at 55% of the depth, which bends the sides. The base
        ''' lies half a pixel inside the panel edge that faces the anchor. Top places the arrow
        ''' under the panel pointing down, Bottom above it pointing up, Right on the left edge
        ''' pointing left, and any other value on the right edge pointing right.
        ''' </summary>
        Private Shared Function BuildArrowPath(placement As DRAVOLIOTooltip.TooltipPlacement,
                                       panelRect As SKRect,
                                       anchorPx As SKPoint,
                                       arrowHalfBase As Single,
                                       arrowDepth As Single) As SKPath

            Dim path As New SKPath()

            Select Case placement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    Dim y As Single = panelRect.Bottom - 0.5F
                    ' The center follows the anchor but stays 12 px inside the panel ends: with a
                    ' panel spanning 100–200 and an anchor at X 90, the center is 112. On a panel
                    ' narrower than 24 px the bounds cross, and Clamp returns the lower bound for
                    ' anchors left of it and the upper bound for all others.
                    Dim x As Single = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(x - arrowHalfBase, y)
                    path.QuadTo(x, y + (arrowDepth * 0.55F), x, y + arrowDepth)
                    path.QuadTo(x, y + (arrowDepth * 0.55F), x + arrowHalfBase, y)
                    path.Close()

                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Dim y As Single = panelRect.Top + 0.5F
                    Dim x As Single = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(x - arrowHalfBase, y)
                    path.QuadTo(x, y - (arrowDepth * 0.55F), x, y - arrowDepth)
                    path.QuadTo(x, y - (arrowDepth * 0.55F), x + arrowHalfBase, y)
                    path.Close()

                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    Dim x As Single = panelRect.Left + 0.5F
                    Dim y As Single = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(x, y - arrowHalfBase)
                    path.QuadTo(x - (arrowDepth * 0.55F), y, x - arrowDepth, y)
                    path.QuadTo(x - (arrowDepth * 0.55F), y, x, y + arrowHalfBase)
                    path.Close()

                Case Else
                    Dim x As Single = panelRect.Right - 0.5F
                    Dim y As Single = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(x, y - arrowHalfBase)
                    path.QuadTo(x + (arrowDepth * 0.55F), y, x + arrowDepth, y)
                    path.QuadTo(x + (arrowDepth * 0.55F), y, x, y + arrowHalfBase)
                    path.Close()
            End Select

            Return path
        End Function

        ''' <summary>
        ''' Draws the owner's pre-wrapped lines in the theme's Small text style, colored by the
        ''' policy's text color with alpha scaled by opacity.
        ''' </summary>
        Private Sub DrawWrappedText(canvas As SKCanvas,
                                    ctx As DRAVOLIOThemeContext,
                                    dpi As Single,
                                    owner As DRAVOLIOTooltip,
                                    tooltipTheme As IMASTooltipTheme,
                                    textRect As SKRect,
                                    opacity As Single)

            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If owner Is Nothing Then Exit Sub
            If ctx.Typography Is Nothing Then Exit Sub

            Dim lines As List(Of String) = owner.GetVisibleWrappedLines(ctx, dpi)
            If lines Is Nothing OrElse lines.Count = 0 Then Exit Sub

            Dim lineHeight As Single = owner.GetVisibleLineHeightPx(ctx)
            If lineHeight <= 0.0F Then Exit Sub

            Dim textColor As SKColor = DRAVOLIOTooltipVisualPolicy.ResolveTextColor(tooltipTheme)
            textColor = ScaleAlpha(textColor, opacity)

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, textColor)
            If paint Is Nothing Then Exit Sub

            ' Skia's ascent is negative, so subtracting it moves the first baseline down until the
            ' glyph tops align with textRect.Top.
            Dim y As Single = textRect.Top - paint.FontMetrics.Ascent
            ' Direction is decided once for the whole block. When any line is right-to-left, every
            ' line is right-aligned by its shaped width.
            Dim isRtl As Boolean = DRAVOLIOTooltipVisualPolicy.ResolveTextIsRtl(lines)

            For i As Integer = 0 To lines.Count - 1
                Dim line As String = lines(i)
                ' Empty lines draw nothing but still move y down, so blank lines in the wrapped
                ' text keep their vertical space.
                If line.Length > 0 Then
                    Dim x As Single = textRect.Left
                    If isRtl Then
                        x = textRect.Right - DRAVOLIOShapedText.MeasureWidth(line, paint)
                    End If

                    DRAVOLIOShapedText.Draw(canvas, line, x, y, paint)
                End If

                y += lineHeight
                ' The next line is drawn only if its top lies above textRect.Bottom; it may still
                ' extend below it, and no clip is applied here.
                If y + paint.FontMetrics.Ascent >= textRect.Bottom Then
                    Exit For
                End If
            Next
        End Sub

#End Region

#Region "Resolve"

        ''' <summary>
        ''' Each resolver below takes a theme value only when its alpha is above zero, so a fully
        ''' transparent entry counts as unset and the default applies.
        ''' </summary>
        Private Shared Function ResolveSurfaceTop(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing Then
                If surface.SurfaceTop.Alpha > 0 Then
                    Return surface.SurfaceTop
                End If
            End If

            Return New SKColor(38, 38, 42, 242)
        End Function

        ''' <summary>
        ''' The bottom color tries SurfaceBot first, then SurfaceMid, then a fixed dark color.
        ''' </summary>
        Private Shared Function ResolveSurfaceBottom(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing Then
                If surface.SurfaceBot.Alpha > 0 Then
                    Return surface.SurfaceBot
                End If
            End If

            If surface IsNot Nothing Then
                If surface.SurfaceMid.Alpha > 0 Then
                    Return surface.SurfaceMid
                End If
            End If

            Return New SKColor(22, 22, 26, 246)
        End Function

        Private Shared Function ResolveBorderOuter(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing Then
                If surface.BorderOuter.Alpha > 0 Then
                    Return surface.BorderOuter
                End If
            End If

            Return New SKColor(255, 255, 255, 48)
        End Function

        Private Shared Function ResolveBorderInner(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing Then
                If surface.BorderInner.Alpha > 0 Then
                    Return surface.BorderInner
                End If
            End If

            Return New SKColor(255, 255, 255, 22)
        End Function

        ''' <summary>
        ''' The arrow resolvers take the caller's fallback rather than a constant, so an unthemed
        ''' arrow follows the panel colors already resolved.
        ''' </summary>
        Private Shared Function ResolveArrowFill(surface As DRAVOLIOTooltipSurfaceTheme, fallback As SKColor) As SKColor
            If surface IsNot Nothing Then
                If surface.ArrowFill.Alpha > 0 Then
                    Return surface.ArrowFill
                End If
            End If

            Return fallback
        End Function

        Private Shared Function ResolveArrowStroke(surface As DRAVOLIOTooltipSurfaceTheme, fallback As SKColor) As SKColor
            If surface IsNot Nothing Then
                If surface.ArrowStroke.Alpha > 0 Then
                    Return surface.ArrowStroke
                End If
            End If

            Return fallback
        End Function

        ''' <summary>
        ''' Follows the same alpha rule as the policy's text color, but its default is white at
        ''' alpha 245 instead of opaque near-white.
        ''' </summary>
        Private Shared Function ResolveTextColor(tooltipTheme As IMASTooltipTheme) As SKColor
            If tooltipTheme IsNot Nothing AndAlso tooltipTheme.Text IsNot Nothing Then
                If tooltipTheme.Text.Text.Alpha > 0 Then
                    Return tooltipTheme.Text.Text
                End If
            End If

            Return New SKColor(255, 255, 255, 245)
        End Function

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Multiplies alpha by the clamped factor. CInt rounds to the nearest value with halves
        ''' going to even, so alpha 242 at 0.5 gives 121 and alpha 245 at 0.5 gives 122.
        ''' </summary>
        Private Shared Function ScaleAlpha(c As SKColor, factor As Single) As SKColor
            factor = Clamp01(factor)
            Dim a As Integer = CInt(c.Alpha * factor)
            a = Math.Max(0, Math.Min(255, a))
            Return c.WithAlpha(CByte(a))
        End Function

        ''' <summary>
        ''' NaN and infinities become 0 so they cannot carry into the alpha math.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' There is no NaN handling here: a NaN value fails both tests and is returned unchanged.
        ''' </summary>
        Private Shared Function Clamp(v As Single, minV As Single, maxV As Single) As Single
            If v < minV Then Return minV
            If v > maxV Then Return maxV
            Return v
        End Function

#End Region

#Region "Dispose"

        ''' <summary>
        ''' The flag is set before the paints are released, so a repeated Dispose or a later Render
        ''' does nothing. Each paint is released in its own Try, so a failure on the first still
        ''' lets the second be disposed, and each exception goes to the silencer with its own label.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try
                _fillPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "TooltipRenderer.Dispose.FillPaint",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Tooltip\TooltipRenderer.vb",
                    445)
            End Try

            Try
                _strokePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "TooltipRenderer.Dispose.StrokePaint",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Tooltip\TooltipRenderer.vb",
                    453)
            End Try
        End Sub

#End Region

    End Class

End Namespace
