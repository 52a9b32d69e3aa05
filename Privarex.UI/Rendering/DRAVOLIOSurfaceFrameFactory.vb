Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Rendering

    ''' <summary>
    ''' Turns a theme into a frame spec in three steps: palette, then opacity, then per-strength
    ''' scaling of body, lift and border.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFrameFactory

        ''' <summary>
        ''' The constructor is private and does nothing, so the class is never instantiated and
        ''' every member is reached through the type.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opacity scales the palette before strength multipliers apply, so the two multiply.
        ''' Opacity 0 makes every colour transparent. The hairline floor in BuildBorder then cannot
        ''' make a line appear, because a transparent hairline colour turns DrawHairline off.
        ''' </summary>
        Friend Shared Function Build(surfaceTheme As IMASFrameSurfaceTheme,
                                     Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                     Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                     Optional opacity As Single = 1.0F) As DRAVOLIOSurfaceFrameSpec

            ' This overload rejects a null theme before any colour is read, so a missing theme
            ' fails here rather than inside BuildPalette.
            If surfaceTheme Is Nothing Then
                Throw New ArgumentNullException(NameOf(surfaceTheme))
            End If

            ' ApplyOpacity's result is assigned back, so every builder below reads the
            ' opacity-scaled palette and strength multipliers act on already faded alphas.
            Dim palette = BuildPalette(surfaceTheme)
            palette = ApplyOpacity(palette, opacity)

            ' Body and Lift share surfaceStrength while Border takes borderStrength, so the fill
            ' and the frame lines can be set to different levels; Border receives only the
            ' palette's border colours.
            Return New DRAVOLIOSurfaceFrameSpec() With {
            .Body = BuildBody(palette, surfaceStrength),
            .Lift = BuildLift(palette, surfaceStrength),
            .Border = BuildBorder(palette.Border, borderStrength)
        }

        End Function

        ''' <summary>
        ''' Same steps as the interface overload, reading from a theme profile.
        ''' </summary>
        Friend Shared Function Build(surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
                                     Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                     Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
                                     Optional opacity As Single = 1.0F) As DRAVOLIOSurfaceFrameSpec

            ' Same order as the interface overload: build the palette first, then fade it by
            ' opacity, then scale it per strength.
            Dim palette = BuildPalette(surfaceTheme)
            palette = ApplyOpacity(palette, opacity)

            ' As in the interface overload, surfaceStrength feeds body and lift and borderStrength
            ' feeds only the border.
            Return New DRAVOLIOSurfaceFrameSpec() With {
                    .Body = BuildBody(palette, surfaceStrength),
                    .Lift = BuildLift(palette, surfaceStrength),
                    .Border = BuildBorder(palette.Border, borderStrength)
                }

        End Function

        ''' <summary>
        ''' Each base colour gets only small mix amounts toward fallback, wash or cold tint. mid is
        ''' adjusted before the rims mix with it, so reordering these steps changes the rim colours.
        ''' Rim alphas are fixed at 52 and 12 whatever alpha the theme gives. LiftHeightPx 0 means
        ''' BuildLift returns HeightPx 0 at every strength.
        ''' </summary>
        Private Shared Function BuildPalette(surfaceTheme As IMASFrameSurfaceTheme) As DRAVOLIOSurfaceFramePalette

            ' Only these five colours are adjusted locally; ColdTint, FallbackFill, TopLift,
            ' BorderOuter, BorderInner and BorderAccent are read from the theme and never
            ' reassigned.
            Dim top = surfaceTheme.SurfaceTop
            Dim mid = surfaceTheme.SurfaceMid
            Dim bot = surfaceTheme.SurfaceBot
            Dim wash = surfaceTheme.MaterialWash
            Dim rimHairline = surfaceTheme.BorderHairline

            ' The mixes run in sequence, so the cold tint blends into a top that has already moved
            ' toward the fallback fill.
            top = ColorMath.Mix(top, surfaceTheme.FallbackFill, 0.06F)
            top = ColorMath.Mix(top, surfaceTheme.ColdTint, 0.08F)

            mid = ColorMath.Mix(mid, surfaceTheme.FallbackFill, 0.04F)
            ' mid blends toward the theme's raw MaterialWash, not the local wash, which gets its
            ' cold tint only afterwards.
            mid = ColorMath.Mix(mid, surfaceTheme.MaterialWash, 0.06F)

            ' A slight darkening: bot blends a small amount toward a copy of itself pushed toward
            ' black, and only then takes the cold tint.
            bot = ColorMath.Mix(bot, ColorMath.TowardBlack(bot, 0.025F), 0.03F)
            bot = ColorMath.Mix(bot, surfaceTheme.ColdTint, 0.02F)

            wash = ColorMath.Mix(wash, surfaceTheme.ColdTint, 0.08F)
            ' The hairline leans toward BorderAccent, the same colour the glow uses unmixed, so
            ' both lines share a hue.
            rimHairline = ColorMath.Mix(rimHairline, surfaceTheme.BorderAccent, 0.1F)

            ' The rims blend with MixLinear toward the adjusted mid, and WithAlpha then overwrites
            ' the blend's alpha. Example: inner alpha 12 at opacity 0.5 becomes 6, then Level5's
            ' 0.9 gives round(5.4) = 5.
            Dim rimOuter = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderOuter, mid, 0.04F), 52)
            Dim rimInner = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderInner, mid, 0.08F), 12)

            ' DrawColdTint and DrawLift are always True here, so only strength or zero alphas can
            ' switch those layers off later.
            Return New DRAVOLIOSurfaceFramePalette With {
        .TopColor = top,
        .MidColor = mid,
        .BottomColor = bot,
        .WashColor = wash,
        .DrawColdTint = True,
        .ColdTintColor = surfaceTheme.ColdTint,
        .ColdTintAlpha = 18,
        .DrawLift = True,
        .LiftTopColor = surfaceTheme.TopLift,
        .LiftMidColor = surfaceTheme.ColdTint,
        .LiftInsetXPx = 5.0F,
        .LiftInsetTopPx = 2.0F,
        .LiftHeightPx = 0.0F,
        .Border = New DRAVOLIOSurfaceFrameBorderPalette With {
            .OuterColor = rimOuter,
            .InnerColor = rimInner,
            .HairlineColor = rimHairline,
            .GlowColor = surfaceTheme.BorderAccent
        }
    }

        End Function

        ''' <summary>
        ''' Carries the same numbers as the interface overload. Changing one without the other makes
        ''' the two theme sources render differently.
        ''' </summary>
        Private Shared Function BuildPalette(surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile) As DRAVOLIOSurfaceFramePalette

            ' SurfaceBottom on the profile fills the role SurfaceBot has on the interface; the
            ' remaining reads match one for one.
            Dim top = surfaceTheme.SurfaceTop
            Dim mid = surfaceTheme.SurfaceMid
            Dim bot = surfaceTheme.SurfaceBottom
            Dim wash = surfaceTheme.MaterialWash
            Dim rimHairline = surfaceTheme.BorderHairline

            ' Sequential mixes, as in the interface overload: fallback first, then cold tint on
            ' the result.
            top = ColorMath.Mix(top, surfaceTheme.FallbackFill, 0.06F)
            top = ColorMath.Mix(top, surfaceTheme.ColdTint, 0.08F)

            mid = ColorMath.Mix(mid, surfaceTheme.FallbackFill, 0.04F)
            mid = ColorMath.Mix(mid, surfaceTheme.MaterialWash, 0.06F)

            ' Nested darkening of bot, then a small cold-tint mix, in the same order as the
            ' interface overload.
            bot = ColorMath.Mix(bot, ColorMath.TowardBlack(bot, 0.025F), 0.03F)
            bot = ColorMath.Mix(bot, surfaceTheme.ColdTint, 0.02F)

            wash = ColorMath.Mix(wash, surfaceTheme.ColdTint, 0.08F)
            rimHairline = ColorMath.Mix(rimHairline, surfaceTheme.BorderAccent, 0.1F)

            ' The rims blend toward the adjusted mid, then their alpha is forced to 52 and 12
            ' whatever alpha the blend produces.
            Dim rimOuter = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderOuter, mid, 0.04F), 52)
            Dim rimInner = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderInner, mid, 0.08F), 12)

            ' Constants here must match the interface overload's palette literal.
            Return New DRAVOLIOSurfaceFramePalette With {
                .TopColor = top,
                .MidColor = mid,
                .BottomColor = bot,
                .WashColor = wash,
                .DrawColdTint = True,
                .ColdTintColor = surfaceTheme.ColdTint,
                .ColdTintAlpha = 18,
                .DrawLift = True,
                .LiftTopColor = surfaceTheme.TopLift,
                .LiftMidColor = surfaceTheme.ColdTint,
                .LiftInsetXPx = 5.0F,
                .LiftInsetTopPx = 2.0F,
                .LiftHeightPx = 0.0F,
                .Border = New DRAVOLIOSurfaceFrameBorderPalette With {
                    .OuterColor = rimOuter,
                    .InnerColor = rimInner,
                    .HairlineColor = rimHairline,
                    .GlowColor = surfaceTheme.BorderAccent
                }
            }

        End Function

        ''' <summary>
        ''' Strength scales only the wash and cold-tint alpha; the three surface colours pass
        ''' through unchanged. Case Else covers Level6 and any value past it. Example: ColdTintAlpha
        ''' 18 at Level5 is round(15.12) = 15.
        ''' </summary>
        Friend Shared Function BuildBody(palette As DRAVOLIOSurfaceFramePalette,
                                         strength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameBodySpec

            ' Each branch of the Select assigns both multipliers, so neither is read unset.
            Dim washMul As Single
            Dim tintMul As Single

            Select Case strength
                ' With both multipliers 0, ScaleAlpha turns the wash fully Transparent, ScaleByte
                ' gives ColdTintAlpha 0, and DrawColdTint is False because 0 is not above 0.001.
                Case DRAVOLIOSurfaceFrameStrength.Level1
                    washMul = 0.0F
                    tintMul = 0.0F
                Case DRAVOLIOSurfaceFrameStrength.Level2
                    washMul = 0.18F
                    tintMul = 0.2F
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    washMul = 0.38F
                    tintMul = 0.42F
                Case DRAVOLIOSurfaceFrameStrength.Level4
                    washMul = 0.62F
                    tintMul = 0.62F
                Case DRAVOLIOSurfaceFrameStrength.Level5
                    washMul = 0.84F
                    tintMul = 0.84F
                ' A multiplier of 1 returns round(a * 1) = a, so the wash and tint alphas keep
                ' their opacity-scaled values.
                Case Else
                    washMul = 1.0F
                    tintMul = 1.0F
            End Select

            ' Top, mid and bottom colours carry only the opacity fade; strength does not touch
            ' them.
            Return New DRAVOLIOSurfaceFrameBodySpec() With {
            .TopColor = palette.TopColor,
            .MidColor = palette.MidColor,
            .BottomColor = palette.BottomColor,
            .WashColor = ScaleAlpha(palette.WashColor, washMul),
            .DrawColdTint = palette.DrawColdTint AndAlso tintMul > 0.001F,
            .ColdTintColor = palette.ColdTintColor,
            .ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, tintMul)
        }

        End Function

        ''' <summary>
        ''' Level1 and Level2 never draw a lift, and palette.DrawLift False turns it off at every
        ''' level. heightMul only acts on a positive palette height: 10px at Level6 gives 11.2,
        ''' while 0 stays 0.
        ''' </summary>
        Friend Shared Function BuildLift(palette As DRAVOLIOSurfaceFramePalette,
                                         strength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameLiftSpec

            ' Every branch assigns all four locals, so none is read unset.
            Dim draw As Boolean
            Dim topMul As Single
            Dim midMul As Single
            Dim heightMul As Single

            Select Case strength
                Case DRAVOLIOSurfaceFrameStrength.Level1,
                     DRAVOLIOSurfaceFrameStrength.Level2

                    ' draw False alone would hide the lift; the zero multipliers also make both
                    ' lift colours Transparent, so a later reader of the colours sees nothing
                    ' either.
                    draw = False
                    topMul = 0.0F
                    midMul = 0.0F
                    heightMul = 1.0F

                ' Level3 shrinks a positive height: 10px becomes 9.2px.
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    draw = True
                    topMul = 0.28F
                    midMul = 0.24F
                    heightMul = 0.92F

                Case DRAVOLIOSurfaceFrameStrength.Level4
                    draw = True
                    topMul = 0.52F
                    midMul = 0.46F
                    heightMul = 1.0F

                Case DRAVOLIOSurfaceFrameStrength.Level5
                    draw = True
                    topMul = 0.78F
                    midMul = 0.72F
                    heightMul = 1.06F

                Case Else
                    draw = True
                    topMul = 1.0F
                    midMul = 1.0F
                    heightMul = 1.12F

            End Select

            ' palette.DrawLift only turns the lift off and never on, so Level1 and Level2 stay off
            ' even when it is True. Insets pass through unscaled.
            Return New DRAVOLIOSurfaceFrameLiftSpec() With {
            .Draw = If(palette.DrawLift = False, False, draw),
            .TopColor = ScaleAlpha(palette.LiftTopColor, topMul),
            .MidColor = ScaleAlpha(palette.LiftMidColor, midMul),
            .InsetXPx = palette.LiftInsetXPx,
            .InsetTopPx = palette.LiftInsetTopPx,
            .HeightPx = If(palette.LiftHeightPx > 0.0F, palette.LiftHeightPx * heightMul, 0.0F)
        }

        End Function

        ''' <summary>
        ''' Levels 1 to 3 never draw inner or glow, and Level1 never draws outer. Any line whose
        ''' palette colour has zero alpha is switched off. Multipliers above 1 raise alpha but are
        ''' capped at 255. The painter raises outer, inner and hairline widths to at least 1px, so
        ''' for those only widths above 1 change the drawn width. Glow widths are floored only at
        ''' 0.5.
        ''' </summary>
        Friend Shared Function BuildBorder(palette As DRAVOLIOSurfaceFrameBorderPalette,
                                           strength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameBorderSpec

            ' All seventeen locals are assigned in every branch of the Select, so each one below
            ' is set before it is read.
            Dim outerStrokePx As Single
            Dim innerStrokePx As Single
            Dim hairlineStrokePx As Single
            Dim glowStrokePx As Single
            Dim innerInsetPx As Single

            Dim glowAlpha As Byte
            Dim glowBlurSigmaPx As Single

            Dim baseHairlineAlpha As Single
            Dim hairlineFloorAlpha As Integer

            Dim drawOuter As Boolean
            Dim drawInner As Boolean
            Dim drawHairline As Boolean
            Dim drawGlow As Boolean

            Dim outerAlphaMul As Single
            Dim innerAlphaMul As Single
            Dim hairlineAlphaMul As Single
            Dim glowAlphaMul As Single

            Dim hairlineAlphaInt As Integer

            ' Stroke widths, insets, alphas and blur rise with each level, and the Case Else
            ' values are the largest of all.
            Select Case strength
                ' Level1 still sets an outer width of 0.36, but drawOuter False and outerAlphaMul
                ' 0 (which gives Transparent) keep the outer line from drawing.
                Case DRAVOLIOSurfaceFrameStrength.Level1
                    outerStrokePx = 0.36F
                    innerStrokePx = 0.0F
                    hairlineStrokePx = 0.52F
                    glowStrokePx = 0.0F
                    innerInsetPx = 0.66F
                    glowAlpha = 0
                    glowBlurSigmaPx = 0.0F
                    baseHairlineAlpha = 0.68F
                    hairlineFloorAlpha = 6
                    drawOuter = False
                    drawInner = False
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerAlphaMul = 0.0F
                    innerAlphaMul = 0.0F
                    hairlineAlphaMul = 0.46F
                    glowAlphaMul = 0.0F
                ' From Level2 on, outer follows the palette. Example: rimOuter alpha 52 times 0.3
                ' rounds to 16.
                Case DRAVOLIOSurfaceFrameStrength.Level2
                    outerStrokePx = 0.48F
                    innerStrokePx = 0.0F
                    hairlineStrokePx = 0.62F
                    glowStrokePx = 0.0F
                    innerInsetPx = 0.78F
                    glowAlpha = 0
                    glowBlurSigmaPx = 0.0F
                    baseHairlineAlpha = 0.82F
                    hairlineFloorAlpha = 12
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = False
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerAlphaMul = 0.3F
                    innerAlphaMul = 0.0F
                    hairlineAlphaMul = 0.62F
                    glowAlphaMul = 0.0F
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    outerStrokePx = 0.62F
                    innerStrokePx = 0.0F
                    hairlineStrokePx = 0.74F
                    glowStrokePx = 0.0F
                    innerInsetPx = 0.9F
                    glowAlpha = 0
                    glowBlurSigmaPx = 0.0F
                    baseHairlineAlpha = 0.96F
                    hairlineFloorAlpha = 18
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = False
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerAlphaMul = 0.52F
                    innerAlphaMul = 0.0F
                    hairlineAlphaMul = 0.8F
                    glowAlphaMul = 0.0F
                ' Level4 is the first level that draws glow. glowAlpha is a fixed byte, not taken
                ' from the palette, and the painter uses it as the stroke alpha. The glow colour
                ' scaled by glowAlphaMul only decides whether the glow draws, since a zero alpha
                ' there skips it.
                Case DRAVOLIOSurfaceFrameStrength.Level4
                    outerStrokePx = 0.78F
                    innerStrokePx = 0.52F
                    hairlineStrokePx = 0.9F
                    glowStrokePx = 0.64F
                    innerInsetPx = 1.02F
                    ' A blur sigma of 0.56 is above the painter's 0.01 cutoff, so the Level4 glow
                    ' is blurred.
                    glowAlpha = 3
                    glowBlurSigmaPx = 0.56F
                    baseHairlineAlpha = 1.08F
                    hairlineFloorAlpha = 26
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerAlphaMul = 0.82F
                    innerAlphaMul = 0.68F
                    hairlineAlphaMul = 0.96F
                    glowAlphaMul = 0.42F
                ' Level5 is the default in both Build overloads. An inner rim alpha of 12 times
                ' 0.9 gives round(10.8) = 11.
                Case DRAVOLIOSurfaceFrameStrength.Level5
                    outerStrokePx = 0.92F
                    innerStrokePx = 0.66F
                    hairlineStrokePx = 1.0F
                    glowStrokePx = 0.82F
                    innerInsetPx = 1.12F
                    glowAlpha = 7
                    glowBlurSigmaPx = 0.74F
                    baseHairlineAlpha = 1.18F
                    hairlineFloorAlpha = 34
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerAlphaMul = 1.0F
                    innerAlphaMul = 0.9F
                    hairlineAlphaMul = 1.06F
                    glowAlphaMul = 0.72F
                ' Case Else also catches any enum value past Level6. Multipliers above 1 can push
                ' alpha past 255, which ScaleAlpha caps.
                Case Else
                    outerStrokePx = 1.08F
                    innerStrokePx = 0.78F
                    hairlineStrokePx = 1.1F
                    glowStrokePx = 0.98F
                    innerInsetPx = 1.22F
                    glowAlpha = 12
                    glowBlurSigmaPx = 0.96F
                    baseHairlineAlpha = 1.3F
                    hairlineFloorAlpha = 46
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerAlphaMul = 1.18F
                    innerAlphaMul = 1.12F
                    hairlineAlphaMul = 1.18F
                    glowAlphaMul = 1.0F
            End Select

            ' Palette alpha times baseHairlineAlpha, clamped to 0..255. Example: alpha 62 at
            ' Level6 gives round(80.6) = 81.
            hairlineAlphaInt = CInt(Math.Round(palette.HairlineColor.Alpha * baseHairlineAlpha))
            ' The lower bound of 0 cannot trigger, because alpha and baseHairlineAlpha are never
            ' negative; only the 255 cap can act.
            hairlineAlphaInt = Math.Max(0, Math.Min(255, hairlineAlphaInt))

            ' HairlineAlpha is at least the level's floor. Example: palette alpha 20 at Level5
            ' gives round(23.6) = 24, which the floor of 34 raises to 34. The hairline colour,
            ' scaled by hairlineAlphaMul, can still round to alpha 0 (1 * 0.46 rounds to 0), and
            ' then the painter skips the line.
            Return New DRAVOLIOSurfaceFrameBorderSpec() With {
            .OuterColor = ScaleAlpha(palette.OuterColor, outerAlphaMul),
            .InnerColor = ScaleAlpha(palette.InnerColor, innerAlphaMul),
            .HairlineColor = ScaleAlpha(palette.HairlineColor, hairlineAlphaMul),
            .GlowColor = ScaleAlpha(palette.GlowColor, glowAlphaMul),
            .OuterStrokePx = outerStrokePx,
            .InnerStrokePx = innerStrokePx,
            .HairlineStrokePx = hairlineStrokePx,
            .GlowStrokePx = glowStrokePx,
            .InnerInsetPx = innerInsetPx,
            .HairlineAlpha = CByte(Math.Min(255, Math.Max(hairlineFloorAlpha, hairlineAlphaInt))),
            .GlowAlpha = glowAlpha,
            .GlowBlurSigmaPx = glowBlurSigmaPx,
            .DrawOuter = drawOuter,
            .DrawInner = drawInner,
            .DrawHairline = drawHairline,
            .DrawGlow = drawGlow
        }
        End Function

        ''' <summary>
        ''' NaN and infinite opacity count as 0 and make the whole palette transparent. Values
        ''' outside 0..1 are clamped. ColdTintAlpha is scaled as a byte because it is stored apart
        ''' from its colour.
        ''' </summary>
        Private Shared Function ApplyOpacity(palette As DRAVOLIOSurfaceFramePalette, opacity As Single) As DRAVOLIOSurfaceFramePalette

            ' After clamping, opacity 1 leaves every alpha unchanged because round(a * 1) = a.
            ' Opacity 0 takes ScaleAlpha's zero branch and gives Transparent.
            opacity = Clamp01(opacity)

            ' Each fill and lift colour keeps its RGB and has only its alpha scaled, except at
            ' opacity 0.
            palette.TopColor = ScaleAlpha(palette.TopColor, opacity)
            palette.MidColor = ScaleAlpha(palette.MidColor, opacity)
            palette.BottomColor = ScaleAlpha(palette.BottomColor, opacity)
            palette.WashColor = ScaleAlpha(palette.WashColor, opacity)
            palette.ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, opacity)
            palette.LiftTopColor = ScaleAlpha(palette.LiftTopColor, opacity)
            palette.LiftMidColor = ScaleAlpha(palette.LiftMidColor, opacity)

            ' All four border colours take the same factor here, before BuildBorder multiplies
            ' their alphas again per line.
            palette.Border = New DRAVOLIOSurfaceFrameBorderPalette() With {
            .OuterColor = ScaleAlpha(palette.Border.OuterColor, opacity),
            .InnerColor = ScaleAlpha(palette.Border.InnerColor, opacity),
                .HairlineColor = ScaleAlpha(palette.Border.HairlineColor, opacity), .GlowColor = ScaleAlpha(palette.Border.GlowColor, opacity)}

            ' The caller assigns this result back, so Build only ever sees the faded palette.
            Return palette

        End Function

        ''' <summary>
        ''' A multiplier of 0 or below returns Transparent, which also drops the RGB. Example: alpha
        ''' 52 * 0.3 = 15.6 rounds to 16, and 200 * 1.3 = 260 is capped at 255.
        ''' </summary>
        Private Shared Function ScaleAlpha(color As SKColor, mul As Single) As SKColor

            If mul <= 0.0F Then Return SKColors.Transparent

            ' Math.Round rounds halves to even by default: 45 * 0.5 = 22.5 gives 22, while 15.6
            ' gives 16.
            Dim a = CInt(Math.Round(color.Alpha * mul))
            ' The clamp keeps CByte from raising an OverflowException under Visual Basic's default
            ' overflow checking when multipliers above 1 push alpha past 255.
            a = Math.Max(0, Math.Min(255, a))

            Return ColorMath.WithAlpha(color, CByte(a))

        End Function

        ''' <summary>
        ''' Same rounding and clamping as ScaleAlpha, for a bare alpha byte.
        ''' </summary>
        Private Shared Function ScaleByte(value As Byte, mul As Single) As Byte

            ' A zero or negative multiplier gives 0 directly; Level1 and opacity 0 both take this
            ' branch for ColdTintAlpha.
            If mul <= 0.0F Then Return 0

            ' Example: ColdTintAlpha 18 at Level2 is 18 * 0.2 = 3.6, which rounds to 4.
            Dim v = CInt(Math.Round(value * mul))
            v = Math.Max(0, Math.Min(255, v))
            Return CByte(v)

        End Function

        ''' <summary>
        ''' Both infinities map to 0, not to the nearest bound.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single

            ' Comparisons with NaN are always false, so without this check NaN would pass both
            ' range tests below and be returned unchanged.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value

        End Function

    End Class

End Namespace
