' Shared resources and colour math for the acrylic painter: reusable paints, the cached gradient
' and grain state, disposal, and the helpers that turn a surface family into tuning values and
' gradient colours. The drawing half of the class reads these fields and calls these helpers for
' each frame. For each family, ResolveAcrylicFamilyRecipe supplies fixed mix weights, and the
' intensity profile scales them up or down. ResolveTop1Color, ResolveTop2Color, ResolveBot2Color
' and ResolveBot1Color then combine the palette colours into the five gradient colours. Call
' Dispose only once painting is finished: every draw entry point returns early once _disposed is
' set.
Imports SkiaSharp

Imports Privarex.UI.Values
Imports Privarex.UI.Values.CommonEnums

Namespace Rendering

    Partial Friend NotInheritable Class DRAVOLIOAcrylicEffectPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose and checked by the drawing entry points, which then return without
        ''' touching the disposed paints and shaders.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Six paints are created once and reused on every draw. Each layer that changes Shader or
        ''' BlendMode on a paint sets them back to Nothing and SrcOver when done, so the next layer
        ''' starts from that state. This one serves as the stroke for the top micro highlight and
        ''' the rims.
        ''' </summary>
        Private ReadOnly _hairline As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke}
        Private ReadOnly _fill As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}
        Private ReadOnly _shine As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}
        Private ReadOnly _strokeOuter As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke}
        Private ReadOnly _strokeInner As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke}
        Private ReadOnly _glow As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        ''' <summary>
        ''' Size and dpi half of the body/shine shader cache key. The -1 values never equal a built
        ''' key, so the first EnsureCoolAcrylicShaders call always builds the shaders.
        ''' </summary>
        Private _lastW As Integer = -1
        Private _lastH As Integer = -1
        Private _lastDpi100 As Integer = -1
        ''' <summary>
        ''' Colour half of the cache key. It holds the derived top1, mid0, bot1 and wash values, not
        ''' the raw palette colours.
        ''' </summary>
        Private _lastTop As SKColor = Nothing
        Private _lastMid As SKColor = Nothing
        Private _lastBot As SKColor = Nothing
        Private _lastWash As SKColor = Nothing
        Private _bodyShader As SKShader = Nothing
        Private _shineShader As SKShader = Nothing
        ''' <summary>
        ''' Casting -1 to the enum gives a family value that will not equal a real family on the
        ''' first comparison.
        ''' </summary>
        Private _lastFam As SurfaceFamily = CType(-1, SurfaceFamily)

        ''' <summary>
        ''' The grain cache is rebuilt only when the dpi or tile size changes. Both are stored as
        ''' integers in hundredths (times 100), so tiny float differences do not trigger a rebuild.
        ''' </summary>
        Private _grainBmp As SKBitmap
        Private _grainShader As SKShader
        Private _grainLastDpi100 As Integer = -1
        Private _grainLastTilePx100 As Integer = -1

        ''' <summary>
        ''' Safe to call more than once: the _disposed flag makes later calls return at once. Paints
        ''' are disposed in place because they are ReadOnly fields. The shaders go through
        ''' DisposeShader, and the bitmap helper also sets _grainBmp to Nothing by reference.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            SafeDisposePaint(_fill)
            SafeDisposePaint(_shine)
            SafeDisposePaint(_strokeOuter)
            SafeDisposePaint(_strokeInner)
            SafeDisposePaint(_glow)
            SafeDisposePaint(_hairline)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_bodyShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_shineShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_grainShader)
            SafeDisposeBitmap(_grainBmp)
        End Sub

        ''' <summary>
        ''' NaN and infinity map to 0 rather than to a bound, so a broken intensity value turns an
        ''' effect off instead of maximising it.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then
                Return 0.0F
            End If
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Scales an alpha or channel byte and clamps the result to 0..255. CInt rounds half to
        ''' even. Example: 200 × 1.18 = 236, while 240 × 1.18 = 283.2 is clamped to 255.
        ''' </summary>
        Private Shared Function ScaleByte(v As Byte, mul As Single) As Byte
            Dim i As Integer = CInt(v * mul)
            If i < 0 Then i = 0
            If i > 255 Then i = 255
            Return CByte(i)
        End Function

        ''' <summary>
        ''' Maps a strength in 0..1 onto the multiplier range 0.76..1.18, so strength 0 still keeps
        ''' 76% of the base value. Example: 0.5 gives 0.76 + 0.21 = 0.97.
        ''' </summary>
        Private Shared Function StrengthToMul(v As Single) As Single
            v = Clamp01(v)
            Return 0.76F + (v * 0.42F)
        End Function

        ''' <summary>
        ''' Any exception from Dispose goes to the render fallback silencer, so one failing paint
        ''' does not stop the rest of Dispose.
        ''' </summary>
        Private Shared Sub SafeDisposePaint(p As SKPaint)
            If p Is Nothing Then
                Return
            End If

            Try
                p.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        ''' <summary>
        ''' ByRef lets the caller's field be set to Nothing in Finally, even when Dispose throws.
        ''' </summary>
        Private Shared Sub SafeDisposeBitmap(ByRef bmp As SKBitmap)
            If bmp Is Nothing Then
                Return
            End If

            Try
                bmp.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            Finally
                bmp = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Starts from the family's base tuning and adjusts it by the intensity profile. The mix
        ''' points shift around neutral emphasis values of 0.18 and 0.14. For example,
        ''' TopBandEmphasis 0.68 raises BaseMixT by (0.68 − 0.18) × 0.14 = 0.07, while a value below
        ''' 0.18 lowers it. Both results are clamped to 0..1.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicTuning(fam As SurfaceFamily) As DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning
            Dim tuning As DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning = DRAVOLIOAcrylicEffectTuningProfiles.ResolveAcrylic(fam)
            Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            tuning.BaseMixT = Clamp01(tuning.BaseMixT + ((intensity.TopBandEmphasis - 0.18F) * 0.14F))
            tuning.CoolBotT = Clamp01(tuning.CoolBotT + ((intensity.BottomAnchorStrength - 0.14F) * 0.1F))

            tuning.BorderA = ScaleByte(tuning.BorderA, StrengthToMul(intensity.OuterBorderStrength))
            tuning.RimA = ScaleByte(tuning.RimA, StrengthToMul(intensity.InnerBorderStrength))

            ' When top sheen is off, GlossA is forced to 0, which skips the gloss band in the core
            ' draw. Otherwise GlossA is multiplied by 0.58 + 0.42 × SheenStrength. Example:
            ' SheenStrength 0.5 and GlossA 40 give 40 × 0.79 = 31.6, which rounds to 32.
            If Not intensity.UseTopSheen Then
                tuning.GlossA = 0
            Else
                tuning.GlossA = ScaleByte(tuning.GlossA, 0.58F + (intensity.SheenStrength * 0.42F))
            End If

            ' The bottom shade alpha uses the same 0.76..1.18 strength curve as the border and rim
            ' alphas.
            tuning.ShadeBotA = ScaleByte(tuning.ShadeBotA, StrengthToMul(intensity.BottomAnchorStrength))
            Return tuning
        End Function

        ''' <summary>
        ''' Returns the family's effect tuning unchanged; it supplies the edge fade, grain tile and
        ''' stroke sizes.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicFxTuning(fam As SurfaceFamily) As DRAVOLIOAcrylicEffectTuningProfiles.FensterFxTuning
            Return DRAVOLIOAcrylicEffectTuningProfiles.ResolveFensterFx(fam)
        End Function

        ''' <summary>
        ''' Menu, Fenster, DropDown and ListBox blend their wash toward transparent, which lowers
        ''' its alpha; other families keep the palette wash. The Menu weight is 0.5 − 0.04 ×
        ''' TopBandEmphasis, so emphasis 0.5 gives 0.48. The other three use 0.34 − 0.03 × emphasis.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicWash(fam As SurfaceFamily, wash As SKColor) As SKColor
            Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            Select Case fam
                Case SurfaceFamily.Menu
                    Return ColorMath.Mix(wash, SKColors.Transparent, 0.5F - (intensity.TopBandEmphasis * 0.04F))

                Case SurfaceFamily.Fenster,
                     SurfaceFamily.DropDown,
                     SurfaceFamily.ListBox
                    Return ColorMath.Mix(wash, SKColors.Transparent, 0.34F - (intensity.TopBandEmphasis * 0.03F))

                Case Else
                    Return wash
            End Select
        End Function

        ''' <summary>
        ''' Each branch returns five BodyStops to match the five body gradient colours and three
        ''' ShineStops to match the three shine colours. A TopToWashMix or BotReturnMix of -1 is a
        ''' switch: ResolveTop1Color then blends toward white instead of wash, and ResolveBot1Color
        ''' blends toward black instead of mid. The Case Else recipe holds the same values as the
        ''' ListSurface/Row/DataGrid branch.
        ''' </summary>
        Private Shared Function ResolveAcrylicFamilyRecipe(fam As SurfaceFamily) As AcrylicFamilyRecipe
            Select Case fam
                Case SurfaceFamily.Fenster,
                     SurfaceFamily.DropDown,
                     SurfaceFamily.Menu,
                     SurfaceFamily.ListBox
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.12F, 0.46F, 0.8F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.26F, 1.0F},
                        .TopToWashMix = 0.18F,
                        .TopToMidMix = 0.22F,
                        .MidToBotMix = 0.52F,
                        .BotReturnMix = 0.14F,
                        .TopLiftWhiteMul = 0.095F,
                        .TopLiftMidWhiteMul = 0.045F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.ListSurface,
                     SurfaceFamily.Row,
                     SurfaceFamily.DataGrid
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.14F, 0.48F, 0.82F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.3F, 1.0F},
                        .TopToWashMix = 0.12F,
                        .TopToMidMix = 0.26F,
                        .MidToBotMix = 0.46F,
                        .BotReturnMix = 0.22F,
                        .TopLiftWhiteMul = 0.09F,
                        .TopLiftMidWhiteMul = 0.045F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.ButtonDravolio
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.16F, 0.5F, 0.84F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.36F, 1.0F},
                        .TopToWashMix = -1.0F,
                        .TopToMidMix = 0.22F,
                        .MidToBotMix = 0.42F,
                        .BotReturnMix = -1.0F,
                        .TopLiftWhiteMul = 0.1F,
                        .TopLiftMidWhiteMul = 0.05F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.Input,
                     SurfaceFamily.ComboBox
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.2F, 0.56F, 0.86F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.42F, 1.0F},
                        .TopToWashMix = -1.0F,
                        .TopToMidMix = 0.34F,
                        .MidToBotMix = 0.34F,
                        .BotReturnMix = 0.16F,
                        .TopLiftWhiteMul = 0.085F,
                        .TopLiftMidWhiteMul = 0.042F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.Chip
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.18F, 0.52F, 0.84F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.4F, 1.0F},
                        .TopToWashMix = -1.0F,
                        .TopToMidMix = 0.28F,
                        .MidToBotMix = 0.3F,
                        .BotReturnMix = 0.14F,
                        .TopLiftWhiteMul = 0.09F,
                        .TopLiftMidWhiteMul = 0.045F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }

                Case Else
                    Return New AcrylicFamilyRecipe() With {
                        .BodyStops = New Single() {0.0F, 0.14F, 0.48F, 0.82F, 1.0F},
                        .ShineStops = New Single() {0.0F, 0.3F, 1.0F},
                        .TopToWashMix = 0.12F,
                        .TopToMidMix = 0.26F,
                        .MidToBotMix = 0.46F,
                        .BotReturnMix = 0.22F,
                        .TopLiftWhiteMul = 0.09F,
                        .TopLiftMidWhiteMul = 0.045F,
                        .BottomDarkBot2Mul = 0.2F,
                        .BottomDarkBot1Mul = 0.28F,
                        .ShineHiWashMix = 0.38F,
                        .ShineMidWashMix = 0.24F,
                        .ShineHiBaseA = 18.0F,
                        .ShineHiMulA = 20.0F,
                        .ShineMidBaseA = 7.0F,
                        .ShineMidMulA = 11.0F
                    }
            End Select
        End Function

        ''' <summary>
        ''' The blend weight depends on the recipe. With TopToWashMix 0.18 and TopBandEmphasis 0.5,
        ''' top is blended toward wash with weight 0.18 + 0.02 = 0.20. It is then lifted toward
        ''' white with weight 0.5 × TopLiftWhiteMul, which is 0.0475 for 0.095.
        ''' </summary>
        Private Shared Function ResolveTop1Color(
                    topCol As SKColor,
                    midCol As SKColor,
                    wash As SKColor,
                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                    recipe As AcrylicFamilyRecipe) As SKColor

            Dim c As SKColor
            If recipe.TopToWashMix >= 0.0F Then
                c = ColorMath.Mix(topCol, wash, recipe.TopToWashMix + (intensity.TopBandEmphasis * 0.04F))
            Else
                c = ColorMath.Mix(topCol, SKColors.White, 0.06F + (intensity.TopBandEmphasis * 0.05F))
            End If

            ' With zero or negative emphasis the white lift is skipped, so no negative weight
            ' reaches ColorMath.Mix.
            If intensity.TopBandEmphasis > 0.0F Then
                c = ColorMath.Mix(c, SKColors.White, intensity.TopBandEmphasis * recipe.TopLiftWhiteMul)
            End If

            Return c
        End Function

        ''' <summary>
        ''' Second body stop: top blended toward mid, then a smaller white lift than top1 gets,
        ''' using TopLiftMidWhiteMul.
        ''' </summary>
        Private Shared Function ResolveTop2Color(
                    topCol As SKColor,
                    midCol As SKColor,
                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                    recipe As AcrylicFamilyRecipe) As SKColor

            Dim c As SKColor = ColorMath.Mix(topCol, midCol, recipe.TopToMidMix + (intensity.TopBandEmphasis * 0.04F))
            If intensity.TopBandEmphasis > 0.0F Then
                c = ColorMath.Mix(c, SKColors.White, intensity.TopBandEmphasis * recipe.TopLiftMidWhiteMul)
            End If

            Return c
        End Function

        ''' <summary>
        ''' Fourth body stop: mid blended toward bottom with weight MidToBotMix + 0.04 ×
        ''' BottomAnchorStrength. It is then pulled toward a darkened copy of itself in proportion
        ''' to the anchor strength.
        ''' </summary>
        Private Shared Function ResolveBot2Color(
                    midCol As SKColor,
                    botCol As SKColor,
                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                    recipe As AcrylicFamilyRecipe) As SKColor

            Dim c As SKColor = ColorMath.Mix(midCol, botCol, recipe.MidToBotMix + (intensity.BottomAnchorStrength * 0.04F))
            If intensity.BottomAnchorStrength > 0.0F Then
                c = ColorMath.Mix(c, ColorMath.TowardBlack(c, 0.16F), intensity.BottomAnchorStrength * recipe.BottomDarkBot2Mul)
            End If

            Return c
        End Function

        ''' <summary>
        ''' Last body stop. With a non-negative BotReturnMix, bottom is blended back toward mid.
        ''' With -1, it is blended toward black with weight 0.06 + 0.04 × anchor strength. In both
        ''' cases a further darkening follows, scaled by BottomDarkBot1Mul.
        ''' </summary>
        Private Shared Function ResolveBot1Color(
                    botCol As SKColor,
                    midCol As SKColor,
                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                    recipe As AcrylicFamilyRecipe) As SKColor

            Dim c As SKColor
            If recipe.BotReturnMix >= 0.0F Then
                c = ColorMath.Mix(botCol, midCol, recipe.BotReturnMix)
            Else
                c = ColorMath.Mix(botCol, SKColors.Black, 0.06F + (intensity.BottomAnchorStrength * 0.04F))
            End If

            If intensity.BottomAnchorStrength > 0.0F Then
                c = ColorMath.Mix(c, ColorMath.TowardBlack(c, 0.2F), intensity.BottomAnchorStrength * recipe.BottomDarkBot1Mul)
            End If

            Return c
        End Function

        ''' <summary>
        ''' The gloss band alpha scales by 0.68 + 0.34 × SheenStrength + 0.08 × TopBandEmphasis and
        ''' is clamped to 255. Example: base 240 with both strengths at 1 gives 240 × 1.10 = 264,
        ''' clamped to 255.
        ''' </summary>
        Private Shared Function ResolveTopGlossAlpha(baseAlpha As Byte,
                                                     intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
            Dim alphaMul As Single = 0.68F + (intensity.SheenStrength * 0.34F) + (intensity.TopBandEmphasis * 0.08F)
            Dim a As Integer = CInt(baseAlpha * alphaMul)
            If a < 0 Then a = 0
            If a > 255 Then a = 255
            Return CByte(a)
        End Function

        ''' <summary>
        ''' Per-family gradient recipe. The stop arrays must keep the lengths of their colour arrays
        ''' in EnsureCoolAcrylicShaders (five body stops, three shine stops). The Shine*BaseA and
        ''' Shine*MulA pairs give shine alpha as base + mul × SheenStrength.
        ''' </summary>
        Private Structure AcrylicFamilyRecipe
            Friend BodyStops As Single()
            Friend ShineStops As Single()
            Friend TopToWashMix As Single
            Friend TopToMidMix As Single
            Friend MidToBotMix As Single
            Friend BotReturnMix As Single
            Friend TopLiftWhiteMul As Single
            Friend TopLiftMidWhiteMul As Single
            Friend BottomDarkBot2Mul As Single
            Friend BottomDarkBot1Mul As Single
            Friend ShineHiWashMix As Single
            Friend ShineMidWashMix As Single
            Friend ShineHiBaseA As Single
            Friend ShineHiMulA As Single
            Friend ShineMidBaseA As Single
            Friend ShineMidMulA As Single
        End Structure
    End Class

End Namespace
