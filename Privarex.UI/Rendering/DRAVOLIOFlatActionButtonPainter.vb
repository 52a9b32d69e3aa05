' Draws a flat, rounded action button with a glyph and an optional label in one stateless pass.
' Draw snaps the rectangle and computes a DPI-scaled corner radius. It then asks ResolveState for
' the alpha-adjusted fill, stroke, icon and text colors, paints the optional shadow, the fill and
' an inset stroke, and ends in DrawGlyphAndLabel. DrawGlyphAndLabel picks either a compact
' glyph-only layout or a glyph-over-label layout. DrawGlyph maps each glyph kind to an outline
' icon, and the flip arrow is drawn by hand.
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Imports SkiaSharp

Namespace Rendering
''' <summary>
''' Shared members only; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class DRAVOLIOFlatActionButtonPainter
    Private Sub New()
    End Sub

    Friend Shared Sub Draw(
        ByVal canvas As SKCanvas,
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal palette As DRAVOLIOFlatActionButtonPalette,
        ByVal spec As DRAVOLIOFlatActionButtonSpec)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Rects 1 pixel or less in either direction are skipped before any DPI or snapping work.
        If spec.Rect.Width <= 1.0F OrElse spec.Rect.Height <= 1.0F Then Return

        Dim dpi As Single = PixelSnap.SafeDpi(spec.Dpi)
        Dim rect As SKRect = PixelSnap.SnapRectHalf(spec.Rect)
        ' The radius is the larger of 6 DIP and 18% of the height; at dpi 1.5 and height 40 that
        ' is max(9, 7.2) = 9.
        Dim radius As Single = Math.Max(6.0F * dpi, rect.Height * 0.18F)
        radius = PixelSnap.SafeRadius(radius)
        Dim state As DRAVOLIOFlatActionButtonResolvedState = ResolveState(palette, spec)

        ' The shadow is drawn only for enabled, unpressed buttons with a positive shadow alpha;
        ' both offsets are zero, so the shadow rect equals the button rect.
        If spec.Enabled AndAlso Not spec.IsPressed AndAlso state.ShadowAlpha > 0 Then
            Dim shadowRect As SKRect = New SKRect(rect.Left, rect.Top + (0.0F * dpi), rect.Right, rect.Bottom + (0.0F * dpi))
            DRAVOLIOShadowPainter.DrawFlatRoundRectShadow(canvas, shadowRect, radius, SKColors.Black.WithAlpha(state.ShadowAlpha))
        End If

        Using fillPaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = state.Fill}
            canvas.DrawRoundRect(rect, radius, radius, fillPaint)
        End Using

        ' The stroke is inset by half a DIP so it sits inside the fill edge. Its radius shrinks by
        ' the same amount but never below 1, and its width never drops below 0.8.
        Using strokePaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(0.8F, 1.0F * dpi), .Color = state.Stroke}
            canvas.DrawRoundRect(PixelSnap.InsetAll(rect, 0.5F * dpi), Math.Max(1.0F, radius - (0.5F * dpi)), Math.Max(1.0F, radius - (0.5F * dpi)), strokePaint)
        End Using

        DrawGlyphAndLabel(canvas, ctx, rect, spec, state.Icon, state.Text, dpi)
    End Sub

    ''' <summary>
    ''' Disabled wins over pressed, and pressed wins over hover. Emphasized only sets the resting
    ''' fill and stroke, and any of those three states replaces it. The alpha values equal those in
    ''' DRAVOLIOFlatActionButtonTokens, so edit both together.
    ''' </summary>
    Private Shared Function ResolveState(
        ByVal palette As DRAVOLIOFlatActionButtonPalette,
        ByVal spec As DRAVOLIOFlatActionButtonSpec) As DRAVOLIOFlatActionButtonResolvedState
        ' With Emphasized off, the resting state has a transparent fill and stroke, so only the
        ' glyph and label show.
        Dim fillAlpha As Byte = 0
        Dim strokeAlpha As Byte = 0
        Dim shadowAlpha As Byte = 0
        Dim icon As SKColor = palette.Icon.WithAlpha(224)
        Dim text As SKColor = palette.Text.WithAlpha(214)

        If spec.Emphasized Then
            fillAlpha = 52
            strokeAlpha = 54
        End If

        ' Each branch replaces every value, including any Emphasized alpha; for example, an
        ' emphasized hovered button gets fill 86 and stroke 92, not 52 and 54.
        If Not spec.Enabled Then
            fillAlpha = 0
            strokeAlpha = 0
            shadowAlpha = 0
            icon = palette.Icon.WithAlpha(92)
            text = palette.Text.WithAlpha(104)
        ElseIf spec.IsPressed Then
            fillAlpha = 116
            strokeAlpha = 112
            shadowAlpha = 0
            icon = palette.IconPressed.WithAlpha(224)
            text = palette.Text.WithAlpha(214)
        ElseIf spec.IsHover Then
            fillAlpha = 86
            strokeAlpha = 92
            shadowAlpha = 0
            icon = palette.IconHover.WithAlpha(224)
            text = palette.Text.WithAlpha(214)
        End If

        ' A fully transparent palette fill falls back to a fixed light color and is then blended
        ' 18% toward the surface fill; a transparent stroke falls back to the surface stroke. The
        ' state alphas are applied last.
        Dim fill As SKColor = palette.Fill
        If fill.Alpha = 0 Then fill = New SKColor(230, 240, 248, 255)
        fill = ColorMath.Mix(fill, palette.SurfaceFill, 0.18F)
        Dim stroke As SKColor = palette.Stroke
        If stroke.Alpha = 0 Then stroke = palette.SurfaceStroke

        Return New DRAVOLIOFlatActionButtonResolvedState With {
            .Fill = ColorMath.WithAlpha(fill, fillAlpha),
            .Stroke = ColorMath.WithAlpha(stroke, strokeAlpha),
            .Icon = icon,
            .Text = text,
            .ShadowAlpha = shadowAlpha
        }
    End Function

    Private Shared Sub DrawGlyphAndLabel(
        ByVal canvas As SKCanvas,
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal rect As SKRect,
        ByVal spec As DRAVOLIOFlatActionButtonSpec,
        ByVal iconColor As SKColor,
        ByVal textColor As SKColor,
        ByVal dpi As Single)
        ' Compact mode draws only the glyph, inset on all sides by at least 7 DIP or 24% of the
        ' height, and ignores the label.
        If spec.Compact Then
            Dim iconInset As Single = Math.Max(7.0F * dpi, rect.Height * 0.24F)
            Dim iconBounds = PixelSnap.InsetAll(rect, iconInset)
            DrawGlyph(canvas, iconBounds, dpi, spec.Glyph, iconColor)
            Return
        End If

        ' Each layout value in the spec replaces its default only when it is positive, so 0 or a
        ' negative value means the default is used.
        Dim iconTopInset As Single = If(spec.IconTopInsetDip > 0.0F, spec.IconTopInsetDip, 4.0F)
        Dim iconAreaRatio As Single = If(spec.IconAreaHeightRatio > 0.0F, spec.IconAreaHeightRatio, 0.54F)
        Dim iconSizeRatio As Single = If(spec.IconSizeRatio > 0.0F, spec.IconSizeRatio, 0.66F)
        Dim iconSizeMinDip As Single = If(spec.IconSizeMinDip > 0.0F, spec.IconSizeMinDip, 16.5F)
        Dim iconSizeMaxDip As Single = If(spec.IconSizeMaxDip > 0.0F, spec.IconSizeMaxDip, 27.0F)
        ' The icon area runs from the top inset down to iconAreaRatio of the height. The icon is a
        ' centered square sized by iconSizeRatio of the area's shorter side and clamped between
        ' the min and max DIP. Example at dpi 1 with a 100×80 rect: the area spans 4 to 43.2, so
        ' it is 39.2 tall; 39.2 × 0.66 ≈ 25.9, which lies within 16.5 to 27.
        Dim iconArea As New SKRect(rect.Left, rect.Top + (iconTopInset * dpi), rect.Right, rect.Top + (rect.Height * iconAreaRatio))
        Dim iconSize As Single = Math.Min(iconArea.Width, iconArea.Height) * iconSizeRatio
        iconSize = Math.Max(iconSizeMinDip * dpi, Math.Min(iconSizeMaxDip * dpi, iconSize))
        Dim iconRect As New SKRect(iconArea.MidX - (iconSize * 0.5F), iconArea.MidY - (iconSize * 0.5F), iconArea.MidX + (iconSize * 0.5F), iconArea.MidY + (iconSize * 0.5F))
        DrawGlyph(canvas, iconRect, dpi, spec.Glyph, iconColor)

        ' The label is skipped when null or empty; otherwise it fills the band from labelTopRatio
        ' of the height down to the bottom inset, with 4 DIP side margins, centered on one line.
        Dim label As String = If(spec.Label, String.Empty)
        If label.Length = 0 Then Return
        Dim labelTopRatio As Single = If(spec.LabelTopRatio > 0.0F, spec.LabelTopRatio, 0.58F)
        Dim labelBottomInsetDip As Single = If(spec.LabelBottomInsetDip > 0.0F, spec.LabelBottomInsetDip, 4.0F)
        Dim labelRect As New SKRect(rect.Left + (4.0F * dpi), rect.Top + (rect.Height * labelTopRatio), rect.Right - (4.0F * dpi), rect.Bottom - (labelBottomInsetDip * dpi))
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            label,
            labelRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
            textColor,
            TypographyTextPrimitives.TextAlign.Center,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            Nothing,
            Nothing)
    End Sub

    Private Shared Sub DrawGlyph(
        ByVal canvas As SKCanvas,
        ByVal iconRect As SKRect,
        ByVal dpi As Single,
        ByVal glyph As DRAVOLIOFlatActionButtonGlyphKind,
        ByVal color As SKColor)
        ' Glyph kinds map one-to-one to outline icons, except Fit, which uses Expand, and
        ' FlipHorizontal, which is drawn by hand; any other value draws nothing.
        Select Case glyph
            Case DRAVOLIOFlatActionButtonGlyphKind.ZoomIn
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.ZoomIn, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.ZoomOut
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.ZoomOut, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.Fit
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.Expand, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.RotateRight
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.RotateRight, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.Export
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.Export, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.ResetView
                DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, DRAVOLIOIconKind.ResetView, color, DRAVOLIOIconStyle.Outline, Nothing)
            Case DRAVOLIOFlatActionButtonGlyphKind.FlipHorizontal
                DrawFlipGlyph(canvas, iconRect, dpi, color)
        End Select
    End Sub

    Private Shared Sub DrawFlipGlyph(
        ByVal canvas As SKCanvas,
        ByVal iconRect As SKRect,
        ByVal dpi As Single,
        ByVal color As SKColor)
        ' Draws a vertical divider with one arrow pointing left and one pointing right; each shaft
        ' stops headSize short of the divider. The head size is at least 4 DIP or 14% of the
        ' width.
        If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return
        Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
        Dim strokeWidth As Single = Math.Max(1.2F, 1.4F * safeDpi)
        Dim midX As Single = iconRect.MidX
        Dim topY As Single = iconRect.Top + (iconRect.Height * 0.16F)
        Dim bottomY As Single = iconRect.Bottom - (iconRect.Height * 0.16F)
        Dim leftX As Single = iconRect.Left + (iconRect.Width * 0.12F)
        Dim rightX As Single = iconRect.Right - (iconRect.Width * 0.12F)
        Dim headSize As Single = Math.Max(4.0F * safeDpi, iconRect.Width * 0.14F)

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeWidth,
            .Color = color,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }
            canvas.DrawLine(midX, topY, midX, bottomY, stroke)
            canvas.DrawLine(leftX, iconRect.MidY, midX - headSize, iconRect.MidY, stroke)
            canvas.DrawLine(leftX + headSize, iconRect.MidY - headSize, leftX, iconRect.MidY, stroke)
            canvas.DrawLine(leftX + headSize, iconRect.MidY + headSize, leftX, iconRect.MidY, stroke)
            canvas.DrawLine(midX + headSize, iconRect.MidY, rightX, iconRect.MidY, stroke)
            canvas.DrawLine(rightX - headSize, iconRect.MidY - headSize, rightX, iconRect.MidY, stroke)
            canvas.DrawLine(rightX - headSize, iconRect.MidY + headSize, rightX, iconRect.MidY, stroke)
        End Using
    End Sub
End Class
End Namespace
