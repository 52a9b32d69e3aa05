' Acts as a facade that validates drawing requests and hands them to specialist painters held by
' one shared resources object, and also supplies static helpers for geometry, radii, cache keys
' and canvas scoping. Most instance draw methods follow the same path: return early when disposed,
' when the canvas or theme context is missing, or when the rect is 1px or smaller; throw for a
' missing contract; assert the contract; resolve a snapped base rect and a contract radius; then
' delegate. The acrylic and card paths first ask the runtime surface-treatment layer to draw and
' use the built-in painters only when it does not. The public spec structures mirror
' painter-specific spec types and are copied field by field at each call. Dispose releases the
' shared resources once, and every later instance draw call returns without drawing.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values
Imports Privarex.UI.Values.CommonEnums
Imports Privarex.UI.Diagnostics


Namespace Rendering


''' <summary>
''' Internal visual primitives painter.
''' </summary>
Friend NotInheritable Class DRAVOLIOVisualPrimitivesPainter
    Implements IDisposable

    ''' <summary>
    ''' Result of BuildStrokeRoundRectInfo. When HasValue is False, Rect is Empty and Radius is 0,
    ''' and the stroke should not be drawn. StrokeWidth still holds the caller's unclamped width in
    ''' that case.
    ''' </summary>
    Friend Structure StrokeRoundRectInfo
        Friend Rect As SKRect
        Friend Radius As Single
        Friend StrokeWidth As Single
        Friend HasValue As Boolean
    End Structure

    ''' <summary>
    ''' Integer cache key built by BuildSizeDpiKey. Dpi is kept as hundredths, so scales that round
    ''' to the same hundredth give equal keys. Keys are compared with SizeDpiKeyEquals.
    ''' </summary>
    Friend Structure SizeDpiKey
        Friend W As Integer
        Friend H As Integer
        Friend Dpi100 As Integer
    End Structure

    ''' <summary>
    ''' Holds the four gradient colours of an acrylic body and is compared exactly by
    ''' AcrylicColorKeyEquals. The border colours are not part of this key.
    ''' </summary>
    Friend Structure AcrylicColorKey
        Friend Top As SKColor
        Friend Mid As SKColor
        Friend Bot As SKColor
        Friend Wash As SKColor
    End Structure

    ''' <summary>
    ''' Field-for-field mirror of DRAVOLIOActionChromePainter.DRAVOLIOActionChromeSpec. It is
    ''' converted in both BuildButtonChromeSpec overloads and in DrawButtonChrome, so a new field
    ''' must be copied at each of those sites or it will be lost.
    ''' </summary>
    Friend Structure ButtonChromeSpec
        Friend FillTop As SKColor
        Friend FillBottom As SKColor
        Friend BorderOuter As SKColor
        Friend BorderInner As SKColor
        Friend InnerHighlight As SKColor
        Friend InnerShade As SKColor
        Friend MaterialWash As SKColor
        Friend BodyGlow As SKColor
        Friend TopSheen As SKColor
    End Structure

    ''' <summary>
    ''' Mirror of the soft chip painter's spec, copied into DRAVOLIOSoftChipChromeSpec by every chip
    ''' draw method and read back by both BuildChipBaseSpec overloads. Any added field must be
    ''' copied at all of these sites.
    ''' </summary>
    Friend Structure ChipBaseSpec
        Friend Top As SKColor
        Friend Bot As SKColor
        Friend MidT As Single
        Friend TopAlpha As Byte
        Friend MidAlpha As Byte
        Friend BotAlpha As Byte
    End Structure

    ''' <summary>
    ''' Optional effect settings for chips. In this class they are read only by the DrawChipFxSSOT
    ''' overload that takes an fxSpec.
    ''' </summary>
    Friend Structure ChipFxSpec
        Friend WashColor As SKColor
        Friend WashAlpha As Byte
        Friend InnerGlossColor As SKColor
        Friend InnerGlossAlpha As Byte
        Friend InnerGlossFadeT As Single
        Friend InnerInsetMul As Single
        Friend InnerRadMul As Single
    End Structure

    ''' <summary>
    ''' Bar chrome settings. The fields ending in Dip are passed to the action chrome painter
    ''' unscaled, together with the dpi value.
    ''' </summary>
    Friend Structure BarChromeFxSpec
        Friend TopLift As SKColor
        Friend Sheen As SKColor
        Friend Base As SKColor
        Friend BottomShade As SKColor
        Friend InnerHighlightBase As SKColor
        Friend InnerShadowBase As SKColor
        Friend ShadowBase As SKColor
        Friend BulgeAlpha As Byte
        Friend SpecularAlpha As Byte
        Friend ShadowAlpha As Byte
        Friend SpecularBandHDip As Single
        Friend SpecularTopPadDip As Single
        Friend ShadowDyDip As Single
        Friend ShadowSigmaDip As Single
        Friend ShadowCasterHDip As Single
    End Structure


