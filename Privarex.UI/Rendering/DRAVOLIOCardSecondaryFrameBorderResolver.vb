' Builds the border spec for a card's secondary frame by choosing four colours (outer, inner,
' hairline, glow) and passing them with the requested strength to
' DRAVOLIOSurfaceFrameFactory.BuildBorder. Fixed white colours at low alpha are used unless the
' context supplies a theme whose foundation has a Surface. In that case each colour is derived
' from that surface's border or background tint, and the brand highlight is blended in when the
' foundation also has a Brand.
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOCardSecondaryFrameBorderResolver
        ''' <summary>
        ''' The private constructor leaves Resolve as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Resolve(ctx As DRAVOLIOThemeContext,
                                       Optional strength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6) As DRAVOLIOSurfaceFrameBorderSpec

            ' These are the fallbacks when ctx, its Theme or the foundation Surface is Nothing,
            ' with alphas 58, 32, 62 and 12 out of 255.
            Dim outer = New SKColor(255, 255, 255, 58)
            Dim inner = New SKColor(255, 255, 255, 32)
            Dim hairline = New SKColor(255, 255, 255, 62)
            Dim glow = New SKColor(255, 255, 255, 12)

            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing AndAlso DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface IsNot Nothing Then
                Dim s = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface

                ' BorderOuter stands in as the accent when the foundation has no Brand.
                Dim accent As SKColor = s.BorderOuter
                If DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand IsNot Nothing Then
                    accent = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandHighlight
                End If

                ' Each derived colour gets a fixed alpha (72, 42, 64, 22), so the theme decides
                ' hue while opacity stays set here.
                outer = ColorMath.WithAlpha(ColorMath.Mix(s.BorderOuter, accent, 0.1F), 72)
                inner = ColorMath.WithAlpha(ColorMath.Mix(s.BorderInner, SKColors.White, 0.34F), 42)
                hairline = ColorMath.WithAlpha(ColorMath.Mix(ColorMath.Mix(s.BorderInner, SKColors.White, 0.42F), accent, 0.08F), 64)
                glow = ColorMath.WithAlpha(ColorMath.Mix(s.BackgroundColdTint, accent, 0.16F), 22)
            End If

            Return DRAVOLIOSurfaceFrameFactory.BuildBorder(New DRAVOLIOSurfaceFrameBorderPalette() With {
            .OuterColor = outer,
            .InnerColor = inner,
            .HairlineColor = hairline,
            .GlowColor = glow
        }, strength)
        End Function

    End Class

End Namespace
