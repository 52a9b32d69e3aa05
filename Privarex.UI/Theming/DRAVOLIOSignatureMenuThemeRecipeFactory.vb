' Builds the menu recipe: the popup menu surface, menu item surface and item text from the
' foundation, plus a menu-bar palette. The palette mixes those results with a fixed colour ramp
' chosen by preset. Create validates the foundation and derives the popup colours, mostly with Mix
' followed by a light Desaturate. It then hands the finished popup surface and text themes to
' CreateMenuBarPalette, so the palette's popup colours follow whatever the popup theme holds.
' ResolveMenuBarRamp maps a preset to a MenuBarRamp of seven literal colours, and every unlisted
' preset falls to one default ramp.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Theming
    Friend NotInheritable Class DRAVOLIOSignatureMenuThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The preset only affects the menu-bar palette. Calling Create(foundation) uses
        ''' PremiumOffice, which has no case of its own in ResolveMenuBarRamp and so gets the Case
        ''' Else ramp.
        ''' </summary>
        Friend Shared Function Create(foundation As IMASThemeFoundation,
                                     Optional menuBarPalettePreset As DRAVOLIOSignatureMenuBarPalettePreset =
                                     DRAVOLIOSignatureMenuBarPalettePreset.PremiumOffice) As MenuThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface
            ' Sub-themes are checked here rather than in CreateMenuBarPalette, which reads them
            ' again without checks and relies on this validation.
            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' The popup base colours are blended first and then desaturated by small amounts that
            ' increase from top to bottom: 0.045, 0.055, 0.065.
            Dim menuTop As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.1F), 0.045F)
            Dim menuMid As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.08F), 0.055F)
            Dim menuBot As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.06F), 0.065F)
            ' Border, inner border and separator get explicit alphas of 138, 72 and 112 after
            ' desaturation.
            Dim menuBorder As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.4F), 0.025F), 138)
            Dim menuInnerBorder As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderInner, SKColors.White, 0.16F), 0.02F), 72)
            Dim separator As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(neutrals.BorderDefault, surface.BorderInner, 0.12F), 0.06F), 112)
            Dim shadow As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.ShadowBase, neutrals.BorderStrong, 0.05F), 0.06F)
            ' The remaining popup colours are blended from locals above (menuInnerBorder, menuMid,
            ' menuBot, shadow, menuTop), so these lines must stay after them. Editing a base
            ' colour shifts every colour derived from it.
            Dim menuHighlight As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuInnerBorder, SKColors.White, 0.12F), 0.04F)
            Dim menuCinematic As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuMid, menuBot, 0.24F), 0.045F)
            Dim menuTint As SKColor = ColorMath.Desaturate(ColorMath.Mix(shadow, menuBot, 0.24F), 0.045F)
            Dim menuAccent As SKColor = ColorMath.Desaturate(ColorMath.Mix(shadow, menuBot, 0.32F), 0.045F)
            Dim menuHighlightTop As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuInnerBorder, SKColors.White, 0.04F), 0.04F)
            Dim menuHighlightMid As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuTop, menuInnerBorder, 0.12F), 0.04F)
            Dim menuInnerShadow As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuInnerBorder, shadow, 0.24F), 0.045F)
            Dim menuBottomShadow As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuBot, shadow, 0.28F), 0.045F)
            ' From menuHighlight onward each colour is followed by an integer argument (18 after
            ' menuHighlight, 13 after menuCinematic, and so on); keep each colour with its number
            ' when reordering.
            Dim menuSurface As New DRAVOLIOMenuSurfaceTheme(
                menuTop, menuMid, menuBot, menuBorder, menuInnerBorder, separator, shadow, menuHighlight, 18,
                menuCinematic, 13, menuTint, 10, menuAccent, 17, menuHighlightTop, 9,
                menuHighlightMid, 5, menuInnerShadow, 18, menuBottomShadow, 9)

            ' Item colours use MixLinear rather than Mix and draw only on neutrals and white, so
            ' no brand colour reaches the menu item surface.
            Dim itemTop As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(neutrals.MetallicSoft, SKColors.White, 0.12F), 0.05F)
            Dim itemBot As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(neutrals.Surface0, neutrals.Surface1, 0.36F), 0.08F)
            Dim itemBorder As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.MixLinear(neutrals.BorderSubtle, neutrals.MetallicEdge, 0.14F), 0.08F), 56)
            Dim itemHighlight As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(SKColors.White, neutrals.MetallicSoft, 0.08F), 0.05F)
            Dim itemSheen As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(SKColors.White, neutrals.MetallicSoft, 0.04F), 0.04F)
            ' Besides the five colours, the item theme takes an integer after itemHighlight (4)
            ' and after itemSheen (7), then three Single values.
            Dim item3D As New DRAVOLIOMenuItemSurfaceTheme(
                itemTop, itemBot, itemBorder, itemHighlight, 4, itemSheen, 7, 0.22F, 0.06F, 0.86F)

            ' Disabled and shortcut text are both the unmodified DisabledText colour, so those two
            ' slots always share one colour.
            Dim textNormal As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(textColors.PrimaryText, neutrals.BorderStrong, 0.08F), 0.04F)
            Dim textDisabled As SKColor = textColors.DisabledText
            Dim textGroup As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(textColors.SecondaryText, brand.BrandSilver, 0.03F), 0.05F)
            Dim textShortcut As SKColor = textColors.DisabledText
            Dim menuItemText As New DRAVOLIOMenuItemTextTheme(
                textNormal,
                textDisabled,
                textGroup,
                textShortcut)

            ' menuSurface and menuItemText must be built before this call because the bar palette
            ' blends from their properties.
            Dim menuBarPalette As DRAVOLIOMenuBarPaletteTheme = CreateMenuBarPalette(
                foundation, menuBarPalettePreset, menuSurface, menuItemText)
            Return New MenuThemeRecipe(menuSurface, item3D, menuItemText, menuBarPalette)
        End Function

        ''' <summary>
        ''' Performs no null checks of its own. It is Private and called from Create only after the
        ''' foundation and its sub-themes were validated.
        ''' </summary>
        Private Shared Function CreateMenuBarPalette(
                                   foundation As IMASThemeFoundation,
                                   preset As DRAVOLIOSignatureMenuBarPalettePreset,
                                   popupSurface As DRAVOLIOMenuSurfaceTheme,
                                   popupText As DRAVOLIOMenuItemTextTheme) As DRAVOLIOMenuBarPaletteTheme
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' signature supplies the ramp colours that tint the bar; its Soft, Mid, Indicator,
            ' ActiveText and MutedText members are the ones read below.
            Dim signature As MenuBarRamp = ResolveMenuBarRamp(preset)

            ' The bar background stops are forced to alpha 255, so the bar is opaque whatever
            ' alpha the blended surface colours carry.
            Dim barTop As SKColor =
                ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandPrimarySoft, 0.055F), 0.018F), 255)
            Dim barMid As SKColor =
                ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.035F), 0.022F), 255)
            Dim barBot As SKColor =
                ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.045F), 0.024F), 255)
            Dim barBorder As SKColor =
                ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderInner, signature.Soft, 0.16F), 0.025F), 62)
            Dim barBorderBottom As SKColor =
                ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, signature.Mid, 0.18F), 0.02F), 86)
            ' Text colours are only blended toward the ramp, with factors 0.055 and 0.08. The
            ' exception is barActiveText, which is the ramp's ActiveText itself at alpha 238; with
            ' the default preset that gives (26, 91, 154) at 238.
            Dim barText As SKColor =
                ColorMath.WithAlpha(ColorMath.Mix(textColors.PrimaryText, signature.ActiveText, 0.055F), 226)
            Dim barMutedText As SKColor =
                ColorMath.WithAlpha(ColorMath.Mix(textColors.MutedText, signature.MutedText, 0.08F), 182)
            Dim barActiveText As SKColor =
                ColorMath.WithAlpha(signature.ActiveText, 238)
            Dim barDisabledText As SKColor =
                ColorMath.WithAlpha(textColors.DisabledText, 150)
            ' Hover, open and focus colours come straight from the ramp with fixed alphas. For
            ' GreenOcean, hoverWash is (198, 210, 215) at alpha 46, and openWash is the same
            ' colour at 32.
            Dim hoverWash As SKColor =
                ColorMath.WithAlpha(signature.Soft, 46)
            Dim hoverStroke As SKColor =
                ColorMath.WithAlpha(signature.Mid, 66)
            Dim openWash As SKColor =
                ColorMath.WithAlpha(signature.Soft, 32)
            Dim openIndicator As SKColor =
                ColorMath.WithAlpha(signature.Indicator, 224)
            Dim focusStroke As SKColor =
                ColorMath.WithAlpha(signature.Mid, 56)
            Dim focusGlow As SKColor =
                ColorMath.WithAlpha(signature.Indicator, 116)
            ' Popup stops are tinted with the ramp, then reset to the alpha of the matching popup
            ' surface colour, so the tint never changes the popup's transparency. For example, a
            ' SurfaceTop alpha of 240 gives popupTop alpha 240.
            Dim popupTop As SKColor =
                ColorMath.WithAlpha(
                ColorMath.Mix(popupSurface.SurfaceTop, signature.Soft, 0.055F),
                popupSurface.SurfaceTop.Alpha)
            Dim popupMid As SKColor =
                ColorMath.WithAlpha(
                ColorMath.Mix(popupSurface.SurfaceMid, signature.Soft, 0.04F),
                popupSurface.SurfaceMid.Alpha)
            Dim popupBottom As SKColor =
                ColorMath.WithAlpha(
                ColorMath.Mix(popupSurface.SurfaceBot, signature.Mid, 0.035F),
                popupSurface.SurfaceBot.Alpha)
            ' Unlike the stops, the popup border and separator take fixed alphas of 122 and 112,
            ' whatever alpha the popup theme's own colours have.
            Dim popupBorder As SKColor =
                ColorMath.WithAlpha(ColorMath.Mix(popupSurface.BorderOuter, signature.Indicator, 0.18F), 122)
            Dim popupSeparator As SKColor =
                ColorMath.WithAlpha(ColorMath.Mix(popupSurface.Separator, signature.Mid, 0.16F), 112)
            Dim popupHoverBackground As SKColor =
                ColorMath.WithAlpha(signature.Soft, 42)
            Dim popupOpenBackground As SKColor =
                ColorMath.WithAlpha(signature.Mid, 58)

            ' The last four arguments pass the popup item text and muted icon colours through
            ' unchanged, followed by the two ramp-derived popup backgrounds.
            Return New DRAVOLIOMenuBarPaletteTheme(
                barTop, barMid, barBot, barBorder, barBorderBottom, barText, barMutedText,
                barActiveText, barDisabledText, hoverWash, hoverStroke, openWash, openIndicator,
                focusStroke, focusGlow, popupTop, popupMid, popupBottom, popupBorder, popupSeparator,
                popupText.Text, popupText.IconMuted, popupHoverBackground, popupOpenBackground)
        End Function

        ''' <summary>
        ''' Returns a new ramp for the preset; only GreenOcean and DarkBlueNightSky have their own
        ''' case.
        ''' </summary>
        Friend Shared Function ResolveMenuBarRamp(preset As DRAVOLIOSignatureMenuBarPalettePreset) As MenuBarRamp
            Select Case preset
                ' In this ramp ActiveText equals Deep and Indicator equals Strong.
                Case DRAVOLIOSignatureMenuBarPalettePreset.GreenOcean
                    Return New MenuBarRamp(
                        New SKColor(198, 210, 215),
                        New SKColor(168, 181, 188),
                        New SKColor(78, 97, 108),
                        New SKColor(47, 72, 83),
                        New SKColor(47, 72, 83),
                        New SKColor(108, 124, 133),
                        New SKColor(78, 97, 108))
                ' Here Strong equals Deep, ActiveText and Indicator both equal Soft, and MutedText
                ' equals Mid.
                Case DRAVOLIOSignatureMenuBarPalettePreset.DarkBlueNightSky
                    Return New MenuBarRamp(
                        New SKColor(226, 225, 178),
                        New SKColor(169, 164, 93),
                        New SKColor(75, 75, 45),
                        New SKColor(75, 75, 45),
                        New SKColor(226, 225, 178),
                        New SKColor(169, 164, 93),
                        New SKColor(226, 225, 178))
                ' Default for every other preset value; ActiveText equals Deep, and MutedText and
                ' Indicator both equal Strong.
                Case Else
                    Return New MenuBarRamp(
                        New SKColor(163, 193, 224),
                        New SKColor(108, 160, 216),
                        New SKColor(63, 136, 197),
                        New SKColor(26, 91, 154),
                        New SKColor(26, 91, 154),
                        New SKColor(63, 136, 197),
                        New SKColor(63, 136, 197))
            End Select
        End Function

        ''' <summary>
        ''' Immutable value holder: the seven ReadOnly fields are set only by the constructor, so a
        ''' ramp never changes after ResolveMenuBarRamp returns it.
        ''' </summary>
        Friend Structure MenuBarRamp
            Friend ReadOnly Soft As SKColor
            Friend ReadOnly Mid As SKColor
            Friend ReadOnly Strong As SKColor
            Friend ReadOnly Deep As SKColor
            Friend ReadOnly ActiveText As SKColor
            Friend ReadOnly MutedText As SKColor
            Friend ReadOnly Indicator As SKColor

            ''' <summary>
            ''' Parameters are positional and map one-to-one, in order, onto the fields; the
            ''' literals in ResolveMenuBarRamp rely on this order.
            ''' </summary>
            Friend Sub New(softColor As SKColor,
                           midColor As SKColor,
                           strongColor As SKColor,
                           deepColor As SKColor,
                           activeTextColor As SKColor,
                           mutedTextColor As SKColor,
                           indicatorColor As SKColor)
                Me.Soft = softColor
                Me.Mid = midColor
                Me.Strong = strongColor
                Me.Deep = deepColor
                Me.ActiveText = activeTextColor
                Me.MutedText = mutedTextColor
                Me.Indicator = indicatorColor
            End Sub
        End Structure
    End Class
End Namespace