#Region "Lifecycle / Fields"

    ''' <summary>
    ''' Set once by Dispose. Every instance draw method checks this flag first and returns silently,
    ''' so drawing after disposal is a no-op and does not throw.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Owns the specialist painters used below: input field, cool acrylic, crystal ice, action
    ''' chrome, elevated fill, card frame and chip. It is created in the constructor and released in
    ''' Dispose, and it is never replaced.
    ''' </summary>
    Private ReadOnly _visualResources As DRAVOLIOVisualPrimitivesResources

    Friend Sub New()
        _visualResources = New DRAVOLIOVisualPrimitivesResources()
    End Sub

    ''' <summary>
    ''' The flag is set before the resources are disposed. A second Dispose call therefore returns
    ''' immediately, and the flag stays set even if the resources' Dispose throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        _disposed = True
        _visualResources.Dispose()
    End Sub

#End Region

#Region "Flat Input Specs"

    ''' <summary>
    ''' Flat input chrome with no hover, press or focus state. Only the contract is checked here;
    ''' the canvas, context and rect go to the input field painter as they are.
    ''' </summary>
    Friend Sub DrawInputBaseFlat(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 r As SKRect,
                                 dpi As Single,
                                 isDisabled As Boolean,
                                 contract As DRAVOLIOResolvedComponentContract)
        If _disposed Then Exit Sub
        ' A missing contract is a caller error and throws. A missing canvas elsewhere in this
        ' class only skips drawing. AssertConsumable runs before anything is drawn.
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        _visualResources.InputField.DrawInputFieldChromeFlat(canvas, ctx, r, dpi, isDisabled, contract)
    End Sub

#End Region

#Region "Input Subtype Painting"


    ''' <summary>
    ''' State-aware input chrome. The hover, pressed, focus, disabled and read-only flags all go to
    ''' the input field painter, and isReadOnly defaults to False when omitted.
    ''' </summary>
    Friend Sub DrawInputSurface_SSOT(canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     r As SKRect,
                                     dpi As Single,
                                     isHover As Boolean,
                                     isPressed As Boolean,
                                     hasFocus As Boolean,
                                     isDisabled As Boolean,
                                     contract As DRAVOLIOResolvedComponentContract,
                                     Optional isReadOnly As Boolean = False)
        If _disposed Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        _visualResources.InputField.DrawInputFieldChrome(canvas, ctx, r, dpi, isHover, isPressed, hasFocus, isDisabled, contract, isReadOnly)
    End Sub

    ''' <summary>
    ''' Places a square chevron glyph inside a column at the right edge of rBase. The column is
    ''' 28·dpi wide and the full height of rBase, and the glyph is 18·dpi on each side, centred in
    ''' that column. For example, rBase (0,0,200,40) at dpi 1 gives a column from x 172 to 200
    ''' centred at (186,20), so the glyph is (177,11,195,29).
    ''' </summary>
    Friend Shared Function ComputeChevronDownGlyphRect(rBase As SKRect, dpi As Single) As SKRect
        dpi = PixelSnap.SafeDpi(dpi)
        Dim arrowW As Single = 28.0F * dpi
        ' The column is anchored to rBase.Right. If rBase is narrower than 28·dpi, the column
        ' extends left past rBase.Left.
        Dim rArrow As New SKRect(rBase.Right - arrowW, rBase.Top, rBase.Right, rBase.Bottom)
        Dim arrowSize As Single = 18.0F * dpi
        Return New SKRect(rArrow.MidX - (arrowSize * 0.5F),
                          rArrow.MidY - (arrowSize * 0.5F),
                          rArrow.MidX + (arrowSize * 0.5F),
                          rArrow.MidY + (arrowSize * 0.5F))
    End Function

    ''' <summary>
    ''' Draws a downward V as a single stroked polyline inside glyphRect. It returns without drawing
    ''' when the canvas or context is missing, when the glyph is 1px or smaller on either side, or
    ''' when the context has no input theme.
    ''' </summary>
    Friend Sub DrawChevronDown(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               glyphRect As SKRect,
                               dpi As Single,
                               isDisabled As Boolean)
        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Exit Sub

        dpi = PixelSnap.SafeDpi(dpi)

        Dim th As IMASInputTheme = ctx.InputTheme
        If th Is Nothing Then Exit Sub

        ' Enabled chevrons use the normal text colour with alpha capped at 220, so they are
        ' slightly softer than text. Disabled chevrons use the disabled text colour unchanged.
        Dim c As SKColor = If(isDisabled, th.Text.Disabled, th.Text.Normal)
        If Not isDisabled AndAlso c.Alpha > 220 Then
            c = c.WithAlpha(220)
        End If

        ' Horizontal padding is 6·dpi and vertical padding is 7·dpi. For an 18px glyph at dpi 1,
        ' the arms run from x L+6 to R−6, and the apex at MidX sits about 5.95px above the bottom.
        Dim padX As Single = (10.0F * dpi) * 0.6F
        Dim padY As Single = (10.0F * dpi) * 0.7F

        Dim x0 As Single = glyphRect.Left + padX
        Dim x2 As Single = glyphRect.Right - padX
        Dim x1 As Single = glyphRect.MidX

        Dim y0 As Single = glyphRect.Top + padY
        ' The bottom padding is scaled by 0.85, so the apex sits a little lower than the top inset
        ' would mirror.
        Dim y1 As Single = glyphRect.Bottom - (padY * 0.85F)

        ' The stroke scales with dpi but never goes below 1px, which keeps the chevron visible at
        ' very small scales.
        Dim sw As Single = Math.Max(1.6F * dpi, 1.0F)

        ' Round caps and joins soften the two arm ends and the apex. The paint and path are
        ' disposed on exit by the Using blocks.
        Using p = New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeWidth = sw,
        .Color = c
    }
            Using pth = New SKPath()
                pth.MoveTo(x0, y0)
                pth.LineTo(x1, y1)
                pth.LineTo(x2, y0)
                canvas.DrawPath(pth, p)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Card-style acrylic body. The runtime material-slot visual is tried first, and the cool
    ''' acrylic painter with the theme palette is the fallback.
    ''' </summary>
    Friend Sub DrawAcrylicSurface(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  r As SKRect,
                                  dpi As Single,
                                  contract As DRAVOLIOResolvedComponentContract)
        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        ' Rects 1px or smaller on either side are skipped before the contract is asserted.
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()

        ' Freshly constructed ring metrics are used for base rect resolution. When
        ' TryResolveBaseRect fails, nothing is drawn.
        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing
        Dim radius As Single

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        ' The radius comes from the contract for the resolved base rect and is then passed through
        ' PixelSnap.SafeRadius before any painter sees it.
        radius = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' The fallback block runs when the runtime switch is off or when the runtime attempt
        ' reports that it did not draw. Because OrElse short-circuits, the runtime call is not
        ' made at all while the switch is off.
        If Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive OrElse Not DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(
            canvas,
            ctx,
            rBase,
            DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
            DRAVOLIOSurfaceSlot.Body,
            "auto",
            dpi,
            radius,
            1.0F,
            DRAVOLIOSurfaceRole.Control,
            DRAVOLIOSurfaceRole.Unknown,
            -1,
            -1,
            DRAVOLIOSurfaceFrameStrength.Level3,
            DRAVOLIOSurfaceFrameStrength.Level3,
            True) Then

            Dim palette As DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette = Nothing
            ' If the theme palette cannot be resolved, the fallback draws nothing, so this surface
            ' can end up blank.
            If Not DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then Exit Sub
            _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas,
                                                             rBase,
                                                             radius,
                                                             dpi,
                                                             contract.SurfaceFamily,
                                                             palette.Top,
                                                             palette.Mid,
                                                             palette.Bot,
                                                             palette.Wash,
                                                             palette.BorderOuter,
                                                             palette.BorderInner)
        End If
    End Sub

    ''' <summary>
    ''' Same base rect resolution as DrawAcrylicSurface, but the radius and colours come from the
    ''' caller. There is no contract, no context and no runtime material attempt.
    ''' </summary>
    Friend Sub DrawAcrylicSurfaceExplicit(canvas As SKCanvas,
                                          r As SKRect,
                                          dpi As Single,
                                          fam As SurfaceFamily,
                                          radius As Single,
                                          topCol As SKColor,
                                          midCol As SKColor,
                                          botCol As SKColor,
                                          wash As SKColor,
                                          borderOuter As SKColor,
                                          borderInner As SKColor)
        If _disposed Then Exit Sub
        If canvas Is Nothing Then Exit Sub
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub
        radius = PixelSnap.SafeRadius(radius)
        _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas, rBase, radius, dpi, fam, topCol, midCol, botCol, wash, borderOuter, borderInner)
    End Sub

    ''' <summary>
    ''' Body first, then the frame, so the frame strokes are painted over the body's edge.
    ''' </summary>
    Friend Sub DrawCrystalIceSurfaceComposite(canvas As SKCanvas,
                                              baseRect As SKRect,
                                              radius As Single,
                                              dpi As Single,
                                              fam As SurfaceFamily,
                                              topCol As SKColor,
                                              midCol As SKColor,
                                              botCol As SKColor,
                                              wash As SKColor,
                                              borderOuter As SKColor,
                                              borderInner As SKColor)
        If _disposed Then Exit Sub
        If canvas Is Nothing Then Exit Sub
        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

        _visualResources.CrystalIce.DrawCrystalIceBody(
            canvas,
            baseRect,
            radius,
            dpi,
            fam,
            topCol,
            midCol,
            botCol,
            wash)

        DrawCrystalIceCompositeFrame(
            canvas,
            baseRect,
            radius,
            dpi,
            midCol,
            borderOuter,
            borderInner)
    End Sub

    ''' <summary>
    ''' Draws only the crystal ice body, with no frame. Unlike DrawAcrylicSurfaceExplicit, baseRect
    ''' is used as given rather than being resolved through the ring metrics.
    ''' </summary>
    Friend Sub DrawCrystalIceBody(canvas As SKCanvas,
                                  baseRect As SKRect,
                                  radius As Single,
                                  dpi As Single,
                                  fam As SurfaceFamily,
                                  topCol As SKColor,
                                  midCol As SKColor,
                                  botCol As SKColor,
                                  wash As SKColor)
        If _disposed Then Exit Sub
        If canvas Is Nothing Then Exit Sub
        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

        _visualResources.CrystalIce.DrawCrystalIceBody(canvas, baseRect, radius, dpi, fam, topCol, midCol, botCol, wash)
    End Sub

    Private Shared Sub DrawCrystalIceCompositeFrame(canvas As SKCanvas,
                                                    baseRect As SKRect,
                                                    radius As Single,
                                                    dpi As Single,
                                                    midCol As SKColor,
                                                    borderOuter As SKColor,
                                                    borderInner As SKColor)
        If canvas Is Nothing Then Exit Sub
        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

        dpi = PixelSnap.SafeDpi(dpi)
        radius = PixelSnap.SafeRadius(radius)

        Dim outerColor As SKColor = ColorMath.WithAlpha(
            ColorMath.MixLinear(borderOuter, midCol, 0.04F),
            52.0F)
        Dim innerColor As SKColor = ColorMath.WithAlpha(
            ColorMath.MixLinear(borderInner, midCol, 0.08F),
            12.0F)

        ' Only the outer and inner lines are enabled; hairline and glow are switched off with zero
        ' widths and alphas. The stroke sizes are base values, and ScaleBorderSpec applies dpi to
        ' them before drawing.
        Dim borderSpec = New DRAVOLIOSurfaceFrameBorderSpec() With {
            .OuterColor = outerColor,
            .InnerColor = innerColor,
            .HairlineColor = SKColors.Transparent,
            .GlowColor = SKColors.Transparent,
            .OuterStrokePx = 0.9F,
            .InnerStrokePx = 0.72F,
            .HairlineStrokePx = 0.0F,
            .GlowStrokePx = 0.0F,
            .InnerInsetPx = 1.0F,
            .HairlineAlpha = CByte(0),
            .GlowAlpha = CByte(0),
            .GlowBlurSigmaPx = 0.0F,
            .DrawOuter = outerColor.Alpha > 0,
            .DrawInner = innerColor.Alpha > 0,
            .DrawHairline = False,
            .DrawGlow = False
        }

        ' A new border painter is created and disposed for each frame draw.
        Using borderPainter = New DRAVOLIOSurfaceFrameBorderPainter()
            borderPainter.Draw(
                canvas,
                baseRect,
                radius,
                dpi,
                DRAVOLIOSurfaceFramePainter.ScaleBorderSpec(borderSpec, dpi))
        End Using
    End Sub


    ''' <summary>
    ''' Copies the theme's nine chrome colours into the local spec with no state adjustment.
    ''' </summary>
    Friend Shared Function BuildButtonChromeSpec(theme As DRAVOLIOButtonSurfaceTheme) As ButtonChromeSpec
        Return New ButtonChromeSpec() With {
            .FillTop = theme.FillTop,
            .FillBottom = theme.FillBottom,
            .BorderOuter = theme.BorderOuter,
            .BorderInner = theme.BorderInner,
            .InnerHighlight = theme.InnerHighlight,
            .InnerShade = theme.InnerShade,
            .MaterialWash = theme.MaterialWash,
            .BodyGlow = theme.BodyGlow,
            .TopSheen = theme.TopSheen
        }
    End Function

    ''' <summary>
    ''' Converts the base spec to the action chrome spec and applies MorphActionChromeSpecByState,
    ''' then copies the result back. Button specs built here therefore get the same per-state colour
    ''' changes that the action chrome painter defines.
    ''' </summary>
    Friend Shared Function BuildButtonChromeSpec(theme As DRAVOLIOButtonSurfaceTheme,
                                                 state As DRAVOLIOVisualInteractionState) As ButtonChromeSpec
        Dim baseSpec As ButtonChromeSpec = BuildButtonChromeSpec(theme)

        Dim actionSpec = New DRAVOLIOActionChromePainter.DRAVOLIOActionChromeSpec() With {
            .FillTop = baseSpec.FillTop,
            .FillBottom = baseSpec.FillBottom,
            .BorderOuter = baseSpec.BorderOuter,
            .BorderInner = baseSpec.BorderInner,
            .InnerHighlight = baseSpec.InnerHighlight,
            .InnerShade = baseSpec.InnerShade,
            .MaterialWash = baseSpec.MaterialWash,
            .BodyGlow = baseSpec.BodyGlow,
            .TopSheen = baseSpec.TopSheen
        }

        actionSpec = DRAVOLIOActionChromePainter.MorphActionChromeSpecByState(actionSpec, state)

        Return New ButtonChromeSpec() With {
            .FillTop = actionSpec.FillTop,
            .FillBottom = actionSpec.FillBottom,
            .BorderOuter = actionSpec.BorderOuter,
            .BorderInner = actionSpec.BorderInner,
            .InnerHighlight = actionSpec.InnerHighlight,
            .InnerShade = actionSpec.InnerShade,
            .MaterialWash = actionSpec.MaterialWash,
            .BodyGlow = actionSpec.BodyGlow,
            .TopSheen = actionSpec.TopSheen
        }
    End Function

#End Region

#Region "Button Painting"

    ''' <summary>
    ''' Resolves the base rect and contract radius, then re-wraps the local spec as an action chrome
    ''' spec for the action chrome painter.
    ''' </summary>
    Friend Sub DrawButtonChrome(canvas As SKCanvas,
                            ctx As DRAVOLIOThemeContext,
                            r As SKRect,
                            dpi As Single,
                            contract As DRAVOLIOResolvedComponentContract,
                            spec As ButtonChromeSpec)
        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()

        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        Dim radius As Single = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        radius = PixelSnap.SafeRadius(radius)

        _visualResources.ActionChrome.DrawActionChrome(
        canvas,
        ctx,
        rBase,
        radius,
        dpi,
        New DRAVOLIOActionChromePainter.DRAVOLIOActionChromeSpec() With {
            .FillTop = spec.FillTop,
            .FillBottom = spec.FillBottom,
            .BorderOuter = spec.BorderOuter,
            .BorderInner = spec.BorderInner,
            .InnerHighlight = spec.InnerHighlight,
            .InnerShade = spec.InnerShade,
            .MaterialWash = spec.MaterialWash,
            .BodyGlow = spec.BodyGlow,
            .TopSheen = spec.TopSheen
        })
    End Sub

#End Region

#Region "Surface Painting"

    ''' <summary>
    ''' Card surface for contracts whose surface family is Card; other families return without
    ''' drawing. The runtime surface visual is tried first, and if it draws, the built-in fill and
    ''' frame are skipped.
    ''' </summary>
    Friend Sub DrawCardSurface(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           r As SKRect,
                           dpi As Single,
                           contract As DRAVOLIOResolvedComponentContract,
                           v As DRAVOLIOCardVisualStyle)
        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()
        If contract.SurfaceFamily <> SurfaceFamily.Card Then Exit Sub

        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        Dim radius As Single = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' Secondary cards use frame strength Level3 with shade and highlight level 3. Every other
        ' style uses Level4 with level 4 for both.
        Dim frameStrength As DRAVOLIOSurfaceFrameStrength =
            If(v = DRAVOLIOCardVisualStyle.Secondary, DRAVOLIOSurfaceFrameStrength.Level3, DRAVOLIOSurfaceFrameStrength.Level4)
        Dim shadeLevel = If(v = DRAVOLIOCardVisualStyle.Secondary, 3, 4)
        Dim highlightLevel = If(v = DRAVOLIOCardVisualStyle.Secondary, 3, 4)
        If DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
            canvas,
            ctx,
            rBase,
            DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
            "auto",
            dpi,
            radius,
            1.0F,
            DRAVOLIOSurfaceRole.Card,
            shadeLevel,
            highlightLevel,
            frameStrength,
            False,
            True) Then
            Exit Sub
        End If

        ' Fill before frame, so the frame is painted over the fill edge. Both receive the same
        ' base rect, radius and visual style.
        _visualResources.ElevatedFill.DrawElevatedSurfaceFill(
        canvas,
        ctx,
        rBase,
        radius,
        dpi,
        v)

        _visualResources.CardFrame.Draw(
        canvas,
        ctx,
        rBase,
        radius,
        dpi,
        v)
    End Sub

