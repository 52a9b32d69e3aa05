' Paints the tab strip background and each tab item as layered SkiaSharp chips whose colours,
' alphas, rect inset and rims depend on the item's visual interaction state. DrawStrip and
' DrawItem are the entry points. Each one resolves a corner radius from a shared architecture
' contract, then draws shadow, gradient base, effects layer and rims in that order, so each later
' layer lands on top of the earlier ones. The Build* helpers derive per-state specs from the theme
' palette in env and pass alphas through DRAVOLIOTabPremiumVisualPolicy, which holds the state
' tables. ResolveTextColor gives the label colour for the same states.
Imports System
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Holds only read-only painters and shared contracts, so one instance can draw any number of
    ''' items; everything specific to an item arrives through the method arguments.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabItemStateRenderer

        Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As DRAVOLIOShadowPainter

        ''' <summary>
        ''' Both contracts are resolved once, when the class is first used, and shared by every
        ''' instance. The strip uses the tab control's contract and items use
        ''' DRAVOLIOTabItemContract's, so the two can resolve to different radii, shadows and
        ''' overlays.
        ''' </summary>
        Private Shared ReadOnly _tabContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTabControl))

        Private Shared ReadOnly _tabItemContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTabItemContract))

        ''' <summary>
        ''' Rejecting null painters here means the draw methods never need to null-check _p or
        ''' _shadow.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, shadow As DRAVOLIOShadowPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

            _p = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Draws nothing for a null canvas, for a strip 1 px or less wide or high, or when the Tabs
        ''' or Strip palette is missing.
        ''' </summary>
        Friend Sub DrawStrip(canvas As SKCanvas, lay As DRAVOLIOTabLayout.Metrics, stripR As SKRect, env As DRAVOLIOTabRenderEnv)
            If canvas Is Nothing Then Return
            If stripR.Width <= 1.0F OrElse stripR.Height <= 1.0F Then Return
            If env.Tabs Is Nothing OrElse env.Tabs.Strip Is Nothing Then Return

            Dim rr As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(_tabContract, stripR, env.Dpi)

            rr = PixelSnap.SafeRadius(rr)

            ' The shadow is painted before the fill so the base, effects and rim land on top of
            ' it.
            _shadow.DrawLayeredShadow(canvas, stripR, _tabContract, env.Dpi, env.Surface)

            ' The strip gradient has a fixed mid stop of 0.56 and fully opaque stops, whereas item
            ' chips vary both by state.
            Dim stripBase As New DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec() With {
                .Top = env.Tabs.Strip.FillTop,
                .Bot = env.Tabs.Strip.FillBottom,
                .MidT = 0.56F,
                .TopAlpha = 255,
                .MidAlpha = 255,
                .BotAlpha = 255
        }

            Dim stripFx As New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                .WashColor = env.Tabs.Strip.WashColor,
                .WashAlpha = env.Tabs.Strip.WashAlpha,
                .InnerGlossColor = env.Tabs.Strip.InnerGlossColor,
                .InnerGlossAlpha = env.Tabs.Strip.InnerGlossAlpha,
                .InnerGlossFadeT = env.Tabs.Strip.InnerGlossFadeT,
                .InnerInsetMul = env.Tabs.Strip.InnerInsetMul,
                .InnerRadMul = env.Tabs.Strip.InnerRadMul
        }

            ' The effects pass receives the same rect, radius and base spec as the base pass, so
            ' both layers line up exactly.
            _p.DrawChipBaseNoShadow(canvas, env.ThemeContext, stripR, rr, env.Dpi, stripBase)
            _p.DrawChipFxSSOT(canvas, stripR, rr, env.Dpi, stripBase, stripFx)

            ' The rim alpha is the policy's constant 42, and the width is the layout hairline
            ' raised to at least 1, e.g. HairW 0.6 gives 1.
            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                stripR,
                rr,
                env.Tabs.Strip.RimColor,
                DRAVOLIOTabPremiumVisualPolicy.ResolveStripRimAlpha(),
                Math.Max(1.0F, lay.HairW),
                env.Dpi,
                0.0F,
                DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' A disabled item is drawn as Disabled whatever st says and never shows the focus cue. The
        ''' second size check guards the state-adjusted rect, which can differ from itemR after
        ''' per-state insetting and snapping.
        ''' </summary>
        Friend Sub DrawItem(canvas As SKCanvas,
                            lay As DRAVOLIOTabLayout.Metrics,
                            itemR As SKRect,
                            st As DRAVOLIOVisualInteractionState,
                            isEnabled As Boolean,
                            showFocusCue As Boolean,
                            env As DRAVOLIOTabRenderEnv)
            If canvas Is Nothing Then Return
            If itemR.Width <= 1.0F OrElse itemR.Height <= 1.0F Then Return
            If env.Tabs Is Nothing OrElse env.Tabs.Item Is Nothing Then Return

            If Not isEnabled Then
                st = DRAVOLIOVisualInteractionState.Disabled
                showFocusCue = False
            End If

            Dim renderR As SKRect =
                DRAVOLIOTabPremiumVisualPolicy.ResolveItemVisualRect(itemR, st, env.Dpi)

            If renderR.Width <= 1.0F OrElse renderR.Height <= 1.0F Then Return

            ' The radius is taken from the state-adjusted rect rather than itemR, so the chip, its
            ' overlay and both rims share one radius.
            Dim rr As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(_tabItemContract, renderR, env.Dpi)

            rr = PixelSnap.SafeRadius(rr)

            Dim baseSpec As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec = BuildChipBaseSpec(env, st)
            Dim fxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec = BuildChipFxSpec(env, st)

            ' Only the Selected state casts a shadow; every other state draws its chip flat.
            If st = DRAVOLIOVisualInteractionState.Selected Then
                _shadow.DrawLayeredShadow(canvas, renderR, _tabItemContract, env.Dpi, env.Surface)
            End If

            ' Layer order is base, effects, state overlay, the two rims, and then the focus cue,
            ' which is last so it sits over everything else.
            _p.DrawChipBaseNoShadow(canvas, env.ThemeContext, renderR, rr, env.Dpi, baseSpec)
            _p.DrawChipFxSSOT(canvas, renderR, rr, env.Dpi, baseSpec, fxSpec)

            DrawStateOverlay(canvas, renderR, st, env)
            DrawBorderHierarchy(canvas, lay, renderR, rr, st, env)

            ' showFocusCue is independent of st, so a focused Selected item gets both the Selected
            ' overlay and the Focused overlay.
            If showFocusCue Then
                DrawFocusCue(canvas, renderR, env)
            End If
        End Sub

        ''' <summary>
        ''' None and Enabled get no overlay. States that ToDRAVOLIOState does not list also map to
        ''' Enabled, so they draw nothing here.
        ''' </summary>
        Private Shared Sub DrawStateOverlay(canvas As SKCanvas,
                                            itemR As SKRect,
                                            st As DRAVOLIOVisualInteractionState,
                                            env As DRAVOLIOTabRenderEnv)
            Dim state As DRAVOLIOInteractionState = ToDRAVOLIOState(st)

            If state = DRAVOLIOInteractionState.Enabled OrElse state = DRAVOLIOInteractionState.None Then
                Return
            End If

            ' The overlay spec depends only on the item contract, the app theme and the Normal
            ' intent; st only chooses the state passed in.
            Dim ov As DRAVOLIOVisualInteractionOverlaySpec =
                DRAVOLIOInteractionResolver.Build(
                    _tabItemContract,
                    state,
                    env.AppTheme,
                    DRAVOLIOVisualInteractionIntent.Normal)

            If ov.FillEnabled OrElse ov.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, itemR, _tabItemContract, ov, env.Dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If
        End Sub

        ''' <summary>
        ''' Always asks for the Focused overlay whatever the item's state; DrawItem calls it only
        ''' when showFocusCue is still set after the disabled check.
        ''' </summary>
        Private Sub DrawFocusCue(canvas As SKCanvas, itemR As SKRect, env As DRAVOLIOTabRenderEnv)
            Dim fov As DRAVOLIOVisualInteractionOverlaySpec =
                DRAVOLIOInteractionResolver.Build(
                    _tabItemContract,
                    DRAVOLIOInteractionState.Focused,
                    env.AppTheme,
                    DRAVOLIOVisualInteractionIntent.Normal)

            If fov.FillEnabled OrElse fov.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, itemR, _tabItemContract, fov, env.Dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If
        End Sub

        ''' <summary>
        ''' Disabled wins over every state: isEnabled False returns Text.Disabled even for a
        ''' Selected item. The active states blend Text.Normal with a brand colour through
        ''' ColorMath.Mix at a small weight: 0.22 for Selected, 0.12 for Hover and 0.16 for Pressed.
        ''' Focused and any other state keep Text.Normal unchanged.
        ''' </summary>
        Friend Function ResolveTextColor(st As DRAVOLIOVisualInteractionState, isEnabled As Boolean, env As DRAVOLIOTabRenderEnv) As SKColor
            Dim baseText As SKColor = env.Tabs.Text.Normal

            If Not isEnabled OrElse st = DRAVOLIOVisualInteractionState.Disabled Then
                Return env.Tabs.Text.Disabled
            End If

            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return ColorMath.Mix(baseText,
                                         env.Foundation.Brand.BrandPrimaryStrong,
                                         0.22F)

                Case DRAVOLIOVisualInteractionState.Hover
                    Return ColorMath.Mix(baseText,
                                         env.Foundation.Brand.BrandHighlight,
                                         0.12F)

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return ColorMath.Mix(baseText,
                                         env.Foundation.Brand.BrandPrimarySoft,
                                         0.16F)

                Case Else
                    Return baseText
            End Select
        End Function

        ''' <summary>
        ''' Starts from the item palette's top and bottom colours with a mid stop of 0.56 and
        ''' adjusts them per state. Disabled keeps the 0.56 mid stop, and Focused or unlisted states
        ''' keep the palette colours too. All three stop alphas come from ResolveChipBaseAlpha, so
        ''' the gradient's opacity is uniform: 255 for Selected, 38 for Disabled and 76 for unlisted
        ''' states.
        ''' </summary>
        Private Function BuildChipBaseSpec(env As DRAVOLIOTabRenderEnv, st As DRAVOLIOVisualInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
            Dim topC As SKColor = env.Tabs.Item.BaseTop
            Dim botC As SKColor = env.Tabs.Item.BaseBottom
            Dim midT As Single = 0.56F

            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    topC = ColorMath.Mix(topC, env.Foundation.Brand.BrandSilverSoft, 0.18F)
                    botC = ColorMath.Mix(botC, env.Foundation.Brand.BrandPrimarySoft, 0.16F)
                    midT = 0.535F

                Case DRAVOLIOVisualInteractionState.Hover
                    ' Hover mixes the top colour twice, so the silver blend works on the colour
                    ' already tinted toward SurfaceTop.
                    topC = ColorMath.Mix(topC, env.Surface.SurfaceTop, 0.14F)
                    topC = ColorMath.Mix(topC, env.Foundation.Brand.BrandSilverSoft, 0.12F)
                    botC = ColorMath.Mix(botC, env.Foundation.Brand.BrandHighlight, 0.08F)
                    midT = 0.545F

                Case DRAVOLIOVisualInteractionState.Pressed
                    topC = ColorMath.Mix(topC, env.Surface.SurfaceMid, 0.12F)
                    botC = ColorMath.Mix(botC, env.Surface.SurfaceBot, 0.1F)
                    midT = 0.585F

                Case DRAVOLIOVisualInteractionState.Disabled
                    topC = ColorMath.Mix(topC, env.Foundation.Semantics.Disabled, 0.18F)
                    botC = ColorMath.Mix(botC, env.Foundation.Semantics.Disabled, 0.18F)
            End Select

            Return New DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec() With {
                .Top = topC,
                .Bot = botC,
                .MidT = midT,
                .TopAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st),
                .MidAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st),
                .BotAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st)
            }
        End Function

        ''' <summary>
        ''' Alphas are adjusted in two passes: the per-state offsets here, then ResolveWashAlpha and
        ''' ResolveGlossAlpha apply a second per-state change, so the two compound.
        ''' </summary>
        Private Function BuildChipFxSpec(env As DRAVOLIOTabRenderEnv, st As DRAVOLIOVisualInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec
            Dim washC As SKColor = env.Tabs.Item.WashColor
            Dim glossC As SKColor = env.Tabs.Item.InnerGlossColor
            Dim washA As Byte = env.Tabs.Item.WashAlpha
            Dim glossA As Byte = env.Tabs.Item.InnerGlossAlpha
            Dim fadeT As Single = env.Tabs.Item.InnerGlossFadeT
            Dim inset As Single = env.Tabs.Item.InnerInsetMul
            Dim radT As Single = env.Tabs.Item.InnerRadMul

            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    washC = ColorMath.Mix(washC, env.Foundation.Brand.BrandHighlight, 0.18F)
                    glossC = ColorMath.Mix(glossC, SKColors.White, 0.14F)
                    ' The sum is computed as Integer because the literal is Integer, then clamped.
                    ' For a palette wash alpha of 40, Selected gives 54 here and 62 after
                    ' ResolveWashAlpha adds 8.
                    washA = ClampByte(CInt(env.Tabs.Item.WashAlpha + 14))
                    glossA = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha + 12))
                    fadeT = 0.285F
                    ' The inset is floored at 0, so a palette inset below 0.004 becomes 0 rather
                    ' than negative.
                    inset = Math.Max(0.0F, inset - 0.004F)
                    radT += 0.018F

                Case DRAVOLIOVisualInteractionState.Hover
                    washC = ColorMath.Mix(washC, env.Foundation.Brand.BrandHighlight, 0.1F)
                    glossC = ColorMath.Mix(glossC, SKColors.White, 0.08F)
                    washA = ClampByte(CInt(env.Tabs.Item.WashAlpha + 8))
                    glossA = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha + 7))
                    fadeT = Math.Max(0.22F, fadeT - 0.02F)

                Case DRAVOLIOVisualInteractionState.Pressed
                    washC = ColorMath.Mix(washC, env.Surface.SurfaceBot, 0.12F)
                    ' Pressed subtracts, and ClampByte turns a negative result into 0: a wash
                    ' alpha of 4 gives -2 and then 0. A wash alpha of 40 gives 34, which
                    ' ResolveWashAlpha scales by 0.68 to 23.12, and CInt rounds that to 23.
                    washA = ClampByte(CInt(env.Tabs.Item.WashAlpha - 6))
                    glossA = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha - 10))
                    fadeT = 0.36F
                    inset += 0.01F
                    radT -= 0.016F

                Case DRAVOLIOVisualInteractionState.Disabled
                    ' Disabled scales from the palette values, e.g. a wash alpha of 40 gives 26
                    ' here and 9.36 after the policy's 0.36 factor, which CInt rounds to 9.
                    washA = ClampByte(CInt(washA * 0.65F))
                    glossA = ClampByte(CInt(glossA * 0.55F))
            End Select

            washA = DRAVOLIOTabPremiumVisualPolicy.ResolveWashAlpha(washA, st)
            glossA = DRAVOLIOTabPremiumVisualPolicy.ResolveGlossAlpha(glossA, st)

            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                .WashColor = washC,
                .WashAlpha = washA,
                .InnerGlossColor = glossC,
                .InnerGlossAlpha = glossA,
                .InnerGlossFadeT = fadeT,
                .InnerInsetMul = inset,
                .InnerRadMul = radT
            }
        End Function

        ''' <summary>
        ''' Strokes two closed rims on the same rect and radius. The outer rim uses BaseRim, and the
        ''' inner rim uses BaseRim mixed with the surface's BorderInner at 0.42. Their alphas come
        ''' from the policy tables, with the outer always stronger than the inner, e.g. 62 against
        ''' 24 for Selected. Only Hover and Selected change the rim colours; Pressed, Disabled and
        ''' other states change only the alpha.
        ''' </summary>
        Private Sub DrawBorderHierarchy(canvas As SKCanvas,
                                        lay As DRAVOLIOTabLayout.Metrics,
                                        baseR As SKRect,
                                        radiusPx As Single,
                                        st As DRAVOLIOVisualInteractionState,
                                        env As DRAVOLIOTabRenderEnv)
            If canvas Is Nothing Then Return

            Dim outerRim As SKColor = env.Tabs.Item.BaseRim
            Dim innerRim As SKColor = ColorMath.Mix(env.Tabs.Item.BaseRim,
                                                    env.Surface.BorderInner,
                                                    0.42F)

            Dim outerA As Byte = DRAVOLIOTabPremiumVisualPolicy.ResolveOuterRimAlpha(st)
            Dim innerA As Byte = DRAVOLIOTabPremiumVisualPolicy.ResolveInnerRimAlpha(st)

            Select Case st
                Case DRAVOLIOVisualInteractionState.Hover
                    outerRim = ColorMath.Mix(outerRim, env.Foundation.Brand.BrandHighlight, 0.14F)

                Case DRAVOLIOVisualInteractionState.Selected
                    outerRim = ColorMath.Mix(outerRim, env.Foundation.Brand.BrandHighlight, 0.26F)
                    innerRim = ColorMath.Mix(innerRim, env.Foundation.Brand.BrandSilverSoft, 0.18F)
            End Select

            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                baseR,
                radiusPx,
                outerRim,
                outerA,
                Math.Max(1.0F, lay.HairW),
                env.Dpi,
                0.0F,
                DRAVOLIOVisualInteractionOverlayShape.Closed)

            ' The inner rim uses 0.9 of the hairline, floored at 1. It also passes max(1, 1.15 ×
            ' dpi) where the outer and strip rims pass 0, e.g. 1.15 at dpi 1 and 2.3 at dpi 2.
            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                baseR,
                radiusPx,
                innerRim,
                innerA,
                Math.Max(1.0F, lay.HairW * 0.9F),
                env.Dpi,
                Math.Max(1.0F, 1.15F * env.Dpi),
                DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Translates visual states into the interaction states the overlay resolver takes; any
        ''' state not listed here becomes Enabled, which DrawStateOverlay skips.
        ''' </summary>
        Private Shared Function ToDRAVOLIOState(st As DRAVOLIOVisualInteractionState) As DRAVOLIOInteractionState
            Select Case st
                Case DRAVOLIOVisualInteractionState.Hover
                    Return DRAVOLIOInteractionState.Hovered

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return DRAVOLIOInteractionState.Pressed

                Case DRAVOLIOVisualInteractionState.Selected
                    Return DRAVOLIOInteractionState.Selected

                Case DRAVOLIOVisualInteractionState.Focused
                    Return DRAVOLIOInteractionState.Focused

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return DRAVOLIOInteractionState.Disabled

                Case Else
                    Return DRAVOLIOInteractionState.Enabled
            End Select
        End Function

        ''' <summary>
        ''' Clamps to 0..255 before CByte, which would otherwise throw OverflowException for values
        ''' outside the byte range.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

    ''' <summary>
    ''' Architectural component for one tab item; the type is the key for the item contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabItemContract
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' The constructor is private and the class has no members, so code outside the class
        ''' cannot create an instance.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
