' Builds the scroll bar theme recipe from the foundation's surface colors plus four fixed glow
' colors. Create derives channel, cap and thumb base colors by blending surface tones with white,
' black or the outer border. It then mixes thumb base and border tones with the glow colors to get
' the thumb's remaining four colors. A metrics part with two literal values completes the recipe.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureScrollThemeRecipeFactory
    ''' <summary>
    ''' Brand, neutral and text sub-themes are never read, so Surface is the only one checked.
    ''' </summary>
    Friend Shared Function Create(foundation As IMASThemeFoundation) As Scroll.Theming.ScrollThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' Channel and cap colors lighten surface tones by mixing them with white. The caps use
        ' higher weights (0.16, 0.1) than the channel fills (0.08, 0.06).
        Dim channelBaseMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceTop, SkiaSharp.SKColors.White, 0.08F)
        Dim channelGlowMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, SkiaSharp.SKColors.White, 0.06F)
        Dim channelBorderMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.35F)

        Dim channelTheme As New Scroll.Theming.DRAVOLIOScrollChannelTheme(
            channelBaseMain,
            channelGlowMain,
            channelBorderMain
        )

        Dim capMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceTop, SkiaSharp.SKColors.White, 0.16F)
        Dim capEnd As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceBot, SkiaSharp.SKColors.White, 0.1F)

        Dim capTheme As New Scroll.Theming.DRAVOLIOScrollCapTheme(
            capMain,
            capEnd
        )

        ' The thumb bases blend the mid and bottom surface with the outer border, and the thumb
        ' border is that outer border mixed with black at 0.2.
        Dim thumbBaseMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, surface.BorderOuter, 0.18F)
        Dim thumbBaseEnd As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceBot, surface.BorderOuter, 0.22F)
        Dim thumbBorderMain As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.BorderOuter, SkiaSharp.SKColors.Black, 0.2F)
        ' These four hex colors are fixed, so the thumb glows do not follow the foundation.
        Dim thumbGlowMain As SkiaSharp.SKColor = SkiaSharp.SKColor.Parse("#CFE2F6")
        Dim thumbGlowDarker As SkiaSharp.SKColor = SkiaSharp.SKColor.Parse("#7FA8D6")
        Dim thumbGlowTopHighlight As SkiaSharp.SKColor = SkiaSharp.SKColor.Parse("#A9CCEE")
        Dim thumbGlowBottomHighlight As SkiaSharp.SKColor = SkiaSharp.SKColor.Parse("#5F8FC4")

        ' The first three values are the unblended bases and border. In the last four, base main
        ' pairs with the main glow, the border with the darker glow, base end with the top
        ' highlight, and the border again with the bottom highlight.
        Dim thumbTheme As New Scroll.Theming.DRAVOLIOScrollThumbTheme(
            thumbBaseMain,
            thumbBaseEnd,
            thumbBorderMain,
            Values.ColorMath.Mix(thumbBaseMain, thumbGlowMain, 0.35F),
            Values.ColorMath.Mix(thumbBorderMain, thumbGlowDarker, 0.28F),
            Values.ColorMath.Mix(thumbBaseEnd, thumbGlowTopHighlight, 0.38F),
            Values.ColorMath.Mix(thumbBorderMain, thumbGlowBottomHighlight, 0.32F)
        )

        ' Two integer literals passed positionally; they do not depend on the foundation.
        Dim metricsTheme As New Scroll.Theming.DRAVOLIOScrollMetricsTheme(
            44,
            48
        )

        Return New Scroll.Theming.ScrollThemeRecipe(
            channelTheme,
            capTheme,
            thumbTheme,
            metricsTheme
        )
    End Function
End Class
End Namespace
