' Derives a full set of theme color tokens from a seed palette and a derivation profile. Build
' runs a fixed chain of private builders, each taking the results of earlier ones: brand colors
' first, then neutrals, then semantics, which reuse brand colors. After those come text, three
' interaction sets, a foundation surface, button-surface sets built on that surface, and two
' background palettes. Many tokens go through a ColorMath blend and then
' ThemeColorStyling.ConstrainPerceptual with literal bounds, so the seed steers the color while
' the literals hold each token inside a fixed band. The class keeps no state: every member is
' Shared, and the only constructor is private.
Imports SkiaSharp

Namespace Theming

    ''' <summary>
    ''' Builds the runtime semantic token layer from a seed.
    ''' </summary>
    Friend NotInheritable Class ThemeColorsFactory

        ''' <summary>
        ''' The private constructor blocks instances, so Build is the only way in.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new ThemeColors for each call. Nothing is cached, so calling it twice with the
        ''' same seed and profile repeats all the math.
        ''' </summary>
        Friend Shared Function Build(seed As ThemeColorSeed, profile As ThemeDerivationProfile) As ThemeColors
            ' Both arguments are checked up front because every builder below reads them without
            ' its own null checks.
            If seed Is Nothing Then Throw New ArgumentNullException(NameOf(seed))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            ' The order of these calls matters. Later builders read properties of earlier results,
            ' so moving a line above the builder it depends on will not compile.
            Dim brand = BuildBrand(seed, profile)
            Dim neutrals = BuildNeutrals(seed, profile)
            ' Semantics take the brand as input. Several semantic slots are brand colors passed
            ' through unchanged, so any change in BuildBrand shows up here too.
            Dim semantics = BuildSemantics(seed, profile, brand)
            ' Text needs neutrals because its secondary, tertiary and disabled shades are pulled
            ' from the constrained primary text color toward Surface1 or Surface2.
            Dim text = BuildText(seed, brand, neutrals)
            ' Each interaction set reads semantics (Danger, and in the main set FocusStrong), so
            ' all three must follow BuildSemantics.
            Dim interaction = BuildInteraction(brand, neutrals, semantics, profile)
            Dim talNeutralInteraction = BuildTalNeutralInteraction(brand, neutrals, semantics, profile)
            Dim talPrimaryInteraction = BuildTalPrimaryInteraction(brand, neutrals, semantics, profile)
            ' The foundation surface is built before the button-surface and background builders,
            ' because they all read its colors such as SurfaceTop, MaterialWash and ShadowBase.
            Dim surface = BuildSurface(seed, brand, neutrals, profile)
            Dim talNeutralSurface = BuildTalNeutralSurface(seed, brand, neutrals, semantics, surface, profile)
            Dim talPrimarySurface = BuildTalPrimarySurface(seed, brand, neutrals, semantics, surface, profile)
            Dim dravolioNeutralSurface = BuildDravolioNeutralSurface(brand, neutrals, surface, profile)
            Dim dravolioPrimarySurface = BuildDravolioPrimarySurface(brand, neutrals, surface, profile)
            Dim dravolioSubtleSurface = BuildDravolioSubtleSurface(brand, neutrals, surface, profile)
            Dim backgroundDefault = BuildBackgroundDefault(brand, neutrals, surface, profile)
            Dim backgroundSecondary = BuildBackgroundSecondary(brand, neutrals, surface, profile)

            ' The arguments are positional, so their order must match the ThemeColors constructor
            ' exactly. Swapping two values of the same type would still compile.
            Return New ThemeColors(
                brand,
                neutrals,
                semantics,
                text,
                interaction,
                talNeutralInteraction,
                talPrimaryInteraction,
                surface,
                talNeutralSurface,
                talPrimarySurface,
                dravolioNeutralSurface,
                dravolioPrimarySurface,
                dravolioSubtleSurface,
                backgroundDefault,
                backgroundSecondary
            )
        End Function

        ''' <summary>
        ''' Each brand color starts from its seed, is pulled toward a silver seed (or, for
        ''' brandSilver, toward SecondarySoft), and then clamped into a literal band with
        ''' ConstrainPerceptual.
        ''' </summary>
        Private Shared Function BuildBrand(seed As ThemeColorSeed, p As ThemeDerivationProfile) As IMASBrandTheme
            Dim brandPrimary As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.Primary, seed.Silver, p.BrandTowardSilver), 0.5F, 0.62F, 0.035F, 0.095F)
            ' The strong variant takes the profile's BrandTowardSilver plus a fixed 0.02. With a
            ' profile value of 0.1, for example, the primary uses 0.1 and the strong variant uses
            ' 0.12.
            Dim brandPrimaryStrong As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.PrimaryStrong, seed.Silver, p.BrandTowardSilver + 0.02F), 0.34F, 0.54F, 0.035F, 0.105F)
            ' The soft variants pull toward SilverSoft rather than Silver. Their minL/maxL-style
            ' band (0.82 to 0.97) sits well above the primary's 0.5 to 0.62.
            Dim brandPrimarySoft As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.PrimarySoft, seed.SilverSoft, p.BrandSoftTowardSilver), 0.82F, 0.97F, 0.006F, 0.05F)
            Dim brandSecondary As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.Secondary, seed.Silver, 0.08F), 0.56F, 0.74F, 0.018F, 0.075F)
            Dim brandSecondarySoft As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.SecondarySoft, seed.SilverSoft, 0.14F), 0.8F, 0.93F, 0.008F, 0.045F)
            Dim brandSilver As SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.Silver, seed.SecondarySoft, 0.08F), 0.74F, 0.88F, 0.006F, 0.032F)
            ' SilverSoft and Highlight also pass through SoftHighlight with the profile's
            ' CoolHueDegrees before the band is applied.
            Dim brandSilverSoft As SKColor = ThemeColorStyling.ConstrainPerceptual(ThemeColorStyling.SoftHighlight(seed.SilverSoft, 0.006F, 0.82F, p.CoolHueDegrees), 0.9F, 0.985F, 0.004F, 0.024F)
            Dim brandHighlight As SKColor = ThemeColorStyling.ConstrainPerceptual(ThemeColorStyling.SoftHighlight(Values.ColorMath.TowardPerceptualLch(seed.Highlight, seed.Silver, p.HighlightTowardSilver), 0.004F, 0.72F, p.CoolHueDegrees), 0.56F, 0.8F, 0.016F, 0.07F)

            ' These eight values are passed positionally into BrandTheme, in the same order as
            ' they are computed above.
            Return New BrandTheme(brandPrimary, brandPrimaryStrong, brandPrimarySoft, brandSecondary, brandSecondarySoft, brandSilver, brandSilverSoft, brandHighlight)
        End Function

        ''' <summary>
        ''' Seven of the nine neutrals go through ConstrainNeutral, each with its own lightness
        ''' band. MetallicSoft instead goes through SoftHighlight first and then the same
        ''' NeutralChromaMax ceiling.
        ''' </summary>
        Private Shared Function BuildNeutrals(seed As ThemeColorSeed, p As ThemeDerivationProfile) As IMASNeutralTheme
            Return New NeutralTheme(
                ConstrainNeutral(seed.Neutral0, 0.94F, 0.99F, p),
                ConstrainNeutral(seed.Neutral1, 0.88F, 0.96F, p),
                ConstrainNeutral(seed.Neutral2, 0.8F, 0.91F, p),
                ConstrainNeutral(seed.Neutral3, 0.64F, 0.82F, p),
                ConstrainNeutral(seed.BorderSubtle, 0.82F, 0.93F, p),
                ConstrainNeutral(seed.BorderDefault, 0.68F, 0.84F, p),
                ConstrainNeutral(seed.BorderStrong, 0.48F, 0.7F, p),
                ThemeColorStyling.ConstrainPerceptual(ThemeColorStyling.SoftHighlight(seed.MetallicSoft, 0.008F, 0.84F, p.CoolHueDegrees), 0.93F, 0.99F, 0.004F, p.NeutralChromaMax),
                ConstrainNeutral(seed.MetallicEdge, 0.66F, 0.82F, p))
        End Function

        ''' <summary>
        ''' Only Success, Warning and the third slot (from BuildDangerSemantic) are built from seed
        ''' semantic colors. The other slots are derived from text and brand colors, or are brand
        ''' colors passed through unchanged.
        ''' </summary>
        Private Shared Function BuildSemantics(seed As ThemeColorSeed, p As ThemeDerivationProfile, brand As IMASBrandTheme) As IMASSemanticTheme
            Return New SemanticTheme(
                ThemeColorStyling.ConstrainPerceptual(seed.Success, 0.52F, 0.72F, 0.03F, 0.09F),
                ThemeColorStyling.ConstrainPerceptual(seed.Warning, 0.6F, 0.82F, 0.035F, 0.1F),
                BuildDangerSemantic(seed.Danger),
                brand.BrandHighlight,
                ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilver, 0.5F), 0.5F, 0.68F, 0.006F, 0.032F),
                ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilverSoft, 0.74F), 0.68F, 0.86F, 0.004F, 0.024F),
                ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(brand.BrandSecondary, brand.BrandHighlight, 0.36F), 0.58F, 0.82F, 0.018F, 0.075F),
                brand.BrandPrimaryStrong,
                brand.BrandPrimarySoft)
        End Function

        ''' <summary>
        ''' Pulls the seed danger color 0.32 of the way toward a fixed parsed color and then bands
        ''' it. However far the seed danger color is from that anchor, it is partly pulled toward it
        ''' before the band applies.
        ''' </summary>
        Private Shared Function BuildDangerSemantic(seedDanger As SKColor) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seedDanger, SKColor.Parse("#B4232E"), 0.32F), 0.42F, 0.58F, 0.06F, 0.13F)
        End Function

        ''' <summary>
        ''' Text colors form a ladder. Primary is banded dark (0.16 to 0.3). Secondary and tertiary
        ''' are pulled 0.42 and 0.62 toward Surface1, and each is given a higher band, so a larger
        ''' pull goes with a lighter result.
        ''' </summary>
        Private Shared Function BuildText(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme) As IMASTextColorTheme
            Dim primary = ThemeColorStyling.ConstrainPerceptual(seed.TextPrimary, 0.16F, 0.3F, 0.006F, 0.04F)
            ' These steps start from the constrained primary, not seed.TextPrimary, so tightening
            ' the primary band also moves secondary, tertiary and disabled.
            Dim secondary = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.42F), 0.36F, 0.56F, 0.006F, 0.032F)
            Dim tertiary = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.62F), 0.48F, 0.68F, 0.004F, 0.026F)
            ' Disabled text is banded like the others, then given a fixed alpha of 210 through
            ' ColorMath.WithAlpha.
            Dim disabled = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(primary, neutrals.Surface2, 0.52F), 0.44F, 0.58F, 0.004F, 0.024F), 210F)
            ' onDark is always plain white and does not depend on the seed.
            Dim onDark = SKColors.White
            ' The two on-brand colors are each chosen between black and white by
            ' ChooseReadableText, measured against the brand fill they sit on.
            Dim onBrandPrimary = Values.ColorMath.ChooseReadableText(brand.BrandPrimary, SKColors.Black, SKColors.White)
            Dim onBrandStrong = Values.ColorMath.ChooseReadableText(brand.BrandPrimaryStrong, SKColors.Black, SKColors.White)

            Return New TextColorTheme(primary, secondary, tertiary, disabled, onDark, onBrandPrimary, onBrandStrong)
        End Function

        ''' <summary>
        ''' Blends neutrals with brand colors by the profile's SurfaceBrandInfluence and
        ''' SurfaceMetallicInfluence. Most surface tokens are capped by SurfaceChromaMax;
        ''' borderOuter (0.045) and shadowBase (0.06) use literal caps instead.
        ''' </summary>
        Private Shared Function BuildSurface(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, p As ThemeDerivationProfile) As IMASFoundationSurfaceTheme
            ' backgroundColdTint is computed first because borderInner below is pulled toward it.
            Dim backgroundColdTint = ThemeColorStyling.ConstrainPerceptual(ThemeColorStyling.SoftHighlight(Values.ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandSilverSoft, p.SurfaceBrandInfluence), 0.006F, 0.84F, p.CoolHueDegrees), 0.93F, 0.99F, 0.004F, p.SurfaceChromaMax)
            ' materialWash and edgeGlow mix in two stages: first neutral with brand by the brand
            ' influence, then toward a metallic neutral by the metallic influence.
            Dim materialWash = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.MixPerceptualLch(neutrals.Surface1, brand.BrandSecondarySoft, p.SurfaceBrandInfluence), neutrals.MetallicSoft, p.SurfaceMetallicInfluence), 0.86F, 0.96F, 0.006F, p.SurfaceChromaMax)
            Dim edgeGlow = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.MixPerceptualLch(neutrals.Surface2, brand.BrandSecondary, p.SurfaceBrandInfluence), neutrals.MetallicEdge, p.SurfaceMetallicInfluence), 0.76F, 0.9F, 0.006F, p.SurfaceChromaMax)
            Dim surfaceTop = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, brand.BrandPrimarySoft, p.SurfaceBrandInfluence), 0.88F, 0.97F, 0.004F, p.SurfaceChromaMax)
            Dim borderOuter = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimary, p.SurfaceBrandInfluence), 0.64F, 0.82F, 0.008F, 0.045F)
            Dim borderInner = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.BorderSubtle, backgroundColdTint, 0.16F), 0.8F, 0.94F, 0.004F, p.SurfaceChromaMax)
            ' shadowBase is the only surface token that reads the seed directly rather than a
            ' derived theme. Its dark band of 0.12 to 0.32 keeps it usable as a shadow.
            Dim shadowBase = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(seed.ShadowBase, brand.BrandPrimaryStrong, 0.1F), 0.12F, 0.32F, 0.006F, 0.06F)
            Dim glassHighlight = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(brand.BrandSilverSoft, brand.BrandPrimarySoft, 0.18F), 0.88F, 0.98F, 0.004F, p.SurfaceChromaMax)

            Return New DRAVOLIOFoundationSurfaceTheme(backgroundColdTint, materialWash, edgeGlow, surfaceTop, borderOuter, borderInner, shadowBase, glassHighlight)
        End Function

        ''' <summary>
        ''' Builds the main interaction set. Its brand pulls for calm, active and focus scale with
        ''' the profile's interaction intensity; selected and the danger states do not.
        ''' </summary>
        Private Shared Function BuildInteraction(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, p As ThemeDerivationProfile) As IMASInteractionTheme
            ' SafePositive replaces zero, negative, NaN or infinite intensity with 1. A profile
            ' value of 0 therefore gives the base pulls, not no pull, while a value of 2 doubles
            ' them, turning calm's 0.22 into 0.44.
            Dim intensity As Single = SafePositive(p.InteractionIntensity)

            ' Calm, focus and selected fills get an alpha from WithProfileAlpha. With an alpha
            ' boost of 1.2, calm's 170 becomes 204, and focus's 235 becomes 282, which clamps to
            ' 255.
            Dim calm = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface1, brand.BrandPrimary, 0.22F * intensity), 0.82F, 0.96F, 0.01F, 0.06F), 170, p)
            Dim calmRing = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimaryStrong, 0.42F * intensity), 0.42F, 0.68F, 0.02F, 0.09F)

            Dim active = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.34F * intensity), 0.68F, 0.88F, 0.012F, 0.07F)
            Dim activeRing = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.3F * intensity), 0.32F, 0.56F, 0.02F, 0.09F)

            Dim focus = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.38F * intensity), 0.68F, 0.8F, 0.022F, 0.075F), 235, p)
            ' The focus ring is not scaled by intensity; it always blends the two brand primaries
            ' by 0.22.
            Dim focusRing = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(brand.BrandPrimary, brand.BrandPrimaryStrong, 0.22F), 0.34F, 0.6F, 0.03F, 0.1F)

            Dim selected = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandPrimarySoft, 0.24F), 0.86F, 0.96F, 0.008F, 0.045F), 176, p)
            ' The selected ring reuses the semantic FocusStrong slot, which BuildSemantics filled
            ' by passing BrandPrimaryStrong through.
            Dim selectedRing = semantics.FocusStrong

            ' The danger fills differ only in the amount passed to DangerFill. Hover (0.28) is
            ' pulled furthest toward the fixed danger anchor and active (0.18) the least; the
            ' lightness band is the same for all.
            Dim dangerNormalFill = DangerFill(neutrals, semantics, 0.2F)
            Dim dangerNormalRing = DangerRing(neutrals, semantics, 0.36F)
            Dim dangerHoverFill = DangerFill(neutrals, semantics, 0.28F)
            Dim dangerFocusFill = DangerFill(neutrals, semantics, 0.24F)
            Dim dangerActiveFill = DangerFill(neutrals, semantics, 0.18F)

            ' The state order here (calm, active, focus, selected, then four danger states, then
            ' the disabled layer) must match the InteractionTheme constructor. The Tal builders
            ' use the same order.
            Return New InteractionTheme(
                State(calm, calmRing),
                State(active, activeRing),
                State(focus, focusRing),
                State(selected, selectedRing),
                State(dangerNormalFill, dangerNormalRing),
                State(dangerHoverFill, Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.12F)),
                State(dangerFocusFill, semantics.Danger),
                State(dangerActiveFill, semantics.Danger),
                New DRAVOLIOInteractionThemeLayer(True, BuildDisabledFill(neutrals)))
        End Function

        ''' <summary>
        ''' Pulls Surface2 0.42 toward BorderStrong, bands it tightly (0.72 to 0.82), then applies a
        ''' fixed alpha of 155.
        ''' </summary>
        Private Shared Function BuildDisabledFill(neutrals As IMASNeutralTheme) As SKColor
            Return Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface2, neutrals.BorderStrong, 0.42F), 0.72F, 0.82F, 0.004F, 0.018F), 155F)
        End Function

        ''' <summary>
        ''' When TalUsesWarmClassicSurface is set, the warm branch returns fixed fill and ring
        ''' colors for the first four states. Otherwise the neutrals are used as they are, without
        ''' further banding.
        ''' </summary>
        Private Shared Function BuildTalNeutralInteraction(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, p As ThemeDerivationProfile) As IMASInteractionTheme
            If p.TalUsesWarmClassicSurface Then
                Return BuildWarmTalInteraction(neutrals, semantics)
            End If

            ' The active and focus states are identical here: both use Surface2 with BorderStrong.
            Return New InteractionTheme(
                State(neutrals.Surface1, neutrals.BorderDefault),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface0, neutrals.BorderDefault),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New DRAVOLIOInteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Unlike the main set, these fills are plain ColorMath.Mix results with no
        ''' ConstrainPerceptual, so they are bounded only by the brand colors they mix.
        ''' </summary>
        Private Shared Function BuildTalPrimaryInteraction(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, p As ThemeDerivationProfile) As IMASInteractionTheme
            ' The danger states and disabled layer in this set are written out the same as in both
            ' other Tal builders; a change to one copy does not reach the others.
            Return New InteractionTheme(
                State(Values.ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.38F), brand.BrandPrimaryStrong),
                State(Values.ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.08F), Values.ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.18F)),
                State(Values.ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.3F), Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.28F)),
                State(Values.ColorMath.Mix(brand.BrandPrimarySoft, brand.BrandHighlight, 0.26F), brand.BrandPrimary),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New DRAVOLIOInteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' The base and the gradient start both pull by the profile's BackgroundBrandInfluence,
        ''' while the gradient end uses a fixed 0.08. Only the edge shadow is banded dark (0.12 to
        ''' 0.34).
        ''' </summary>
        Private Shared Function BuildBackgroundDefault(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As IMASBackgroundPaletteTheme
            Dim baseColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface1, surface.BackgroundColdTint, p.BackgroundBrandInfluence), 0.88F, 0.98F, 0.004F, p.SurfaceChromaMax)
            Dim gradientStart = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandSecondarySoft, p.BackgroundBrandInfluence), 0.86F, 0.96F, 0.006F, 0.04F)
            Dim gradientEnd = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.08F), 0.88F, 0.97F, 0.004F, p.SurfaceChromaMax)
            Dim edgeShadow = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.18F), 0.12F, 0.34F, 0.008F, 0.07F)
            Return New BackgroundPaletteTheme(baseColor, gradientStart, gradientEnd, edgeShadow)
        End Function

        ''' <summary>
        ''' Follows the same four-color shape as BuildBackgroundDefault but with fixed pulls and
        ''' slightly lower lightness bands. Its edge shadow takes a 0.22 pull and a 0.14 to 0.36
        ''' band.
        ''' </summary>
        Private Shared Function BuildBackgroundSecondary(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As IMASBackgroundPaletteTheme
            Dim baseColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandSilverSoft, 0.1F), 0.82F, 0.94F, 0.004F, p.SurfaceChromaMax)
            Dim gradientStart = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(brand.BrandSecondarySoft, surface.BackgroundColdTint, 0.18F), 0.8F, 0.92F, 0.006F, 0.045F)
            Dim gradientEnd = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, surface.MaterialWash, 0.14F), 0.84F, 0.95F, 0.004F, p.SurfaceChromaMax)
            Dim edgeShadow = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.22F), 0.14F, 0.36F, 0.01F, 0.075F)
            Return New BackgroundPaletteTheme(baseColor, gradientStart, gradientEnd, edgeShadow)
        End Function

        ''' <summary>
        ''' Builds a neutral button surface from foundation-surface colors mixed with brand and
        ''' neutral colors. Only the fifth and sixth values depend on the profile.
        ''' </summary>
        Private Shared Function BuildDravolioNeutralSurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            ' The fifth value is white with an alpha of 140 times DravolioButtonGloss, clamped by
            ' ClampByte: a gloss of 1 gives 140, 2 gives 280 and clamps to 255, and NaN gives 0.
            ' The sixth value's mix toward black is 0.24 times DravolioButtonContrast.
            Return New DRAVOLIOButtonSurfaceTheme(
                Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.32F),
                Values.ColorMath.Mix(surface.SurfaceBot, brand.BrandSecondarySoft, 0.22F),
                Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.44F),
                Values.ColorMath.Mix(surface.BorderInner, SKColors.White, 0.44F),
                SKColors.White.WithAlpha(ClampByte(140F * p.DravolioButtonGloss)),
                Values.ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.24F * p.DravolioButtonContrast).WithAlpha(90),
                Values.ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.14F).WithAlpha(38),
                Values.ColorMath.Mix(brand.BrandSilverSoft, surface.SurfaceTop, 0.68F).WithAlpha(30),
                Values.ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.04F).WithAlpha(56))
        End Function

        ''' <summary>
        ''' Boosts the brand primaries' chroma by 1.65 and 1.55 through ScaleChromaPerceptual, then
        ''' bands them, so the banding sets the final limits on the boosted values.
        ''' </summary>
        Private Shared Function BuildDravolioPrimarySurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Dim primaryFill = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F), 0.52F, 0.68F, 0.055F, 0.14F)
            Dim primaryFillStrong = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F), 0.36F, 0.52F, 0.055F, 0.14F)
            ' Every other value in this surface is mixed from primaryFillTop or primaryFillStrong,
            ' so changing these two mixes shifts the whole set.
            Dim primaryFillTop = Values.ColorMath.Mix(primaryFill, SKColors.White, 0.34F)
            Dim primaryGradientStart = Values.ColorMath.Mix(primaryFill, primaryFillStrong, 0.48F)
            Return New DRAVOLIOButtonSurfaceTheme(
                primaryFillTop,
                primaryGradientStart,
                Values.ColorMath.Mix(primaryFillStrong, SKColors.Black, 0.22F).WithAlpha(218),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.42F).WithAlpha(218),
                SKColors.White.WithAlpha(138),
                Values.ColorMath.Mix(primaryFillStrong, SKColors.Black, 0.22F).WithAlpha(78),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.18F).WithAlpha(34),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.18F).WithAlpha(42),
                SKColors.White.WithAlpha(54))
        End Function

        ''' <summary>
        ''' Built the same way as the neutral surface, but with fixed alphas and no profile input,
        ''' so DravolioButtonGloss and DravolioButtonContrast have no effect here.
        ''' </summary>
        Private Shared Function BuildDravolioSubtleSurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Return New DRAVOLIOButtonSurfaceTheme(
                Values.ColorMath.Mix(neutrals.Surface0, surface.SurfaceTop, 0.72F),
                Values.ColorMath.Mix(neutrals.Surface2, surface.SurfaceBot, 0.32F),
                Values.ColorMath.Mix(neutrals.BorderDefault, surface.BorderOuter, 0.46F),
                Values.ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.34F),
                SKColors.White.WithAlpha(108),
                Values.ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.18F).WithAlpha(66),
                Values.ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F).WithAlpha(30),
                Values.ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.5F).WithAlpha(24),
                Values.ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.03F).WithAlpha(40))
        End Function

        ''' <summary>
        ''' Only surface, neutrals and p are read here. The warm branch returns a fixed list of
        ''' parsed colors and ignores the seed entirely.
        ''' </summary>
        Private Shared Function BuildTalNeutralSurface(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            If p.TalUsesWarmClassicSurface Then
                Return New DRAVOLIOButtonSurfaceTheme(
                    SKColor.Parse("#EEE8E1"),
                    SKColor.Parse("#C7B8A8"),
                    SKColor.Parse("#675445").WithAlpha(210),
                    SKColor.Parse("#FCF6EE").WithAlpha(210),
                    SKColor.Parse("#FFFDF8").WithAlpha(110),
                    SKColor.Parse("#392E26").WithAlpha(44),
                    SKColor.Parse("#E2D7CC").WithAlpha(26),
                    SKColor.Parse("#F5EEE6").WithAlpha(12),
                    SKColor.Parse("#FFFFFF").WithAlpha(32))
            End If

            ' The non-warm branch reuses foundation-surface colors almost as they are, changing
            ' only their alpha.
            Return New DRAVOLIOButtonSurfaceTheme(
                surface.SurfaceTop,
                surface.SurfaceBot,
                surface.BorderOuter.WithAlpha(210),
                SKColors.White.WithAlpha(228),
                SKColors.White.WithAlpha(124),
                neutrals.BorderStrong.WithAlpha(38),
                surface.MaterialWash.WithAlpha(26),
                surface.SurfaceTop.WithAlpha(14),
                SKColors.White.WithAlpha(32))
        End Function

        ''' <summary>
        ''' Parallels BuildDravolioPrimarySurface with slightly different numbers: a lightness
        ''' ceiling of 0.7 instead of 0.68, a floor of 0.34 instead of 0.36, and mixes of 0.38 and
        ''' 0.42 instead of 0.34 and 0.48. Edits to one are not shared with the other.
        ''' </summary>
        Private Shared Function BuildTalPrimarySurface(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Dim primaryFill = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F), 0.52F, 0.7F, 0.055F, 0.14F)
            Dim primaryFillStrong = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F), 0.34F, 0.52F, 0.055F, 0.14F)
            Dim primaryFillTop = Values.ColorMath.Mix(primaryFill, SKColors.White, 0.38F)
            Dim primaryGradientStart = Values.ColorMath.Mix(primaryFill, primaryFillStrong, 0.42F)
            Return New DRAVOLIOButtonSurfaceTheme(
                primaryFillTop,
                primaryGradientStart,
                Values.ColorMath.Mix(primaryFillStrong, SKColors.Black, 0.2F).WithAlpha(212),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.48F).WithAlpha(224),
                SKColors.White.WithAlpha(132),
                Values.ColorMath.Mix(primaryFillStrong, SKColors.Black, 0.18F).WithAlpha(48),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.2F).WithAlpha(28),
                Values.ColorMath.Mix(primaryFillTop, SKColors.White, 0.22F).WithAlpha(18),
                SKColors.White.WithAlpha(42))
        End Function

        ''' <summary>
        ''' Reached only from BuildTalNeutralInteraction when the warm flag is set. The first four
        ''' states are literal colors, while the danger states still follow semantics.Danger.
        ''' </summary>
        Private Shared Function BuildWarmTalInteraction(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme) As IMASInteractionTheme
            Return New InteractionTheme(
                State(SKColor.Parse("#8A674B"), SKColor.Parse("#7A5B42")),
                State(SKColor.Parse("#6E4F36"), SKColor.Parse("#5E442F")),
                State(SKColor.Parse("#9B7557"), SKColor.Parse("#866348")),
                State(SKColor.Parse("#A88463"), SKColor.Parse("#8F6D50")),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), Values.ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(Values.ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New DRAVOLIOInteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Wraps a fill and a ring into one interaction state, marking both layers with True.
        ''' </summary>
        Private Shared Function State(fill As SKColor, ring As SKColor) As DRAVOLIOInteractionThemeState
            Return New DRAVOLIOInteractionThemeState(New DRAVOLIOInteractionThemeLayer(True, fill), New DRAVOLIOInteractionThemeLayer(True, ring))
        End Function

        ''' <summary>
        ''' Pulls the danger color toward a fixed anchor by the given amount, then applies a band.
        ''' The neutrals argument is not read.
        ''' </summary>
        Private Shared Function DangerFill(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#8F1D28"), amount), 0.46F, 0.62F, 0.055F, 0.13F)
        End Function

        ''' <summary>
        ''' Uses a different anchor from DangerFill and a darker band (0.34 to 0.5), so rings come
        ''' out darker than fills pulled by the same amount.
        ''' </summary>
        Private Shared Function DangerRing(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#6F111B"), amount), 0.34F, 0.5F, 0.06F, 0.14F)
        End Function

        ''' <summary>
        ''' Gives all neutrals the same lower limit of 0.004 and the profile's NeutralChromaMax as
        ''' the ceiling; only the lightness bounds vary per call.
        ''' </summary>
        Private Shared Function ConstrainNeutral(c As SKColor, minL As Single, maxL As Single, p As ThemeDerivationProfile) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, minL, maxL, 0.004F, p.NeutralChromaMax)
        End Function

        ''' <summary>
        ''' Multiplies the base alpha by InteractionAlphaBoost before clamping. A boost of 0 or a
        ''' negative boost therefore makes the color fully transparent.
        ''' </summary>
        Private Shared Function WithProfileAlpha(c As SKColor, alpha As Integer, p As ThemeDerivationProfile) As SKColor
            Return c.WithAlpha(ClampByte(alpha * p.InteractionAlphaBoost))
        End Function

        Private Shared Function ClampByte(v As Single) As Byte
            ' NaN, infinity, zero and negatives all map to 0, and everything from 255 up maps to
            ' 255, so the CByte below can never overflow.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0F Then Return 0
            If v >= 255F Then Return 255
            ' Math.Round with no mode rounds halves to the even neighbour, so 126.5 gives 126 and
            ' 127.5 gives 128.
            Return CByte(Math.Round(CDbl(v)))
        End Function

        ''' <summary>
        ''' Treats any value that is not a finite positive number as 1, the neutral multiplier. A
        ''' bad profile field therefore leaves the base amounts unchanged instead of zeroing them.
        ''' </summary>
        Private Shared Function SafePositive(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0F Then Return 1F
            Return v
        End Function

    End Class

End Namespace
