' Draws one line of text inside a rectangle with SkiaSharp. The text is ellipsis-fitted to the
' width, aligned horizontally, centred vertically on a computed baseline and pixel-snapped. Two
' public overloads, one taking a theme context and one taking typography directly, both funnel
' into one core routine. The core draws the optional emboss pair first, then the optional drop
' shadow, and then the main text, so later passes paint over earlier ones. Each pass asks the
' typography for a shared paint by style and colour. A separate helper chooses the text colour for
' input-like controls.
Imports Privarex.UI.General
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Values
    Friend NotInheritable Class TypographyTextPrimitives
        Private Sub New()
        End Sub

        Friend Shared Sub DrawSingleLineText(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        text As String,
            bounds As SKRect,
            dpi As Single,
            style As DRAVOLIOTypography.DRAVOLIOTextStyle,
            color As SKColor,
            Optional align As TextAlign = TextAlign.Left,
            Optional drawShadow As Boolean = False,
            Optional shadowColor As SKColor = Nothing,
            Optional shadowDyDip As Single = 0.6F,
            Optional shadowAlpha As Byte = 18,
            Optional embossAlpha As Byte = 0,
            Optional embossDyDip As Single = 0.75F,
            Optional embossHighlight As SKColor = Nothing,
            Optional embossShadow As SKColor = Nothing)
            ' A missing context or a context without typography draws nothing and raises no error.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return
            DrawSingleLineTextCore(canvas, ctx.Typography, text, bounds, dpi, style, color, align, drawShadow, shadowColor, shadowDyDip, shadowAlpha, embossAlpha, embossDyDip, embossHighlight, embossShadow)
        End Sub

        Friend Shared Sub DrawSingleLineText(
            canvas As SKCanvas,
            typography As DRAVOLIOTypography,
            text As String,
            bounds As SKRect,
            dpi As Single,
            style As DRAVOLIOTypography.DRAVOLIOTextStyle,
            color As SKColor,
            Optional align As TextAlign = TextAlign.Left,
            Optional drawShadow As Boolean = False,
            Optional shadowColor As SKColor = Nothing,
            Optional shadowDyDip As Single = 0.6F,
            Optional shadowAlpha As Byte = 18,
            Optional embossAlpha As Byte = 0,
            Optional embossDyDip As Single = 0.75F,
            Optional embossHighlight As SKColor = Nothing,
            Optional embossShadow As SKColor = Nothing)
            DrawSingleLineTextCore(canvas, typography, text, bounds, dpi, style, color, align, drawShadow, shadowColor, shadowDyDip, shadowAlpha, embossAlpha, embossDyDip, embossHighlight, embossShadow)
        End Sub

        Private Shared Sub DrawSingleLineTextCore(
           canvas As SKCanvas,
           typography As DRAVOLIOTypography,
           text As String,
           bounds As SKRect,
           dpi As Single,
           style As DRAVOLIOTypography.DRAVOLIOTextStyle,
           color As SKColor,
           align As TextAlign,
           drawShadow As Boolean,
           shadowColor As SKColor,
           shadowDyDip As Single,
           shadowAlpha As Byte,
           embossAlpha As Byte,
           embossDyDip As Single,
           embossHighlight As SKColor,
           embossShadow As SKColor)
            If canvas Is Nothing OrElse typography Is Nothing Then Return
            ' Rectangles of 2 units or less in either dimension are skipped entirely.
            If bounds.Width <= 2 OrElse bounds.Height <= 2 Then Return

            ' A null text is treated as empty, and empty text draws nothing.
            Dim safeText As String = If(text, String.Empty)
            If safeText.Length = 0 Then Return

            ' The sanitised dpi later scales the emboss and shadow offsets from DIPs.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim paint = typography.GetSharedPaint(style, color)
            If paint Is Nothing Then Return

            ' Truncates with an ellipsis to the bounds width. If nothing fits, the method returns
            ' without drawing any pass.
            Dim fitted = DRAVOLIOTextCore.FitEllipsis(safeText, bounds.Width, paint)
            If fitted.Length = 0 Then Return

            ' Measures the fitted string, not the original, so alignment reflects the truncated
            ' width.
            Dim textWidth = DRAVOLIOShapedText.MeasureWidth(fitted, paint)
            ' For example, with bounds Left 10 and Right 110 and a textWidth of 40, Center gives
            ' 60 - 20 = 40 and Right gives 70, before snapping.
            Dim x = DRAVOLIOTextCrispRendering.SnapTextX(ResolveAlignedX(bounds, textWidth, align))
            Dim baselineY = DRAVOLIOTextCrispRendering.SnapBaseline(ResolveCenteredBaselineY(bounds, paint))

            ' Emboss is drawn first and the main text last, so the main glyphs cover the middle of
            ' the highlight/shadow pair.
            If embossAlpha > 0 Then
                DrawEmbossText(canvas, typography, fitted, x, baselineY, dpi, style, embossAlpha, embossDyDip, embossHighlight, embossShadow)
            End If

            If drawShadow AndAlso shadowAlpha > 0 Then
                DrawShadowText(canvas, typography, fitted, x, baselineY, dpi, style, shadowColor, shadowDyDip, shadowAlpha)
            End If

            DRAVOLIOShapedText.Draw(canvas, fitted, x, baselineY, paint)
        End Sub

        Private Shared Function ResolveAlignedX(
          bounds As SKRect,
          textWidth As Single,
          align As TextAlign) As Single
            Select Case align
                Case TextAlign.Center : Return bounds.MidX - textWidth / 2
                Case TextAlign.Right : Return bounds.Right - textWidth
                Case Else : Return bounds.Left
            End Select
        End Function

        Private Shared Function ResolveCenteredBaselineY(
          bounds As SKRect,
          paint As SKPaint) As Single
            Return DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint)
        End Function

        Private Shared Sub DrawEmbossText(
           canvas As SKCanvas,
           typography As DRAVOLIOTypography,
           fitted As String,
           x As Single,
           baselineY As Single,
           dpi As Single,
           style As DRAVOLIOTypography.DRAVOLIOTextStyle,
           embossAlpha As Byte,
           embossDyDip As Single,
           embossHighlight As SKColor,
           embossShadow As SKColor)
            If embossAlpha = 0 Then Return

            ' For example, an embossDyDip of 0.75 at dpi 2 gives 1.5. The highlight is drawn 1.5
            ' above the baseline and the shadow 1.5 below it, at the same x.
            Dim embossPx = embossDyDip * dpi

            ' An unset colour falls back to white or black, and the candidate's own alpha is
            ' always replaced by embossAlpha.
            Dim highlight = ResolveOptionalColor(embossHighlight, SKColors.White).WithAlpha(embossAlpha)
            Dim shadow = ResolveOptionalColor(embossShadow, SKColors.Black).WithAlpha(embossAlpha)

            Dim highlightPaint = typography.GetSharedPaint(style, highlight)
            If highlightPaint IsNot Nothing Then
                DRAVOLIOShapedText.Draw(canvas, fitted, x, baselineY - embossPx, highlightPaint)
            End If

            Dim shadowPaint = typography.GetSharedPaint(style, shadow)
            If shadowPaint IsNot Nothing Then
                DRAVOLIOShapedText.Draw(canvas, fitted, x, baselineY + embossPx, shadowPaint)
            End If
        End Sub

        Private Shared Sub DrawShadowText(
          canvas As SKCanvas,
          typography As DRAVOLIOTypography,
          fitted As String,
          x As Single,
          baselineY As Single,
          dpi As Single,
          style As DRAVOLIOTypography.DRAVOLIOTextStyle,
          shadowColor As SKColor,
          shadowDyDip As Single,
          shadowAlpha As Byte)
            If shadowAlpha = 0 Then Return

            ' An unset shadow colour becomes black, and its alpha is overridden by shadowAlpha.
            Dim color = ResolveOptionalColor(shadowColor, SKColors.Black).WithAlpha(shadowAlpha)
            Dim paint = typography.GetSharedPaint(style, color)
            If paint Is Nothing Then Return

            ' The shadow is offset only downwards by shadowDyDip scaled by dpi (0.6 DIP by
            ' default), with no horizontal shift.
            DRAVOLIOShapedText.Draw(canvas, fitted, x, baselineY + shadowDyDip * dpi, paint)
        End Sub

        Private Shared Function ResolveOptionalColor(
         candidate As SKColor,
         fallbackColor As SKColor) As SKColor
            Return If(IsUnsetColor(candidate), fallbackColor, candidate)
        End Function

        ''' <summary>
        ''' Optional SKColor parameters defaulting to Nothing arrive as this all-zero value. An
        ''' explicitly passed fully transparent black is therefore also treated as unset and
        ''' replaced by the fallback.
        ''' </summary>
        Private Shared Function IsUnsetColor(c As SKColor) As Boolean
            Return c.Alpha = 0 AndAlso c.Red = 0 AndAlso c.Green = 0 AndAlso c.Blue = 0
        End Function

        ''' <summary>
        ''' The disabled state wins over the placeholder state, which wins over normal. A null or
        ''' empty rawText selects the placeholder colour, and a missing theme yields black.
        ''' </summary>
        Friend Shared Function ResolveInputLikeTextColor(
            th As IMASInputTheme,
            isDisabled As Boolean,
            rawText As String) As SKColor
            If th Is Nothing Then Return SKColors.Black

            If isDisabled Then Return th.Text.Disabled
            If String.IsNullOrEmpty(rawText) Then Return th.Text.Placeholder

            Return th.Text.Normal
        End Function

        ''' <summary>
        ''' Any value other than Center or Right is aligned to the left edge by ResolveAlignedX.
        ''' </summary>
        Friend Enum TextAlign
            Left
            Center
            Right
        End Enum
    End Class
End Namespace
