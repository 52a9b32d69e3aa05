Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp
Imports ColorValues = Privarex.UI.Values.Color

Namespace Components

    ''' <summary>
    ''' Builds a DRAVOLIOMediaVisualStyle from a DRAVOLIOThemeContext in one shared call. It holds
    ''' no fields, so every call recomputes all regions from the context it is given, and two calls
    ''' with the same themes give the same colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaVisualStyleResolver

        Private Sub New()
            ' Static resolver for DRAVOLIO media visual chrome styling.
        End Sub

        ''' <summary>
        ''' A Nothing ctx is accepted and yields the all-default style. Otherwise colours are
        ''' gathered from the context first, then blended into four region themes, one control theme
        ''' and one text theme.
        ''' </summary>
        Friend Shared Function Resolve(ctx As DRAVOLIOThemeContext, dpi As Single) As DRAVOLIOMediaVisualStyle
            ' A media theme on the context is used whole, and the brand, surface and text themes
            ' are then ignored.
            If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then
                Dim theme As IMASMediaTheme = ctx.MediaTheme
                ' The six parts are passed in the same order as the derived style at the end:
                ' shell, toolbar, stage, footer, control, text. Both paths build the style the
                ' same way.
                Return New DRAVOLIOMediaVisualStyle(theme.Shell, theme.Toolbar, theme.Stage, theme.Footer, theme.Control, theme.Text)
            End If

            ' These are library defaults. Each group below is replaced only when its own theme is
            ' present, so groups can mix sources.
            Dim accent As SKColor = ColorValues.Accent.Accent2
            ' The four tint colours accent, interaction, cold and secondary feed nearly every
            ' blend below. Replacing them retints all regions together.
            Dim interaction As SKColor = ColorValues.Interaction.HoverSoftFill
            Dim cold As SKColor = ColorValues.Background.Type.Default.ColdLight1
            Dim secondary As SKColor = ColorValues.Background.Type.Default.ColdAccent
            Dim surfaceTop As SKColor = ColorValues.Surfaces.Type.Default.SurfaceTop
            Dim surfaceMid As SKColor = ColorValues.Surfaces.Type.Default.SurfaceMid
            Dim surfaceBase As SKColor = ColorValues.Surfaces.Type.Default.SurfaceBot
            Dim materialWash As SKColor = ColorValues.Background.Type.Default.WashBase
            Dim backgroundTint As SKColor = ColorValues.Background.Type.Default.ColdTint
            Dim borderOuter As SKColor = ColorValues.Borders.BorderOuter
            Dim borderInner As SKColor = ColorValues.Borders.BorderInner_Secondary
            Dim shadowBase As SKColor = ColorValues.Core.ShadowBase
            Dim primaryText As SKColor = ColorValues.Text.Primary
            Dim mutedText As SKColor = ColorValues.Text.Muted
            ' This default applies only when no text theme is given. A text theme supplies its own
            ' DisabledText.
            Dim disabledText As SKColor = ColorMath.WithAlpha(mutedText, 150.0F)

            ' With only a TextColorTheme on the context, text colours come from that theme while
            ' all surfaces, lines and tints stay at the library defaults above.
            If ctx IsNot Nothing Then
                ' A brand theme swaps all four tint colours together. The variable names keep
                ' their roles, so cold now holds BrandHighlight and secondary holds BrandSilver.
                If ctx.BrandTheme IsNot Nothing Then
                    accent = ctx.BrandTheme.BrandPrimary
                    interaction = ctx.BrandTheme.BrandPrimarySoft
                    cold = ctx.BrandTheme.BrandHighlight
                    secondary = ctx.BrandTheme.BrandSilver
                End If
                ' The surface theme replaces all eight surface, line and shadow inputs. Its
                ' SurfaceBot goes to surfaceBase and its BackgroundColdTint goes to
                ' backgroundTint.
                If ctx.SurfaceTheme IsNot Nothing Then
                    surfaceTop = ctx.SurfaceTheme.SurfaceTop
                    surfaceMid = ctx.SurfaceTheme.SurfaceMid
                    surfaceBase = ctx.SurfaceTheme.SurfaceBot
                    materialWash = ctx.SurfaceTheme.MaterialWash
                    backgroundTint = ctx.SurfaceTheme.BackgroundColdTint
                    borderOuter = ctx.SurfaceTheme.BorderOuter
                    borderInner = ctx.SurfaceTheme.BorderInner
                    shadowBase = ctx.SurfaceTheme.ShadowBase
                End If
                ' Because DisabledText is read here, the WithAlpha derivation above is discarded,
                ' so disabled text no longer follows MutedText.
                If ctx.TextColorTheme IsNot Nothing Then
                    primaryText = ctx.TextColorTheme.PrimaryText
                    mutedText = ctx.TextColorTheme.MutedText
                    disabledText = ctx.TextColorTheme.DisabledText
                End If
            End If

            ' In each region, the first three colours are clamped to lightness bands that step
            ' down, for example 0.91–0.98, 0.86–0.95 and 0.82–0.92 for the shell. The following
            ' colours get a fixed alpha, and accent is passed through unchanged.
            Dim shell As New DRAVOLIOMediaRegionTheme(
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceTop, secondary, 0.16F), backgroundTint, 0.08F), 0.91F, 0.98F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceMid, secondary, 0.12F), materialWash, 0.08F), 0.86F, 0.95F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceBase, interaction, 0.055F), secondary, 0.06F), 0.82F, 0.92F),
                ColorMath.WithAlpha(LimitLine(ColorMath.Mix(borderOuter, secondary, 0.16F)), 112.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(borderInner, cold, 0.1F)), 64.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(materialWash, cold, 0.1F)), 44.0F),
                ColorMath.WithAlpha(shadowBase, 46.0F),
                accent)

            ' The toolbar has the highest surface bands, with top at 0.93–0.985 against the
            ' shell's 0.91–0.98. Its outer line is tinted with accent rather than secondary, so
            ' brand accent shows at the toolbar edge.
            Dim toolbar As New DRAVOLIOMediaRegionTheme(
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceTop, cold, 0.12F), secondary, 0.08F), 0.93F, 0.985F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceMid, secondary, 0.22F), materialWash, 0.06F), 0.89F, 0.955F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceBase, interaction, 0.055F), secondary, 0.06F), 0.85F, 0.93F),
                ColorMath.WithAlpha(LimitLine(ColorMath.Mix(borderOuter, accent, 0.08F)), 72.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(borderInner, cold, 0.08F)), 64.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(materialWash, cold, 0.14F)), 58.0F),
                ColorMath.WithAlpha(shadowBase, 34.0F),
                accent)

            ' Each stage surface is blended first with Mix and then with TowardPerceptualLch, and
            ' only then clamped. Clamping last keeps the final lightness in band whatever tint was
            ' added. The inner line and lift mix in surfaceTop instead of cold, so a brand
            ' highlight does not reach them. The 0.32 backgroundTint share is the largest mix
            ' fraction here.
            Dim stage As New DRAVOLIOMediaRegionTheme(
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceTop, backgroundTint, 0.32F), secondary, 0.06F), 0.88F, 0.955F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceMid, secondary, 0.14F), backgroundTint, 0.12F), 0.83F, 0.925F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceBase, secondary, 0.18F), interaction, 0.04F), 0.78F, 0.89F),
                ColorMath.WithAlpha(LimitLine(ColorMath.Mix(borderOuter, secondary, 0.14F)), 58.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(borderInner, surfaceTop, 0.08F)), 38.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(materialWash, surfaceTop, 0.16F)), 34.0F),
                ColorMath.WithAlpha(shadowBase, 32.0F),
                accent)

            ' The footer's surface bands (lowest 0.76–0.86) sit below the shell's and toolbar's.
            Dim footer As New DRAVOLIOMediaRegionTheme(
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceMid, secondary, 0.18F), backgroundTint, 0.08F), 0.86F, 0.94F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceBase, secondary, 0.16F), materialWash, 0.06F), 0.82F, 0.91F),
                LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surfaceBase, secondary, 0.1F), interaction, 0.035F), 0.76F, 0.86F),
                ColorMath.WithAlpha(LimitLine(ColorMath.Mix(borderOuter, secondary, 0.22F)), 88.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(borderInner, surfaceTop, 0.08F)), 48.0F),
                ColorMath.WithAlpha(LimitLift(ColorMath.Mix(materialWash, secondary, 0.12F)), 38.0F),
                ColorMath.WithAlpha(shadowBase, 42.0F),
                accent)

            ' The selected fill uses alpha 132 against 72 for the normal fill, so a selected chip
            ' is more opaque.
            Dim controlFill As SKColor = LimitSurface(ColorMath.Mix(surfaceMid, interaction, 0.055F), 0.86F, 0.955F)
            ' The control fill is clamped to 0.86–0.955 before it gets alpha 72. The selected
            ' fill, surfaceTop with 0.16 accent, is not passed through LimitSurface. The border is
            ' held to line lightness and then given alpha 82. The last two colours keep full alpha
            ' from their mixed inputs.
            Dim control As New DRAVOLIOMediaControlTheme(
                ColorMath.WithAlpha(controlFill, 72.0F),
                ColorMath.WithAlpha(ColorMath.Mix(surfaceTop, accent, 0.16F), 132.0F),
                ColorMath.WithAlpha(LimitLine(ColorMath.Mix(borderOuter, accent, 0.12F)), 82.0F),
                ColorMath.Mix(primaryText, accent, 0.14F),
                ColorMath.Mix(mutedText, secondary, 0.12F))

            ' Primary, muted and disabled text pass through unchanged. Only the second colour is
            ' derived, as primary text with 0.18 of secondary.
            Dim text As New DRAVOLIOMediaTextTheme(
                primaryText,
                ColorMath.Mix(primaryText, secondary, 0.18F),
                mutedText,
                disabledText)

            ' Every region receives the same accent unchanged, so brand accent is consistent
            ' across shell, toolbar, stage and footer.
            Return New DRAVOLIOMediaVisualStyle(shell, toolbar, stage, footer, control, text)
        End Function

        ''' <summary>
        ''' The lightness band comes from each caller. The last two arguments are fixed for
        ''' surfaces, at 0.01 and 0.034 here, against 0.012/0.036 for lines and 0.006/0.026 for
        ''' lifts.
        ''' </summary>
        Private Shared Function LimitSurface(c As SKColor, minLightness As Single, maxLightness As Single) As SKColor
            ' For example, the shell's first surface is passed with 0.91 and 0.98, so a blend
            ' outside that lightness range is brought back into it.
            Return ThemeColorStyling.ConstrainPerceptual(c, minLightness, maxLightness, 0.01F, 0.034F)
        End Function

        ''' <summary>
        ''' Line colours are held to 0.62–0.82 lightness, below the lowest surface band minimum of
        ''' 0.76.
        ''' </summary>
        Private Shared Function LimitLine(c As SKColor) As SKColor
            ' The band is fixed, so the regions differ in line colour only through their mix
            ' inputs and the alpha applied afterwards, such as 112 for the shell and 58 for the
            ' stage.
            Return ThemeColorStyling.ConstrainPerceptual(c, 0.62F, 0.82F, 0.012F, 0.036F)
        End Function

        ''' <summary>
        ''' Lift colours are held near white, at 0.9–0.985 lightness.
        ''' </summary>
        Private Shared Function LimitLift(c As SKColor) As SKColor
            ' Every lift result is given an alpha between 34 and 64 by its caller, so these
            ' near-white colours are drawn translucent.
            Return ThemeColorStyling.ConstrainPerceptual(c, 0.9F, 0.985F, 0.006F, 0.026F)
        End Function

    End Class

End Namespace
