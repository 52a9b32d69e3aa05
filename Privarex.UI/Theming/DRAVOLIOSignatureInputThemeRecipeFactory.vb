' Turns a validated theme foundation into the input-control recipe. It derives fixed colour blends
' from the brand, neutral, semantic, text, interaction and surface sub-themes. Create checks every
' sub-theme before any colour work, then builds the surface, border, text and state themes. It
' builds the search, password and numeric themes last, because they read colours back from the
' finished text and border themes. The type holds no state, so each call returns a new
' InputThemeRecipe computed only from the foundation passed in.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Theming
    ''' <summary>
    ''' The private constructor and NotInheritable leave the shared Create function as the only way
    ''' to use this type; it is never instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSignatureInputThemeRecipeFactory
        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IMASThemeFoundation) As InputThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            ' All six sub-themes are read once into locals and checked before any blending, so a
            ' missing one throws InvalidOperationException naming that property instead of failing
            ' midway through the colour math.
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim interaction As IMASInteractionTheme = foundation.Interaction
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface
            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If semantics Is Nothing Then Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If interaction Is Nothing Then Throw New InvalidOperationException("Foundation.Interaction is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' The three base states all start from SurfaceMid with different partners and blend
            ' factors. The gradient colours below are blended from these results, so changing a
            ' base colour also moves its gradient partner.
            Dim surfaceNormal As SKColor = ColorMath.Mix(surface.SurfaceMid, SKColors.White, 0.08F)
            Dim surfaceActive As SKColor = ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.26F)
            Dim surfaceHover As SKColor = ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.08F)
            Dim surfaceAccent As SKColor = ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F)
            Dim surfaceNormalGradient As SKColor = ColorMath.Mix(surfaceNormal, neutrals.MetallicSoft, 0.42F)
            Dim surfaceActiveGradient As SKColor = ColorMath.Mix(surfaceActive, neutrals.MetallicSoft, 0.48F)
            Dim surfaceHoverGradient As SKColor = ColorMath.Mix(surfaceHover, neutrals.Surface1, 0.36F)
            ' Arguments are positional: swapping two of these SKColor values still compiles but
            ' hands the wrong colour to a state.
            Dim surface3D As New DRAVOLIOInputSurfaceTheme(
                surfaceNormal,
                surfaceActive,
                surfaceHover,
                surfaceAccent,
                surfaceNormalGradient,
                surfaceActiveGradient,
                surfaceHoverGradient)

            ' outerGhost is the only border colour that is not blended; the call only sets its
            ' alpha, to 210.
            Dim outerGhost As SKColor = ColorMath.WithAlpha(neutrals.BorderSubtle, 210)
            Dim innerHighlight As SKColor = ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.16F)
            Dim activeAccent As SKColor = ColorMath.Mix(SKColors.White, brand.BrandHighlight, 0.12F)
            Dim hoverLine As SKColor = ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.28F)
            Dim pressedLine As SKColor = ColorMath.Mix(neutrals.BorderSubtle, neutrals.MetallicSoft, 0.34F)
            Dim focusAccent As SKColor = ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.1F)
            Dim border3D As New DRAVOLIOInputBorderTheme(
                outerGhost,
                innerHighlight,
                activeAccent,
                hoverLine,
                pressedLine,
                focusAccent)

            ' PrimaryText and DisabledText pass through unchanged; only the muted and secondary
            ' slots are blended.
            Dim mutedText As SKColor = ColorMath.Mix(textColors.MutedText, semantics.Muted, 0.2F)
            Dim secondaryText As SKColor = ColorMath.Mix(textColors.SecondaryText, textColors.PrimaryText, 0.18F)
            Dim text3D As New DRAVOLIOInputTextTheme(
                textColors.PrimaryText,
                textColors.DisabledText,
                mutedText,
                secondaryText)

            ' State colours start from the interaction sub-theme's ring colours. Each of the three
            ' states gets DRAVOLIOInteractionThemeLayer.None as its first layer, and a second
            ' layer built with True and the blended colour. The overlay is a single such layer
            ' passed fourth.
            Dim stateHover As SKColor = ColorMath.Mix(interaction.Hover.Ring.Color, brand.BrandHighlight, 0.08F)
            Dim statePressed As SKColor = ColorMath.Mix(interaction.Pressed.Ring.Color, neutrals.BorderStrong, 0.18F)
            Dim stateFocused As SKColor = ColorMath.Mix(interaction.Focused.Ring.Color, brand.BrandPrimaryStrong, 0.06F)
            Dim stateOverlay As SKColor = ColorMath.Mix(neutrals.Surface1, neutrals.MetallicSoft, 0.34F)
            Dim args As New DRAVOLIOInputStateTheme(
                New DRAVOLIOInteractionThemeState(DRAVOLIOInteractionThemeLayer.None,
                    New DRAVOLIOInteractionThemeLayer(True, stateHover)),
                New DRAVOLIOInteractionThemeState(DRAVOLIOInteractionThemeLayer.None,
                    New DRAVOLIOInteractionThemeLayer(True, statePressed)),
                New DRAVOLIOInteractionThemeState(DRAVOLIOInteractionThemeLayer.None,
                    New DRAVOLIOInteractionThemeLayer(True, stateFocused)),
                New DRAVOLIOInteractionThemeLayer(True, stateOverlay))

            ' The search, password and numeric themes read colours from text3D and border3D, so
            ' those two must be constructed before them.
            Dim search3D As New DRAVOLIOInputSearchTheme(
                text3D.Placeholder,
                text3D.Disabled)

            ' The password and numeric themes share InnerHighlight at alpha 96. The password theme
            ' uses Normal text at two strengths, 178 and 226, while the numeric theme uses 214.
            Dim passwordMask As New DRAVOLIOInputPasswordTheme(
                ColorMath.WithAlpha(border3D.InnerHighlight, 96),
                ColorMath.WithAlpha(text3D.Normal, 178),
                ColorMath.WithAlpha(text3D.Normal, 226),
                text3D.Disabled)

            Dim numericControls As New DRAVOLIOInputNumericTheme(
                ColorMath.WithAlpha(border3D.InnerHighlight, 96),
                ColorMath.WithAlpha(text3D.Normal, 214),
                text3D.Disabled)

            Return New InputThemeRecipe(
                surface3D,
                border3D,
                text3D,
                args,
                search3D,
                passwordMask,
                numericControls)
        End Function
    End Class
End Namespace
