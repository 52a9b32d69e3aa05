' Shared helpers for drawing a single-line title. FitTitleText and ResolveTextIsRtl both normalize
' first, so callers may pass raw strings. Colors and the baseline come from the theme context when
' present, with fixed fallbacks otherwise.
Imports SkiaSharp
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Rendering
    Friend NotInheritable Class DRAVOLIOTitleTypographyPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitleText(value As String) As String
            ' Null becomes empty; line breaks and tabs become spaces, so the title always stays on
            ' one line.
            Dim text As String = (If(value, String.Empty)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
            If text.Length = 0 Then Return String.Empty

            ' Repeats until no double space remains, e.g. "a \r\n b" gives "a   b", then "a  b",
            ' then "a b".
            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text.Trim()
        End Function

        Friend Shared Function ResolveTitlePaint(ctx As DRAVOLIOThemeContext, textColor As SKColor) As SKPaint
            ' May return Nothing; FitTitleText then returns the normalized text without fitting.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Nothing

            Dim paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, textColor)
            If paint Is Nothing Then Return Nothing

            paint.IsAntialias = True
            paint.IsDither = True
            paint.SubpixelText = True
            paint.LcdRenderText = True
            Return paint
        End Function

        Friend Shared Function FitTitleText(value As String, availableWidthPx As Single, paint As SKPaint) As String
            Dim text As String = NormalizeTitleText(value)
            If text.Length = 0 Then Return String.Empty
            If paint Is Nothing Then Return text
            ' At one pixel or less, only the ellipsis is returned, whatever the text.
            If availableWidthPx <= 1.0F Then Return "…"

            Return DRAVOLIOTextCore.FitEllipsis(text, availableWidthPx, paint)
        End Function

        Friend Shared Function ResolveTextIsRtl(value As String) As Boolean
            Return DRAVOLIOShapedText.IsRtl(NormalizeTitleText(value))
        End Function


        Friend Shared Function ResolveTitleTextX(bounds As SKRect,
                                                 textWidthPx As Single,
                                                 leftInsetPx As Single,
                                                 rightInsetPx As Single,
                                                 isRtl As Boolean) As Single
            If isRtl Then
                ' Right-aligns the text inside the right inset, e.g. Right 200, inset 8, width 50
                ' gives x 142; negative insets and widths count as zero.
                Return bounds.Right - Math.Max(0.0F, rightInsetPx) - Math.Max(0.0F, textWidthPx)
            End If

            ' Left-to-right ignores the text width and starts at the left inset.
            Return bounds.Left + Math.Max(0.0F, leftInsetPx)
        End Function

        Friend Shared Sub ResolveTitleColors(ctx As DRAVOLIOThemeContext,
                                             ByRef textColor As SKColor,
                                             ByRef dividerColor As SKColor)
            ' These defaults stand when ctx is null or neither theme source applies.
            textColor = New SKColor(54, 67, 84)
            dividerColor = New SKColor(72, 112, 142, 110)

            If ctx Is Nothing Then Return

            Dim theme As IMASAppTheme = ctx.Theme
            ' The selector-item title theme takes precedence; TextColorTheme is used only without
            ' it, and its divider keeps the default's alpha of 110.
            If theme IsNot Nothing AndAlso DRAVOLIOAppThemeContracts.Families(theme).SelectorItem IsNot Nothing Then
                Dim title As DRAVOLIOSelectorItemTitleTheme = DRAVOLIOAppThemeContracts.Families(theme).SelectorItem.Title
                textColor = title.TextColor
                dividerColor = title.DividerColor
                Return
            End If

            If ctx.TextColorTheme IsNot Nothing Then
                textColor = ctx.TextColorTheme.PrimaryText
                dividerColor = ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, 110)
            End If
        End Sub

        Friend Shared Function ResolveBaselineY(ctx As DRAVOLIOThemeContext,
                                                bounds As SKRect,
                                                paint As SKPaint) As Single
            If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
                Return ctx.Typography.BaselineY(bounds, paint)
            End If

            If paint Is Nothing Then Return bounds.MidY

            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' Skia ascent is negative, so this centres the glyph box vertically: ascent -12 and
            ' descent 4 give a baseline at MidY + 4.
            Return bounds.MidY - ((metrics.Ascent + metrics.Descent) * 0.5F)
        End Function
    End Class
End Namespace
