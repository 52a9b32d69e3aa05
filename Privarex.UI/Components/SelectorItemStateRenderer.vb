' Paints the chip behind one selector item for its interaction state and resolves the text, icon
' and badge colours that match it. DrawSurface draws five layers in order: the base gradient, the
' wash and gloss effects, an inner halo, a two-rim border, and finally the interaction overlay.
' Most of these layers, and the text and badge colours, take their tint from one fill/ring pair
' that ResolveContractVisual derives from the interaction overlay spec built for the selector item
' contract. The icon colour uses fixed weights only. Each painter call receives the same
' environment, DPI and rectangle, so the layers line up.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Holds no per-item state besides the two injected painters, so one instance can serve any
    ''' number of items; each state-dependent value is recomputed from the state and environment
    ''' passed in on every call.
    ''' </summary>
    Friend NotInheritable Class SelectorItemStateRenderer

        ''' <summary>
        ''' Painter for the chip base gradient and its wash/gloss effects; it must be non-null, and
        ''' the constructor enforces this.
        ''' </summary>
        Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Painter used only by DrawStateHalo for the inner halo.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Resolved once per type when the class is first used. If the resolver throws, the shared
        ''' initialisation fails and the class cannot be used at all.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSelectorItemControl))
        ''' <summary>
        ''' Shared initialisers run in the order they are written, so this field must stay below
        ''' _contract; moved above it, the scope would be created with an unset contract. The five
        ''' layers listed here cover every layer checked later in DrawSurface and BuildOverlaySpec.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOSelectorItemControl)("SelectorItemStateRenderer", _contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

        ''' <summary>
        ''' Rejects null painters up front so that no drawing method needs a null check on its
        ''' painters.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, shadow As DRAVOLIOShadowPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

            _p = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Interaction tint reduced to two colour/strength pairs; each strength is the colour's
        ''' alpha scaled into 0..1, and a disabled part carries Transparent with strength 0.
        ''' </summary>
        Private Structure ContractVisual
            Friend FillColor As SKColor
            Friend FillStrength As Single
            Friend RingColor As SKColor
            Friend RingStrength As Single
        End Structure

        ' =====================================================================
        ' Surface
        ' =====================================================================

        Friend Sub DrawSurface(canvas As SKCanvas,
                       lay As SelectorItemLayout.Metrics,
                       baseR As SKRect,
                       radiusPx As Single,
                       st As DRAVOLIOInteractionState,
                       env As SelectorItemRenderEnv)

            ' Rectangles of one pixel or less in either dimension are skipped, so the gradients
            ' and insets below never work on a degenerate area.
            If canvas Is Nothing OrElse baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return
            ' Passes if any one of the five layers is available to the shared scope. The later
            ' check in BuildOverlaySpec is narrower and asks only for Hover or Pressed.
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                   DRAVOLIORenderLayer.Shadow,
                   DRAVOLIORenderLayer.Text,
                   DRAVOLIORenderLayer.Hover,
                   DRAVOLIORenderLayer.Pressed)

            ' The base is painted without a shadow; only the halo painter touches shadow-like
            ' effects, and it does so after the effects layer.
            Dim baseSpec = BuildChipBaseSpec(env, st)
            _p.DrawChipBaseNoShadow(
                canvas,
                env.ThemeContext,
                baseR,
                radiusPx,
                env.Dpi,
                baseSpec)

            ' The effects call receives baseSpec as well, so the wash and gloss are laid over the
            ' same base parameters that were just painted.
            Dim fxSpec = BuildChipFxSpec(env, st)
            _p.DrawChipFxSSOT(canvas, baseR, radiusPx, env.Dpi, baseSpec, fxSpec)

            ' Halo, border and overlay are drawn after the base in this order, so each later layer
            ' paints over the earlier ones; reordering them would bury the rims or the overlay
            ' under the gradient.
            DrawStateHalo(canvas, baseR, st, env)

            DrawChipBorderHierarchy(canvas, lay, baseR, radiusPx, st, env)
            ' For an interactive state this is the fifth time per draw that the overlay spec is
            ' built. BuildChipBaseSpec, BuildChipFxSpec, DrawStateHalo and DrawChipBorderHierarchy
            ' each rebuild it through ResolveContractVisual.
            Dim overlaySpec = BuildOverlaySpec(st, env)
            ' The overlay is drawn only when the spec enables a fill or a ring; otherwise the chip
            ' keeps just the layers painted above.
            If overlaySpec.FillEnabled OrElse overlaySpec.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, baseR, radiusPx, overlaySpec, env.Dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If
        End Sub

        ' =====================================================================
        ' Colores resueltos para componentes asociados
        ' =====================================================================

        Friend Function ResolveItemTextColor(st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv) As SKColor
            ' Disabled is handled before the contract is consulted, so a disabled item's text
            ' ignores any ring tint.
            Dim textColor As SKColor = env.Core.TextColor
            If st = DRAVOLIOInteractionState.Disabled Then
                Return ColorMath.Mix(textColor, env.Foundation.Semantics.Disabled, 0.42F)
            End If

            Dim visual = ResolveContractVisual(st, env)
            ' Without a visible ring the text keeps its core colour in every state.
            If visual.RingColor.Alpha = 0 OrElse visual.RingStrength <= 0.0F Then Return textColor

            ' The mix weight scales with ring strength. For example, a Selected ring with alpha
            ' 128 has strength 128/255 ≈ 0.502, giving a weight of 0.28 × 0.502 ≈ 0.141. Hovered,
            ' Pressed and Focused share the smaller 0.18 factor.
            Select Case st
                Case DRAVOLIOInteractionState.Hovered
                    Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Selected
                    Return ColorMath.Mix(textColor, visual.RingColor, 0.28F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Pressed
                    Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Focused
                    Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)
                Case Else
                    Return textColor
            End Select
        End Function

        ''' <summary>
        ''' Unlike the text and badge colours, the icon colour never reads the contract. Each state
        ''' mixes the core icon colour toward its own fixed partner colour with a fixed weight, so
        ''' the result is the same for every theme overlay.
        ''' </summary>
        Friend Function ResolveItemIconColor(st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv) As SKColor
            Dim baseIcon As SKColor = env.Core.IconColor
            Dim iconLift As SKColor = env.Core.IconLiftColor
            Dim iconGlow As SKColor = env.Core.IconGlowColor
            Dim iconSelected As SKColor = env.Core.IconSelectedColor

            Select Case st
                Case DRAVOLIOInteractionState.Disabled
                    Return ColorMath.Mix(baseIcon, env.Foundation.Semantics.Disabled, 0.46F)
                Case DRAVOLIOInteractionState.Hovered
                    Return ColorMath.Mix(baseIcon, iconLift, 0.34F)
                Case DRAVOLIOInteractionState.Selected
                    ' Selected pulls furthest toward the selected icon colour (0.74), and Pressed
                    ' uses the same partner colour at a lighter 0.46.
                    Return ColorMath.Mix(baseIcon, iconSelected, 0.74F)
                Case DRAVOLIOInteractionState.Pressed
                    Return ColorMath.Mix(baseIcon, iconSelected, 0.46F)
                Case DRAVOLIOInteractionState.Focused
                    Return ColorMath.Mix(baseIcon, iconGlow, 0.34F)
                Case Else
                    Return baseIcon
            End Select
        End Function

        ''' <summary>
        ''' Follows the same scheme as ResolveItemTextColor but uses the badge palette and its own
        ''' weights. Selected has the heaviest factor (0.34) and Pressed the lightest (0.14).
        ''' </summary>
        Friend Function ResolveBadgeTextColor(st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv) As SKColor
            Dim badgeText As SKColor = env.Badge.TextColor
            If st = DRAVOLIOInteractionState.Disabled Then
                Return ColorMath.Mix(badgeText, env.Foundation.Semantics.Disabled, 0.40F)
            End If

            Dim visual = ResolveContractVisual(st, env)
            ' A transparent ring, or one with zero strength, leaves the badge text at its palette
            ' colour for every state.
            If visual.RingColor.Alpha = 0 OrElse visual.RingStrength <= 0.0F Then Return badgeText

            Select Case st
                Case DRAVOLIOInteractionState.Selected
                    Return ColorMath.Mix(badgeText, visual.RingColor, 0.34F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Hovered
                    Return ColorMath.Mix(badgeText, visual.RingColor, 0.20F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Pressed
                    Return ColorMath.Mix(badgeText, visual.RingColor, 0.14F * visual.RingStrength)
                Case DRAVOLIOInteractionState.Focused
                    Return ColorMath.Mix(badgeText, visual.RingColor, 0.18F * visual.RingStrength)
                Case Else
                    Return badgeText
            End Select
        End Function

        ''' <summary>
        ''' Computes the top and bottom colours and the gradient fade point for the chip base. There
        ''' are two paths: the contract fill tints the colours when one is present, and fixed brand
        ''' nudges apply otherwise.
        ''' </summary>
        Private Function BuildChipBaseSpec(env As SelectorItemRenderEnv,
                           st As DRAVOLIOInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec

            Dim topBase As SKColor = env.Chip.BaseTop
            Dim botBase As SKColor = env.Chip.BaseBottom
            ' Default fade point; each interactive state replaces it with its own value in both
            ' paths.
            Dim gradFade As Single = 0.56F
            Dim visual = ResolveContractVisual(st, env)
            Dim fillStrength = visual.FillStrength
            Dim fillColor = visual.FillColor

            ' Fill strength lies in 0..1, so every weight of the form "a − strength × b" below
            ' stays positive. For example, Hovered at full strength gives 0.26 − 0.14 = 0.12, and
            ' at strength 0.5 it gives 0.19. Clamp01 only guards the range.
            If fillStrength > 0.0F AndAlso fillColor.Alpha > 0 Then
                Select Case st
                    Case DRAVOLIOInteractionState.Hovered
                        topBase = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.26F - fillStrength * 0.14F))
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.14F + fillStrength * 0.08F)

                        botBase = ColorMath.Mix(fillColor, env.Surface.SurfaceMid, Clamp01(0.18F - fillStrength * 0.10F))
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandHighlight, 0.08F + fillStrength * 0.05F)

                        gradFade = 0.545F

                    Case DRAVOLIOInteractionState.Selected
                        topBase = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.20F - fillStrength * 0.10F))
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.18F + fillStrength * 0.10F)

                        botBase = ColorMath.Mix(fillColor, env.Surface.SurfaceMid, Clamp01(0.14F - fillStrength * 0.08F))
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandPrimarySoft, 0.16F + fillStrength * 0.08F)

                        gradFade = 0.532F

                    ' Pressed mixes toward the mid and bottom surface colours with no brand
                    ' colour, unlike the lighter states above it.
                    Case DRAVOLIOInteractionState.Pressed
                        topBase = ColorMath.Mix(fillColor, env.Surface.SurfaceMid, Clamp01(0.26F - fillStrength * 0.08F))
                        botBase = ColorMath.Mix(fillColor, env.Surface.SurfaceBot, Clamp01(0.24F - fillStrength * 0.06F))

                        gradFade = 0.585F

                    Case DRAVOLIOInteractionState.Focused
                        topBase = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.30F - fillStrength * 0.12F))
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.08F)

                        botBase = ColorMath.Mix(fillColor, env.Surface.SurfaceMid, Clamp01(0.24F - fillStrength * 0.10F))
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandHighlight, 0.06F)

                        gradFade = 0.548F

                    ' Disabled uses the largest surface weights here (0.44 and 0.40 before the
                    ' strength term).
                    Case DRAVOLIOInteractionState.Disabled
                        topBase = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.44F - fillStrength * 0.10F))
                        botBase = ColorMath.Mix(fillColor, env.Surface.SurfaceMid, Clamp01(0.40F - fillStrength * 0.08F))

                        gradFade = 0.530F

                End Select
            Else
                ' When there is no fill tint, the chip base colours are nudged by fixed weights.
                ' Disabled, Enabled and None fall to Case Else and keep the base colours
                ' unchanged.
                Select Case st
                    Case DRAVOLIOInteractionState.Hovered
                        topBase = ColorMath.Mix(topBase, env.Surface.SurfaceTop, 0.18F)
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.18F)
                        botBase = ColorMath.Mix(botBase, env.Surface.SurfaceMid, 0.10F)
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandHighlight, 0.10F)
                        gradFade = 0.545F
                    Case DRAVOLIOInteractionState.Selected
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.22F)
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandPrimarySoft, 0.18F)
                        gradFade = 0.535F
                    Case DRAVOLIOInteractionState.Pressed
                        topBase = ColorMath.Mix(topBase, env.Surface.SurfaceBot, 0.06F)
                        botBase = ColorMath.Mix(botBase, env.Surface.SurfaceBot, 0.09F)
                        gradFade = 0.585F
                    Case DRAVOLIOInteractionState.Focused
                        topBase = ColorMath.Mix(topBase, env.Foundation.Brand.BrandSilverSoft, 0.12F)
                        botBase = ColorMath.Mix(botBase, env.Foundation.Brand.BrandHighlight, 0.08F)
                        gradFade = 0.548F
                    Case Else
                        gradFade = 0.56F
                End Select
            End If

            ' Each colour is forced opaque before its alpha is read. Because of that,
            ' ResolveBaseAlpha returns 255 for both ends, and ResolveMidAlpha averages 255 and 255
            ' to 255, so all three alpha arguments come out as 255.
            Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
                env.AppTheme,
                env.Surface,
                gradFade,
                ResolveBaseAlpha(ForceOpaque(topBase)),
                ResolveMidAlpha(ForceOpaque(topBase), ForceOpaque(botBase)),
                ResolveBaseAlpha(ForceOpaque(botBase)))
        End Function

        ''' <summary>
        ''' Builds the wash and inner-gloss parameters. Every value starts from the chip defaults
        ''' and is replaced only when the contract supplies a fill. Enabled and None have no case,
        ''' so they always keep the defaults.
        ''' </summary>
        Private Function BuildChipFxSpec(env As SelectorItemRenderEnv,
                         st As DRAVOLIOInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec

            Dim washCol = env.Chip.WashColor
            Dim glossCol = env.Chip.InnerGlossColor
            Dim washA = env.Chip.WashAlpha
            Dim glossA = env.Chip.InnerGlossAlpha
            Dim glossFade = env.Chip.InnerGlossFadeT
            Dim insetMul = env.Chip.InnerInsetMul
            Dim radMul = env.Chip.InnerRadMul
            Dim visual = ResolveContractVisual(st, env)
            Dim fillStrength = visual.FillStrength
            Dim fillColor = visual.FillColor

            If fillStrength > 0.0F AndAlso fillColor.Alpha > 0 Then
                Select Case st
                    Case DRAVOLIOInteractionState.Hovered
                        washCol = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.22F - fillStrength * 0.08F))
                        washCol = ColorMath.Mix(washCol, env.Foundation.Brand.BrandHighlight, 0.12F + fillStrength * 0.06F)

                        glossCol = ColorMath.Mix(fillColor, SKColors.White, 0.18F + fillStrength * 0.18F)
                        glossCol = ColorMath.Mix(glossCol, env.Foundation.Brand.BrandSilverSoft, 0.10F)

                        ' CInt rounds to the nearest integer, with halves going to even, and
                        ' ClampByte caps the result at 255. For example, a WashAlpha of 40 on a
                        ' Hovered chip with full fill strength gives 40 × 1.9 = 76.
                        washA = ClampByte(CInt(env.Chip.WashAlpha * (1.45F + 0.45F * fillStrength)))
                        glossA = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.4F + 0.35F * fillStrength)))
                        glossFade = Clamp01(0.30F - fillStrength * 0.06F)
                        ' The inset multiplier shrinks as fill strength grows but never goes below
                        ' 0, while the radius multiplier grows without a clamp.
                        insetMul = Math.Max(0.0F, env.Chip.InnerInsetMul - fillStrength * 0.012F)
                        radMul = env.Chip.InnerRadMul + fillStrength * 0.028F

                    Case DRAVOLIOInteractionState.Selected
                        washCol = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.16F - fillStrength * 0.06F))
                        washCol = ColorMath.Mix(washCol, env.Foundation.Brand.BrandHighlight, 0.16F + fillStrength * 0.08F)

                        glossCol = ColorMath.Mix(fillColor, SKColors.White, 0.18F + fillStrength * 0.18F)
                        glossCol = ColorMath.Mix(glossCol, env.Foundation.Brand.BrandSilverSoft, 0.14F)

                        washA = ClampByte(CInt(env.Chip.WashAlpha * (1.6F + 0.5F * fillStrength)))
                        glossA = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.5F + 0.4F * fillStrength)))
                        glossFade = Clamp01(0.285F - fillStrength * 0.05F)
                        insetMul = Math.Max(0.0F, env.Chip.InnerInsetMul - fillStrength * 0.014F)
                        radMul = env.Chip.InnerRadMul + fillStrength * 0.032F

                    ' Pressed is the only state that lowers the wash and gloss alphas below the
                    ' defaults (factors under 1). It also widens the inset and narrows the radius
                    ' multiplier, and both are left unclamped.
                    Case DRAVOLIOInteractionState.Pressed
                        washCol = ColorMath.Mix(fillColor, env.Surface.SurfaceBot, Clamp01(0.28F - fillStrength * 0.08F))
                        glossCol = ColorMath.Mix(fillColor, SKColors.White, 0.08F + fillStrength * 0.10F)
                        washA = ClampByte(CInt(env.Chip.WashAlpha * (0.85F + 0.10F * fillStrength)))
                        glossA = ClampByte(CInt(env.Chip.InnerGlossAlpha * (0.55F + 0.10F * fillStrength)))
                        glossFade = Clamp01(0.36F - fillStrength * 0.02F)
                        insetMul = env.Chip.InnerInsetMul + 0.012F - fillStrength * 0.004F
                        radMul = env.Chip.InnerRadMul - 0.014F + fillStrength * 0.004F

                    ' Focused changes only colours, alphas and the fade; the inset and radius
                    ' multipliers keep their defaults.
                    Case DRAVOLIOInteractionState.Focused
                        washCol = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, Clamp01(0.24F - fillStrength * 0.08F))
                        washCol = ColorMath.Mix(washCol, env.Foundation.Brand.BrandHighlight, 0.08F)

                        glossCol = ColorMath.Mix(fillColor, SKColors.White, 0.14F + fillStrength * 0.14F)

                        washA = ClampByte(CInt(env.Chip.WashAlpha * (1.18F + 0.20F * fillStrength)))
                        glossA = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.16F + 0.18F * fillStrength)))
                        glossFade = Clamp01(0.31F - fillStrength * 0.04F)

                    ' Disabled uses fixed weights that ignore fill strength, so any non-zero
                    ' disabled fill gives the same effects.
                    Case DRAVOLIOInteractionState.Disabled
                        washCol = ColorMath.Mix(fillColor, env.Surface.SurfaceTop, 0.24F)
                        glossCol = ColorMath.Mix(fillColor, SKColors.White, 0.12F)
                        washA = ClampByte(CInt(env.Chip.WashAlpha * 0.65F))
                        glossA = ClampByte(CInt(env.Chip.InnerGlossAlpha * 0.55F))
                End Select
            End If

            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
                .WashColor = washCol,
                .WashAlpha = washA,
                .InnerGlossColor = glossCol,
                .InnerGlossAlpha = glossA,
                .InnerGlossFadeT = glossFade,
                .InnerInsetMul = insetMul,
                .InnerRadMul = radMul
            }
        End Function

        ' =====================================================================
        ' Frame / borde jerárquico del item
        ' =====================================================================

        Private Sub DrawChipBorderHierarchy(canvas As SKCanvas,
                                    lay As SelectorItemLayout.Metrics,
                                    baseR As SKRect,
                                    radiusPx As Single,
                                    st As DRAVOLIOInteractionState,
                                    env As SelectorItemRenderEnv)

            ' Draws up to two rims: an outer one on the chip edge and an inner one inset from it.
            ' Their colours, alphas and width scales depend on the state and the ring strength.
            If canvas Is Nothing OrElse baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            ' The inner rim starts as the base rim mixed 0.42 toward the surface's inner border
            ' colour, so the two rims differ even before any tint.
            Dim outerRim As SKColor = env.Chip.BaseRim
            Dim innerRim As SKColor = ColorMath.Mix(env.Chip.BaseRim, env.Surface.BorderInner, 0.42F)
            Dim outerA As Byte = 0
            Dim innerA As Byte = 0
            Dim outerWidthSc As Single = 1.0F
            Dim innerWidthSc As Single = 0.8F

            Dim visual = ResolveContractVisual(st, env)
            Dim interactionStrength = visual.RingStrength
            Dim focusCol = visual.RingColor

            ' The ring colour tints both rims in proportion to its strength; the outer rim takes
            ' more of it (0.58 × strength) than the inner rim (0.34 × strength).
            If interactionStrength > 0.0F AndAlso focusCol.Alpha > 0 Then
                outerRim = ColorMath.Mix(outerRim, focusCol, Clamp01(0.58F * interactionStrength))
                innerRim = ColorMath.Mix(innerRim, focusCol, Clamp01(0.34F * interactionStrength))

                ' Disabled has no case here, and the idle branch below accepts only None and
                ' Enabled. A disabled item therefore ends with both alphas at 0 and gets no rim
                ' from this method.
                Select Case st
                    Case DRAVOLIOInteractionState.Hovered
                        outerA = ClampByte(CInt(64.0F * interactionStrength))
                        innerA = ClampByte(CInt(28.0F * interactionStrength))
                        outerWidthSc = 1.0F + 0.08F * interactionStrength
                        innerWidthSc = 0.84F + 0.06F * interactionStrength

                    ' At full strength Selected gives alphas 86/38 and width scales 1.14/0.96, the
                    ' strongest rim of any state.
                    Case DRAVOLIOInteractionState.Selected
                        outerA = ClampByte(CInt(86.0F * interactionStrength))
                        innerA = ClampByte(CInt(38.0F * interactionStrength))
                        outerWidthSc = 1.0F + 0.14F * interactionStrength
                        innerWidthSc = 0.86F + 0.10F * interactionStrength

                    Case DRAVOLIOInteractionState.Pressed
                        outerA = ClampByte(CInt(42.0F * interactionStrength))
                        innerA = ClampByte(CInt(16.0F * interactionStrength))
                        outerWidthSc = 1.0F + 0.03F * interactionStrength
                        innerWidthSc = 0.82F + 0.03F * interactionStrength

                    Case DRAVOLIOInteractionState.Focused
                        outerA = ClampByte(CInt(58.0F * interactionStrength))
                        innerA = ClampByte(CInt(24.0F * interactionStrength))
                        outerWidthSc = 1.0F + 0.08F * interactionStrength
                        innerWidthSc = 0.84F + 0.06F * interactionStrength
                End Select
            ElseIf st = DRAVOLIOInteractionState.None OrElse st = DRAVOLIOInteractionState.Enabled Then
                outerRim = ColorMath.Mix(outerRim, env.Surface.BorderOuter, 0.28F)
                innerRim = ColorMath.Mix(innerRim, env.Surface.BorderInner, 0.22F)
                outerA = CByte(78)
                innerA = CByte(32)
                outerWidthSc = 1.14F
                innerWidthSc = 0.96F
            End If

            ' Hovered, Pressed or Focused without a ring, and every Disabled case, stop here with
            ' nothing drawn.
            If outerA = 0 AndAlso innerA = 0 Then Return

            If outerA > 0 Then
                ' Each rim is at least 1 pixel wide; its width is the layout's hairline width
                ' times the state scale.
                DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, baseR, radiusPx, outerRim, outerA, Math.Max(1.0F, lay.HairW * outerWidthSc), env.Dpi, 0.0F, DRAVOLIOVisualInteractionOverlayShape.Closed)
            End If

            If innerA > 0 Then
                ' The inner rim is inset by 1.15 × DPI, but never by less than 1, so it stays
                ' inside the outer rim.
                DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, baseR, radiusPx, innerRim, innerA, Math.Max(1.0F, lay.HairW * innerWidthSc), env.Dpi, Math.Max(1.15F * env.Dpi, 1.0F), DRAVOLIOVisualInteractionOverlayShape.Closed)
            End If
        End Sub

        ''' <summary>
        ''' Only Hovered, Selected and Focused get a halo; the other states, and any state with zero
        ''' ring strength, return without drawing.
        ''' </summary>
        Private Sub DrawStateHalo(canvas As SKCanvas,
                                  baseR As SKRect,
                                  st As DRAVOLIOInteractionState,
                                  env As SelectorItemRenderEnv)

            If canvas Is Nothing Then Return

            Dim halo As Single = ResolveContractVisual(st, env).RingStrength
            If halo <= 0.0F Then Return

            Select Case st
                Case DRAVOLIOInteractionState.Hovered
                    ' The halo alpha scales with ring strength. For example, a Hovered ring of
                    ' strength 0.5 gives CInt(16 × 0.5) = 8.
                    _shadow.DrawInnerHalo(canvas, baseR, _contract, env.Dpi, env.Surface, ClampByte(CInt(16.0F * halo)), 2.1F, 0.95F, 1.0F)
                Case DRAVOLIOInteractionState.Selected
                    _shadow.DrawInnerHalo(canvas, baseR, _contract, env.Dpi, env.Surface, ClampByte(CInt(22.0F * halo)), 2.35F, 1.0F, 0.95F)
                Case DRAVOLIOInteractionState.Focused
                    _shadow.DrawInnerHalo(canvas, baseR, _contract, env.Dpi, env.Surface, ClampByte(CInt(14.0F * halo)), 2.0F, 0.86F, 1.0F)
            End Select
        End Sub

        ''' <summary>
        ''' Shared, because it depends only on the shared contract and scope and on its arguments.
        ''' </summary>
        Private Shared Function BuildOverlaySpec(st As DRAVOLIOInteractionState,
                                         env As SelectorItemRenderEnv) As DRAVOLIOVisualInteractionOverlaySpec

            ' Returns Nothing when there is no theme or the state is idle (Enabled or None).
            ' The layer check below is reached only for interactive states.
            If env.AppTheme Is Nothing Then Return Nothing
            If st = DRAVOLIOInteractionState.Enabled OrElse st = DRAVOLIOInteractionState.None Then Return Nothing
            ' For the interactive states, building a spec requires the Hover or Pressed layer from
            ' the shared scope.
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Hover,
                   DRAVOLIORenderLayer.Pressed)
            Return DRAVOLIOInteractionResolver.Build(_contract, st, env.AppTheme, DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' Turns the overlay spec into fill and ring colour/strength pairs, with each strength
        ''' equal to the colour's alpha divided by 255. For example, a ring alpha of 204 gives
        ''' strength 0.8.
        ''' </summary>
        Private Shared Function ResolveContractVisual(st As DRAVOLIOInteractionState,
                                              env As SelectorItemRenderEnv) As ContractVisual

            Dim spec = BuildOverlaySpec(st, env)
            Return New ContractVisual With {
                .FillColor = If(spec.FillEnabled, spec.Fill, SKColors.Transparent),
                .FillStrength = If(spec.FillEnabled, Clamp01(spec.Fill.Alpha / 255.0F), 0.0F),
                .RingColor = If(spec.RingEnabled, spec.Ring, SKColors.Transparent),
                .RingStrength = If(spec.RingEnabled, Clamp01(spec.Ring.Alpha / 255.0F), 0.0F)
            }
        End Function

        ''' <summary>
        ''' Keeps the RGB channels and replaces the alpha with 255.
        ''' </summary>
        Private Shared Function ForceOpaque(c As SKColor) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, CByte(255))
        End Function

        ''' <summary>
        ''' A fully transparent colour is reported as opaque (0 becomes 255); any other alpha is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function ResolveBaseAlpha(c As SKColor) As Byte
            Return If(c.Alpha = 0, CByte(255), c.Alpha)
        End Function

        Private Shared Function ResolveMidAlpha(top As SKColor, bot As SKColor) As Byte
            ' Integer division truncates; for example, alphas 255 and 101 average to 178. Each
            ' input is already a byte, so the clamp on the next line is only a bound.
            Dim value = (CInt(ResolveBaseAlpha(top)) + CInt(ResolveBaseAlpha(bot))) \ 2
            value = Math.Max(0, Math.Min(255, value))
            Return CByte(value)
        End Function

        ''' <summary>
        ''' NaN and both infinities map to 0, not to the nearer bound, so an invalid weight always
        ''' disables the mix instead of saturating it.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Saturates instead of overflowing; CByte alone would throw for values outside 0..255.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

End Namespace
