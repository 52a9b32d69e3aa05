' Shared helpers for the background painters. They resolve the theme's background section from a
' context, pick one of its two palettes as a plain color structure, and provide two float helpers
' that tolerate NaN.
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Components
    ''' <summary>
    ''' Resolves background theme data and shared numeric helpers.
    ''' </summary>
    Friend NotInheritable Class BackgroundThemeSupport
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A copy of the four palette colors, so cache comparisons and draws do not reach back into
        ''' the theme.
        ''' </summary>
        Friend Structure BgPalette
            Friend BaseBg As SKColor
            Friend ColdTint As SKColor
            Friend WashBase As SKColor
            Friend VignetteBase As SKColor
        End Structure

        ''' <summary>
        ''' Throws rather than returning Nothing, so callers need no null check. The Foundation
        ''' lookup runs twice, once to test and once to return.
        ''' </summary>
        Friend Shared Function ResolveBackgroundTheme(ctx As DRAVOLIOThemeContext) As IMASBackgroundTheme
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If ctx.Theme Is Nothing Then Throw New InvalidOperationException("ThemeContext.Theme is Nothing.")

            If DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Background Is Nothing Then
                Throw New InvalidOperationException("Current app theme does not provide Background theme.")
            End If

            Return DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Background
        End Function

        Friend Shared Function GetPalette(ctx As DRAVOLIOThemeContext, palette As DRAVOLIOBackgroundPalette) As BgPalette
            Dim bg = ResolveBackgroundTheme(ctx)
            ' Only Secondary selects the secondary palette; every other value, including an
            ' out-of-range cast, gets Default.
            Dim p As IMASBackgroundPaletteTheme =
                If(palette = DRAVOLIOBackgroundPalette.Secondary, bg.Secondary, bg.Default)

            Return New BgPalette() With {
                .BaseBg = p.BaseBg,
                .ColdTint = p.ColdTint,
                .WashBase = p.WashBase,
                .VignetteBase = p.VignetteBase
            }
        End Function

        Friend Shared Function Clamp01(v As Single) As Single
            ' NaN and infinities map to 0, and other values are clamped, so 1.5 gives 1 and -0.2
            ' gives 0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0F
            If v < 0F Then Return 0F
            If v > 1F Then Return 1F
            Return v
        End Function

        Friend Shared Function NearlyEqual(a As Single, b As Single, Optional eps As Single = 0.0001F) As Boolean
            ' NaN never compares equal to anything, which the caches use as a "not yet set" key.
            ' Example: 0.50005 and 0.5 differ by 0.00005, which is within the default tolerance of
            ' 0.0001.
            If Single.IsNaN(a) OrElse Single.IsNaN(b) Then Return False
            Return Math.Abs(a - b) <= eps
        End Function
    End Class
End Namespace
