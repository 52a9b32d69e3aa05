' Builds the panel shell's full theme recipe by blending the foundation's brand, neutral, text and
' surface colors. Create first reads the four sub-themes and fails fast if any is Nothing. It then
' derives two shell tones, a body fill and a header base, that feed the surface and header themes.
' Later groups reuse earlier results: the text theme reuses the derived primary text color, and
' the divider theme reads Separator back from the finished header theme, so these constructions
' must keep their current order. All eight part themes are then passed to PanelShellThemeRecipe in
' a fixed positional order.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignaturePanelShellThemeRecipeFactory
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Keeps no state of its own: each call reads the foundation afresh and builds a new recipe, so
    ''' a changed foundation takes effect only through another call.
    ''' </summary>
    Friend Shared Function Create(foundation As IMASThemeFoundation) As PanelShellThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' Each sub-theme is read once into a local before it is checked, so every later step uses
        ' the same instance. A Nothing foundation throws ArgumentNullException, while a missing
        ' sub-theme throws InvalidOperationException naming it.
        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim textColors As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim shellFill0 As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F)
        Dim shellFill1 As SkiaSharp.SKColor = ThemeColorStyling.CreateArchitecturalBarTone(shellFill0, brand.BrandPrimary, 0.06F, 0.14F, 255)
        Dim shellFill2 As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.22F)
        Dim headerSurfaceBase As SkiaSharp.SKColor = ThemeColorStyling.CreateArchitecturalBarTone(shellFill2, brand.BrandPrimary, 0.1F, 0.18F, 255)
        ' The surface part is built around shellFill1. It is passed unchanged as the second color
        ' and blended into SurfaceTop for the first. For the third it is darkened with TowardBlack
        ' 0.11 and then tinted with BrandSecondary. BackgroundColdTint passes through untouched.
        Dim surfaceTheme As New DRAVOLIOPanelShellSurfaceTheme(
            Values.ColorMath.Mix(surface.SurfaceTop, shellFill1, 0.18F),
            shellFill1,
            Values.ColorMath.Mix(Values.ColorMath.TowardBlack(shellFill1, 0.11F), brand.BrandSecondary, 0.08F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.08F), 14F),
            surface.BackgroundColdTint
        )

        ' The header follows the surface pattern on headerSurfaceBase: a further bar tone with
        ' BrandPrimarySoft, the base itself, and a darkened, secondary-tinted shade. The last four
        ' values are blends given fixed alphas through ColorMath.WithAlpha (42, 26, 64, 38).
        Dim headerTheme As New DRAVOLIOPanelShellHeaderTheme(
            ThemeColorStyling.CreateArchitecturalBarTone(headerSurfaceBase, brand.BrandPrimarySoft, 0.13F, 0.035F, 255),
            headerSurfaceBase,
            Values.ColorMath.Mix(Values.ColorMath.TowardBlack(headerSurfaceBase, 0.14F), brand.BrandSecondary, 0.1F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandPrimarySoft, 0.18F), 42F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandPrimarySoft, 0.18F), 26F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderStrong, brand.BrandSecondary, 0.2F), 64F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandPrimarySoft, 0.07F), 38F)
        )
        ' primaryText is kept in a local because the text theme uses it three times: unchanged,
        ' blended with BrandPrimary, and as the second operand of the BrandHighlight blend.
        Dim primaryText As SkiaSharp.SKColor = Values.ColorMath.Mix(textColors.PrimaryText, Values.ColorMath.TowardBlack(brand.BrandPrimaryStrong, 0.22F), 0.1F)
        Dim textTheme As New DRAVOLIOPanelShellTextTheme(
            primaryText,
            Values.ColorMath.Mix(textColors.SecondaryText, brand.BrandPrimarySoft, 0.06F),
            Values.ColorMath.Mix(textColors.MutedText, neutrals.MetallicEdge, 0.04F),
            Values.ColorMath.Mix(primaryText, brand.BrandPrimary, 0.14F),
            Values.ColorMath.Mix(brand.BrandHighlight, primaryText, 0.12F)
        )

        ' The chrome part takes two literal values, both 5, and no colors, so it is the same for
        ' every foundation.
        Dim chromeTheme As New DRAVOLIOPanelShellChromeTheme(5, 5)

        ' Every border and shadow color is a two-color blend given a fixed alpha by a separate
        ' WithAlpha call, so the opacity literal can change without touching the blend weight.
        Dim borderTheme As New DRAVOLIOPanelShellBorderTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.34F), 190F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.White, 0.32F), 92F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.18F), 220F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 150F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderDefault, surface.ShadowBase, 0.12F), 76F)
        )

        Dim shadowTheme As New DRAVOLIOPanelShellShadowTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.1F), 190F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.ShadowBase, brand.BrandPrimary, 0.08F), 72F),
            Values.ColorMath.WithAlpha(Values.ColorMath.TowardBlack(surface.ShadowBase, 0.22F), 118F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, SkiaSharp.SKColors.White, 0.18F), 34F)
        )

        ' The fourth divider color reads headerTheme.Separator, so headerTheme must be built
        ' first. Its second operand repeats the third divider color's expression inline, so an
        ' edit to one of the two leaves the other as it was.
        Dim dividerTheme As New DRAVOLIOPanelShellDividerTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandPrimarySoft, 0.08F), 70F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderStrong, surface.ShadowBase, 0.12F), 58F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 82F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(headerTheme.Separator, Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 82F), 0.14F), 78F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderDefault, surface.SurfaceBot, 0.14F), 48F)
        )

        Dim effectsTheme As New DRAVOLIOPanelShellEffectsTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandPrimarySoft, 0.1F), 72F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SkiaSharp.SKColors.White, surface.SurfaceTop, 0.18F), 54F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.12F), 36F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.06F), 76F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.12F), 120F)
        )

        ' The recipe constructor is positional, so the eight parts must stay in this order.
        Return New PanelShellThemeRecipe(
            surfaceTheme,
            headerTheme,
            textTheme,
            chromeTheme,
            borderTheme,
            shadowTheme,
            dividerTheme,
            effectsTheme
        )
    End Function
End Class
End Namespace