#End Region

#Region "Button Surface Painters"

    ''' <summary>
    ''' Builds cool acrylic colours from the foundation surface theme instead of the acrylic palette
    ''' resolver. The colours are adjusted by the surface family's acrylic intensity profile before
    ''' drawing.
    ''' </summary>
    Friend Sub DrawButtonBaseSurface_NoAcrylic(canvas As SKCanvas,
                                               ctx As DRAVOLIOThemeContext,
                                               r As SKRect,
                                               dpi As Single,
                                               contract As DRAVOLIOResolvedComponentContract)
        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()

        Dim app As IMASAppTheme = ctx.Theme
        ' A context without an app theme, or a foundation without a surface theme, ends here
        ' without drawing.
        Dim surfaceTh As IMASFoundationSurfaceTheme = If(app Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Foundation(app).Surface)
        If surfaceTh Is Nothing Then Exit Sub

        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        Dim radius As Single = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        radius = PixelSnap.SafeRadius(radius)

        Dim topCol As SKColor = surfaceTh.SurfaceTop
        Dim midCol As SKColor = surfaceTh.SurfaceMid
        Dim botCol As SKColor = surfaceTh.SurfaceBot
        Dim wash As SKColor = surfaceTh.MaterialWash

        Dim intensity = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

        ' Darkens the bottom colour toward a 24%-darker copy of itself, weighted by
        ' BottomAnchorStrength × 0.24; at strength 1 the weight is 0.24. A strength of 0 or less
        ' leaves the bottom colour untouched.
        If intensity.BottomAnchorStrength > 0.0F Then
            botCol = ColorMath.Mix(
            botCol,
            ColorMath.TowardBlack(botCol, 0.24F),
            intensity.BottomAnchorStrength * 0.24F)
        End If

        ' Brightens the top colour toward white at TopBandEmphasis × 0.1 and the mid colour at ×
        ' 0.028. For example, an emphasis of 0.5 gives weights of 0.05 and 0.014, so the top band
        ' lifts more than the middle.
        If intensity.TopBandEmphasis > 0.0F Then
            topCol = ColorMath.Mix(topCol, SKColors.White, intensity.TopBandEmphasis * 0.1F)
            midCol = ColorMath.Mix(midCol, SKColors.White, intensity.TopBandEmphasis * 0.028F)
        End If

        Dim borderOuter As SKColor = surfaceTh.BorderOuter
        Dim borderInner As SKColor = surfaceTh.BorderInner

        ' A fully transparent theme border falls back to core ink at alpha 52 for the outer line
        ' and white at alpha 34 for the inner line, so the edge stays visible.
        If borderOuter.Alpha = 0 Then borderOuter = ColorMath.WithAlpha(Color.Core.Ink, 52.0F)
        If borderInner.Alpha = 0 Then borderInner = ColorMath.WithAlpha(SKColors.White, 34.0F)

        _visualResources.CoolAcrylic.DrawCoolAcrylicBody(
        canvas,
        rBase,
        radius,
        dpi,
        contract.SurfaceFamily,
        topCol,
        midCol,
        botCol,
        wash,
        borderOuter,
        borderInner)
    End Sub

    ''' <summary>
    ''' The radius is resolved from the raw rect r, with no base rect snapping and no SafeRadius.
    ''' The chip painter receives no theme context.
    ''' </summary>
    Friend Sub DrawSegmentedControlChipBaseNoShadow(canvas As SKCanvas,
                                                    r As SKRect,
                                                    dpi As Single,
                                                    contract As DRAVOLIOResolvedComponentContract,
                                                    spec As ChipBaseSpec)
        If _disposed Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        contract.AssertConsumable()

        Dim radius = ResolveSurfaceRadiusPx(contract, r, dpi)
        _visualResources.Chip.DrawSoftChipChromeBody(
            canvas,
            Nothing,
            r,
            radius,
            dpi,
            New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                .Top = spec.Top,
                .Bot = spec.Bot,
                .MidT = spec.MidT,
                .TopAlpha = spec.TopAlpha,
                .MidAlpha = spec.MidAlpha,
                .BotAlpha = spec.BotAlpha
            })
    End Sub

#End Region

#Region "Chip Painting"

    ''' <summary>
    ''' This overload passes Nothing as the context to the chip painter and uses the caller's radius
    ''' as given.
    ''' </summary>
    Friend Sub DrawChipBaseNoShadow(canvas As SKCanvas,
                                r As SKRect,
                                radius As Single,
                                dpi As Single,
                                spec As ChipBaseSpec)
        If _disposed Then Exit Sub

        _visualResources.Chip.DrawSoftChipChromeBody(
        canvas,
        Nothing,
        r,
        radius,
        dpi,
        New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
            .Top = spec.Top,
            .Bot = spec.Bot,
            .MidT = spec.MidT,
            .TopAlpha = spec.TopAlpha,
            .MidAlpha = spec.MidAlpha,
            .BotAlpha = spec.BotAlpha
        })
    End Sub

    ''' <summary>
    ''' Same as the overload above, but it forwards the caller's theme context to the chip painter.
    ''' </summary>
    Friend Sub DrawChipBaseNoShadow(canvas As SKCanvas,
                                    ctx As DRAVOLIOThemeContext,
                                    r As SKRect,
                                    radius As Single,
                                    dpi As Single,
                                    spec As ChipBaseSpec)
        If _disposed Then Exit Sub

        _visualResources.Chip.DrawSoftChipChromeBody(
            canvas,
            ctx,
            r,
            radius,
            dpi,
            New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
            .Top = spec.Top,
            .Bot = spec.Bot,
            .MidT = spec.MidT,
            .TopAlpha = spec.TopAlpha,
            .MidAlpha = spec.MidAlpha,
            .BotAlpha = spec.BotAlpha
            })
    End Sub

    ''' <summary>
    ''' Effect pass built only from the base chip spec. No fx spec is passed, so the chip painter's
    ''' own effect defaults apply.
    ''' </summary>
    Friend Sub DrawChipFxSSOT(canvas As SKCanvas,
                              r As SKRect,
                              radius As Single,
                              dpi As Single,
                              spec As ChipBaseSpec)
        If _disposed Then Exit Sub

        _visualResources.Chip.DrawSoftChipChromeFx(
        canvas,
        r,
        radius,
        dpi,
        New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
            .Top = spec.Top,
            .Bot = spec.Bot,
            .MidT = spec.MidT,
            .TopAlpha = spec.TopAlpha,
            .MidAlpha = spec.MidAlpha,
            .BotAlpha = spec.BotAlpha
        })
    End Sub

    ''' <summary>
    ''' Effect pass with explicit wash and inner gloss settings. These are copied field by field
    ''' into the painter's fx spec.
    ''' </summary>
    Friend Sub DrawChipFxSSOT(canvas As SKCanvas,
                              r As SKRect,
                              radius As Single,
                              dpi As Single,
                              spec As ChipBaseSpec,
                              fxSpec As ChipFxSpec)
        If _disposed Then Exit Sub

        _visualResources.Chip.DrawSoftChipChromeFx(
        canvas,
        r,
        radius,
        dpi,
        New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
            .Top = spec.Top,
            .Bot = spec.Bot,
            .MidT = spec.MidT,
            .TopAlpha = spec.TopAlpha,
            .MidAlpha = spec.MidAlpha,
            .BotAlpha = spec.BotAlpha
        },
        New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeFxSpec() With {
            .WashColor = fxSpec.WashColor,
            .WashAlpha = fxSpec.WashAlpha,
            .InnerGlossColor = fxSpec.InnerGlossColor,
            .InnerGlossAlpha = fxSpec.InnerGlossAlpha,
            .InnerGlossFadeT = fxSpec.InnerGlossFadeT,
            .InnerInsetMul = fxSpec.InnerInsetMul,
            .InnerRadMul = fxSpec.InnerRadMul
        })
    End Sub

    ''' <summary>
    ''' A radius override of 0 or more is used after PixelSnap.SafeRadius. The default of −1, or any
    ''' negative value, makes the radius come from the contract for the resolved base rect instead.
    ''' </summary>
    Friend Sub DrawBarChromeFx(canvas As SKCanvas,
                           r As SKRect,
                           dpi As Single,
                           contract As DRAVOLIOResolvedComponentContract,
                           spec As BarChromeFxSpec,
                           Optional radiusOverridePx As Single = -1.0F)
        If _disposed Then Exit Sub
        If canvas Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()

        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        Dim radius As Single
        If radiusOverridePx >= 0.0F Then
            radius = PixelSnap.SafeRadius(radiusOverridePx)
        Else
            radius = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        End If

        _visualResources.ActionChrome.DrawBarChromeFx(
        canvas,
        rBase,
        radius,
        dpi,
        New DRAVOLIOActionChromePainter.DRAVOLIOBarChromeFxSpec() With {
            .TopLift = spec.TopLift,
            .Sheen = spec.Sheen,
            .Base = spec.Base,
            .BottomShade = spec.BottomShade,
            .InnerHighlightBase = spec.InnerHighlightBase,
            .InnerShadowBase = spec.InnerShadowBase,
            .ShadowBase = spec.ShadowBase,
            .BulgeAlpha = spec.BulgeAlpha,
            .SpecularAlpha = spec.SpecularAlpha,
            .ShadowAlpha = spec.ShadowAlpha,
            .SpecularBandHDip = spec.SpecularBandHDip,
            .SpecularTopPadDip = spec.SpecularTopPadDip,
            .ShadowDyDip = spec.ShadowDyDip,
            .ShadowSigmaDip = spec.ShadowSigmaDip,
            .ShadowCasterHDip = spec.ShadowCasterHDip
        })
    End Sub

    ''' <summary>
    ''' Theme-based chip spec. By default the middle alpha (145) is lower than the top and bottom
    ''' (165), with the mid stop at 0.55. The returned values come from the soft chip builder rather
    ''' than directly from the arguments, so any change the builder makes is what the spec holds.
    ''' </summary>
    Friend Shared Function BuildChipBaseSpec(appTheme As IMASAppTheme,
                                         surfaceTheme As IMASFoundationSurfaceTheme,
                                         Optional midT As Single = 0.55F,
                                         Optional topA As Byte = 165,
                                         Optional midA As Byte = 145,
                                         Optional botA As Byte = 165) As ChipBaseSpec
        Dim spec = DRAVOLIOSoftChipChromePainter.BuildSoftChipChromeSpec(appTheme, surfaceTheme, midT, topA, midA, botA)
        Return New ChipBaseSpec() With {
        .Top = spec.Top,
        .Bot = spec.Bot,
        .MidT = spec.MidT,
        .TopAlpha = spec.TopAlpha,
        .MidAlpha = spec.MidAlpha,
        .BotAlpha = spec.BotAlpha
    }
    End Function

    ''' <summary>
    ''' Explicit-colour variant. Like the theme overload, it passes its values through the soft chip
    ''' builder and copies back the result.
    ''' </summary>
    Friend Shared Function BuildChipBaseSpec(top As SKColor,
                                         bot As SKColor,
                                         midT As Single,
                                         topA As Byte,
                                         midA As Byte,
                                         botA As Byte) As ChipBaseSpec
        Dim spec = DRAVOLIOSoftChipChromePainter.BuildSoftChipChromeSpec(top, bot, midT, topA, midA, botA)
        Return New ChipBaseSpec() With {
        .Top = spec.Top,
        .Bot = spec.Bot,
        .MidT = spec.MidT,
        .TopAlpha = spec.TopAlpha,
        .MidAlpha = spec.MidAlpha,
        .BotAlpha = spec.BotAlpha
    }
    End Function

#End Region

#Region "Shell Panel Compatibility Wrappers"


    ''' <summary>
    ''' Compatibility name for DrawAcrylicSurface, including its runtime material attempt and
    ''' fallback.
    ''' </summary>
    Friend Sub DrawPanelShellAcrylic_NoShadow(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          r As SKRect,
                                          dpi As Single,
                                          contract As DRAVOLIOResolvedComponentContract)
        DrawAcrylicSurface(canvas, ctx, r, dpi, contract)
    End Sub

    ''' <summary>
    ''' Acrylic body only. There is no runtime material attempt, and both border colours are
    ''' transparent, so no frame lines appear. It still returns without drawing if the palette
    ''' cannot be resolved.
    ''' </summary>
    Friend Sub DrawPanelShellAcrylicBody_NoShadow(canvas As SKCanvas,
                                              ctx As DRAVOLIOThemeContext,
                                              r As SKRect,
                                              dpi As Single,
                                              contract As DRAVOLIOResolvedComponentContract)

        If _disposed Then Exit Sub
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

        contract.AssertConsumable()

        Dim rr = New DRAVOLIOSurfaceInteractionRing.Metrics()
        Dim rBase As SKRect = Nothing

        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, rr, rBase) Then Exit Sub

        Dim radius As Single = ResolveSurfaceRadiusPx(contract, rBase, dpi)
        radius = PixelSnap.SafeRadius(radius)

        Dim palette As DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette = Nothing
        If Not DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then Exit Sub

        _visualResources.CoolAcrylic.DrawCoolAcrylicBody(
    canvas,
    rBase,
    radius,
    dpi,
    contract.SurfaceFamily,
    palette.Top,
    palette.Mid,
    palette.Bot,
    palette.Wash,
    SKColors.Transparent,
    SKColors.Transparent)
    End Sub

    ''' <summary>
    ''' Compatibility name for DrawAcrylicSurface.
    ''' </summary>
    Friend Sub DrawFensterSurfacePremium_NoShadow(canvas As SKCanvas,
                                              ctx As DRAVOLIOThemeContext,
                                              r As SKRect,
                                              dpi As Single,
                                              contract As DRAVOLIOResolvedComponentContract)
        DrawAcrylicSurface(canvas, ctx, r, dpi, contract)
    End Sub

    ''' <summary>
    ''' Compatibility name for the body-only path, DrawPanelShellAcrylicBody_NoShadow.
    ''' </summary>
    Friend Sub DrawFensterSurfacePremiumBody_NoShadow(canvas As SKCanvas,
                                                  ctx As DRAVOLIOThemeContext,
                                                  r As SKRect,
                                                  dpi As Single,
                                                  contract As DRAVOLIOResolvedComponentContract)
        DrawPanelShellAcrylicBody_NoShadow(canvas, ctx, r, dpi, contract)
    End Sub

    ''' <summary>
    ''' Computes a stroke rect inset from the base rect and snapped to the ring metrics' snap step,
    ''' with the corner radius reduced by the same inset. The stroke width is raised to at least
    ''' 1px, so 0.5 becomes 1, and that clamped width also feeds PathInset. HasValue is False when
    ''' the base rect is 1px or smaller or when snapping leaves too little area.
    ''' </summary>
    Friend Shared Function BuildStrokeRoundRectInfo(baseRect As SKRect,
                                                    baseRadius As Single,
                                                    dpi As Single,
                                                    edgeInsetPx As Single,
                                                    strokeWidthPx As Single) As StrokeRoundRectInfo
        Dim info = New StrokeRoundRectInfo() With {
        .Rect = SKRect.Empty,
        .Radius = 0.0F,
        .StrokeWidth = strokeWidthPx,
        .HasValue = False
    }

        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
            Return info
        End If

        Dim sw = Math.Max(1.0F, strokeWidthPx)
        ' Ring metrics are requested with −1 for all four optional arguments, the same call
        ' ComputeRingMetrics makes, but here dpi is not passed through SafeDpi first.
        Dim rr = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim inset = PixelSnap.PathInset(edgeInsetPx, sw)
        Dim rs = PixelSnap.SnapRect(PixelSnap.InsetAll(baseRect, inset), rr.SnapStepPx)
        If Not PixelSnap.HasArea(rs, 1.0F) Then
            Return info
        End If

        info.Rect = rs
        info.Radius = CornerRadii.ResolveInsetRadiusPx(baseRadius, inset)
        info.StrokeWidth = sw
        info.HasValue = True
        Return info
    End Function

