' Builds the colours a card surface is painted with. It tries three sources in turn: the cards
' theme's own visual palettes, then the foundation surface theme, then fixed default values.
' Resolve is the only entry point. It asks TryGetAppPalette first and moves on to the foundation
' and constant paths only when that helper reports no cards theme. Every path creates a new
' palette object, so a caller can change the result without affecting another card's colours.
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Rendering
Friend NotInheritable Class DRAVOLIOCardSurfaceVisualPaletteResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null context skips both the cards theme and the foundation theme, so the constant palette
    ''' is returned. The visual style matters only on the cards-theme path; the two later paths
    ''' ignore it.
    ''' </summary>
    Friend Shared Function Resolve(ctx As DRAVOLIOThemeContext, visualStyle As DRAVOLIOCardVisualStyle) As DRAVOLIOCardSurfaceVisualPalette
        Dim mapped As DRAVOLIOCardSurfaceVisualPalette = Nothing
        If TryGetAppPalette(ctx, visualStyle, mapped) Then Return mapped

        Dim surface As IMASFoundationSurfaceTheme = Nothing
        If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing Then
            surface = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface
        End If
        ' Reached when there is no context, no theme, or no foundation surface theme. Sheen alpha
        ' here is 30 rather than the 28 used on the foundation path. ColdTint reuses the default
        ' top colour because there is no theme cold tint to read.
        If surface Is Nothing Then
            Dim fallbackPal As New DRAVOLIOCardSurfaceVisualPalette()
            fallbackPal.SurfaceTop = Values.Color.Surfaces.Type.Default.SurfaceTop
            fallbackPal.SurfaceMid = Values.Color.Surfaces.Type.Default.SurfaceMid
            fallbackPal.SurfaceBot = Values.Color.Surfaces.Type.Default.SurfaceBot
            fallbackPal.BorderOuter = ColorMath.WithAlpha(Values.Color.Core.Ink, 52.0F)
            fallbackPal.BorderInner = ColorMath.WithAlpha(SKColors.White, 36.0F)
            fallbackPal.Sheen = SKColors.White.WithAlpha(30)
            fallbackPal.InnerShade = ColorMath.WithAlpha(SKColors.Black, 18.0F)
            fallbackPal.NoiseTint = SKColors.White.WithAlpha(10)
            fallbackPal.ColdTint = Values.Color.Surfaces.Type.Default.SurfaceTop
            fallbackPal.AccentTint = SKColors.Transparent
            fallbackPal.AccentTopT = 0.0F
            fallbackPal.AccentMidT = 0.0F
            fallbackPal.AccentBotT = 0.0F
            Return fallbackPal
        End If

        Dim resolved = New DRAVOLIOCardSurfaceVisualPalette()
        resolved.SurfaceTop = surface.SurfaceTop
        resolved.SurfaceMid = surface.SurfaceMid
        resolved.SurfaceBot = surface.SurfaceBot
        ' A theme border with alpha 0 would draw nothing, so it is replaced by the same border the
        ' constant path uses. Any nonzero alpha, even 1, is kept as given.
        resolved.BorderOuter = If(surface.BorderOuter.Alpha = 0, ColorMath.WithAlpha(Values.Color.Core.Ink, 52.0F), surface.BorderOuter)
        resolved.BorderInner = If(surface.BorderInner.Alpha = 0, ColorMath.WithAlpha(SKColors.White, 36.0F), surface.BorderInner)
        ' Sheen, inner shade and noise are fixed here rather than read from the theme. The accent
        ' is switched off with a transparent tint and zero stops.
        resolved.Sheen = SKColors.White.WithAlpha(28)
        resolved.InnerShade = ColorMath.WithAlpha(SKColors.Black, 18.0F)
        resolved.NoiseTint = SKColors.White.WithAlpha(10)
        resolved.ColdTint = surface.BackgroundColdTint
        resolved.AccentTint = SKColors.Transparent
        resolved.AccentTopT = 0.0F
        resolved.AccentMidT = 0.0F
        resolved.AccentBotT = 0.0F
        Return resolved
    End Function

    ''' <summary>
    ''' Returns False only when the context or its cards theme is missing, which sends Resolve on to
    ''' the foundation theme. Every palette field is copied one for one, so nothing on this path is
    ''' substituted or clamped.
    ''' </summary>
    Private Shared Function TryGetAppPalette(ctx As DRAVOLIOThemeContext,
                                             visualStyle As DRAVOLIOCardVisualStyle,
                                             ByRef outPal As DRAVOLIOCardSurfaceVisualPalette) As Boolean
        If ctx Is Nothing Then Return False
        Dim cardsTheme As IMASCardsTheme = ctx.CardsTheme
        If cardsTheme Is Nothing Then Return False

        Dim visuals As DRAVOLIOCardsVisualSet = cardsTheme.Visuals
        ' Only the Secondary style picks the secondary palette; every other style value uses the
        ' default palette.
        Dim src As CardVisualPalette = If(visualStyle = DRAVOLIOCardVisualStyle.Secondary,
                                          visuals.SecondaryPalette,
                                          visuals.DefaultPalette)

        outPal = New DRAVOLIOCardSurfaceVisualPalette With {
            .SurfaceTop = src.SurfaceTop,
            .SurfaceMid = src.SurfaceMid,
            .SurfaceBot = src.SurfaceBot,
            .Sheen = src.Sheen,
            .InnerShade = src.InnerShade,
            .NoiseTint = src.NoiseTint,
            .BorderOuter = src.BorderOuter,
            .BorderInner = src.BorderInner,
            .ColdTint = src.ColdTint,
            .AccentTint = src.AccentTint,
            .AccentTopT = src.AccentTopT,
            .AccentMidT = src.AccentMidT,
            .AccentBotT = src.AccentBotT
        }
        Return True
    End Function
End Class
End Namespace
