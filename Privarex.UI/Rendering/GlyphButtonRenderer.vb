' Renders a small icon button onto a Skia canvas: a rounded background fill and outline chosen by
' visual state, then an inset icon drawn through DRAVOLIOIconPainter. Draw is the single entry
' point. It clamps opacity, resolves a GlyphButtonPalette from the theme context, state and
' intent, and passes that palette to DrawBackground and then DrawIcon, so the icon lands on top of
' the background. Every resolved alpha is scaled by the clamped opacity, so at opacity 0 every
' color is transparent and nothing is painted. The two SKPaint objects belong to the instance, are
' reused on every call and are released by Dispose; after that, Draw does nothing.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports SkiaSharp
Imports Privarex.UI.Values
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Controls

Namespace Rendering

    ''' <summary>
    ''' Instance state is limited to the two reusable paints and the disposed flag. All color math
    ''' is shared and stateless, so only background painting needs an instance.
    ''' </summary>
    Friend NotInheritable Class GlyphButtonRenderer
        Implements IDisposable

        ''' <summary>
        ''' Inset between the button bounds and the icon, in device-independent units. It is also
        ''' the fallback when a caller passes a negative, NaN or infinite padding.
        ''' </summary>
        Private Const DefaultIconPaddingDip As Single = 2.0F

        ''' <summary>
        ''' Set once by Dispose; Draw checks it first so the released paints are never touched
        ''' again.
        ''' </summary>
        Private _disposed As Boolean

        ' Owned paint objects avoid per-frame shader/filter churn during hover and pressed transitions.
        Private ReadOnly _backgroundFillPaint As SKPaint
        Private ReadOnly _backgroundStrokePaint As SKPaint

        Public Sub New()
            ' These initial settings are only defaults, because DrawBackground reapplies style,
            ' antialiasing and dithering before each draw.
            _backgroundFillPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }

            _backgroundStrokePaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke
            }
        End Sub

        ''' <summary>
        ''' Draws one button for one frame. Bounds are in pixels and the icon padding is in DIP, and
        ''' the context's DPI value converts between them. A disposed renderer, a null canvas or
        ''' context, or bounds of 1 px or less in either dimension makes the call a silent no-op
        ''' rather than an error.
        ''' </summary>
        Friend Sub Draw(ByVal canvas As SKCanvas,
                        ByVal ctx As Theming.DRAVOLIOThemeContext,
                        ByVal boundsPx As SKRect,
                        ByVal state As GlyphButtonVisualState,
                        ByVal opacity As Single,
                        ByVal intent As GlyphButtonIntent,
                        ByVal iconKind As Icons.DRAVOLIOIconKind,
                        ByVal iconStyle As Icons.DRAVOLIOIconStyle,
                        Optional ByVal iconPaddingDip As Single = DefaultIconPaddingDip)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Exit Sub
            End If

            ' The 1-pixel floor skips degenerate shapes, so a 1 x 30 strip is skipped as well as a
            ' zero-size rectangle.
            If boundsPx.Width <= 1.0F Then
                Exit Sub
            End If

            If boundsPx.Height <= 1.0F Then
                Exit Sub
            End If

            ' Clamping here keeps every later alpha multiplication at or below its base value. At
            ' opacity 0.5 a base alpha of 220 becomes 110, and an opacity above 1 cannot push past
            ' the base alpha.
            opacity = Clamp01(opacity)

            ' Sanitized once here and passed on to DrawIcon, which sanitizes its own copy again.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Corner radius is 34% of the shorter side, so the shape scales with the button. A 32
            ' x 24 button gets 24 * 0.34 = 8.16 px corners, and a square button stays a rounded
            ' square because a circle would need 50%.
            Dim innerRadius As Single = Math.Min(boundsPx.Width, boundsPx.Height) * 0.34F

            Dim palette = ResolvePalette(ctx, state, opacity, intent)

            ' Background must come first; reversing these two calls would paint the fill over the
            ' icon.
            DrawBackground(canvas, boundsPx, innerRadius, palette)
            DrawIcon(canvas, boundsPx, dpi, iconKind, iconStyle, palette.GlyphColor, iconPaddingDip)
        End Sub

        ''' <summary>
        ''' Insets the bounds by the padding converted to pixels and hands the remaining rectangle
        ''' to the icon painter. It exits early for the None kind, for a fully transparent glyph
        ''' color (for example at opacity 0), or when the rectangle left after insetting is 1 px or
        ''' less.
        ''' </summary>
        Private Shared Sub DrawIcon(ByVal canvas As SKCanvas,
                                    ByVal boundsPx As SKRect,
                                    ByVal dpi As Single,
                                    ByVal iconKind As Icons.DRAVOLIOIconKind,
                                    ByVal iconStyle As Icons.DRAVOLIOIconStyle,
                                    ByVal glyphColor As SKColor,
                                    ByVal iconPaddingDip As Single)
            If canvas Is Nothing Then
                Exit Sub
            End If

            If iconKind = Icons.DRAVOLIOIconKind.None Then
                Exit Sub
            End If

            If glyphColor.Alpha = 0 Then
                Exit Sub
            End If

            If boundsPx.Width <= 1.0F Then
                Exit Sub
            End If

            If boundsPx.Height <= 1.0F Then
                Exit Sub
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            ' Zero padding is accepted and lets the icon fill the whole bounds. Only negative or
            ' non-finite values fall back to the 2 DIP default.
            If iconPaddingDip < 0.0F OrElse Single.IsNaN(iconPaddingDip) OrElse Single.IsInfinity(iconPaddingDip) Then
                iconPaddingDip = DefaultIconPaddingDip
            End If

            ' Example: 2 DIP with a dpi value of 1.5 gives 3 px per side, so bounds 24 px wide
            ' leave an icon area 18 px wide.
            Dim iconPaddingPx As Single = iconPaddingDip * dpi

            Dim iconBounds As New SKRect(boundsPx.Left + iconPaddingPx,
                                         boundsPx.Top + iconPaddingPx,
                                         boundsPx.Right - iconPaddingPx,
                                         boundsPx.Bottom - iconPaddingPx)

            ' Large padding can shrink or invert the rectangle. A 4 px wide button with 3 px
            ' padding gives a width of -2, and the call stops here instead of reaching the
            ' painter.
            If iconBounds.Width <= 1.0F Then
                Exit Sub
            End If

            If iconBounds.Height <= 1.0F Then
                Exit Sub
            End If

            DRAVOLIOIconPainter.Draw(canvas,
                                iconBounds,
                                dpi,
                                iconKind,
                                glyphColor,
                                iconStyle,
                                Nothing)
        End Sub

        ''' <summary>
        ''' Builds the three colors for one state. Fill and stroke start transparent, so Normal gets
        ''' no background at all. Focused borrows the hover fill and glyph and changes only the ring
        ''' color, and Disabled ignores intent. A state value outside the listed cases keeps the
        ''' transparent background and the normal glyph color.
        ''' </summary>
        Private Shared Function ResolvePalette(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                               ByVal state As GlyphButtonVisualState,
                                               ByVal opacity As Single,
                                               ByVal intent As GlyphButtonIntent) As GlyphButtonPalette
            Dim palette As New GlyphButtonPalette With {
                .FillColor = SKColors.Transparent,
                .StrokeColor = SKColors.Transparent,
                .GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)
            }

            Select Case state
                Case GlyphButtonVisualState.Normal
                    palette.GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Hover
                    palette.FillColor = ResolveHoverFill(ctx, opacity, intent)
                    palette.StrokeColor = ResolveHoverStroke(ctx, opacity, intent)
                    palette.GlyphColor = ResolveHoverGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Pressed
                    palette.FillColor = ResolvePressedFill(ctx, opacity, intent)
                    palette.StrokeColor = ResolvePressedStroke(ctx, opacity, intent)
                    palette.GlyphColor = ResolvePressedGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Focused
                    palette.FillColor = ResolveHoverFill(ctx, opacity, intent)
                    palette.StrokeColor = ResolveFocusedStroke(ctx, opacity, intent)
                    palette.GlyphColor = ResolveHoverGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Disabled
                    palette.FillColor = ResolveDisabledFill(ctx, opacity)
                    palette.StrokeColor = ResolveDisabledStroke(ctx, opacity)
                    palette.GlyphColor = ResolveDisabledGlyph(ctx, opacity)
            End Select

            Return palette
        End Function

        ''' <summary>
        ''' Only Toolbar changes the resting glyph, using inverse text at a higher alpha. Danger and
        ''' every other intent share the muted text color, so the danger color appears only in the
        ''' interactive states.
        ''' </summary>
        Private Shared Function ResolveNormalGlyph(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                   ByVal opacity As Single,
                                                   ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(238, opacity))
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(220, opacity))
        End Function

        ''' <summary>
        ''' Each interactive resolver checks in the same order: a fixed Toolbar color, then a Danger
        ''' color from the theme's semantics, then the theme's interaction layer when it is enabled,
        ''' and finally a fallback derived from the text colors. Toolbar uses translucent white
        ''' regardless of the theme palette.
        ''' </summary>
        Private Shared Function ResolveHoverFill(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                 ByVal opacity As Single,
                                                 ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(26, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                           ScaleAlphaByte(34, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Hover.Fill

            If layer.Enabled Then
                ' Layer colors keep their own alpha and multiply it by a factor. A layer alpha of
                ' 200 at full opacity gives round(200 * 0.3) = 60.
                Return ScaleColorAlpha(layer.Color, 0.3F * opacity)
            End If

            ' The fallback blends primary text with white at a 0.12 factor, then sets a fixed
            ' alpha of 26 scaled by opacity.
            Return ColorMath.WithAlpha(ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.White, 0.12F),
                                       ScaleAlphaByte(26, opacity))
        End Function

        Private Shared Function ResolveHoverStroke(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                   ByVal opacity As Single,
                                                   ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(58, opacity))
            End If

            ' The danger outline blends the danger color with primary text at 0.18 and is far more
            ' opaque than the danger fill (132 against 34), so the outline carries most of the
            ' danger tone.
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                                                   ctx.TextColorTheme.PrimaryText,
                                                                   0.18F),
                                           ScaleAlphaByte(132, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Hover.Ring

            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.42F * opacity)
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(44, opacity))
        End Function

        ''' <summary>
        ''' The hover glyph reads the hover Ring layer rather than a glyph layer, tinting primary
        ''' text toward the ring color when that layer is enabled. The pressed glyph does the same
        ''' with the pressed ring.
        ''' </summary>
        Private Shared Function ResolveHoverGlyph(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                  ByVal opacity As Single,
                                                  ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(255, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                                                   ctx.TextColorTheme.PrimaryText,
                                                                   0.1F),
                                           ScaleAlphaByte(248, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Hover.Ring

            If layer.Enabled Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(ctx.TextColorTheme.PrimaryText, layer.Color, 0.18F),
                                           ScaleAlphaByte(236, opacity))
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(236, opacity))
        End Function

        ''' <summary>
        ''' Pressed alphas exceed hover alphas in every branch (Toolbar 40 vs 26, Danger 52 vs 34,
        ''' layer factor 0.38 vs 0.3, fallback 42 vs 26), so pressing reads as a deeper state.
        ''' </summary>
        Private Shared Function ResolvePressedFill(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                   ByVal opacity As Single,
                                                   ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(40, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                           ScaleAlphaByte(52, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Pressed.Fill

            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.38F * opacity)
            End If

            ' Where the hover fallback blends primary text with white, the pressed fallback blends
            ' it with black at the same 0.12 factor.
            Return ColorMath.WithAlpha(ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.Black, 0.12F),
                                       ScaleAlphaByte(42, opacity))
        End Function

        Private Shared Function ResolvePressedStroke(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                     ByVal opacity As Single,
                                                     ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(86, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                                                   ctx.TextColorTheme.PrimaryText,
                                                                   0.12F),
                                           ScaleAlphaByte(156, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Pressed.Ring

            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.52F * opacity)
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(66, opacity))
        End Function

        ''' <summary>
        ''' This is the strongest outline of any state (Toolbar 112, Danger 184, layer factor 0.74),
        ''' so focus stays visible over the hover fill it shares.
        ''' </summary>
        Private Shared Function ResolveFocusedStroke(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                     ByVal opacity As Single,
                                                     ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(112, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                                                   ctx.TextColorTheme.PrimaryText,
                                                                   0.1F),
                                           ScaleAlphaByte(184, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Focused.Ring

            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.74F * opacity)
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(96, opacity))
        End Function

        ''' <summary>
        ''' Toolbar and Danger reach full alpha 255 here. The Danger blend factor also drops from
        ''' 0.1 on hover to 0.06 when pressed.
        ''' </summary>
        Private Shared Function ResolvePressedGlyph(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                    ByVal opacity As Single,
                                                    ByVal intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(255, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger,
                                                                   ctx.TextColorTheme.PrimaryText,
                                                                   0.06F),
                                           ScaleAlphaByte(255, opacity))
            End If

            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.Pressed.Ring

            If layer.Enabled Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(ctx.TextColorTheme.PrimaryText, layer.Color, 0.24F),
                                           ScaleAlphaByte(250, opacity))
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(250, opacity))
        End Function

        ''' <summary>
        ''' Disabled colors never depend on intent, so a disabled Toolbar or Danger button looks the
        ''' same as any other disabled button.
        ''' </summary>
        Private Shared Function ResolveDisabledFill(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                    ByVal opacity As Single) As SKColor
            Dim layer As DRAVOLIOInteractionThemeLayer = ctx.InteractionTheme.DisabledFill

            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.34F * opacity)
            End If

            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(14, opacity))
        End Function

        ''' <summary>
        ''' Stroke and glyph always use the disabled text color; only the fill consults a theme
        ''' layer.
        ''' </summary>
        Private Shared Function ResolveDisabledStroke(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                      ByVal opacity As Single) As SKColor
            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(20, opacity))
        End Function

        Private Shared Function ResolveDisabledGlyph(ByVal ctx As Theming.DRAVOLIOThemeContext,
                                                     ByVal opacity As Single) As SKColor
            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(120, opacity))
        End Function

        ''' <summary>
        ''' Instance method because it uses the owned paints. Fill is painted before the 1 px stroke
        ''' so the outline sits on top. Each pass is skipped when its alpha is 0, which in the
        ''' Normal state skips both.
        ''' </summary>
        Private Sub DrawBackground(ByVal canvas As SKCanvas, ByVal boundsPx As SKRect, ByVal radius As Single,
                                   ByVal palette As GlyphButtonPalette)
            If canvas Is Nothing Then
                Exit Sub
            End If

            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Exit Sub
            End If

            If palette.FillColor.Alpha > 0 Then
                ' Every property is reassigned before drawing because the paint objects persist
                ' across calls. This keeps each draw in a known state whatever was assigned last.
                _backgroundFillPaint.IsAntialias = True
                _backgroundFillPaint.IsDither = True
                _backgroundFillPaint.Style = SKPaintStyle.Fill
                _backgroundFillPaint.Color = palette.FillColor
                _backgroundFillPaint.Shader = Nothing
                _backgroundFillPaint.ImageFilter = Nothing
                _backgroundFillPaint.BlendMode = SKBlendMode.SrcOver

                canvas.DrawRoundRect(boundsPx, radius, radius, _backgroundFillPaint)
            End If

            If palette.StrokeColor.Alpha > 0 Then
                _backgroundStrokePaint.IsAntialias = True
                _backgroundStrokePaint.IsDither = True
                _backgroundStrokePaint.Style = SKPaintStyle.Stroke
                ' Skia centers a stroke on the path, so this outline straddles the bounds edge and
                ' follows the same corner radius as the fill.
                _backgroundStrokePaint.StrokeWidth = 1.0F
                _backgroundStrokePaint.Color = palette.StrokeColor
                _backgroundStrokePaint.Shader = Nothing
                _backgroundStrokePaint.ImageFilter = Nothing
                _backgroundStrokePaint.BlendMode = SKBlendMode.SrcOver

                canvas.DrawRoundRect(boundsPx, radius, radius, _backgroundStrokePaint)
            End If
        End Sub

        ''' <summary>
        ''' Multiplies the color's own alpha, unlike ScaleAlphaByte, which scales a fixed base byte.
        ''' A factor of zero or less returns fully transparent. The upper clamp handles factors
        ''' above 1: alpha 200 with factor 1.5 gives 300, which is stored as 255.
        ''' </summary>
        Private Shared Function ScaleColorAlpha(ByVal color As SKColor, ByVal mul As Single) As SKColor
            If mul <= 0.0F Then
                Return SKColors.Transparent
            End If

            Dim alpha As Integer = CInt(Math.Round(color.Alpha * mul))

            If alpha < 0 Then
                alpha = 0
            End If

            If alpha > 255 Then
                alpha = 255
            End If

            Return ColorMath.WithAlpha(color, CByte(alpha))
        End Function

        ''' <summary>
        ''' Turns a base alpha into the opacity-scaled alpha used by every resolver. Because Draw
        ''' clamps opacity to 0..1, results stay between 0 and the base value, so the upper clamp
        ''' only matters for larger inputs.
        ''' </summary>
        Private Shared Function ScaleAlphaByte(ByVal value As Byte, ByVal opacity As Single) As Byte
            If opacity <= 0.0F Then
                Return 0
            End If

            ' Math.Round defaults to rounding halves to even. So 238 * 0.25 = 59.5 becomes 60,
            ' while 58 * 0.25 = 14.5 becomes 14.
            Dim result As Integer = CInt(Math.Round(value * opacity))

            If result < 0 Then
                result = 0
            End If

            If result > 255 Then
                result = 255
            End If

            Return CByte(result)
        End Function

        ''' <summary>
        ''' Non-finite input, including negative infinity, is treated as fully opaque rather than
        ''' hidden. Finite values are clamped, so -0.2 becomes 0 and 1.7 becomes 1.
        ''' </summary>
        Private Shared Function Clamp01(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            If value < 0.0F Then
                Return 0.0F
            End If

            If value > 1.0F Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' The flag is set before the paints are released, so a second call returns at once and
        ''' Draw stops at its first check.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Exit Sub
            End If

            _disposed = True

            SafeDispose(_backgroundFillPaint)
            SafeDispose(_backgroundStrokePaint)
        End Sub

        ''' <summary>
        ''' Exceptions from disposal go to the exception silencer instead of propagating. A failure
        ''' on the first paint therefore still lets the second one be released.
        ''' </summary>
        Private Shared Sub SafeDispose(ByVal resource As IDisposable)
            If resource Is Nothing Then
                Exit Sub
            End If

            Try
                resource.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(SafeDispose),
                                                           "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\GlyphButton\GlyphButtonRenderer.vb",
                                                           507)
            End Try
        End Sub

        ''' <summary>
        ''' Value type returned by ResolvePalette. Each Draw call builds a fresh one, so no color
        ''' state carries over between frames or between buttons.
        ''' </summary>
        Private Structure GlyphButtonPalette
            ' Fill resolves the rounded background color for the current state and intent.
            Friend FillColor As SKColor
            ' Stroke resolves the thin outline drawn around the rounded background.
            Friend StrokeColor As SKColor
            ' Glyph resolves the icon ink color for the current state and intent.
            Friend GlyphColor As SKColor
        End Structure

    End Class

End Namespace
