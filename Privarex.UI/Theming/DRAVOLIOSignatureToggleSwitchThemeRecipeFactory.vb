' Builds a ToggleSwitchThemeRecipe from a theme foundation. Create validates the foundation and
' five of its parts, settles an accent and a strong accent with fallbacks, then blends foundation
' colors into the track, thumb and text themes. The private constructor leaves Create as the only
' entry point.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Theming
    Friend NotInheritable Class DRAVOLIOSignatureToggleSwitchThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IMASThemeFoundation) As ToggleSwitchThemeRecipe

            ' A missing foundation is an argument error. A missing part inside it raises
            ' InvalidOperationException naming that part, and each part is read only once into a
            ' local.
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim surface = foundation.Surface
            Dim textColors = foundation.TextColors
            Dim interaction = foundation.Interaction

            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If interaction Is Nothing Then Throw New InvalidOperationException("Foundation.Interaction is Nothing.")

            ' Falls back in order: the brand primary, then the selected interaction fill, then a
            ' fixed opaque color. For example, if both the brand primary and the selected fill
            ' have alpha 0, Accent ends up with alpha 255, so Accent is never fully transparent
            ' after this step.
            Dim Accent = brand.BrandPrimary
            If Accent.Alpha = 0 Then Accent = interaction.Selected.Fill.Color
            If Accent.Alpha = 0 Then Accent = New SKColor(78, 154, 255, 255)

            Dim AccentStrong = brand.BrandPrimaryStrong
            ' Accent is already non-transparent at this point, so this fallback also guarantees
            ' that AccentStrong has a nonzero alpha.
            If AccentStrong.Alpha = 0 Then AccentStrong = Accent

            ' Nine track colors in constructor order: three from neutrals and borders, three from
            ' Accent and three from disabled text. Each one is given an explicit alpha value.
            Dim Track = New DRAVOLIOToggleSwitchTrackTheme(
                ColorMath.WithAlpha(ColorMath.Mix(neutrals.Surface1, SKColors.White, 0.08F), 118),
                ColorMath.WithAlpha(ColorMath.Mix(neutrals.Surface0, textColors.MutedText, 0.1F), 132),
                ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.35F), 96),
                ColorMath.WithAlpha(ColorMath.Mix(Accent, SKColors.White, 0.18F), 196),
                ColorMath.WithAlpha(ColorMath.Mix(Accent, SKColors.Black, 0.08F), 214),
                ColorMath.WithAlpha(ColorMath.Mix(Accent, SKColors.White, 0.1F), 188),
                ColorMath.WithAlpha(ColorMath.Mix(neutrals.Surface0, textColors.DisabledText, 0.14F), 92),
                ColorMath.WithAlpha(ColorMath.Mix(neutrals.Surface1, textColors.DisabledText, 0.18F), 100),
                ColorMath.WithAlpha(textColors.DisabledText, 72))

            ' The first and third thumb colors keep the alpha the blend produces; the other four
            ' are given a fixed alpha.
            Dim thumb = New DRAVOLIOToggleSwitchThumbTheme(
                ColorMath.Mix(surface.SurfaceTop, SKColors.White, 0.48F),
                ColorMath.WithAlpha(surface.BorderOuter, 104),
                ColorMath.Mix(AccentStrong, SKColors.White, 0.86F),
                ColorMath.WithAlpha(ColorMath.Mix(AccentStrong, SKColors.White, 0.18F), 176),
                ColorMath.WithAlpha(ColorMath.Mix(textColors.DisabledText, SKColors.White, 0.4F), 170),
                ColorMath.WithAlpha(textColors.DisabledText, 88))

            Dim text = New DRAVOLIOToggleSwitchTextTheme(
                textColors.PrimaryText,
                textColors.DisabledText)

            Return New ToggleSwitchThemeRecipe(Track, thumb, text)

        End Function

    End Class
End Namespace
