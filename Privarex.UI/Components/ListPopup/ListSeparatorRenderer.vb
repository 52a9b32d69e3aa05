' Draws hairline separators between consecutive visible rows of a list popup in the list theme's
' hairline colour. The caller supplies the first visible index, the number of rows, the top of the
' first row and a fixed row height. The loop moves down one row height per step and places each
' line at a row's bottom edge. A caller callback marks rows as active, and any boundary touching
' an active row is drawn fainter.
Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Components.ListPopup

    Friend NotInheritable Class ListSeparatorRenderer
        Private Sub New()
        End Sub

        ''' <summary>
        ''' No line follows the last item, so a single-item list draws nothing. An exception from
        ''' isBoundaryActive is swallowed and that row is treated as inactive, so a failing callback
        ''' never stops the pass.
        ''' </summary>
        Friend Shared Sub DrawBoundaries(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, contentRect As SKRect, startIndex As Integer, rowsToDraw As Integer, startY As Single, rowH As Single, totalItems As Integer, dpi As Single, isBoundaryActive As Func(Of Integer, [Boolean]))
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Exit Sub
            If rowsToDraw <= 0 OrElse totalItems <= 0 Then Exit Sub

            dpi = General.PixelSnap.SafeDpi(dpi)
            rowH = Math.Max(1.0F, rowH)

            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing Then Exit Sub
            Dim fam = DRAVOLIOAppThemeContracts.Families(theme)

            Dim t As IMASListTheme = fam.List
            If t Is Nothing Then Exit Sub

            Dim sepColor As SKColor = t.Surface.BorderHairline
            If sepColor.Alpha <= 0 Then Exit Sub

            ' Line width and side insets scale with dpi. At dpi 1.5 the stroke is 1.5 px and each
            ' inset is 12 px, before half-pixel snapping.
            Dim sepWidth As Single = Math.Max(1.0F, (1.0F * dpi))

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Butt,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeWidth = sepWidth,
                .Shader = Nothing,
                .BlendMode = SKBlendMode.SrcOver
            }
                Dim insetL As Single = Math.Max(8.0F * dpi, (8.0F * dpi) * 0.9F)
                Dim insetR As Single = Math.Max(8.0F * dpi, (8.0F * dpi) * 0.9F)

                ' Snapping to half pixels keeps a 1 px line on a single pixel row. If the insets
                ' meet or cross, nothing is drawn.
                Dim x0 As Single = General.PixelSnap.SnapHalf(contentRect.Left + insetL)
                Dim x1 As Single = General.PixelSnap.SnapHalf(contentRect.Right - insetR)
                If x1 <= x0 Then Exit Sub

                Dim topY As Single = startY
                For r As Integer = 0 To rowsToDraw - 1
                    Dim idx As Integer = startIndex + r
                    If idx < 0 Then Exit For
                    If idx >= totalItems Then Exit For
                    If idx >= totalItems - 1 Then Exit For
                    Dim nextIndex As Integer = idx + 1

                    Dim currentActive As Boolean = False
                    Dim nextActive As Boolean = False

                    Try
                        currentActive = (isBoundaryActive IsNot Nothing AndAlso isBoundaryActive(idx))
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                        currentActive = False
                    End Try

                    Try
                        nextActive = (isBoundaryActive IsNot Nothing AndAlso isBoundaryActive(nextIndex))
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                        nextActive = False
                    End Try

                    Dim separatorAlpha As Byte = ResolveSeparatorAlpha(sepColor.Alpha, currentActive, nextActive)
                    If separatorAlpha > 0 Then
                        Dim separatorColor As SKColor = ResolveSeparatorColor(sepColor, theme, currentActive, nextActive)
                        paint.Color = separatorColor.WithAlpha(separatorAlpha)

                        ' The line sits at the current row's bottom edge, which is startY + (r +
                        ' 1) × rowH, then snapped.
                        Dim yLine As Single = General.PixelSnap.SnapHalf(topY + rowH)
                        canvas.DrawLine(x0, yLine, x1, yLine, paint)
                    End If
                    topY += rowH
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Scales the theme alpha to 18 percent normally and 12 percent next to an active row. For
        ''' example, 200 becomes 36 or 24.
        ''' </summary>
        Private Shared Function ResolveSeparatorAlpha(baseAlpha As Byte, currentActive As Boolean, nextActive As Boolean) As Byte
            Dim a As Integer = baseAlpha
            If currentActive OrElse nextActive Then
                a = CInt(a * 0.12F)
            Else
                a = CInt(a * 0.18F)
            End If
            a = Math.Max(0, Math.Min(255, a))
            Return CByte(a)
        End Function

        ''' <summary>
        ''' Returns the hairline colour unchanged. The theme and the active flags do not alter it.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(baseColor As SKColor, appTheme As IMASAppTheme, currentActive As Boolean, nextActive As Boolean) As SKColor

            Return baseColor
        End Function

    End Class

End Namespace
