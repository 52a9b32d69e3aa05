' Builds the button theme recipe for one of two signature styles from a shared theme foundation.
' Create checks the foundation and dispatches on the kind to one builder per style. Each builder
' null-checks the foundation sub-themes it reads, then assembles four variants: neutral, primary,
' subtle and destructive. Each variant is a surface, a four-slot text theme and a seventeen-slot
' interaction theme. The DRAVOLIO builder computes its interaction colours locally from brand,
' neutral and danger tones, while the TAL builder copies them from the foundation's prebuilt TAL
' interaction themes; both take their non-destructive surfaces straight from the foundation and
' build only the destructive surface themselves.
Imports Privarex.UI.Values

Namespace Theming

    ''' <summary>
    ''' Holds only Shared members, and Create is the only member reachable from outside the class.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSignatureButtonThemeRecipeFactory
        ''' <summary>
        ''' Private, so together with NotInheritable the class can be neither created nor derived
        ''' from.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null foundation throws ArgumentNullException. Any kind other than Dravolio or Tal throws
        ''' ArgumentOutOfRangeException, so a new recipe kind needs its own case here before it can
        ''' be built.
        ''' </summary>
        Friend Shared Function Create(foundation As IMASThemeFoundation, kind As DRAVOLIOSignatureButtonRecipeKind) As ButtonPersonalityThemeRecipe
            ' Only the foundation reference itself is checked here. Each builder checks the
            ' sub-themes it needs, so a missing sub-theme surfaces later as
            ' InvalidOperationException from that builder.
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Select Case kind
                Case DRAVOLIOSignatureButtonRecipeKind.Dravolio
                    Return CreateDravolioRecipe(foundation)
                Case DRAVOLIOSignatureButtonRecipeKind.Tal
                    Return CreateTalRecipe(foundation)
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(kind), kind, "Unsupported DRAVOLIOSignature button recipe kind.")
            End Select
        End Function

        ''' <summary>
        ''' DRAVOLIO mixes every state colour here from the brand, neutral and danger tones. It does not
        ''' read the foundation's prebuilt interaction themes.
        ''' </summary>
        Private Shared Function CreateDravolioRecipe(foundation As IMASThemeFoundation) As ButtonPersonalityThemeRecipe
            ' Each sub-theme is read once into a local and checked before any colour is computed,
            ' so a partly built foundation fails here rather than midway through the mixing below.
            ' The checks run in a fixed order, so only the first missing sub-theme is named in the
            ' message.
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim color As IMASTextColorTheme = foundation.TextColors
            Dim baseSurface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If

            If color Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            If baseSurface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' The neutral, primary and subtle surfaces are taken as they stand from the
            ' foundation's DRAVOLIO surfaces and are not checked here; only the destructive
            ' surface is derived locally.
            Dim neutralSurface = foundation.DravolioNeutralSurface
            Dim primarySurface = foundation.DravolioPrimarySurface
            Dim subtleSurface = foundation.DravolioSubtleSurface

            ' Nine colours, each mixing a base surface tone, white, black or BorderStrong with
            ' Danger. The last five get a fixed alpha through SKColor.WithAlpha, which replaces
            ' the alpha byte on a 0 to 255 scale. For example, WithAlpha(88) gives roughly 35
            ' percent opacity whatever alpha the mixed colour had.
            Dim destructiveSurface As New DRAVOLIOButtonSurfaceTheme(
                    ColorMath.Mix(baseSurface.SurfaceTop, semantics.Danger, 0.12F),
                    ColorMath.Mix(baseSurface.SurfaceMid, semantics.Danger, 0.18F),
                    ColorMath.Mix(neutrals.BorderStrong, semantics.Danger, 0.38F),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.1F),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F).WithAlpha(88),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.28F).WithAlpha(68),
                    ColorMath.Mix(baseSurface.MaterialWash, semantics.Danger, 0.18F).WithAlpha(30),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.16F).WithAlpha(14),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.08F).WithAlpha(20))

            ' Each text theme fills its two enabled slots with one colour and its two disabled
            ' slots with DisabledText, so the variants differ only in the enabled colour.
            Dim baseText As New DRAVOLIOButtonTextTheme(color.PrimaryText, color.PrimaryText, color.DisabledText, color.DisabledText)
            Dim primaryText As New DRAVOLIOButtonTextTheme(color.OnBrandPrimaryStrongText, color.OnBrandPrimaryStrongText, color.DisabledText, color.DisabledText)
            Dim subtleText As New DRAVOLIOButtonTextTheme(color.SecondaryText, color.SecondaryText, color.DisabledText, color.DisabledText)
            ' Destructive text matches the neutral text (PrimaryText); danger is signalled through
            ' the surface and interaction colours, not the label.
            Dim destructiveText As New DRAVOLIOButtonTextTheme(color.PrimaryText, color.PrimaryText, color.DisabledText, color.DisabledText)

            ' The slot order, as the TAL builder's copies show, is fill then ring for hover,
            ' pressed, selected and focused, then the disabled fill, then fill and ring for the
            ' four danger states. Here the first eight are brand tones, the disabled fill is
            ' BorderSubtle and the last eight are Danger-based. For example, the hover fill is
            ' BrandHighlight at alpha 36, and the pressed ring is BrandPrimaryStrong mixed with
            ' black at weight 0.18 and alpha 118.
            Dim baseInteraction As New DRAVOLIOButtonInteractionTheme(
                    brand.BrandHighlight.WithAlpha(36),
                    ColorMath.Mix(brand.BrandPrimaryStrong, baseSurface.BorderOuter, 0.32F).WithAlpha(96),
                    brand.BrandPrimaryStrong.WithAlpha(74),
                    ColorMath.Mix(brand.BrandPrimaryStrong, SkiaSharp.SKColors.Black, 0.18F).WithAlpha(118),
                    brand.BrandPrimary.WithAlpha(48),
                    ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.42F).WithAlpha(122),
                    brand.BrandHighlight.WithAlpha(26),
                    brand.BrandHighlight.WithAlpha(136),
                    neutrals.BorderSubtle.WithAlpha(34),
                    semantics.Danger.WithAlpha(30),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                    semantics.Danger.WithAlpha(54),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                    semantics.Danger.WithAlpha(40),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                    semantics.Danger.WithAlpha(22),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' Same shape as the neutral variant with slightly stronger alphas, for example hover
            ' fill 42 instead of 36 and pressed ring 128 instead of 118. The hover ring mixes
            ' toward BrandHighlight rather than BorderOuter. The disabled fill and all eight
            ' danger slots are identical to the neutral variant's.
            Dim primaryInteraction As New DRAVOLIOButtonInteractionTheme(
                    brand.BrandHighlight.WithAlpha(42),
                    ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.24F).WithAlpha(108),
                    brand.BrandPrimaryStrong.WithAlpha(82),
                    ColorMath.Mix(brand.BrandPrimaryStrong, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(128),
                    brand.BrandPrimary.WithAlpha(54),
                    ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.48F).WithAlpha(130),
                    brand.BrandHighlight.WithAlpha(28),
                    brand.BrandHighlight.WithAlpha(144),
                    neutrals.BorderSubtle.WithAlpha(34),
                    semantics.Danger.WithAlpha(30),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                    semantics.Danger.WithAlpha(54),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                    semantics.Danger.WithAlpha(40),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                    semantics.Danger.WithAlpha(22),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' Swaps the brand primary tones for BrandSilverSoft and neutral borders and uses lower
            ' alphas, for example hover fill 22 and focused ring 84. Every danger ring mixes
            ' Danger with BorderStrong, where the other variants use black for pressed and white
            ' for focused, and the disabled fill drops to alpha 28.
            Dim subtleInteraction As New DRAVOLIOButtonInteractionTheme(
                    brand.BrandSilverSoft.WithAlpha(22),
                    ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.18F).WithAlpha(62),
                    brand.BrandSilverSoft.WithAlpha(34),
                    ColorMath.Mix(neutrals.BorderStrong, brand.BrandSilverSoft, 0.2F).WithAlpha(74),
                    brand.BrandSilverSoft.WithAlpha(26),
                    ColorMath.Mix(neutrals.BorderDefault, brand.BrandPrimarySoft, 0.18F).WithAlpha(68),
                    brand.BrandSilverSoft.WithAlpha(18),
                    brand.BrandSilverSoft.WithAlpha(84),
                    neutrals.BorderSubtle.WithAlpha(28),
                    semantics.Danger.WithAlpha(24),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(84),
                    semantics.Danger.WithAlpha(36),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(96),
                    semantics.Danger.WithAlpha(28),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(88),
                    semantics.Danger.WithAlpha(18),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.34F).WithAlpha(74))

            ' The eight ordinary state slots repeat, colour for colour, the neutral variant's
            ' eight danger slots, and the danger half repeats them again. A destructive button
            ' therefore shows the same Danger colours whether or not the danger states apply.
            ' Editing the neutral variant's danger colours does not carry over here, so both
            ' copies have to change together.
            Dim destructiveInteraction As New DRAVOLIOButtonInteractionTheme(
                    semantics.Danger.WithAlpha(30),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                    semantics.Danger.WithAlpha(54),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                    semantics.Danger.WithAlpha(40),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                    semantics.Danger.WithAlpha(22),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96),
                    neutrals.BorderSubtle.WithAlpha(34),
                    semantics.Danger.WithAlpha(30),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                    semantics.Danger.WithAlpha(54),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                    semantics.Danger.WithAlpha(40),
                    ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                    semantics.Danger.WithAlpha(22),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' All four variants have the same type and are passed by position, so swapping two
            ' arguments still compiles and silently gives the variants each other's colours.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, baseText, baseInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleInteraction),
                New ButtonVariantRecipe(destructiveSurface, destructiveText, destructiveInteraction))
        End Function

        ''' <summary>
        ''' Unlike the DRAVOLIO builder, every interaction colour here is copied from the
        ''' foundation's prebuilt TAL interaction themes, and only the destructive surface and the
        ''' primary text colour are mixed locally. Brand is read only for BrandSilverSoft in the
        ''' primary text.
        ''' </summary>
        Private Shared Function CreateTalRecipe(foundation As IMASThemeFoundation) As ButtonPersonalityThemeRecipe
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim color As IMASTextColorTheme = foundation.TextColors
            Dim baseSurface As IMASFoundationSurfaceTheme = foundation.Surface
            Dim talNeutral As IMASInteractionTheme = foundation.TalNeutralInteraction
            Dim talPrimary As IMASInteractionTheme = foundation.TalPrimaryInteraction

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If

            If color Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            If baseSurface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' Only this style requires the two TAL interaction themes; the DRAVOLIO path never reads
            ' them.
            If talNeutral Is Nothing Then
                Throw New InvalidOperationException("Foundation.TalNeutralInteraction is Nothing.")
            End If

            If talPrimary Is Nothing Then
                Throw New InvalidOperationException("Foundation.TalPrimaryInteraction is Nothing.")
            End If

            ' Subtle reuses TalNeutralSurface and, below, the same interaction colours as the
            ' neutral variant. In this style, neutral and subtle buttons therefore differ only in
            ' text colour, PrimaryText against SecondaryText.
            Dim neutralSurface = foundation.TalNeutralSurface
            Dim primarySurface = foundation.TalPrimarySurface
            Dim subtleSurface = foundation.TalNeutralSurface

            ' TAL keeps warm destructive cues, but softens the fill and ring so the neutral family stays dominant.
            Dim destructiveSurface As New DRAVOLIOButtonSurfaceTheme(
                    ColorMath.Mix(baseSurface.SurfaceTop, semantics.Danger, 0.06F),
                    ColorMath.Mix(baseSurface.SurfaceMid, semantics.Danger, 0.1F),
                    ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, semantics.Danger, 0.24F), 170.0F),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.02F).WithAlpha(28),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.24F).WithAlpha(30),
                    ColorMath.Mix(baseSurface.MaterialWash, semantics.Danger, 0.08F).WithAlpha(10),
                    ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.1F).WithAlpha(6),
                    ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F).WithAlpha(8))

            ' The neutral, subtle and destructive text themes are the same as in the DRAVOLIO
            ' recipe; only the primary text differs.
            Dim baseText As New DRAVOLIOButtonTextTheme(color.PrimaryText, color.PrimaryText, color.DisabledText, color.DisabledText)
            ' Both enabled slots are mixed toward BrandSilverSoft with weight 0.18. The disabled
            ' slots keep DisabledText, as in DRAVOLIO.
            Dim primaryText As New DRAVOLIOButtonTextTheme(
                    ColorMath.Mix(color.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                    ColorMath.Mix(color.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                    color.DisabledText,
                    color.DisabledText)
            Dim subtleText As New DRAVOLIOButtonTextTheme(color.SecondaryText, color.SecondaryText, color.DisabledText, color.DisabledText)
            Dim destructiveText As New DRAVOLIOButtonTextTheme(color.PrimaryText, color.PrimaryText, color.DisabledText, color.DisabledText)

            ' Copies talNeutral slot by slot in the constructor's positional order: fill then ring
            ' for hover, pressed, selected and focused, then the disabled fill, then the four
            ' danger states. Only the Color of each fill and ring is read.
            Dim baseInteraction As New DRAVOLIOButtonInteractionTheme(
                    talNeutral.Hover.Fill.Color,
                    talNeutral.Hover.Ring.Color,
                    talNeutral.Pressed.Fill.Color,
                    talNeutral.Pressed.Ring.Color,
                    talNeutral.Selected.Fill.Color,
                    talNeutral.Selected.Ring.Color,
                    talNeutral.Focused.Fill.Color,
                    talNeutral.Focused.Ring.Color,
                    talNeutral.DisabledFill.Color,
                    talNeutral.DangerHover.Fill.Color,
                    talNeutral.DangerHover.Ring.Color,
                    talNeutral.DangerPressed.Fill.Color,
                    talNeutral.DangerPressed.Ring.Color,
                    talNeutral.DangerSelected.Fill.Color,
                    talNeutral.DangerSelected.Ring.Color,
                    talNeutral.DangerFocused.Fill.Color,
                    talNeutral.DangerFocused.Ring.Color)

            ' Same mapping as the neutral variant but from talPrimary, and this is the only place
            ' talPrimary is read.
            Dim primaryInteraction As New DRAVOLIOButtonInteractionTheme(
                    talPrimary.Hover.Fill.Color,
                    talPrimary.Hover.Ring.Color,
                    talPrimary.Pressed.Fill.Color,
                    talPrimary.Pressed.Ring.Color,
                    talPrimary.Selected.Fill.Color,
                    talPrimary.Selected.Ring.Color,
                    talPrimary.Focused.Fill.Color,
                    talPrimary.Focused.Ring.Color,
                    talPrimary.DisabledFill.Color,
                    talPrimary.DangerHover.Fill.Color,
                    talPrimary.DangerHover.Ring.Color,
                    talPrimary.DangerPressed.Fill.Color,
                    talPrimary.DangerPressed.Ring.Color,
                    talPrimary.DangerSelected.Fill.Color,
                    talPrimary.DangerSelected.Ring.Color,
                    talPrimary.DangerFocused.Fill.Color,
                    talPrimary.DangerFocused.Ring.Color)

            ' Field for field identical to baseInteraction, since both read talNeutral.
            Dim subtleInteraction As New DRAVOLIOButtonInteractionTheme(
                    talNeutral.Hover.Fill.Color,
                    talNeutral.Hover.Ring.Color,
                    talNeutral.Pressed.Fill.Color,
                    talNeutral.Pressed.Ring.Color,
                    talNeutral.Selected.Fill.Color,
                    talNeutral.Selected.Ring.Color,
                    talNeutral.Focused.Fill.Color,
                    talNeutral.Focused.Ring.Color,
                    talNeutral.DisabledFill.Color,
                    talNeutral.DangerHover.Fill.Color,
                    talNeutral.DangerHover.Ring.Color,
                    talNeutral.DangerPressed.Fill.Color,
                    talNeutral.DangerPressed.Ring.Color,
                    talNeutral.DangerSelected.Fill.Color,
                    talNeutral.DangerSelected.Ring.Color,
                    talNeutral.DangerFocused.Fill.Color,
                    talNeutral.DangerFocused.Ring.Color)

            ' Fills the eight ordinary state slots from talNeutral's danger states, so a
            ' destructive button uses danger colours in every state, mirroring the DRAVOLIO
            ' destructive interaction. The disabled fill stays talNeutral.DisabledFill, and
            ' talPrimary is not used.
            Dim destructiveInteraction As New DRAVOLIOButtonInteractionTheme(
                    talNeutral.DangerHover.Fill.Color,
                    talNeutral.DangerHover.Ring.Color,
                    talNeutral.DangerPressed.Fill.Color,
                    talNeutral.DangerPressed.Ring.Color,
                    talNeutral.DangerSelected.Fill.Color,
                    talNeutral.DangerSelected.Ring.Color,
                    talNeutral.DangerFocused.Fill.Color,
                    talNeutral.DangerFocused.Ring.Color,
                    talNeutral.DisabledFill.Color,
                    talNeutral.DangerHover.Fill.Color,
                    talNeutral.DangerHover.Ring.Color,
                    talNeutral.DangerPressed.Fill.Color,
                    talNeutral.DangerPressed.Ring.Color,
                    talNeutral.DangerSelected.Fill.Color,
                    talNeutral.DangerSelected.Ring.Color,
                    talNeutral.DangerFocused.Fill.Color,
                    talNeutral.DangerFocused.Ring.Color)

            ' Same positional order as DRAVOLIO: neutral, primary, subtle, destructive.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, baseText, baseInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleInteraction),
                New ButtonVariantRecipe(destructiveSurface, destructiveText, destructiveInteraction))
        End Function

    End Class

End Namespace
