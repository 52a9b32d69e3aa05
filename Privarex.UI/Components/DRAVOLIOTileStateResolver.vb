' Builds everything a tile needs to draw one interaction state. It first folds the enabled, hover,
' pressed and selected flags into a single normalized state, and from that state it derives four
' things: surface colors blended toward the theme's interaction colors, an overlay spec built from
' the component contract, a shadow rectangle shifted vertically, and an icon offset and scale.
' ResolveRenderSpec is the only entry point. It feeds ResolveSurface, which combines per-state
' colors and blend strengths in ApplyInteractionSurface, and ResolveOverlaySpec, which defers to
' the shared interaction resolver. Every per-state switch matches exact values, so any normalized
' state outside the listed cases gets no color change, no offsets and a scale of 1. Missing theme
' pieces degrade to transparent or empty results rather than throwing.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>Tile-level state resolution for render geometry and contract-driven interaction overlays.</summary>
    Friend NotInheritable Class DRAVOLIOTileStateResolver

        ''' <summary>
        ''' Theme fill and ring colors for one state; a transparent value means the theme left that
        ''' part switched off.
        ''' </summary>
        Private Structure TileInteractionColors
            Friend Fill As SKColor
            Friend Ring As SKColor
        End Structure

        ''' <summary>
        ''' Per-state weights from 0 to 1; ApplyInteractionSurface multiplies them by a per-layer
        ''' factor to get each blend amount.
        ''' </summary>
        Private Structure TileSurfaceAdaptTuning
            Friend FillStrength As Single
            Friend RingStrength As Single
        End Structure

        ''' <summary>
        ''' The six colors of a tile's gradient, highlight and borders, either taken straight from
        ''' the tile theme or adjusted for the current state.
        ''' </summary>
        Friend Structure ResolvedTileSurface
            Friend BaseTop As SKColor
            Friend BaseMid As SKColor
            Friend BaseBottom As SKColor
            Friend InnerHighlight As SKColor
            Friend BorderHairline As SKColor
            Friend BorderInner As SKColor
        End Structure

        ''' <summary>
        ''' Everything one render needs for a tile in its current state.
        ''' </summary>
        Friend Structure TileStateRenderSpec
            Friend DRAVOLIOVisualInteractionState As DRAVOLIOInteractionState
            Friend ShadowRect As SKRect
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            Friend Surface As ResolvedTileSurface
            Friend IconOffsetY As Single
            Friend IconScaleMul As Single
        End Structure
        ''' <summary>
        ''' Only shared members are used, so no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ResolveRenderSpec(ByVal ctx As DRAVOLIOThemeContext, _
                                                 ByVal tileTheme As IMASTileTheme, _
                                                 ByVal contract As DRAVOLIOResolvedComponentContract, _
                                                 ByVal baseRect As SKRect, _
                                                 ByVal dpi As Single, _
                                                 ByVal enabled As Boolean, _
                                                 ByVal isHover As Boolean, _
                                                 ByVal isPressed As Boolean, _
                                                 ByVal isSelected As Boolean) As TileStateRenderSpec
            Dim raw As DRAVOLIOInteractionState = DRAVOLIOInteractionState.None
            ' A disabled tile ignores hover, pressed and selected entirely; otherwise the flags
            ' are combined. Focused is never set here, so the Focused branches below only apply if
            ' NormalizeState produces that value.
            If Not enabled Then
                raw = DRAVOLIOInteractionState.Disabled
            Else
                If isSelected Then raw = raw Or DRAVOLIOInteractionState.Selected
                If isPressed Then raw = raw Or DRAVOLIOInteractionState.Pressed
                If isHover Then raw = raw Or DRAVOLIOInteractionState.Hovered
            End If

            Dim state As DRAVOLIOInteractionState = DRAVOLIOInteractionResolver.NormalizeState(raw)
            ' A supplied contract is checked before any use, even when the state is None and no
            ' overlay is built.
            If contract IsNot Nothing Then contract.AssertConsumable()
            Dim resolvedSurface As ResolvedTileSurface = ResolveSurface(ctx, tileTheme, state)
            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = ResolveOverlaySpec(ctx, contract, state)

            Return New TileStateRenderSpec() With {
                .DRAVOLIOVisualInteractionState = state,
                .ShadowRect = ApplyShadowStateOffset(baseRect, state, dpi),
                .Overlay = overlay,
                .Surface = resolvedSurface,
                .IconOffsetY = ResolveIconOffsetY(state, dpi),
                .IconScaleMul = ResolveIconScaleMul(state)
            }
        End Function

        Private Shared Function ResolveSurface(ByVal ctx As DRAVOLIOThemeContext, _
                                               ByVal tileTheme As IMASTileTheme, _
                                               ByVal state As DRAVOLIOInteractionState) As ResolvedTileSurface
            Dim fallback As New ResolvedTileSurface() With {
                .BaseTop = SKColors.Transparent,
                .BaseMid = SKColors.Transparent,
                .BaseBottom = SKColors.Transparent,
                .InnerHighlight = SKColors.Transparent,
                .BorderHairline = SKColors.Transparent,
                .BorderInner = SKColors.Transparent
            }

            ' Without a context, tile theme or surface theme, every surface color is transparent.
            If ctx Is Nothing OrElse tileTheme Is Nothing OrElse tileTheme.Surface Is Nothing Then Return fallback

            Dim surface As DRAVOLIOTileSurfaceTheme = tileTheme.Surface
            Dim app As IMASAppTheme = ctx.Theme
            Dim base As New ResolvedTileSurface() With {
                .BaseTop = surface.BaseTop,
                .BaseMid = surface.BaseMid,
                .BaseBottom = surface.BaseBottom,
                .InnerHighlight = surface.InnerHighlight,
                .BorderHairline = surface.BorderHairline,
                .BorderInner = surface.BorderInner
            }

            ' Without an app theme, the tile theme's colors are used unchanged for every state.
            If app Is Nothing Then Return base
            Dim colors As TileInteractionColors = ResolveTileInteractionColors(app, state)
            Dim tuning As TileSurfaceAdaptTuning = ResolveTileSurfaceAdaptTuning(state)
            ' The theme's semantic disabled color, passed along so a disabled tile still gets
            ' tinted when the theme supplies no disabled colors of its own.
            Dim disabled As SKColor = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled
            Return ApplyInteractionSurface(base, colors, tuning, state, disabled)
        End Function

        Private Shared Function ResolveTileInteractionColors(ByVal app As IMASAppTheme, _
                                                             ByVal state As DRAVOLIOInteractionState) As TileInteractionColors
            Dim fallback As New TileInteractionColors() With {
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent
            }

            ' A missing interaction section yields transparent colors, which later makes
            ' ApplyInteractionSurface leave the surface unchanged for every state except Disabled.
            If app Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(app).Interaction Is Nothing Then Return fallback

            Dim colors As New TileInteractionColors() With {
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent
            }

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Fill.Enabled Then colors.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Ring.Enabled Then colors.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Ring.Color
                Case DRAVOLIOInteractionState.Pressed
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Fill.Enabled Then colors.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Ring.Enabled Then colors.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Ring.Color
                Case DRAVOLIOInteractionState.Selected
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Fill.Enabled Then colors.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Ring.Enabled Then colors.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Ring.Color
                Case DRAVOLIOInteractionState.Focused
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Fill.Enabled Then colors.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Ring.Enabled Then colors.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Ring.Color
                ' For Disabled, the ring is always the semantic disabled color with no enable flag
                ' checked, while the fill still depends on DisabledFill being enabled.
                Case DRAVOLIOInteractionState.Disabled
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.DisabledFill.Enabled Then colors.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.DisabledFill.Color
                    colors.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled
            End Select

            Return colors
        End Function

        Private Shared Function ResolveTileSurfaceAdaptTuning(ByVal state As DRAVOLIOInteractionState) As TileSurfaceAdaptTuning
            Dim tuning As New TileSurfaceAdaptTuning With {
                .FillStrength = 0.0F,
                .RingStrength = 0.0F
            }

            ' Selected has the strongest ring weight and Pressed the strongest fill weight, so
            ' those states shift borders and body the most.
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    tuning.FillStrength = 0.16F
                    tuning.RingStrength = 0.2F
                Case DRAVOLIOInteractionState.Pressed
                    tuning.FillStrength = 0.22F
                    tuning.RingStrength = 0.18F
                Case DRAVOLIOInteractionState.Selected
                    tuning.FillStrength = 0.18F
                    tuning.RingStrength = 0.3F
                Case DRAVOLIOInteractionState.Focused
                    tuning.FillStrength = 0.14F
                    tuning.RingStrength = 0.24F
                Case DRAVOLIOInteractionState.Disabled
                    tuning.FillStrength = 0.2F
                    tuning.RingStrength = 0.16F
            End Select

            ' The constants are already within range; clamping keeps the 0 to 1 rule if they are
            ' edited.
            tuning.FillStrength = Clamp01(tuning.FillStrength)
            tuning.RingStrength = Clamp01(tuning.RingStrength)
            Return tuning
        End Function

        Private Shared Function ApplyInteractionSurface(ByVal baseSurface As ResolvedTileSurface, _
                                                        ByVal colors As TileInteractionColors, _
                                                        ByVal tuning As TileSurfaceAdaptTuning, _
                                                        ByVal state As DRAVOLIOInteractionState, _
                                                        ByVal disabledColor As SKColor) As ResolvedTileSurface
            ' The resting state keeps the theme colors exactly, including their alpha values.
            If state = DRAVOLIOInteractionState.None Then Return baseSurface

            Dim fillStrength As Single = Clamp01(tuning.FillStrength)
            Dim ringStrength As Single = Clamp01(tuning.RingStrength)

            Dim fillColor As SKColor = colors.Fill
            Dim ringColor As SKColor = colors.Ring
            ' When the theme gives no usable disabled color (alpha 0), the semantic disabled color
            ' is used in its place so disabled tiles still change visibly.
            If state = DRAVOLIOInteractionState.Disabled AndAlso fillColor.Alpha = 0 Then fillColor = disabledColor
            If state = DRAVOLIOInteractionState.Disabled AndAlso ringColor.Alpha = 0 Then ringColor = disabledColor

            ' With both colors transparent, nothing changes, including the white highlight and
            ' alpha bumps below, which would otherwise apply without any theme color.
            If fillColor.Alpha = 0 AndAlso ringColor.Alpha = 0 Then
                Return baseSurface
            End If

            Dim baseTop As SKColor = baseSurface.BaseTop
            Dim baseMid As SKColor = baseSurface.BaseMid
            Dim baseBottom As SKColor = baseSurface.BaseBottom
            Dim innerHighlight As SKColor = baseSurface.InnerHighlight
            Dim borderHairline As SKColor = baseSurface.BorderHairline
            Dim borderInner As SKColor = baseSurface.BorderInner

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    ' Each blend amount is the state weight times a layer factor; Hovered's middle
                    ' band uses 0.16 × 0.18 = 0.0288, a small shift toward the fill color.
                    baseTop = ColorMath.Mix(baseTop, fillColor, fillStrength * 0.14F)
                    baseMid = ColorMath.Mix(baseMid, fillColor, fillStrength * 0.18F)
                    baseBottom = ColorMath.Mix(baseBottom, fillColor, fillStrength * 0.14F)
                    ' The hover highlight moves toward white regardless of theme, and its alpha
                    ' rises by 10, capped by ClampByte, so an alpha of 250 becomes 255.
                    innerHighlight = ColorMath.WithAlpha(ColorMath.Mix(innerHighlight, SKColors.White, 0.08F), ClampByte(innerHighlight.Alpha + 10))
                    borderHairline = ColorMath.WithAlpha(ColorMath.Mix(borderHairline, ringColor, ringStrength * 0.42F), ClampByte(borderHairline.Alpha + 12))
                    borderInner = ColorMath.WithAlpha(ColorMath.Mix(borderInner, ringColor, ringStrength * 0.26F), ClampByte(borderInner.Alpha + 10))
                Case DRAVOLIOInteractionState.Pressed
                    baseTop = ColorMath.Mix(baseTop, fillColor, fillStrength * 0.14F)
                    baseMid = ColorMath.Mix(baseMid, fillColor, fillStrength * 0.2F)
                    baseBottom = ColorMath.Mix(baseBottom, fillColor, fillStrength * 0.24F)
                    ' This uses the baseTop value already changed by the Pressed branch above, so
                    ' reordering these lines would change the result. Alpha is scaled by 0.72 and
                    ' rounded by CInt, so 201 becomes 145.
                    innerHighlight = ColorMath.WithAlpha(ColorMath.Mix(innerHighlight, baseTop, 0.18F), ClampByte(CInt(innerHighlight.Alpha * 0.72F)))
                    borderHairline = ColorMath.WithAlpha(ColorMath.Mix(borderHairline, ringColor, ringStrength * 0.34F), ClampByte(borderHairline.Alpha + 8))
                    borderInner = ColorMath.WithAlpha(ColorMath.Mix(borderInner, ringColor, ringStrength * 0.2F), ClampByte(CInt(borderInner.Alpha * 0.84F)))
                Case DRAVOLIOInteractionState.Selected
                    baseTop = ColorMath.Mix(baseTop, fillColor, fillStrength * 0.12F)
                    baseMid = ColorMath.Mix(baseMid, fillColor, fillStrength * 0.22F)
                    baseBottom = ColorMath.Mix(baseBottom, fillColor, fillStrength * 0.2F)
                    innerHighlight = ColorMath.WithAlpha(ColorMath.Mix(innerHighlight, fillColor, fillStrength * 0.12F), ClampByte(innerHighlight.Alpha + 6))
                    ' Selected gives the border hairline the largest move, 0.3 × 0.56 = 0.168
                    ' toward the ring, plus 20 alpha.
                    borderHairline = ColorMath.WithAlpha(ColorMath.Mix(borderHairline, ringColor, ringStrength * 0.56F), ClampByte(borderHairline.Alpha + 20))
                    borderInner = ColorMath.WithAlpha(ColorMath.Mix(borderInner, ringColor, ringStrength * 0.4F), ClampByte(borderInner.Alpha + 22))
                Case DRAVOLIOInteractionState.Focused
                    baseTop = ColorMath.Mix(baseTop, fillColor, fillStrength * 0.12F)
                    baseMid = ColorMath.Mix(baseMid, fillColor, fillStrength * 0.16F)
                    baseBottom = ColorMath.Mix(baseBottom, fillColor, fillStrength * 0.14F)
                    innerHighlight = ColorMath.WithAlpha(ColorMath.Mix(innerHighlight, SKColors.White, 0.06F), ClampByte(innerHighlight.Alpha + 8))
                    borderHairline = ColorMath.WithAlpha(ColorMath.Mix(borderHairline, ringColor, ringStrength * 0.48F), ClampByte(borderHairline.Alpha + 14))
                    borderInner = ColorMath.WithAlpha(ColorMath.Mix(borderInner, ringColor, ringStrength * 0.3F), ClampByte(borderInner.Alpha + 12))
                Case DRAVOLIOInteractionState.Disabled
                    baseTop = ColorMath.Mix(baseTop, fillColor, fillStrength * 0.18F)
                    baseMid = ColorMath.Mix(baseMid, fillColor, fillStrength * 0.22F)
                    baseBottom = ColorMath.Mix(baseBottom, fillColor, fillStrength * 0.24F)
                    ' The disabled highlight keeps its color and only fades, e.g. alpha 100
                    ' becomes 42.
                    innerHighlight = ColorMath.WithAlpha(innerHighlight, ClampByte(CInt(innerHighlight.Alpha * 0.42F)))
                    borderHairline = ColorMath.WithAlpha(ColorMath.Mix(borderHairline, ringColor, ringStrength * 0.3F), ClampByte(CInt(borderHairline.Alpha * 0.65F)))
                    borderInner = ColorMath.WithAlpha(ColorMath.Mix(borderInner, ringColor, ringStrength * 0.34F), ClampByte(CInt(borderInner.Alpha * 0.58F)))
            End Select

            Return New ResolvedTileSurface() With {
                .BaseTop = baseTop,
                .BaseMid = baseMid,
                .BaseBottom = baseBottom,
                .InnerHighlight = innerHighlight,
                .BorderHairline = borderHairline,
                .BorderInner = borderInner
            }
        End Function

        Private Shared Function ResolveOverlaySpec(ByVal ctx As DRAVOLIOThemeContext, _
                                                   ByVal contract As DRAVOLIOResolvedComponentContract, _
                                                   ByVal state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec
            ' The resting state skips the contract and returns an overlay that draws nothing.
            If state = DRAVOLIOInteractionState.None Then Return EmptyOverlaySpec()
            ' With no theme or contract, the tile still gets an empty overlay instead of an error.
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then Return EmptyOverlaySpec()
            contract.AssertConsumable()
            Return DRAVOLIOInteractionResolver.Build(contract, state, ctx.Theme, DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' An overlay that draws nothing: both parts disabled, transparent colors, normal SrcOver
        ''' blending, no extra insets and state None.
        ''' </summary>
        Private Shared Function EmptyOverlaySpec() As DRAVOLIOVisualInteractionOverlaySpec
            Return New DRAVOLIOVisualInteractionOverlaySpec() With {
                .FillEnabled = False,
                .RingEnabled = False,
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent,
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 0.0F,
                .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed,
                .State = DRAVOLIOInteractionState.None
            }
        End Function

        ''' <summary>
        ''' Shifts the shadow vertically by a DPI-scaled amount, keeping its size; with y growing
        ''' downward, negative values lift it. At dpi 2, Hovered moves it up 1.1 px and Pressed
        ''' moves it down 1.5 px, while Focused and Disabled leave it in place.
        ''' </summary>
        Private Shared Function ApplyShadowStateOffset(ByVal baseRect As SKRect, _
                                                       ByVal state As DRAVOLIOInteractionState, _
                                                       ByVal dpi As Single) As SKRect
            Dim yOffset As Single = 0.0F
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    yOffset = -0.55F * dpi
                Case DRAVOLIOInteractionState.Pressed
                    yOffset = 0.75F * dpi
                Case DRAVOLIOInteractionState.Selected
                    yOffset = -0.15F * dpi
                Case Else
                    yOffset = 0.0F
            End Select
            Return New SKRect(baseRect.Left, baseRect.Top + yOffset, baseRect.Right, baseRect.Bottom + yOffset)
        End Function

        ''' <summary>
        ''' Moves the icon in the same direction as the shadow but by less, e.g. Pressed at dpi 2
        ''' drops it 0.9 px against the shadow's 1.5 px.
        ''' </summary>
        Private Shared Function ResolveIconOffsetY(ByVal state As DRAVOLIOInteractionState, _
                                                   ByVal dpi As Single) As Single
            Dim offsetY As Single
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    offsetY = -0.2F * dpi
                Case DRAVOLIOInteractionState.Pressed
                    offsetY = 0.45F * dpi
                Case DRAVOLIOInteractionState.Selected
                    offsetY = -0.1F * dpi
                Case Else
                    offsetY = 0.0F
            End Select
            Return offsetY
        End Function

        ''' <summary>
        ''' A multiplier on the icon's size: it grows slightly on hover or selection and shrinks
        ''' slightly when pressed.
        ''' </summary>
        Private Shared Function ResolveIconScaleMul(ByVal state As DRAVOLIOInteractionState) As Single
            Dim scaleMul As Single
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    scaleMul = 1.02F
                Case DRAVOLIOInteractionState.Pressed
                    scaleMul = 0.985F
                Case DRAVOLIOInteractionState.Selected
                    scaleMul = 1.01F
                Case Else
                    scaleMul = 1.0F
            End Select
            Return scaleMul
        End Function

        ''' <summary>
        ''' NaN and infinities become 0, so a bad weight disables the blend instead of spreading NaN
        ''' into the colors.
        ''' </summary>
        Private Shared Function Clamp01(ByVal v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Needed because alpha adjustments add to values that may already be near 255, e.g. 250 +
        ''' 12 gives 262, which is stored as 255.
        ''' </summary>
        Private Shared Function ClampByte(ByVal v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

End Namespace
