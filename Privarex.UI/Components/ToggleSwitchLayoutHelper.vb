' Computes the pixel rectangles of a toggle switch without drawing anything. BuildLayout is the
' only entry point. It places a fixed-size track at the left edge of the bounds, centred
' vertically. A round thumb sits inside the track and slides between its off and on positions
' according to a 0 to 1 progress. An optional label area follows to the right, and the
' input-sensitive region spans both. Every size is scaled by the theme context's DPI, or 1 when
' there is no context. Label width comes from the typography body paint, or from a per-character
' estimate when that paint is unavailable.
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.TextRendering
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components
''' <summary>
''' Layout computation for toggle visuals. Keeps geometry deterministic and separate from drawing.
''' </summary>
Friend NotInheritable Class ToggleSwitchLayoutHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' All rectangles are in device pixels. Host echoes the input bounds, and the other rectangles
    ''' stay Empty when those bounds have no area.
    ''' </summary>
    Friend Structure LayoutInfo
        Friend Host As SKRect
        Friend TrackRect As SKRect
        Friend ThumbRect As SKRect
        Friend TextRect As SKRect

        Friend InteractiveRect As SKRect
    End Structure

    ''' <summary>
    ''' A selectionProgress below zero, which is the default of -1, means the thumb position follows
    ''' isChecked. At DPI 1 with bounds (0,0,200,40), the unsnapped track is (0,10,36,30). The thumb
    ''' is 16 px, with an off left of 2 and an on left of 18.
    ''' </summary>
    Friend Shared Function BuildLayout(ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect, ByVal text As String, ByVal isPressed As Boolean, ByVal isChecked As Boolean, Optional ByVal selectionProgress As Single = -1.0F) As LayoutInfo
        Dim dpi As Single = ResolveDpi(ctx)

        Dim info As New LayoutInfo With {
            .Host = boundsPx,
            .TrackRect = SKRect.Empty,
            .ThumbRect = SKRect.Empty,
            .TextRect = SKRect.Empty,
            .InteractiveRect = SKRect.Empty
        }

        ' Zero or negative width or height returns the info with only Host filled in.
        If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return info

        Dim trackW As Single = 36.0F * dpi
        Dim trackH As Single = 20.0F * dpi
        Dim textGap As Single = 8.0F * dpi
        Dim interactiveGap As Single = 4.0F * dpi
        ' The padding after the label for the input region is never smaller than interactiveGap.
        Dim textInteractivePadding As Single = Math.Max(6.0F * dpi, interactiveGap)

        Dim trackRect As SKRect = New SKRect(boundsPx.Left, boundsPx.MidY - (trackH * 0.5F), boundsPx.Left + trackW, boundsPx.MidY + (trackH * 0.5F))
        trackRect = PixelSnap.SnapRectHalf(trackRect)


        ' When pressed, the inset grows by half a DPI unit on each side, so the thumb shrinks by
        ' one DPI unit.
        Dim insetPadding As Single = 2.0F * dpi
        If isPressed Then
            insetPadding += 0.5F * dpi
        End If

        ' The 2-pixel floor keeps the thumb visible even when the track is smaller than its
        ' insets.
        Dim thumbSize As Single = Math.Max(2.0F, trackRect.Height - (insetPadding * 2.0F))
        Dim thumbTop As Single = trackRect.MidY - (thumbSize * 0.5F)

        Dim thumbLeftOff As Single = trackRect.Left + insetPadding
        Dim thumbRightOn As Single = trackRect.Right - insetPadding - thumbSize

        Dim selectionProgressResolved As Single = ResolveSelectionProgress(isChecked, selectionProgress)
        ' Linear interpolation between the off and on positions; with off 2, on 18 and progress
        ' 0.5, the thumb left is 10.
        Dim thumbLeft As Single = thumbLeftOff + ((thumbRightOn - thumbLeftOff) * selectionProgressResolved)
        Dim thumbRect As SKRect = New SKRect(thumbLeft, thumbTop, thumbLeft + thumbSize, thumbTop + thumbSize)
        thumbRect = PixelSnap.SnapRectHalf(thumbRect)

        Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(text)
        Dim textLeft As Single = trackRect.Right + If(hasText, textGap, 0.0F)
        Dim textWidth As Single = If(hasText, MeasureTextWidthPx(ctx, text, dpi), 0.0F)
        ' With text, the right edge is clamped to the bounds. Without text, it equals the track's
        ' right edge, because no gap is added.
        Dim interactiveRight As Single = If(hasText,
                                           Math.Min(textLeft + textWidth + interactiveGap, boundsPx.Right),
                                           textLeft)
        ' Max keeps the label rectangle from having negative width when the bounds end before
        ' textLeft.
        Dim textRect As SKRect = New SKRect(textLeft, boundsPx.Top, Math.Max(textLeft, interactiveRight), boundsPx.Bottom)

        ' The input region extends past the label by the larger padding. It is then clamped so it
        ' lies within the bounds horizontally.
        Dim contentRight As Single = If(hasText,
                                       textLeft + textWidth + textInteractivePadding,
                                       trackRect.Right)
        contentRight = Math.Min(Math.Max(boundsPx.Left, contentRight), boundsPx.Right)

        Dim interactiveRect As SKRect = New SKRect(boundsPx.Left, boundsPx.Top, contentRight, boundsPx.Bottom)

        info.TrackRect = trackRect
        info.ThumbRect = thumbRect
        info.TextRect = textRect

        info.InteractiveRect = interactiveRect
        Return info
    End Function

    ''' <summary>
    ''' NaN, infinity and negative values fall back to the checked state; anything else is clamped
    ''' into 0 to 1. For example, 1.4 gives 1, and -1 with isChecked gives 1.
    ''' </summary>
    Private Shared Function ResolveSelectionProgress(ByVal isChecked As Boolean, ByVal selectionProgress As Single) As Single
        If Single.IsNaN(selectionProgress) OrElse Single.IsInfinity(selectionProgress) OrElse selectionProgress < 0.0F Then
            Return If(isChecked, 1.0F, 0.0F)
        End If

        If selectionProgress <= 0.0F Then Return 0.0F
        If selectionProgress >= 1.0F Then Return 1.0F
        Return selectionProgress
    End Function

    ''' <summary>
    ''' Measures with the theme's Body text style; the paint colour does not matter for width. A
    ''' missing context, typography or paint falls through to an estimate of 7 px per character
    ''' times DPI, so 5 characters at DPI 1.5 give 52.5.
    ''' </summary>
    Private Shared Function MeasureTextWidthPx(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String, ByVal dpi As Single) As Single
        If String.IsNullOrEmpty(text) Then Return 0.0F

        If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
            Using p As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                If p IsNot Nothing Then
                    PrepareMeasurementPaint(p)
                    Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, p))
                End If
            End Using
        End If

        Return text.Length * 7.0F * dpi
    End Function

    Private Shared Sub PrepareMeasurementPaint(ByVal paint As SKPaint)
        If paint Is Nothing Then Return
        paint.IsAntialias = True
        paint.IsDither = True
    End Sub

    ''' <summary>
    ''' A missing context yields 1; otherwise the context DPI goes through PixelSnap.SafeDpi.
    ''' </summary>
    Private Shared Function ResolveDpi(ByVal ctx As DRAVOLIOThemeContext) As Single
        If ctx Is Nothing Then Return 1.0F
        Return PixelSnap.SafeDpi(ctx.Dpi)
    End Function
End Class
End Namespace
