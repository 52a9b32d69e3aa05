' Draws a color picker onto a SkiaSharp canvas: an acrylic surface, a hue ring, a saturation/value
' disc inside the ring, two colored slot arcs with curved labels, and optionally an apply toggle
' with a caption. Render is the single entry point. It checks its inputs, reads the theme and dpi
' from the theme context, and calls the draw helpers in painting order so later layers cover
' earlier ones. Geometry comes from the precomputed layout, while the state supplies hue,
' saturation, value, slot colors and hover, pressed and selected flags. Every helper reuses a few
' long-lived SKPaint objects and one SKPath, resetting the properties it needs through the Prepare
' methods first. Dispose releases them once, and after that Render draws nothing.
Imports SkiaSharp
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Components
Friend NotInheritable Class DRAVOLIOColorPickerRenderer
    Implements IDisposable

    ''' <summary>
    ''' Resolved once for the whole type and handed to the embedded toggle painter, separate from
    ''' the picker contract that Render receives.
    ''' </summary>
    Private Shared ReadOnly _toggleContract As DRAVOLIOResolvedComponentContract =
         DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))

    ''' <summary>
    ''' The seven stops run red, yellow, green, cyan, blue, magenta and back to red, so the sweep
    ''' gradient closes without a seam where the angle wraps from 360 to 0.
    ''' </summary>
    Private Shared ReadOnly HueGradientColors As SKColor() = New SKColor() {
        SKColors.Red,
        SKColors.Yellow,
        SKColors.Lime,
        SKColors.Cyan,
        SKColors.Blue,
        SKColors.Magenta,
        SKColors.Red
    }
    ''' <summary>
    ''' Each position pairs with the color at the same index and they step by roughly one sixth,
    ''' which puts neighboring hues 60 degrees apart; both arrays must keep the same length.
    ''' </summary>
    Private Shared ReadOnly HueGradientPositions As Single() = New Single() {0.0F, 0.166F, 0.333F, 0.5F, 0.666F, 0.833F, 1.0F}

    ''' <summary>
    ''' _surface paints the acrylic background in Render and _toggle draws the apply switch.
    ''' </summary>
    Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
    Private ReadOnly _toggle As New ToggleSwitchPainter()

    ''' <summary>
    ''' Reused as the circular clip for the SV disc; it is reset before and after each use so no
    ''' stale contour carries into the next frame.
    ''' </summary>
    Private ReadOnly _clipPath As New SKPath()
    ''' <summary>
    ''' The shared paints are changed by every draw helper, so each helper must set every property
    ''' it relies on instead of assuming the values set here; _fillPaint serves solid fills and
    ''' _fxPaint serves gradient fills.
    ''' </summary>
    Private ReadOnly _fillPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }
    Private ReadOnly _fxPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }
    Private ReadOnly _strokePaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke
    }
    ''' <summary>
    ''' The label routines switch this paint to centered alignment and set it back to Left
    ''' afterwards, so the alignment set here stays its resting state.
    ''' </summary>
    Private ReadOnly _textPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Typeface = SKTypeface.Default,
        .TextAlign = SKTextAlign.Left
    }
    Private ReadOnly _markerPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True
    }

    ''' <summary>
    ''' Set by Dispose; once true, Render returns at once so the released paints are never touched.
    ''' </summary>
    Private _disposed As Boolean

    Public Sub New()
    End Sub

    Private Sub DrawStroke(canvas As SKCanvas, r As SKRect, radius As Single, color As SKColor, dpi As Single)
        If canvas Is Nothing Then Return
        If color.Alpha = 0 Then Return
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
        PrepareStrokePaint(color, Math.Max(1.0F, dpi))
        canvas.DrawRoundRect(r, radius, radius, _strokePaint)
    End Sub

    Private Sub DrawDisabledWash(canvas As SKCanvas, theme As IMASColorPickerTheme, r As SKRect, radius As Single)
        If canvas Is Nothing OrElse theme Is Nothing Then Return
        If theme.Surface.DisabledWash.Alpha = 0 Then Return
        PrepareFillPaint(theme.Surface.DisabledWash)
        canvas.DrawRoundRect(r, radius, radius, _fillPaint)
    End Sub

    Private Sub DrawCircularDisabledWash(canvas As SKCanvas, theme As IMASColorPickerTheme, center As SKPoint, radius As Single)
        If canvas Is Nothing OrElse theme Is Nothing OrElse radius <= 0.0F Then Return
        If theme.Surface.DisabledWash.Alpha = 0 Then Return

        PrepareFillPaint(theme.Surface.DisabledWash)
        canvas.DrawCircle(center, radius, _fillPaint)
    End Sub

    ''' <summary>
    ''' Returns pt unchanged when it lies inside the circle, and otherwise moves it along the ray
    ''' from the center onto the rim. Example: center (50,50), radius 45 and pt (100,0) give dx 50,
    ''' dy -50, a distance of about 70.7, a scale of about 0.636 and a result of about (81.8, 18.2).
    ''' A non-positive radius collapses to the center.
    ''' </summary>
    Private Shared Function ClampPointToCircle(pt As SKPoint, center As SKPoint, radius As Single) As SKPoint
        If radius <= 0.0F Then Return center

        Dim dx As Single = pt.X - center.X
        Dim dy As Single = pt.Y - center.Y
        Dim dist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

        ' The tiny-distance test keeps the division below from running on a near-zero length.
        If dist <= radius OrElse dist <= 0.001F Then Return pt

        Dim scale As Single = radius / dist
        Return New SKPoint(center.X + dx * scale, center.Y + dy * scale)
    End Function

    ''' <summary>
    ''' Draws the hue ring as one wide stroke along its center line: first a pale halo, then the
    ''' sweep-gradient ring, thin edge lines and a marker at the active hue, with a wash on top when
    ''' disabled. The ring's outer edge sits on the radius of the snapped HueRect.
    ''' </summary>
    Private Sub DrawHueWheel(canvas As SKCanvas,
                             ctx As Theming.DRAVOLIOThemeContext,
                             layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                             state As DRAVOLIOColorPickerState,
                             dpi As Single,
                             enabled As Boolean,
                             theme As IMASColorPickerTheme,
                             contract As DRAVOLIOResolvedComponentContract)

        ' A missing contract is treated as a caller error and throws, while missing drawing inputs
        ' only skip the wheel.
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If canvas Is Nothing OrElse state Is Nothing OrElse theme Is Nothing Then Return
        ' A rect of two pixels or less would give a zero or negative ring radius, so nothing is
        ' drawn.
        If layout.HueRect.Width <= 2.0F OrElse layout.HueRect.Height <= 2.0F Then Return

        ' The returned scope is not kept, and the call runs before any pixel of the wheel is
        ' drawn.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
        "DRAVOLIOColorPickerRenderer",
        contract,
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Border).RequireAnyLayer(
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Border
        )

        Dim hueBounds As SKRect = PixelSnap.SnapRectHalf(layout.HueRect)
        Dim center As New SKPoint(hueBounds.MidX, hueBounds.MidY)
        Dim radius As Single = Math.Min(hueBounds.Width, hueBounds.Height) * 0.5F
        ' For a positive dpi this is always 24 * dpi; at dpi 1.5 the ring is 36 pixels wide.
        Dim ringWidth As Single = Math.Max(10.0F * dpi, 24.0F * dpi)
        Dim centerRadius As Single = radius - (ringWidth * 0.5F)

        ' The halo is 4 * dpi wider than the ring on the same center line, so it shows 2 * dpi
        ' beyond both edges and the ring drawn next covers the rest.
        PrepareStrokePaint(SKColors.White.WithAlpha(98), ringWidth + (4.0F * dpi))
        _strokePaint.StrokeCap = SKStrokeCap.Butt
        canvas.DrawCircle(center, centerRadius, _strokePaint)

        ' Skia's sweep gradient starts at the positive X axis and runs clockwise on screen, the
        ' same angle convention the marker uses below, so the marker lands on its own hue.
        Using hueShader = SKShader.CreateSweepGradient(center, HueGradientColors, HueGradientPositions)
            _strokePaint.Shader = hueShader
            _strokePaint.ImageFilter = Nothing
            _strokePaint.BlendMode = SKBlendMode.SrcOver
            _strokePaint.Style = SKPaintStyle.Stroke
            _strokePaint.StrokeCap = SKStrokeCap.Butt
            _strokePaint.StrokeJoin = SKStrokeJoin.Round
            _strokePaint.StrokeWidth = ringWidth
            _strokePaint.Color = SKColors.White
            _strokePaint.IsDither = True
            canvas.DrawCircle(center, centerRadius, _strokePaint)
            ' The shader is detached before Using disposes it, so the shared paint never holds a
            ' disposed shader.
            _strokePaint.Shader = Nothing
        End Using

        PrepareStrokePaint(theme.GradientSurface.WhiteStroke.WithAlpha(58), Math.Max(1.0F, dpi))
        ' A one-pixel line drawn half a pixel inside the radius hugs the ring's outer edge.
        canvas.DrawCircle(center, radius - (0.5F * dpi), _strokePaint)

        PrepareStrokePaint(SKColors.Black.WithAlpha(36), Math.Max(1.0F, dpi))
        ' Sits one dpi unit inside the ring's inner edge: in the example above, 90 - 24 - 1 gives
        ' 65, just under the inner boundary at 66. Max keeps the radius at least 1 for tiny
        ' wheels.
        canvas.DrawCircle(center, Math.Max(1.0F, radius - ringWidth - (1.0F * dpi)), _strokePaint)

        ' ActiveHue is in degrees. Converting it to radians and placing the marker on the
        ' center-line radius puts it in the middle of the ring; hue 90 lands straight below the
        ' center because Y grows downward.
        Dim markerRadians As Single = state.ActiveHue * (CSng(Math.PI) / 180.0F)
        Dim markerPt As New SKPoint(
        center.X + CSng(Math.Cos(markerRadians)) * centerRadius,
        center.Y + CSng(Math.Sin(markerRadians)) * centerRadius
        )
        ' The marker shows the pure hue at full saturation and value, whatever SV point is chosen.
        Dim markerColor As SKColor = ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)
        DrawHueMarker(canvas, theme, markerPt, ringWidth, markerColor, dpi)

        ' Drawn last here so it dims the ring and marker; the SV disc painted afterwards adds its
        ' own wash.
        If Not enabled Then
            DrawCircularDisabledWash(canvas, theme, center, radius)
        End If
    End Sub

    ''' <summary>
    ''' Draws two rings of equal radius, a wider dark stroke under a narrower light one, which
    ''' leaves a light ring with dark edges that shows on both bright and dark parts of the disc. At
    ''' dpi 1 the radius is 5, the light stroke 1.7 and the dark stroke 3.0.
    ''' </summary>
    Private Sub DrawSVMarker(canvas As SKCanvas,
                             theme As IMASColorPickerTheme,
                             pt As SKPoint,
                             dpi As Single)

        Dim outerRadius As Single = Math.Max(4.3F * dpi, 5.0F * dpi)
        Dim coreStroke As Single = Math.Max(1.3F, 1.7F * dpi)

        PrepareStrokePaint(theme.Marker.SVBlackStroke, coreStroke + 1.3F)
        canvas.DrawCircle(pt, outerRadius, _strokePaint)

        PrepareStrokePaint(theme.Marker.SVWhiteStroke, coreStroke)
        canvas.DrawCircle(pt, outerRadius, _strokePaint)
    End Sub

    ''' <summary>
    ''' Layers a faint hue glow a little larger than the marker and a nearly opaque hue fill a
    ''' little smaller, then dark and light rings at the marker radius. The radius is the larger of
    ''' 4.3 * dpi and 44% of barHeight, so with the 24-pixel ring at dpi 1 it is about 10.6.
    ''' </summary>
    Private Sub DrawHueMarker(canvas As SKCanvas,
                              theme As IMASColorPickerTheme,
                              pt As SKPoint,
                              barHeight As Single,
                              hueColor As SKColor,
                              dpi As Single)

        Dim outerRadius As Single = Math.Max(4.3F * dpi, barHeight * 0.44F)

        PrepareFillPaint(hueColor.WithAlpha(52))
        canvas.DrawCircle(pt, outerRadius + (1.25F * dpi), _fillPaint)

        PrepareFillPaint(hueColor.WithAlpha(245))
        canvas.DrawCircle(pt, Math.Max(1.0F, outerRadius - (1.1F * dpi)), _fillPaint)

        PrepareStrokePaint(theme.Marker.HueBlackStroke, Math.Max(1.8F, 1.55F * dpi))
        canvas.DrawCircle(pt, outerRadius, _strokePaint)

        PrepareStrokePaint(theme.Marker.HueWhiteStroke, Math.Max(1.1F, 0.95F * dpi))
        canvas.DrawCircle(pt, outerRadius, _strokePaint)
    End Sub

    ''' <summary>
    ''' Puts the shared fill paint back into a plain solid-color state, clearing any shader or
    ''' filter a previous draw left on it.
    ''' </summary>
    Private Sub PrepareFillPaint(color As SKColor)
        _fillPaint.Shader = Nothing
        _fillPaint.ImageFilter = Nothing
        _fillPaint.BlendMode = SKBlendMode.SrcOver
        _fillPaint.Style = SKPaintStyle.Fill
        _fillPaint.StrokeWidth = 0.0F
        _fillPaint.Color = color
        _fillPaint.Typeface = Nothing
    End Sub

    ''' <summary>
    ''' The paint color is opaque white because Skia scales a shader's output by the paint's alpha,
    ''' and any lower alpha would fade the gradient.
    ''' </summary>
    Private Sub PrepareShaderPaint(shader As SKShader)
        _fxPaint.Shader = shader
        _fxPaint.ImageFilter = Nothing
        _fxPaint.BlendMode = SKBlendMode.SrcOver
        _fxPaint.Style = SKPaintStyle.Fill
        _fxPaint.StrokeWidth = 0.0F
        _fxPaint.Color = SKColors.White
        _fxPaint.Typeface = Nothing
    End Sub

    ''' <summary>
    ''' Must follow each shader draw, inside the shader's Using block, so _fxPaint does not keep a
    ''' reference to a disposed shader.
    ''' </summary>
    Private Sub ClearShaderPaint()
        _fxPaint.Shader = Nothing
        _fxPaint.ImageFilter = Nothing
    End Sub

    ''' <summary>
    ''' Resets the cap to Butt and the join to Miter on every call, so a helper that wants round
    ''' ends must set them after calling this, not before.
    ''' </summary>
    Private Sub PrepareStrokePaint(color As SKColor, strokeWidth As Single)
        _strokePaint.Shader = Nothing
        _strokePaint.ImageFilter = Nothing
        _strokePaint.BlendMode = SKBlendMode.SrcOver
        _strokePaint.Style = SKPaintStyle.Stroke
        _strokePaint.StrokeWidth = strokeWidth
        _strokePaint.StrokeCap = SKStrokeCap.Butt
        _strokePaint.StrokeJoin = SKStrokeJoin.Miter
        _strokePaint.Color = color
        _strokePaint.Typeface = Nothing
    End Sub

    ''' <summary>
    ''' Paints one frame: the surface, hue wheel, SV disc, role arcs with labels and optionally the
    ''' apply toggle, in that order, so each later layer covers the earlier ones. A missing canvas,
    ''' context, state or theme, an invalid layout or a disposed renderer quietly skips the frame;
    ''' only a missing contract throws.
    ''' </summary>
    Friend Sub Render(canvas As SKCanvas,
                      ctx As Theming.DRAVOLIOThemeContext,
                      boundsPx As SKRect,
                      layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                      state As DRAVOLIOColorPickerState,
                      enabled As Boolean,
                      contract As DRAVOLIOResolvedComponentContract)

        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If state Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If Not layout.IsValid Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
        "DRAVOLIOColorPickerRenderer",
        contract,
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Text,
        DRAVOLIORenderLayer.Border,
        DRAVOLIORenderLayer.Hover,
        DRAVOLIORenderLayer.Pressed).RequireAnyLayer(
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Text,
        DRAVOLIORenderLayer.Border,
        DRAVOLIORenderLayer.Hover,
        DRAVOLIORenderLayer.Pressed)

        Dim theme As IMASColorPickerTheme = ctx.ColorPickerTheme
        If theme Is Nothing Then Return

        ' All sizes below are dpi-scaled pixels, so dpi is read once here and passed to every
        ' helper.
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

        _surface.DrawAcrylicSurface(canvas, ctx, layout.SurfaceRect, dpi, contract)
        DrawHueWheel(canvas, ctx, layout, state, dpi, enabled, theme, contract)
        DrawSVDisc(canvas, ctx, layout, state, dpi, enabled, theme, contract)
        DrawRoleArcsAndLabels(canvas, ctx, theme, layout, state, dpi, enabled, contract)

        ' The toggle is drawn only when the state asks for it and the layout has room for it.
        If state.ShowApplyColorOption AndAlso Not layout.ApplyColorRect.IsEmpty Then
            DrawApplyPreviewToggle(canvas, ctx, theme, layout, state, dpi, enabled)
        End If
    End Sub

    ''' <summary>
    ''' Builds the saturation/value disc. It clips to a circle, fills it with the pure hue, then
    ''' layers a left-to-right white fade for saturation, a top-to-bottom black fade for value and
    ''' two themed depth gradients. The rings and the marker are drawn after the clip is removed.
    ''' </summary>
    Private Sub DrawSVDisc(canvas As SKCanvas,
                           ctx As Theming.DRAVOLIOThemeContext,
                           layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                           state As DRAVOLIOColorPickerState,
                           dpi As Single,
                           enabled As Boolean,
                           theme As IMASColorPickerTheme,
                           contract As DRAVOLIOResolvedComponentContract)

        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If canvas Is Nothing OrElse state Is Nothing OrElse theme Is Nothing Then Return
        If layout.SVRect.Width <= 2.0F OrElse layout.SVRect.Height <= 2.0F Then Return
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
            "DRAVOLIOColorPickerRenderer",
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Border)
        Dim svBounds As SKRect = PixelSnap.SnapRectHalf(layout.SVRect)
        Dim center As New SKPoint(svBounds.MidX, svBounds.MidY)
        Dim radius As Single = Math.Min(svBounds.Width, svBounds.Height) * 0.5F
        Dim hueColor As SKColor = ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)

        ' Saving first lets the Finally block restore the exact earlier state, so the clip is
        ' undone even if a shader call throws.
        Dim saveCount As Integer = canvas.Save()
        Try
            _clipPath.Reset()
            _clipPath.AddCircle(center.X, center.Y, radius, SKPathDirection.Clockwise)
            ' The antialiased clip gives the disc a smooth edge and trims every later rect fill to
            ' this circle.
            canvas.ClipPath(_clipPath, SKClipOperation.Intersect, True)

            PrepareFillPaint(hueColor)
            canvas.DrawCircle(center, radius, _fillPaint)

            ' White on the left fading to clear on the right makes the left edge saturation 0 and
            ' the right edge the pure hue.
            Using hueSaturationShader = SKShader.CreateLinearGradient(
                    New SKPoint(svBounds.Left, svBounds.Top),
                    New SKPoint(svBounds.Right, svBounds.Top),
                    New SKColor() {
                        SKColors.White,
                        SKColors.White.WithAlpha(0)
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                PrepareShaderPaint(hueSaturationShader)
                canvas.DrawRect(svBounds, _fxPaint)
                ClearShaderPaint()
            End Using

            ' Clear at the top to black at the bottom darkens toward value 0, matching the
            ' marker's Y mapping below.
            Using saturationValueShader = SKShader.CreateLinearGradient(
                    New SKPoint(svBounds.Left, svBounds.Top),
                    New SKPoint(svBounds.Left, svBounds.Bottom),
                    New SKColor() {
                        SKColors.Transparent,
                        SKColors.Black
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                PrepareShaderPaint(saturationValueShader)
                canvas.DrawRect(svBounds, _fxPaint)
                ClearShaderPaint()
            End Using

            ' Tints the upper part: TopDepth0 at the top, TopDepth1 at 24% of the height, and
            ' fully clear by 52%.
            Using svDepthShader = SKShader.CreateLinearGradient(
                    New SKPoint(svBounds.Left, svBounds.Top),
                    New SKPoint(svBounds.Left, svBounds.Bottom),
                    New SKColor() {
                        theme.GradientSurface.TopDepth0,
                        theme.GradientSurface.TopDepth1,
                        SKColors.White.WithAlpha(0)
                    },
                    New Single() {0.0F, 0.24F, 0.52F},
                    SKShaderTileMode.Clamp)
                PrepareShaderPaint(svDepthShader)
                canvas.DrawRect(svBounds, _fxPaint)
                ClearShaderPaint()
            End Using

            ' Stays clear down to 64% of the height, then ramps to the themed BottomDepth at the
            ' bottom edge.
            Using svBottomShadow = SKShader.CreateLinearGradient(
                    New SKPoint(svBounds.Left, svBounds.Top),
                    New SKPoint(svBounds.Left, svBounds.Bottom),
                    New SKColor() {
                        SKColors.Transparent,
                        SKColors.Black.WithAlpha(0),
                        theme.GradientSurface.BottomDepth
                    },
                    New Single() {0.0F, 0.64F, 1.0F},
                    SKShaderTileMode.Clamp)
                PrepareShaderPaint(svBottomShadow)
                canvas.DrawRect(svBounds, _fxPaint)
                ClearShaderPaint()
            End Using
        Finally
            ' Restoring before the outline strokes matters, because the first ring lies outside
            ' the clip radius and would otherwise be cut away.
            canvas.RestoreToCount(saveCount)
            _clipPath.Reset()
        End Try

        ' Three outlines follow: a light rim just outside the disc, a faint dark line just inside
        ' it and a soft light line further in.
        PrepareStrokePaint(theme.GradientSurface.WhiteStroke.WithAlpha(168), Math.Max(1.25F * dpi, 1.0F))
        canvas.DrawCircle(center, radius + (0.75F * dpi), _strokePaint)

        PrepareStrokePaint(theme.GradientSurface.BlackStroke.WithAlpha(34), Math.Max(1.0F, dpi))
        canvas.DrawCircle(center, Math.Max(1.0F, radius - (0.75F * dpi)), _strokePaint)

        PrepareStrokePaint(SKColors.White.WithAlpha(54), Math.Max(1.0F, dpi))
        canvas.DrawCircle(center, Math.Max(1.0F, radius - (2.25F * dpi)), _strokePaint)

        ' Saturation and value map onto the square bounds: saturation 0 is the left edge and value
        ' 1 is the top edge.
        Dim markerX As Single = svBounds.Left + (state.ActiveSaturation * svBounds.Width)
        Dim markerY As Single = svBounds.Top + ((1.0F - state.ActiveValue) * svBounds.Height)
        ' The square's corners lie outside the disc, so the point is pulled onto a circle 5 * dpi
        ' inside the rim. With 100 by 100 bounds at the origin and dpi 1, saturation 1 and value 1
        ' give (100,0), which is clamped to about (81.8, 18.2).
        Dim markerPt As SKPoint = ClampPointToCircle(
            New SKPoint(markerX, markerY),
            center,
            Math.Max(1.0F, radius - (5.0F * dpi))
        )
        DrawSVMarker(canvas, theme, markerPt, dpi)

        If Not enabled Then
            DrawCircularDisabledWash(canvas, theme, center, radius)
        End If
    End Sub

    ''' <summary>
    ''' Draws the primary and secondary arcs near the bottom of the wheel, each with a curved label
    ''' beside it. Angles are degrees clockwise from the positive X axis. The primary arc spans 104
    ''' to 147 and the secondary 33 to 76, and the labels are centered at 126 and 55, all in the
    ''' lower half because Y grows downward.
    ''' </summary>
    Private Sub DrawRoleArcsAndLabels(canvas As SKCanvas,
                                      ctx As Theming.DRAVOLIOThemeContext,
                                      theme As IMASColorPickerTheme,
                                      layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                      state As DRAVOLIOColorPickerState,
                                      dpi As Single,
                                      enabled As Boolean,
                                      contract As DRAVOLIOResolvedComponentContract)

        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If canvas Is Nothing OrElse theme Is Nothing OrElse state Is Nothing Then Return
        ' Both ovals are required; if either is empty, nothing in this group is drawn.
        If layout.PrimaryArcOvalRect.IsEmpty OrElse layout.SecondaryArcOvalRect.IsEmpty Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
        "DRAVOLIOColorPickerRenderer",
        contract,
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Text,
        DRAVOLIORenderLayer.Border,
        DRAVOLIORenderLayer.Hover,
        DRAVOLIORenderLayer.Pressed).RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Border,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed
        )
        ' Selected, hover and pressed each come from comparing a single state value with this
        ' slot, so at most one slot can be hovered or pressed at a time.
        DrawRoleArc(canvas,
                    layout.PrimaryArcOvalRect,
                    104.0F,
                    43.0F,
                    state.PrimaryColor,
                    state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary,
                    state.HoverArea = DRAVOLIOColorPickerState.HitArea.PrimarySlot,
                    state.PressedArea = DRAVOLIOColorPickerState.HitArea.PrimarySlot,
                    dpi,
                    enabled)

        DrawRoleArc(canvas,
                    layout.SecondaryArcOvalRect,
                    33.0F,
                    43.0F,
                    state.SecondaryColor,
                    state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary,
                    state.HoverArea = DRAVOLIOColorPickerState.HitArea.SecondarySlot,
                    state.PressedArea = DRAVOLIOColorPickerState.HitArea.SecondarySlot,
                    dpi,
                    enabled)

        ' When disabled, the label alpha drops from 225 to 110 on top of the switch to the
        ' disabled text color.
        Dim textColor As SKColor = If(enabled, theme.Text.Normal, theme.Text.Disabled)
        Dim labelColor As SKColor = textColor.WithAlpha(CByte(If(enabled, 225, 110)))
        ' Labels sit on a circle 13 * dpi beyond half the hue rect's smaller side, just outside
        ' the ring's outer edge.
        Dim textRadius As Single = Math.Min(layout.HueRect.Width, layout.HueRect.Height) * 0.5F + (13.0F * dpi)
        Dim wheelCenter As New SKPoint(layout.HueRect.MidX, layout.HueRect.MidY)

        DrawCurvedRoleLabel(canvas, DRAVOLIOColorPickerPremiumVisualPolicy.ResolveSlotLabel(DRAVOLIOColorPickerSlot.Primary), wheelCenter, textRadius, 126.0F, labelColor, dpi)
        DrawCurvedRoleLabel(canvas, DRAVOLIOColorPickerPremiumVisualPolicy.ResolveSlotLabel(DRAVOLIOColorPickerSlot.Secondary), wheelCenter, textRadius, 55.0F, labelColor, dpi)
    End Sub

    ''' <summary>
    ''' Draws the apply switch with the shared toggle painter and, when the layout provides a label
    ''' rect, a centered caption. The switch gets no text of its own. Its hover and pressed flags
    ''' come from comparing the state's areas with ApplyToggle, and it uses the toggle contract
    ''' rather than the picker's.
    ''' </summary>
    Private Sub DrawApplyPreviewToggle(canvas As SKCanvas,
                                       ctx As Theming.DRAVOLIOThemeContext,
                                       theme As IMASColorPickerTheme,
                                       layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                       state As DRAVOLIOColorPickerState,
                                       dpi As Single,
                                       enabled As Boolean)

        If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing OrElse state Is Nothing OrElse
            layout.ApplyColorRect.IsEmpty Then
            Return
        End If

        _toggle.Draw(canvas,
                     ctx,
                     layout.ApplyColorRect,
                     String.Empty,
                     dpi,
                     state.HoverArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle,
                     state.PressedArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle,
                     False,
                     enabled,
                     state.ApplyColorChecked,
                     _toggleContract,
                     -1.0F)

        If Not layout.ApplyLabelRect.IsEmpty Then
            _textPaint.Shader = Nothing
            _textPaint.ImageFilter = Nothing
            _textPaint.BlendMode = SKBlendMode.SrcOver
            _textPaint.Style = SKPaintStyle.Fill
            _textPaint.Typeface = SKTypeface.Default
            _textPaint.TextAlign = SKTextAlign.Center
            ' The larger of 10 and 11.4 times dpi is 11.4 * dpi for any positive dpi.
            _textPaint.TextSize = Math.Max(10.0F * dpi, 11.4F * dpi)
            _textPaint.Color = If(enabled,
                          theme.Text.Normal.WithAlpha(CByte(205)),
                          theme.Text.Disabled.WithAlpha(CByte(120)))

            Dim metrics As SKFontMetrics
            _textPaint.GetFontMetrics(metrics)
            ' Ascent is negative and descent positive, so subtracting their mean centers the glyph
            ' box on MidY: an ascent of -10 and a descent of 3 put the baseline 3.5 below the
            ' middle.
            Dim baselineY As Single = layout.ApplyLabelRect.MidY - ((metrics.Ascent + metrics.Descent) / 2.0F)
            ' Blank or whitespace-only text falls back to a fixed English caption.
            Dim labelText As String = If(String.IsNullOrWhiteSpace(state.ApplyColorText),
                                 "Apply preview color",
                                 state.ApplyColorText)
            canvas.DrawText(labelText, layout.ApplyLabelRect.MidX, baselineY, _textPaint)
            ' Alignment goes back to Left so the next use of the shared text paint starts from its
            ' initial setting.
            _textPaint.TextAlign = SKTextAlign.Left
        End If
    End Sub

    ''' <summary>
    ''' Draws one slot arc as a stack of strokes on the same oval: a wide pale halo, an optional
    ''' white hover or pressed overlay, the slot color with a diagonal gradient, and a thin light
    ''' line when selected. Round caps give the arcs capsule-shaped ends.
    ''' </summary>
    Private Sub DrawRoleArc(canvas As SKCanvas,
                            oval As SKRect,
                            startAngle As Single,
                            sweepAngle As Single,
                            color As SKColor,
                            selected As Boolean,
                            hover As Boolean,
                            pressed As Boolean,
                            dpi As Single,
                            enabled As Boolean)

        If canvas Is Nothing Then Return
        If oval.Width <= 2.0F OrElse oval.Height <= 2.0F Then Return

        ' This is always 10 * dpi for a positive dpi; the halo adds 5 * dpi and the overlay 2 *
        ' dpi to it.
        Dim arcStroke As Single = Math.Max(7.0F * dpi, 10.0F * dpi)
        ' Disabled overrides selection: the alpha is 238 when selected, 172 otherwise and 88
        ' whenever disabled.
        Dim baseAlpha As Byte = If(selected, CByte(238), CByte(172))
        If Not enabled Then baseAlpha = CByte(88)

        Dim strokeColor As SKColor = color.WithAlpha(baseAlpha)
        Dim overlayAlpha As Byte = 0
        ' Pressed takes precedence over hover and gives the stronger overlay.
        If pressed Then
            overlayAlpha = CByte(44)
        ElseIf hover Then
            overlayAlpha = CByte(28)
        End If

        PrepareStrokePaint(SKColors.White.WithAlpha(120), arcStroke + (5.0F * dpi))
        _strokePaint.StrokeCap = SKStrokeCap.Round
        _strokePaint.StrokeJoin = SKStrokeJoin.Round
        canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)

        If overlayAlpha > 0 Then
            PrepareStrokePaint(SKColors.White.WithAlpha(overlayAlpha), arcStroke + (2.0F * dpi))
            _strokePaint.StrokeCap = SKStrokeCap.Round
            canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
        End If

        ' The gradient runs from the oval's top-left to its bottom-right. Its start is 10 alpha
        ' brighter for a selected arc, capped at 255, and its end is 28 lower, floored at 0, so a
        ' selected arc at alpha 238 runs from 248 to 210.
        Using roleGradient = SKShader.CreateLinearGradient(
                New SKPoint(oval.Left, oval.Top),
                New SKPoint(oval.Right, oval.Bottom),
                New SKColor() {
                    strokeColor.WithAlpha(CByte(Math.Min(255, strokeColor.Alpha + If(selected, 10, 0)))),
                    strokeColor.WithAlpha(CByte(Math.Max(0, strokeColor.Alpha - 28)))
                },
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)
            _strokePaint.Shader = roleGradient
            _strokePaint.ImageFilter = Nothing
            _strokePaint.BlendMode = SKBlendMode.SrcOver
            _strokePaint.Style = SKPaintStyle.Stroke
            ' A pressed arc is one dpi unit thinner, so more of the halo shows around it.
            _strokePaint.StrokeWidth = If(pressed, arcStroke - (1.0F * dpi), arcStroke)
            _strokePaint.StrokeCap = SKStrokeCap.Round
            _strokePaint.StrokeJoin = SKStrokeJoin.Round
            ' Skia also scales the shader output by the paint color's alpha, so the gradient
            ' alphas are multiplied by baseAlpha again; 248 at alpha 238 ends up near 231.
            _strokePaint.Color = strokeColor
            canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
            _strokePaint.Shader = Nothing
        End Using

        If selected Then
            PrepareStrokePaint(SKColors.White.WithAlpha(90), Math.Max(1.0F, dpi))
            _strokePaint.StrokeCap = SKStrokeCap.Round
            canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
        End If
    End Sub

    ''' <summary>
    ''' Lays text along an arc of the given radius, centered on centerAngle. The sweep is the text
    ''' width plus 4 * dpi of padding, converted from radians to degrees: 64 pixels on a radius of
    ''' 103 is about 0.62 radians, or 35.6 degrees.
    ''' </summary>
    Private Sub DrawCurvedRoleLabel(canvas As SKCanvas,
                                   ByVal text As String,
                                   center As SKPoint,
                                   radius As Single,
                                   centerAngle As Single,
                                   color As SKColor,
                                   dpi As Single)

        If canvas Is Nothing OrElse String.IsNullOrWhiteSpace(text) OrElse radius <= 0.0F Then Return

        _textPaint.Shader = Nothing
        _textPaint.ImageFilter = Nothing
        _textPaint.BlendMode = SKBlendMode.SrcOver
        _textPaint.Style = SKPaintStyle.Fill
        _textPaint.Typeface = SKTypeface.Default
        _textPaint.TextAlign = SKTextAlign.Center
        _textPaint.TextSize = Math.Max(10.0F * dpi, 10.1F * dpi)
        _textPaint.Color = color

        Dim textWidth As Single = Math.Max(1.0F, _textPaint.MeasureText(text)) + (4.0F * dpi)
        Dim sweepAngle As Single = CSng(textWidth / radius * 180.0R / Math.PI)
        Dim labelCenter As Single = centerAngle + (sweepAngle * 0.5F)
        Dim arcBounds As New SKRect(center.X - radius, center.Y - radius, center.X + radius, center.Y + radius)

        Using path As New SKPath()
            ' The path starts at centerAngle plus half the sweep and runs back by the full sweep,
            ' so on the lower half of the circle it travels left to right and the text reads in
            ' that direction.
            path.AddArc(arcBounds, labelCenter, -sweepAngle)
            ' The negative vertical offset shifts the glyphs 2 * dpi off the path.
            canvas.DrawTextOnPath(text, path, 0.0F, -2.0F * dpi, _textPaint)
        End Using

        _textPaint.TextAlign = SKTextAlign.Left
    End Sub

#Region "IDisposable"

    ''' <summary>
    ''' The flag is set before anything is released, so a second call returns at once. Each member
    ''' is released in its own Try, so one failing disposal does not stop the rest, and each failure
    ''' goes to the silencer instead of propagating.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try : _surface.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _toggle.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _clipPath.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _fillPaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _fxPaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _strokePaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _textPaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _markerPaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
    End Sub

#End Region

End Class
End Namespace
