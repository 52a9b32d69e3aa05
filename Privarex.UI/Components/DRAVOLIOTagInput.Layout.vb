' Measures chip text in pixels and picks theme colors, falling back to fixed defaults when the
' theme context or one of its sub-themes is missing.
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTagInput
    Private Function MeasureTextWidthPx(ctx As DRAVOLIOThemeContext, text As String) As Single
        ' Without typography the width is estimated at 7 px per character, e.g. "hello" gives 35;
        ' the result is at least 1 even for empty or null text.
        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
        Dim paint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
        If paint Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
        Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
    End Function

    Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
            Return ctx.SurfaceTheme.SurfaceMid
        End If

        Return New SKColor(255, 255, 255)
    End Function

    Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText
        End If

        Return Color.Text.Primary
    End Function

    Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.MutedText
        End If

        Return SKColors.Gray
    End Function

    ''' <summary>
    ''' Accent order is brand primary, then the semantic info color, then DodgerBlue; the surface
    ''' border, chip fills, pending chip and selection capsule all derive from it.
    ''' </summary>
    Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return SKColors.DodgerBlue
    End Function
End Class
End Namespace