#End Region

#Region "Cache Key Builders"

    ''' <summary>
    ''' CInt rounds to the nearest integer, with ties going to even: 1.25 gives 125 and 1.333 gives
    ''' 133. NaN or out-of-range values make CInt throw OverflowException.
    ''' </summary>
    Friend Shared Function ToDpi100(dpi As Single) As Integer
        Return CInt(dpi * 100.0F)
    End Function

    ''' <summary>
    ''' Rounds to the nearest integer (ties to even, so 10.5 gives 10 and 11.5 gives 12) and never
    ''' returns less than 1. Values of 0, negative values and 0.4 all become 1.
    ''' </summary>
    Friend Shared Function ToRoundedPxInt(v As Single) As Integer
        Return Math.Max(1, CInt(v))
    End Function

    ''' <summary>
    ''' NaN and infinities return fallbackValue as given, without clamping. Every other value is
    ''' clamped to the range 0–1.
    ''' </summary>
    Friend Shared Function SanitizeUnitSingle(v As Single, fallbackValue As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return fallbackValue
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function

    ''' <summary>
    ''' Like SanitizeUnitSingle, but NaN and infinities map to 0 instead of a caller-supplied
    ''' fallback.
    ''' </summary>
    Friend Shared Function Clamp01(v As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function

    ''' <summary>
    ''' Keeps the RGB channels and replaces only the alpha byte.
    ''' </summary>
    Friend Shared Function WithAlphaByte(c As SKColor, a As Byte) As SKColor
        Return New SKColor(c.Red, c.Green, c.Blue, a)
    End Function

    ''' <summary>
    ''' Clears the caller's variable through ByRef even if Dispose throws. Any exception from
    ''' Dispose still propagates.
    ''' </summary>
    Friend Shared Sub DisposeShader(ByRef sh As SKShader)
        If sh Is Nothing Then Exit Sub
        Try
            sh.Dispose()
        Finally
            sh = Nothing
        End Try
    End Sub

#End Region

#Region "Canvas Execution Helpers"

    ''' <summary>
    ''' Runs drawAction under an anti-aliased rounded clip intersected with the current clip.
    ''' RestoreToCount afterwards undoes the clip and any transforms or saves the action left
    ''' behind, even if the action throws.
    ''' </summary>
    Friend Shared Sub WithClipRoundRect(canvas As SKCanvas,
                                        r As SKRect,
                                        radiusPx As Single,
                                        drawAction As Action)
        If canvas Is Nothing OrElse drawAction Is Nothing Then Exit Sub

        Dim sc As Integer = canvas.Save()
        Try
            Using clip = New SKPath()
                clip.AddRoundRect(r, radiusPx, radiusPx, SKPathDirection.Clockwise)
                canvas.ClipPath(clip, SKClipOperation.Intersect, True)
            End Using
            drawAction.Invoke()
        Finally
            canvas.RestoreToCount(sc)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts the origin to baseRect's top-left and gives the action a zero-based rect of the same
    ''' size. For example, base (10,20,110,60) becomes local (0,0,100,40). The canvas state is
    ''' restored even if the action throws.
    ''' </summary>
    Friend Shared Sub WithTranslatedLocalRect(canvas As SKCanvas,
                                              baseRect As SKRect,
                                              drawAction As Action(Of SKRect))
        If canvas Is Nothing OrElse drawAction Is Nothing Then Exit Sub

        Dim sc As Integer = canvas.Save()
        Try
            canvas.Translate(baseRect.Left, baseRect.Top)
            Dim localRect = New SKRect(0.0F, 0.0F, baseRect.Width, baseRect.Height)
            drawAction.Invoke(localRect)
        Finally
            canvas.RestoreToCount(sc)
        End Try
    End Sub

#End Region

#Region "Cache Helper / Key Wrappers"

    ''' <summary>
    ''' For example, a 100.4 × 39.6 rect at dpi 1.5 gives W 100, H 40 and Dpi100 150. Any size below
    ''' 1px becomes 1.
    ''' </summary>
    Friend Shared Function BuildSizeDpiKey(r As SKRect, dpi As Single) As SizeDpiKey
        Return New SizeDpiKey() With {
        .W = ToRoundedPxInt(r.Width),
        .H = ToRoundedPxInt(r.Height),
        .Dpi100 = ToDpi100(dpi)
    }
    End Function

    Friend Shared Function BuildAcrylicColorKey(topCol As SKColor,
                                            midCol As SKColor,
                                            botCol As SKColor,
                                            wash As SKColor) As AcrylicColorKey
        Return New AcrylicColorKey() With {
        .Top = topCol,
        .Mid = midCol,
        .Bot = botCol,
        .Wash = wash
    }
    End Function

    ''' <summary>
    ''' Compares all three integer fields, so two rects whose sizes round alike at the same dpi
    ''' produce equal keys.
    ''' </summary>
    Friend Shared Function SizeDpiKeyEquals(a As SizeDpiKey, b As SizeDpiKey) As Boolean
        Return a.W = b.W AndAlso a.H = b.H AndAlso a.Dpi100 = b.Dpi100
    End Function

    ''' <summary>
    ''' Exact equality of the four gradient colours, including their alpha values.
    ''' </summary>
    Friend Shared Function AcrylicColorKeyEquals(a As AcrylicColorKey, b As AcrylicColorKey) As Boolean
        Return a.Top = b.Top AndAlso
           a.Mid = b.Mid AndAlso
           a.Bot = b.Bot AndAlso
           a.Wash = b.Wash
    End Function

#End Region

#Region "Disposal / Low-Level Safety Helpers"


    ''' <summary>
    ''' Disposes the object and passes any exception to the exception silencer with this method's
    ''' name, so a failing Dispose does not break the caller.
    ''' </summary>
    Private Shared Sub SafeDisposeObject(obj As IDisposable)
        If obj Is Nothing Then Exit Sub
        Try
            obj.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "SafeDisposeObject")
        End Try
    End Sub


#End Region

#Region "Contract / Radius / Metrics Wrappers"

    ''' <summary>
    ''' Dpi goes through SafeDpi before the metrics are requested with −1 for all four optional
    ''' arguments.
    ''' </summary>
    Friend Shared Function ComputeRingMetrics(dpi As Single) As DRAVOLIOSurfaceInteractionRing.Metrics
        dpi = PixelSnap.SafeDpi(dpi)
        Return DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
    End Function

    Friend Shared Function SnapRectToRingBase(r As SKRect,
                                          m As DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
        Return DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, m)
    End Function


    ''' <summary>
    ''' Throws for a missing contract and asserts it before delegating to the radius resolver. The
    ''' surface radius is the one the draw methods above use, before SafeRadius.
    ''' </summary>
    Friend Shared Function ResolveSurfaceRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                              rBase As SKRect,
                                              dpi As Single) As Single
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rBase, dpi)
    End Function

    ''' <summary>
    ''' Same precondition as the surface radius wrapper, but delegates to the interaction radius
    ''' resolver.
    ''' </summary>
    Friend Shared Function ResolveInteractionRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                                  rBase As SKRect,
                                                  dpi As Single) As Single
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return DRAVOLIORadiusResolver.ResolveInteractionPx(contract, rBase, dpi)
    End Function

    ''' <summary>
    ''' Same precondition as the surface radius wrapper, but delegates to the shadow radius
    ''' resolver.
    ''' </summary>
    Friend Shared Function ResolveShadowRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                             rBase As SKRect,
                                             dpi As Single) As Single
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return DRAVOLIORadiusResolver.ResolveShadowPx(contract, rBase, dpi)
    End Function

    ''' <summary>
    ''' Corner radius after an inset of insetPx, delegated to CornerRadii. BuildStrokeRoundRectInfo
    ''' uses the same call.
    ''' </summary>
    Friend Shared Function ResolveInsetRadiusPx(radiusPx As Single, insetPx As Single) As Single
        Return CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)
    End Function


#End Region

End Class

End Namespace
