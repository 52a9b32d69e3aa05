Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Turns a material id and the theme's material profile into the six palette colours (top,
    ''' mid, bottom, accent, line, glow). Theme-bound materials start from the theme colours; the
    ''' warm-paper material keeps its own identity. Strength raises glow and line, hover and press
    ''' lift or sink the body, and opacity scales every alpha.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialThemeResolver

        ''' <summary>
        ''' The tints are built without an alpha argument, so they are opaque. Mix takes only their
        ''' channels, so the mixed colour keeps the theme colour's alpha.
        ''' </summary>
        Private Shared ReadOnly IceTint As New SKColor(226, 241, 255)
        ''' <summary>
        ''' The paper stops carry their own alpha and replace the theme stops outright. Warm paper
        ''' therefore looks the same under every theme until strength, visual state and opacity are
        ''' applied.
        ''' </summary>
        Private Shared ReadOnly PaperTop As New SKColor(255, 251, 240, 246)
        Private Shared ReadOnly PaperMid As New SKColor(249, 241, 223, 242)
        Private Shared ReadOnly PaperBottom As New SKColor(239, 225, 202, 240)
        Private Shared ReadOnly GraphiteTint As New SKColor(46, 54, 66)

        Private Sub New()
        End Sub

        Friend Shared Function Resolve(materialId As String, context As DRAVOLIOSurfaceMaterialContext) As DRAVOLIOSurfaceMaterialPalette
            ' Falls back to resolving a profile from the context's theme, or from Nothing when
            ' there is no context at all. The context constructor already fills SurfaceTheme, so
            ' this fallback mainly covers a missing context.
            Dim profile As DRAVOLIOSurfaceThemeProfile =
                If(context Is Nothing OrElse context.SurfaceTheme Is Nothing,
                   DRAVOLIOSurfaceThemeProfileResolver.Resolve(If(context Is Nothing, Nothing, context.ThemeContext)),
                   context.SurfaceTheme)
            Dim m As DRAVOLIOSurfaceMaterialThemeProfile = profile.Material

            Dim top As SKColor = m.Top
            Dim mid As SKColor = m.Mid
            Dim bottom As SKColor = m.Bottom
            Dim accent As SKColor = m.Accent
            Dim line As SKColor = m.Line
            Dim glow As SKColor = m.Glow

            ' The key is lower-cased after normalising so the Select Case literals match any
            ' casing. Unknown keys, and platform-default, fall through with the theme colours
            ' unchanged.
            Dim key As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialId).ToLowerInvariant()
            Select Case key
                Case "surface.material.crystal-ice"
                    top = Mix(top, IceTint, 0.38F)
                    mid = Mix(mid, IceTint, 0.3F)
                    bottom = Mix(Mix(bottom, IceTint, 0.2F), m.ColdTint, 0.12F)
                    accent = Mix(accent, m.ColdTint, 0.25F)
                    glow = New SKColor(255, 255, 255, CByte(Math.Max(CInt(glow.Alpha), 84)))
                Case "surface.material.frosted-glass", "surface.material.media-toolbar-glass"
                    ' Mixes 30% white into the top and caps its alpha at 228. A theme top with
                    ' alpha 255 becomes 228, while one with alpha 200 stays at 200.
                    top = Mix(top, SKColors.White, 0.3F).WithAlpha(Math.Min(top.Alpha, CByte(228)))
                    mid = Mix(mid, SKColors.White, 0.22F).WithAlpha(Math.Min(mid.Alpha, CByte(218)))
                    bottom = Mix(bottom, SKColors.White, 0.12F).WithAlpha(Math.Min(bottom.Alpha, CByte(210)))
                    glow = New SKColor(255, 255, 255, CByte(Math.Max(CInt(glow.Alpha), 72)))
                Case "surface.material.warm-paper.native"
                    top = PaperTop
                    mid = PaperMid
                    bottom = PaperBottom
                    line = New SKColor(140, 108, 64, 40)
                    glow = New SKColor(255, 253, 246, 60)
                Case "surface.material.media-shell"
                    top = Mix(top, accent, 0.04F)
                    mid = Mix(mid, accent, 0.06F)
                    bottom = Mix(bottom, SKColors.Black, 0.05F)
                Case "surface.material.media-footer-chrome"
                    ' The stops shift down by one: the new top comes from the old mid, and the new
                    ' mid from the old bottom. That only works because bottom is read here before
                    ' the next line overwrites it.
                    top = Mix(mid, SKColors.White, 0.08F)
                    mid = Mix(bottom, accent, 0.04F)
                    bottom = Mix(bottom, SKColors.Black, 0.08F)
                Case "surface.material.media-command-rail"
                    top = Mix(top, accent, 0.06F)
                    mid = Mix(mid, accent, 0.08F)
                    bottom = Mix(bottom, accent, 0.1F)
                    line = Mix(line, accent, 0.35F)
                Case "surface.material.menu-bar-flat"
                    ' All three stops become the mid colour and the glow is transparent, so a
                    ' gradient painter draws a flat fill with no glow.
                    top = mid
                    bottom = mid
                    glow = SKColors.Transparent
                Case "surface.material.graphite-chrome"
                    top = Mix(top, GraphiteTint, 0.16F)
                    mid = Mix(mid, GraphiteTint, 0.2F)
                    bottom = Mix(bottom, GraphiteTint, 0.26F)
                    line = Mix(line, GraphiteTint, 0.3F)
            End Select

            ' Without a context the level is 3. Level 3 gives strength 0.76, so glow alpha is
            ' scaled by 0.76 and line alpha by 0.7 + 0.228 = 0.928. Level 6 leaves both unchanged,
            ' and level 1 gives 0.6 for glow and 0.88 for line.
            Dim level As Integer = If(context Is Nothing, 3, context.SurfaceStrengthLevel)
            Dim strength As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(level, 0.6F, 1.0F)
            glow = DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(glow, strength)
            line = DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(line, 0.7F + (strength * 0.3F))

            ' State changes apply after strength scaling, so Focused's minimum line alpha of 96 is
            ' not reduced by strength. Only the opacity step below can still lower it.
            If context IsNot Nothing Then
                Select Case context.VisualState
                    Case DRAVOLIOSurfaceVisualState.Hovered
                        top = Mix(top, SKColors.White, 0.06F)
                        mid = Mix(mid, accent, 0.04F)
                    Case DRAVOLIOSurfaceVisualState.Pressed
                        mid = Mix(mid, SKColors.Black, 0.05F)
                        bottom = Mix(bottom, SKColors.Black, 0.06F)
                    Case DRAVOLIOSurfaceVisualState.Focused
                        ' The minimum is compared against the already strength-scaled line alpha,
                        ' so a line with alpha 40 ends at 96.
                        line = Mix(line, accent, 0.4F).WithAlpha(Math.Max(line.Alpha, CByte(96)))
                    Case DRAVOLIOSurfaceVisualState.Disabled
                        top = DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(top, 0.7F)
                        mid = DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(mid, 0.7F)
                        bottom = DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(bottom, 0.7F)
                End Select
            End If

            ' Opacity is applied last and scales every colour, including accent, which only
            ' crystal-ice otherwise changes. For example, opacity 0.5 turns a top alpha of 228
            ' into 114.
            Dim opacity As Single = If(context Is Nothing, 1.0F, context.Opacity)
            Return New DRAVOLIOSurfaceMaterialPalette(
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(top, opacity),
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(mid, opacity),
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(bottom, opacity),
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(accent, opacity),
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(line, opacity),
                DRAVOLIOSurfaceMaterialPaintUtils.ScaleAlpha(glow, opacity))
        End Function

        ''' <summary>Mixes the colour channels and keeps the alpha of <paramref name="a"/>.</summary>
        Private Shared Function Mix(a As SKColor, b As SKColor, t As Single) As SKColor
            ' Keeping the first colour's alpha means material mixes change only hue and
            ' brightness. Alpha changes happen separately, through WithAlpha and ScaleAlpha.
            Return DRAVOLIOSurfaceMaterialPaintUtils.Mix(a, b, t, a.Alpha)
        End Function

    End Class

End Namespace
