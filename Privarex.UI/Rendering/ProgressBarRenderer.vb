' Paints a horizontal progress bar onto a SkiaSharp canvas from a theme context, a value range and
' a component contract. Draw rejects unusable input, builds a render scope for the contract and
' normalizes the frame mode, then hands everything to DrawCore. DrawCore derives the outer and
' track rectangles and their corner radii. In ContainedField mode it first paints a framed
' container (shadow, then material surface), then the rail, then a gradient fill whose width
' follows the value's position in the range. The renderer owns one shadow painter, reuses it for
' every draw and releases it on Dispose, after which Draw does nothing.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Rendering

    '------------------------------------------------------------------------------
    ' Vector progress bar renderer
    '------------------------------------------------------------------------------
    Friend NotInheritable Class ProgressBarRenderer
        Implements IDisposable

        '------------------------------------------------------------------------------
        ' Shared painters
        '------------------------------------------------------------------------------
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Set once by Dispose; it makes repeated Dispose calls harmless and turns later Draw calls
        ''' into silent no-ops.
        ''' </summary>
        Private _disposed As Boolean

        '------------------------------------------------------------------------------
        ' Disposal
        '------------------------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Guarding first keeps the owned shadow painter from being disposed twice.
            If _disposed Then Return
            _disposed = True
            _shadow.Dispose()
        End Sub

        '------------------------------------------------------------------------------
        ' Draws background rail and progress fill
        '------------------------------------------------------------------------------
        Friend Sub Draw(canvas As SKCanvas,
                        ctx As DRAVOLIOThemeContext,
                        r As SKRect,
                        minimum As Double,
                        maximum As Double,
                        value As Double,
                        visualState As DRAVOLIOProgressBarState,
                        frameMode As DRAVOLIOProgressBarFrameMode,
                        containerSurfaceMaterialKey As String,
                        containerBorderStrength As DRAVOLIOSurfaceStrength,
                        containerSurfaceStrength As DRAVOLIOSurfaceStrength,
                        contract As DRAVOLIOResolvedComponentContract)
            ' A disposed renderer, a missing canvas or a missing theme context skip drawing
            ' quietly, but a missing contract is a caller error and throws instead.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            ' The scope is built for the Surface, Border and Shadow layers and then passed the
            ' same three layers through RequireAnyLayer, all before any pixels are painted; the
            ' returned scope is not kept.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
                Of DRAVOLIOProgressBar)(
                NameOf(ProgressBarRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Shadow) _
                .RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Border, DRAVOLIORenderLayer.Shadow)

            ' The DPI and progress theme are read from the context here, and the frame mode is
            ' normalized, so DrawCore only ever receives None or ContainedField.
            DrawCore(canvas,
                     ctx,
                     ctx.Dpi,
                     ctx.ProgressTheme,
                     r,
                     minimum,
                     maximum,
                     value,
                     visualState,
                     NormalizeFrameMode(frameMode),
                     containerSurfaceMaterialKey,
                     containerBorderStrength,
                     containerSurfaceStrength,
                     contract,
                     _shadow)
        End Sub

        '------------------------------------------------------------------------------
        ' Internal render pass
        '------------------------------------------------------------------------------
        Private Shared Sub DrawCore(canvas As SKCanvas,
                                    ctx As DRAVOLIOThemeContext,
                                    dpi As Single,
                                    theme As IMASProgressTheme,
                                    r As SKRect,
                                    minimum As Double,
                                    maximum As Double,
                                    value As Double,
                                    visualState As DRAVOLIOProgressBarState,
                                    frameMode As DRAVOLIOProgressBarFrameMode,
                                    containerSurfaceMaterialKey As String,
                                    containerBorderStrength As DRAVOLIOSurfaceStrength,
                                    containerSurfaceStrength As DRAVOLIOSurfaceStrength,
                                    contract As DRAVOLIOResolvedComponentContract,
                                    shadow As DRAVOLIOShadowPainter)
            ' DrawCore repeats the null checks because it takes the theme as its own argument, and
            ' the context may return no progress theme.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing Then Return
            ' Bounds of 6 units or less in either direction are too small to hold a frame, padding
            ' and rail, so nothing is drawn.
            If r.Width <= 6 OrElse r.Height <= 6 Then Return

            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim outer As SKRect = PixelSnap.SnapRectHalf(r)
            ' The outer and track radii are resolved separately because the track is inset from
            ' the outer rectangle in ContainedField mode, so the two shapes can differ in size.
            Dim outerR As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, outer, scale)
            outerR = PixelSnap.SafeRadius(outerR)
            Dim trackRect As SKRect = ResolveTrackRect(outer, scale, frameMode)
            ' This check covers the track, which may be smaller than the outer bounds.
            If trackRect.Width <= 1 OrElse trackRect.Height <= 1 Then Return
            Dim trackRadius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, trackRect, scale)
            trackRadius = PixelSnap.SafeRadius(trackRadius)
            ' Only ContainedField gets a container, and it is painted before the track so the rail
            ' sits on top of the frame surface.
            If frameMode = DRAVOLIOProgressBarFrameMode.ContainedField Then
                DrawContainer(canvas,
                              ctx,
                              outer,
                              outerR,
                              containerSurfaceMaterialKey,
                              containerBorderStrength,
                              containerSurfaceStrength,
                              contract,
                              shadow,
                              scale)
            End If
            ' Paint order matters: the rail is painted first and the fill over it. A zero fraction
            ' skips the fill entirely, so an empty bar shows only the rail.
            Dim frac As Single = ResolveFraction(minimum, maximum, value)

            DrawTrack(canvas, trackRect, trackRadius, theme.Track)
            If frac > 0F Then DrawFill(canvas, trackRect, trackRadius, frac, theme, visualState, scale)
        End Sub

        '------------------------------------------------------------------------------
        ' Draws optional contained progress frame
        '------------------------------------------------------------------------------
        Private Shared Sub DrawContainer(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         rect As SKRect,
                                         radius As Single,
                                         materialKey As String,
                                         borderStrength As DRAVOLIOSurfaceStrength,
                                         surfaceStrength As DRAVOLIOSurfaceStrength,
                                         contract As DRAVOLIOResolvedComponentContract,
                                         shadow As DRAVOLIOShadowPainter,
                                         dpi As Single)
            ' Each check repeats a guard from the callers, so the method holds up if called on its
            ' own.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Return

            Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            ' Each strength is resolved once, from the explicit value or the theme default, and
            ' the border level is also mapped to the frame strength enum the gateway expects.
            Dim resolvedBorderStrength As Integer = ResolveStrengthLevel(borderStrength, surfaceTheme, True)
            Dim resolvedSurfaceStrength As Integer = ResolveStrengthLevel(surfaceStrength, surfaceTheme, False)
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength = ToFrameStrength(resolvedBorderStrength)
            ' The explicit flag and the key are derived independently: "auto" yields no explicit
            ' flag yet stays as the key, while an empty or blank key becomes the platform default
            ' key.
            Dim hasExplicitMaterialKey As Boolean = ProgressBarRenderer.HasExplicitMaterialKey(materialKey)
            Dim resolvedMaterialKey As String = NormalizeMaterialKey(materialKey)

            ' The shadow goes down before the surface so the surface covers the shadow's inner
            ' area and only its spread shows around the frame.
            If shadow IsNot Nothing Then DrawContainerShadow(canvas, rect, radius, contract, shadow, dpi, surfaceTheme)
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawProgressSurface(
                canvas,
                ctx,
                rect,
                resolvedMaterialKey,
                dpi,
                radius,
                hasExplicitMaterialKey,
                1.0F,
                resolvedSurfaceStrength,
                resolvedBorderStrength,
                frameStrength)
        End Sub

        '------------------------------------------------------------------------------
        ' Draws contained progress shadow
        '------------------------------------------------------------------------------
        Private Shared Sub DrawContainerShadow(canvas As SKCanvas,
                                               rect As SKRect,
                                               radius As Single,
                                               contract As DRAVOLIOResolvedComponentContract,
                                               shadow As DRAVOLIOShadowPainter,
                                               dpi As Single,
                                               surfaceTheme As DRAVOLIOSurfaceThemeProfile)
            If canvas Is Nothing OrElse shadow Is Nothing OrElse contract Is Nothing Then Return
            ' The layered shadow spec comes from the component contract, while the base color
            ' comes from the surface theme, so the shape and the tint of the shadow are resolved
            ' separately.
            Dim shadowSpec As DRAVOLIOLayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(contract)
            Dim shadowBase As SKColor = ResolveContainerShadowBase(surfaceTheme)
            shadow.DrawLayeredShadow(canvas, rect, radius, dpi, shadowBase, shadowSpec)
        End Sub

        '------------------------------------------------------------------------------
        ' Resolves progress frame shadow base color
        '------------------------------------------------------------------------------
        Private Shared Function ResolveContainerShadowBase(surfaceTheme As DRAVOLIOSurfaceThemeProfile) As SKColor
            ' A color with zero alpha counts as unset, so the first visible color wins in this
            ' order: chrome shadow base, chrome ambient, chrome contact, frame shadow base. The
            ' core shadow color is used when the theme has none or all four are transparent.
            If surfaceTheme IsNot Nothing Then
                Dim color As SKColor = surfaceTheme.Chrome.ShadowBase
                If color.Alpha <> 0 Then Return color

                color = surfaceTheme.Chrome.ShadowAmbient
                If color.Alpha <> 0 Then Return color

                color = surfaceTheme.Chrome.ShadowContact
                If color.Alpha <> 0 Then Return color

                color = surfaceTheme.Frame.ShadowBase
                If color.Alpha <> 0 Then Return color
            End If

            Return Privarex.UI.Values.Color.Core.ShadowBase
        End Function

        '------------------------------------------------------------------------------
        ' Resolves progress frame surface strength
        '------------------------------------------------------------------------------
        Private Shared Function ResolveStrengthLevel(value As DRAVOLIOSurfaceStrength,
                                                     surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                                                     isBorder As Boolean) As Integer
            ' Explicit strengths are clamped to 1..6. ThemeDefault takes the theme's default for border
            ' or surface, and with no theme it falls back to level 3.
            If value <> DRAVOLIOSurfaceStrength.ThemeDefault Then Return ClampStrength(CInt(value))
            ' With a theme, the theme default is clamped as well, so an out-of-range theme value
            ' such as 0 becomes 1.
            If surfaceTheme IsNot Nothing Then
                Return If(isBorder, ClampStrength(surfaceTheme.Chrome.DefaultBorderStrengthLevel),
                       ClampStrength(surfaceTheme.Chrome.DefaultSurfaceStrengthLevel))
            End If

            ' Level 3 is the fixed fallback when the strength is ThemeDefault and no surface theme
            ' could be resolved.
            Return 3
        End Function

        '------------------------------------------------------------------------------
        ' Limits progress frame strength to valid range
        '------------------------------------------------------------------------------
        Private Shared Function ClampStrength(value As Integer) As Integer
            ' Strength levels run from 1 to 6; for example 0 becomes 1 and 9 becomes 6.
            If value < 1 Then Return 1
            If value > 6 Then Return 6

            Return value
        End Function

        '------------------------------------------------------------------------------
        ' Normalizes progress frame material key
        '------------------------------------------------------------------------------
        Private Shared Function NormalizeMaterialKey(value As String) As String
            ' A null key is treated as empty, and surrounding whitespace is removed before the
            ' emptiness test, so "  " also falls back to the platform default key.
            Dim trimmed As String = If(value, String.Empty).Trim()
            Return If(trimmed.Length = 0, "surface.material.platform-default", trimmed)
        End Function

        '------------------------------------------------------------------------------
        ' Determines whether a progress frame material key is explicit
        '------------------------------------------------------------------------------
        Private Shared Function HasExplicitMaterialKey(value As String) As Boolean
            Dim trimmed As String = If(value, String.Empty).Trim()
            ' The comparison ignores case, so " Auto " and "AUTO" both count as not explicit; only
            ' a non-blank key other than auto returns True.
            Return trimmed.Length > 0 AndAlso Not String.Equals(trimmed, "auto", StringComparison.OrdinalIgnoreCase)
        End Function

        '------------------------------------------------------------------------------
        ' Converts progress frame border strength to frame strength enum
        '------------------------------------------------------------------------------
        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            ' The value is clamped before matching, so Case Else only ever receives 6, and an
            ' input of 0 still maps to Level1.
            Select Case ClampStrength(value)
                Case 1
                    Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2
                    Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3
                    Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4
                    Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5
                    Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else
                    Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

        '------------------------------------------------------------------------------
        ' Draws static rail fill
        '------------------------------------------------------------------------------
        Private Shared Sub DrawTrack(canvas As SKCanvas, rect As SKRect, radius As Single, theme As DRAVOLIOProgressTrackTheme)
            ' The background is filled first and the outline stroked on top with the same
            ' rectangle and radius, so the border stays visible over the fill.
            Using p As New SKPaint With {.IsAntialias = True, .Color = theme.Background}
                canvas.DrawRoundRect(rect, radius, radius, p)
            End Using

            ' The stroke width is a fixed 1.0 and is not scaled by DPI, unlike the padding and the
            ' minimum fill width.
            Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = 1.0F, .Color = theme.Border}
                canvas.DrawRoundRect(rect, radius, radius, p)
            End Using
        End Sub

        '------------------------------------------------------------------------------
        ' Draws progress fill with a vertical gradient
        '------------------------------------------------------------------------------
        Private Shared Sub DrawFill(canvas As SKCanvas,
                                    rect As SKRect,
                                    radius As Single,
                                    frac As Single,
                                    theme As IMASProgressTheme,
                                    state As DRAVOLIOProgressBarState,
                                    dpi As Single)
            ' The fraction is clamped again here, so DrawFill stays within the track even if
            ' called with a value outside 0..1.
            frac = Math.Max(0F, Math.Min(1F, frac))

            Dim w As Single = rect.Width * frac
            Dim minimumFillWidth As Single = ResolveMinimumVisibleFillWidthPx(theme, dpi)
            ' A partial fill is widened to the theme's minimum visible width, but never beyond the
            ' track. For example, a 200 px track at 1% gives 2 px, and a 6 dip minimum at scale
            ' 1.5 raises it to 9 px. Full (1.0) fills are left as they are.
            If frac > 0F AndAlso frac < 1F AndAlso minimumFillWidth > 0F Then _
                w = Math.Min(rect.Width, Math.Max(w, minimumFillWidth))
            ' Slivers of a quarter pixel or less are skipped, since they would only show as
            ' antialiasing noise.
            If w <= 0.25F OrElse rect.Height <= 0.25F Then Return

            Dim fillRect As New SKRect(rect.Left, rect.Top, rect.Left + w, rect.Bottom)
            Dim fill As DRAVOLIOProgressFillTheme = theme.Fill
            Dim stateFill As ProgressFillStateTheme = ResolveFill(fill, state)

            ' The gradient runs top to bottom along the fill's left edge, so color varies only
            ' vertically. With no positions given, SkiaSharp spaces the three state colors evenly
            ' at 0, 0.5 and 1.
            Using grad = SKShader.CreateLinearGradient(
            New SKPoint(fillRect.Left, fillRect.Top),
            New SKPoint(fillRect.Left, fillRect.Bottom),
            {stateFill.Top, stateFill.Mid, stateFill.Bottom},
            Nothing,
            SKShaderTileMode.Clamp)

                Using p As New SKPaint With {.IsAntialias = True, .Shader = grad}
                    Using path As New SKPath()
                        ' The clip path is the whole track, not the fill rectangle. This way the
                        ' fill's left end takes the track's rounded corners while a partial fill
                        ' ends in a straight edge.
                        path.AddRoundRect(rect, radius, radius)

                        ' Save and Restore limit the clip to this fill, so later drawing on the
                        ' same canvas is not clipped.
                        canvas.Save()
                        ' The clip is set without antialiasing, so the rounded outline at the clip
                        ' boundary is not softened.
                        canvas.ClipPath(path, SKClipOperation.Intersect, False)
                        canvas.DrawRect(fillRect, p)
                        canvas.Restore()
                    End Using
                End Using
            End Using
        End Sub

        '------------------------------------------------------------------------------
        ' Resolves the physical drawing frame for the selected progress bar mode
        '------------------------------------------------------------------------------
        Private Shared Function ResolveTrackRect(containerRect As SKRect,
                                                 dpi As Single,
                                                 frameMode As DRAVOLIOProgressBarFrameMode) As SKRect
            ' In None mode the rail fills the whole outer rectangle; only ContainedField is inset.
            If frameMode <> DRAVOLIOProgressBarFrameMode.ContainedField Then Return containerRect
            Dim containerPadding As Single = ResolveContainerPaddingPx(containerRect, dpi)
            If containerPadding <= 0F Then Return containerRect

            Dim trackBounds As SKRect = containerRect
            ' Inflating by a negative amount shrinks each side by the padding, so the track loses
            ' twice the padding in width and in height.
            trackBounds.Inflate(-containerPadding, -containerPadding)
            ' If the inset would leave almost nothing, the track falls back to the full container
            ' instead of vanishing.
            If trackBounds.Width <= 1F OrElse trackBounds.Height <= 1F Then Return containerRect

            Return PixelSnap.SnapRectHalf(trackBounds)
        End Function

        '------------------------------------------------------------------------------
        ' Resolves contained progress frame inset
        '------------------------------------------------------------------------------
        Private Shared Function ResolveContainerPaddingPx(containerRect As SKRect, dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim desired As Single = 4.0F * dpi
            ' The padding is the smallest of three limits: 4 units of scale, half the height
            ' beyond 8 units, and half the width beyond 48 units. At scale 1, a 200×20 container
            ' gets min(4, 6, 76) = 4; a 200×12 container gets 2; a 40-wide container gets 0, so
            ' the track stays the full container.
            Dim vertical As Single = Math.Max(0F, (containerRect.Height - (8.0F * dpi)) * 0.5F)
            Dim horizontal As Single = Math.Max(0F, (containerRect.Width - (48.0F * dpi)) * 0.5F)

            Return Math.Max(0F, Math.Min(desired, Math.Min(vertical, horizontal)))
        End Function

        '------------------------------------------------------------------------------
        ' Limits the progress bar frame enum to supported vector modes
        '------------------------------------------------------------------------------
        Private Shared Function NormalizeFrameMode(value As DRAVOLIOProgressBarFrameMode) As DRAVOLIOProgressBarFrameMode
            ' Any frame mode other than None or ContainedField is drawn as None, so unsupported
            ' modes still draw a bare rail.
            Select Case value
                Case DRAVOLIOProgressBarFrameMode.None,
                     DRAVOLIOProgressBarFrameMode.ContainedField
                    Return value
                Case Else
                    Return DRAVOLIOProgressBarFrameMode.None
            End Select
        End Function

        '------------------------------------------------------------------------------
        ' Resolves the minimum progress fill width in pixels
        '------------------------------------------------------------------------------
        Private Shared Function ResolveMinimumVisibleFillWidthPx(theme As IMASProgressTheme, dpi As Single) As Single
            If theme Is Nothing Then Return 0F
            Dim dip As Single = theme.Metrics.MinimumVisibleFillWidthDip
            ' NaN, infinite, zero or negative theme values disable the minimum, so a partial fill
            ' keeps its exact proportional width.
            If Single.IsNaN(dip) OrElse Single.IsInfinity(dip) OrElse dip <= 0F Then Return 0F

            Return dip * PixelSnap.SafeDpi(dpi)
        End Function

        '------------------------------------------------------------------------------
        ' Resolves fill color set by state
        '------------------------------------------------------------------------------
        Private Shared Function ResolveFill(fill As DRAVOLIOProgressFillTheme, state As DRAVOLIOProgressBarState) As ProgressFillStateTheme
            ' Any state other than Success, Warning or Danger, including the default, uses the
            ' Normal colors.
            Select Case state
                Case DRAVOLIOProgressBarState.Success : Return fill.Success
                Case DRAVOLIOProgressBarState.Warning : Return fill.Warning
                Case DRAVOLIOProgressBarState.Danger : Return fill.Danger
                Case Else : Return fill.Normal
            End Select
        End Function

        '------------------------------------------------------------------------------
        ' Resolves a normalized progress fraction for the supplied value
        '------------------------------------------------------------------------------
        Private Shared Function ResolveFraction(minimum As Double, maximum As Double, value As Double) As Single
            ' A non-finite bound makes the range meaningless, so the bar shows empty, while a
            ' non-finite value is treated as the minimum and also shows empty.
            If Double.IsNaN(minimum) OrElse Double.IsInfinity(minimum) Then Return 0F
            If Double.IsNaN(maximum) OrElse Double.IsInfinity(maximum) Then Return 0F
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = minimum

            ' An empty or inverted range (maximum equal to or below minimum) gives 0 and avoids a
            ' division by zero. Otherwise the value is clamped into the range, so for minimum 0,
            ' maximum 200 and value 50 the result is 50 / 200 = 0.25.
            If maximum <= minimum Then Return 0F
            If value < minimum Then value = minimum
            If value > maximum Then value = maximum

            Dim f As Double = (value - minimum) / (maximum - minimum)
            ' Finite bounds can still overflow when subtracted: with minimum -1e308 and maximum
            ' 1e308 the difference is infinite, and the quotient becomes NaN or 0, which this
            ' check turns into an empty bar.
            If Double.IsNaN(f) OrElse Double.IsInfinity(f) Then Return 0F
            If f < 0 Then Return 0F
            If f > 1 Then Return 1F

            Return CSng(f)
        End Function

    End Class

End Namespace
