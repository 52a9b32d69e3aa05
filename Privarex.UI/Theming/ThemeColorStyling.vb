' Holds shared colour helpers that work in a lightness, chroma and hue space from ColorMath, or by
' mixing in plain colour space. ConstrainPerceptual clamps a colour into given ranges,
' SoftHighlight lifts a colour and pulls its hue toward a cool angle, and the two builders chain
' Mix, ConstrainPerceptual and WithAlpha.
Imports System.ComponentModel
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColorStyling

        ''' <summary>
        ''' The constructor is private, so the class cannot be instantiated and exposes only shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ConstrainPerceptual(
            c As SKColor,
            minLightness As Single,
            maxLightness As Single,
            minChroma As Single,
            maxChroma As Single
        ) As SKColor
            Dim oklch As ColorMath.OklchColor = ColorMath.ToOklch(c)

            ' Reversed bounds are swapped rather than rejected; for example, min 0.8 and max 0.3
            ' clamp to 0.3..0.8.
            If minLightness > maxLightness Then
                Dim t = minLightness
                minLightness = maxLightness
                maxLightness = t
            End If

            If minChroma > maxChroma Then
                Dim t = minChroma
                minChroma = maxChroma
                maxChroma = t
            End If

            oklch.L = Math.Max(minLightness, Math.Min(maxLightness, oklch.L))
            ' Both chroma bounds are floored at zero, so negative limits can never yield negative
            ' chroma. Alpha passes through unchanged on the next line.
            oklch.C = Math.Max(Math.Max(0.0F, minChroma), Math.Min(Math.Max(0.0F, maxChroma), oklch.C))
            Return ColorMath.FromOklch(oklch, c.Alpha)
        End Function

        Friend Shared Function SoftHighlight(
            baseColor As SKColor,
            Optional lift As Single = 0.018F,
            Optional chromaScale As Single = 0.82F,
            Optional coolHueDegrees As Single = 235.0F
        ) As SKColor
            Dim oklch As ColorMath.OklchColor = ColorMath.ToOklch(baseColor)
            oklch.L = Math.Max(0.0F, Math.Min(1.0F, oklch.L + lift))
            oklch.C = Math.Max(0.0F, oklch.C * Math.Max(0.0F, chromaScale))

            ' Below this threshold the colour is nearly grey and its hue carries little meaning,
            ' so the hue is set directly to the cool angle instead of nudged.
            If oklch.C > 0.003F Then
                Dim delta = coolHueDegrees - oklch.H

                ' These two checks give the shortest signed turn. For H 30 and cool 235, delta 205
                ' becomes -155, so H moves 18% of that, to 2.1, rather than the long way round.
                If delta > 180.0F Then delta -= 360.0F
                If delta < -180.0F Then delta += 360.0F

                oklch.H = NormalizeHueDegrees(oklch.H + (delta * 0.18F))
            Else
                oklch.H = NormalizeHueDegrees(coolHueDegrees)
            End If

            Return ColorMath.FromOklch(oklch, baseColor.Alpha)
        End Function

        Private Shared Function NormalizeHueDegrees(h As Single) As Single
            ' NaN or infinite hues fall back to 0 so they never reach FromOklch.
            If Single.IsNaN(h) OrElse Single.IsInfinity(h) Then Return 0.0F

            Dim wrapped = h Mod 360.0F
            ' VB Mod keeps the dividend's sign, so -27.9 Mod 360 gives -27.9, and adding 360 here
            ' gives 332.1.
            If wrapped < 0.0F Then wrapped += 360.0F
            Return wrapped
        End Function

        Friend Shared Function CreateArchitecturalBarTone(
            baseColor As SKColor,
            coolTint As SKColor,
            liftAmount As Single,
            coolAmount As Single,
            opacity As Byte
        ) As SKColor
            ' First lifts the base toward white, then mixes toward the cool tint, then replaces
            ' alpha with opacity regardless of either input's alpha.
            Return ColorMath.Mix(
                ColorMath.Mix(baseColor, SKColors.White, liftAmount),
                coolTint,
                coolAmount
            ).WithAlpha(opacity)
        End Function

        Friend Shared Function CreateSemanticTint(
            baseColor As SKColor,
            semanticColor As SKColor,
            mixAmount As Single,
            minLightness As Single,
            maxLightness As Single,
            minChroma As Single,
            maxChroma As Single,
            opacity As Byte
        ) As SKColor
            ' The mix is clamped after mixing, so the perceptual bounds apply to the blended
            ' colour and not to either input.
            Return ConstrainPerceptual(
                ColorMath.Mix(baseColor, semanticColor, mixAmount),
                minLightness,
                maxLightness,
                minChroma,
                maxChroma
            ).WithAlpha(opacity)
        End Function

    End Class

End Namespace
