' Builds the six-colour acrylic palette for a surface from the active theme's foundation surface
' colours. The colours are adjusted by the acrylic intensity profile of the contract's surface
' family. TryResolveThemePalette validates the context and contract, then fills in fully
' transparent borders with fallback colours. It brightens or darkens bands according to the
' profile, rescales both border alphas, and hands the result back through the ByRef palette.
Namespace Rendering
    Friend NotInheritable Class DRAVOLIOAcrylicEffectPaletteResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Colour set returned by TryResolveThemePalette: three vertical body bands, a wash tint
        ''' and two border colours.
        ''' </summary>
        Friend Structure AcrylicPalette
            Friend Top As SkiaSharp.SKColor

            Friend Mid As SkiaSharp.SKColor

            Friend Bot As SkiaSharp.SKColor

            Friend Wash As SkiaSharp.SKColor

            Friend BorderOuter As SkiaSharp.SKColor

            Friend BorderInner As SkiaSharp.SKColor
        End Structure

        Friend Shared Function TryResolveThemePalette(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                      contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract,
                                                      ByRef pal As AcrylicPalette) As Boolean
            ' Resetting first means every False return leaves pal as a default structure, so
            ' callers must check the result before reading pal.
            pal = Nothing

            ' A missing context returns False before the contract is checked, so a null context
            ' with a null contract returns False instead of throwing.
            If ctx Is Nothing Then
                Return False
            End If
            If contract Is Nothing Then
                Throw New ArgumentNullException("contract")
            End If

            contract.AssertConsumable()

            Dim theme = ctx.Theme
            If theme Is Nothing Then
                Return False
            End If

            Dim surfaceTheme = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Surface
            If surfaceTheme Is Nothing Then
                Return False
            End If

            ' The intensity profile depends only on the contract's surface family, not on the
            ' theme.
            Dim intensity = Privarex.UI.Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

            Dim topColor = surfaceTheme.SurfaceTop
            Dim midColor = surfaceTheme.SurfaceMid
            Dim botColor = surfaceTheme.SurfaceBot
            Dim washColor = surfaceTheme.MaterialWash
            Dim borderOuter = surfaceTheme.BorderOuter
            Dim borderInner = surfaceTheme.BorderInner

            ' A fully transparent theme border is replaced before scaling: the outer one with the
            ' primary text colour and the inner one with white, each passed through WithAlpha with
            ' a fixed level, so the alpha scaling below has a non-zero value to work on.
            If borderOuter.Alpha = 0 Then
                borderOuter = Privarex.UI.Values.ColorMath.WithAlpha(Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Foundation(theme).TextColors.PrimaryText, 52.0F)
            End If
            If borderInner.Alpha = 0 Then
                borderInner = Privarex.UI.Values.ColorMath.WithAlpha(SkiaSharp.SKColors.White, 34.0F)
            End If

            ' Each adjustment runs only for a positive profile value; zero leaves the theme
            ' colours untouched. The white mix grows with emphasis: emphasis 0.5 mixes top by
            ' 0.05, mid by 0.02 and wash by 0.03.
            If intensity.TopBandEmphasis > 0.0F Then
                topColor = Privarex.UI.Values.ColorMath.Mix(topColor, SkiaSharp.SKColors.White, intensity.TopBandEmphasis * 0.1F)
                midColor = Privarex.UI.Values.ColorMath.Mix(midColor, SkiaSharp.SKColors.White, intensity.TopBandEmphasis * 0.04F)
                washColor = Privarex.UI.Values.ColorMath.Mix(washColor, SkiaSharp.SKColors.White, intensity.TopBandEmphasis * 0.06F)
            End If

            If intensity.BottomAnchorStrength > 0.0F Then
                botColor = Privarex.UI.Values.ColorMath.Mix(botColor, Privarex.UI.Values.ColorMath.TowardBlack(botColor, 0.22F), intensity.BottomAnchorStrength * 0.2F)
            End If

            ' Sheen is mixed into a wash that may already have been brightened by the top-band
            ' step, so the two effects stack.
            If intensity.UseTopSheen AndAlso intensity.SheenStrength > 0.0F Then
                washColor = Privarex.UI.Values.ColorMath.Mix(washColor, SkiaSharp.SKColors.White, intensity.SheenStrength * 0.12F)
            End If

            ' Alpha is multiplied by 0.72 + 0.56 × strength and clamped to 0–255. Strength 0 keeps
            ' 72% of the theme alpha and 0.5 keeps it unchanged. Alpha 220 at strength 1 becomes
            ' 281.6, which rounds to 282 and is clamped to 255.
            borderOuter = Privarex.UI.Values.ColorMath.WithAlpha(borderOuter, CByte(Math.Max(0, Math.Min(255, CInt(borderOuter.Alpha * (0.72F + (intensity.OuterBorderStrength * 0.56F)))))))
            borderInner = Privarex.UI.Values.ColorMath.WithAlpha(borderInner, CByte(Math.Max(0, Math.Min(255, CInt(borderInner.Alpha * (0.72F + (intensity.InnerBorderStrength * 0.56F)))))))

            pal = New AcrylicPalette With {
                .Top = topColor,
                .Mid = midColor,
                .Bot = botColor,
                .Wash = washColor,
                .BorderOuter = borderOuter,
                .BorderInner = borderInner
            }

            Return True
        End Function
    End Class
End Namespace
