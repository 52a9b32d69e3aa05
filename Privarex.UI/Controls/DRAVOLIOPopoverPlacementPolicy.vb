' Computes where a popover goes on screen: it cleans up the anchor rectangle, estimates the
' callout size from the amount of text, picks a side that fits and clamps the result into the
' viewport. ResolveEffectivePlacement decides the side, and ResolveBoundsPx turns anchor, size,
' gap and side into a half-pixel-snapped rectangle. Everything is in device pixels, and all
' members are shared and stateless. A few constant flag helpers sit alongside them.
Option Strict On

Namespace Controls

''' <summary>
''' The private constructor means the class is used only through its shared members.
''' </summary>
Friend NotInheritable Class DRAVOLIOPopoverPlacementPolicy

    Private Sub New()
    End Sub

    Friend Shared Function NormalizePlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Return DRAVOLIOCalloutVisualPolicy.NormalizePlacement(value)
    End Function

    ''' <summary>
    ''' Non-finite left and top values fall back to the given point, and non-finite right and bottom
    ''' values fall back to the cleaned left and top. Inverted edges are then swapped, and each side
    ''' is widened to at least 1 px. For example, (50,40,30,40) becomes (30,40,50,41).
    ''' </summary>
    Friend Shared Function NormalizeAnchorPx(anchorPx As SkiaSharp.SKRect, fallbackPointPx As SkiaSharp.SKPoint) As SkiaSharp.SKRect
        Dim left As Single = SafeNumber(anchorPx.Left, fallbackPointPx.X)
        Dim top As Single = SafeNumber(anchorPx.Top, fallbackPointPx.Y)
        Dim right As Single = SafeNumber(anchorPx.Right, left)
        Dim bottom As Single = SafeNumber(anchorPx.Bottom, top)

        If right < left Then
            Dim temp As Single = left
            left = right
            right = temp
        End If

        If bottom < top Then
            Dim temp As Single = top
            top = bottom
            bottom = temp
        End If

        If right - left < 1.0F Then
            right = left + 1.0F
        End If

        If bottom - top < 1.0F Then
            bottom = top + 1.0F
        End If

        Return New SkiaSharp.SKRect(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Example: anchor (100,100,140,120), viewport (0,0,800,600), size 329×101, gap 8 and Auto.
    ''' This gives Bottom, because 120+8+101=229≤600. Then x=120−164.5=−44.5 and y=128, and x is
    ''' clamped to 8, which yields (8,128,337,229) before snapping.
    ''' </summary>
    Friend Shared Function ResolveBoundsPx(anchorPx As SkiaSharp.SKRect,
                                           availablePx As SkiaSharp.SKRect,
                                           sizePx As SkiaSharp.SKSize,
                                           gapPx As Single,
                                           preferredPlacement As DRAVOLIOCalloutPlacement) As SkiaSharp.SKRect
        Dim safeGap As Single = Math.Max(0.0F, gapPx)
        Dim safeWidth As Single = Math.Max(1.0F, sizePx.Width)
        Dim safeHeight As Single = Math.Max(1.0F, sizePx.Height)
        ' The anchor is normalized again here, so callers that pass raw rectangles still get
        ' finite coordinates and a non-zero size.
        Dim safeAnchorPx As SkiaSharp.SKRect = NormalizeAnchorPx(anchorPx, New SkiaSharp.SKPoint(availablePx.MidX, availablePx.MidY))
        Dim placement As DRAVOLIOCalloutPlacement = ResolveEffectivePlacement(safeAnchorPx, availablePx, New SkiaSharp.SKSize(safeWidth, safeHeight), safeGap, preferredPlacement)
        Dim x As Single
        Dim y As Single

        Select Case placement
            Case DRAVOLIOCalloutPlacement.Top
                x = safeAnchorPx.MidX - safeWidth / 2.0F
                y = safeAnchorPx.Top - safeGap - safeHeight
            Case DRAVOLIOCalloutPlacement.Left
                x = safeAnchorPx.Left - safeGap - safeWidth
                y = safeAnchorPx.MidY - safeHeight / 2.0F
            Case DRAVOLIOCalloutPlacement.Right
                x = safeAnchorPx.Right + safeGap
                y = safeAnchorPx.MidY - safeHeight / 2.0F
            Case Else
                x = safeAnchorPx.MidX - safeWidth / 2.0F
                y = safeAnchorPx.Bottom + safeGap
        End Select

        ' The clamp keeps a gap-sized margin from every viewport edge. When the popover is larger
        ' than the viewport minus those margins, it is pinned to the left or top margin.
        x = Clamp(x, availablePx.Left + safeGap, availablePx.Right - safeWidth - safeGap)
        y = Clamp(y, availablePx.Top + safeGap, availablePx.Bottom - safeHeight - safeGap)

        Return Privarex.UI.General.PixelSnap.SnapRectHalf(New SkiaSharp.SKRect(x, y, x + safeWidth, y + safeHeight))
    End Function

    ''' <summary>
    ''' A non-Auto preference wins if it fits. Otherwise the sides are tried in the order Bottom,
    ''' Top, Right, Left, and the first that fits is taken.
    ''' </summary>
    Friend Shared Function ResolveEffectivePlacement(anchorPx As SkiaSharp.SKRect,
                                                     availablePx As SkiaSharp.SKRect,
                                                     sizePx As SkiaSharp.SKSize,
                                                     gapPx As Single,
                                                     preferredPlacement As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Dim preferred As DRAVOLIOCalloutPlacement = NormalizePlacement(preferredPlacement)
        If preferred <> DRAVOLIOCalloutPlacement.Auto AndAlso HasRoom(anchorPx, availablePx, sizePx, gapPx, preferred) Then
            Return preferred
        End If

        If anchorPx.Bottom + gapPx + sizePx.Height <= availablePx.Bottom Then
            Return DRAVOLIOCalloutPlacement.Bottom
        End If

        If anchorPx.Top - gapPx - sizePx.Height >= availablePx.Top Then
            Return DRAVOLIOCalloutPlacement.Top
        End If

        If anchorPx.Right + gapPx + sizePx.Width <= availablePx.Right Then
            Return DRAVOLIOCalloutPlacement.Right
        End If

        If anchorPx.Left - gapPx - sizePx.Width >= availablePx.Left Then
            Return DRAVOLIOCalloutPlacement.Left
        End If

        ' When no side fits, a concrete preference is still honoured, and the clamp in
        ' ResolveBoundsPx pulls the popup back inside the viewport.
        If preferred <> DRAVOLIOCalloutPlacement.Auto Then
            Return preferred
        End If

        Return DRAVOLIOCalloutPlacement.Bottom
    End Function

    ''' <summary>
    ''' Example with a 5-character title, a 100-character body and a DPI scale of 1. The extra width
    ''' is (100−80)×0.45=9, so the width is 329. The body takes 2 lines and the title 1, so the
    ''' height is 13+21+5+48+14=101. Width always ends between 320 and 360 logical px, and height
    ''' between 77 and 170.
    ''' </summary>
    Friend Shared Function ResolveCalloutSizePx(title As String, body As String, dpi As Single) As SkiaSharp.SKSize
        Dim safeDpi As Single = Privarex.UI.General.PixelSnap.SafeDpi(dpi)
        Dim safeTitle As String = DRAVOLIOCalloutVisualPolicy.ResolveTitleText(title)
        Dim safeBody As String = DRAVOLIOCalloutVisualPolicy.ResolveBodyText(body)
        Dim titleLength As Integer = safeTitle.Length
        Dim bodyLength As Integer = safeBody.Length
        Dim extraWidth As Single = Math.Min(56.0F, CSng(Math.Max(0, bodyLength - 80)) * 0.45F)
        Dim widthLogicalPx As Single = Math.Min(360.0F, Math.Max(220.0F, 320.0F + extraWidth))
        Dim bodyLines As Integer = Math.Max(1, Math.Min(4, CInt(Math.Ceiling(Math.Max(1.0, bodyLength) / 84.0))))
        Dim titleLines As Integer = Math.Max(1, Math.Min(2, CInt(Math.Ceiling(Math.Max(1.0, titleLength) / 42.0))))
        Dim estimatedHeight As Single = 13.0F + titleLines * 21.0F + 5.0F + bodyLines * 24.0F + 14.0F
        Dim heightLogicalPx As Single = Math.Min(220.0F, Math.Max(72.0F, estimatedHeight))

        Return New SkiaSharp.SKSize(widthLogicalPx * safeDpi, heightLogicalPx * safeDpi)
    End Function

    ''' <summary>
    ''' These feed readiness checks: the keyboard one just echoes the Escape setting, and the others
    ''' are constants.
    ''' </summary>
    Friend Shared Function HasKeyboardDismissBoundary(closeOnEscape As Boolean) As Boolean
        Return closeOnEscape
    End Function

    Friend Shared Function HasFocusScopeBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasCollisionPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoParallelOverlayServiceRoute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Auto, and any value other than the four sides, never has room, which is why
    ''' ResolveEffectivePlacement checks for Auto separately.
    ''' </summary>
    Private Shared Function HasRoom(anchorPx As SkiaSharp.SKRect,
                                    availablePx As SkiaSharp.SKRect,
                                    sizePx As SkiaSharp.SKSize,
                                    gapPx As Single,
                                    placement As DRAVOLIOCalloutPlacement) As Boolean
        Select Case placement
            Case DRAVOLIOCalloutPlacement.Top
                Return anchorPx.Top - gapPx - sizePx.Height >= availablePx.Top
            Case DRAVOLIOCalloutPlacement.Bottom
                Return anchorPx.Bottom + gapPx + sizePx.Height <= availablePx.Bottom
            Case DRAVOLIOCalloutPlacement.Left
                Return anchorPx.Left - gapPx - sizePx.Width >= availablePx.Left
            Case DRAVOLIOCalloutPlacement.Right
                Return anchorPx.Right + gapPx + sizePx.Width <= availablePx.Right
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function SafeNumber(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return fallback
        Return value
    End Function

    ''' <summary>
    ''' The inverted-range check runs first, so an oversized popover gets the minimum edge instead
    ''' of an out-of-order result.
    ''' </summary>
    Private Shared Function Clamp(value As Single, minimum As Single, maximum As Single) As Single
        If maximum < minimum Then
            Return minimum
        End If

        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return minimum
        If value < minimum Then Return minimum
        If value > maximum Then Return maximum
        Return value
    End Function

End Class

End Namespace
