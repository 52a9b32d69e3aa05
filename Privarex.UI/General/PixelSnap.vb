' Numeric guards and pixel-grid helpers used by the radius and layout code. NaN, infinite or
' out-of-range inputs are replaced with fixed fallbacks instead of raising errors, and values and
' rects are rounded onto a half- or whole-pixel grid.
Imports SkiaSharp

Namespace General
Friend NotInheritable Class PixelSnap

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any DPI below 1, including 0.75, is raised to 1, so scaling by the result never shrinks a
    ''' value.
    ''' </summary>
    Friend Shared Function SafeDpi(dpi As Single) As Single
        If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F Then Return 1.0F
        If dpi < 1.0F Then Return 1.0F
        Return dpi
    End Function

    ''' <summary>
    ''' Example: 1.2549 becomes 1.25, and invalid input becomes 1.
    ''' </summary>
    Friend Shared Function NormalizeDpiScale(dpi As Single) As Single
        Return CSng(Math.Round(CDbl(SafeDpi(dpi)), 2))
    End Function

    Friend Shared Function ToPx(dip As Single, dpi As Single) As Single
        If Single.IsNaN(dip) OrElse Single.IsInfinity(dip) Then Return 0.0F

        Return dip * SafeDpi(dpi)
    End Function

    Friend Shared Function Clamp01(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F

        Return value
    End Function

    Friend Shared Function ClampByte(value As Integer) As Byte
        If value <= 0 Then Return CByte(0)
        If value >= 255 Then Return CByte(255)

        Return CByte(value)
    End Function

    Friend Shared Function Snap(v As Single, grid As Single) As Single
        Dim g As Single = grid
        ' A zero, negative or invalid grid falls back to half-pixel.
        If g <= 0.0F OrElse Single.IsNaN(g) OrElse Single.IsInfinity(g) Then g = 0.5F
        ' Math.Round on a Double rounds midpoints to even: 1.25 on the 0.5 grid is 2.5 steps,
        ' which rounds to 2 and gives 1.0, while 1.75 is 3.5 steps, which rounds to 4 and gives
        ' 2.0.
        Return CSng(Math.Round(v / g) * g)
    End Function

    Friend Shared Function SnapHalf(v As Single) As Single
        Return Snap(v, 0.5F)
    End Function

    Friend Shared Function Snap1(v As Single) As Single
        Return Snap(v, 1.0F)
    End Function

    Friend Shared Function SnapRect(r As SKRect, grid As Single) As SKRect
        Dim g As Single = grid
        If g <= 0.0F OrElse Single.IsNaN(g) OrElse Single.IsInfinity(g) Then g = 0.5F
        Return New SKRect(Snap(r.Left, g), Snap(r.Top, g), Snap(r.Right, g), Snap(r.Bottom, g))
    End Function

    Friend Shared Function SnapRectHalf(r As SKRect) As SKRect
        Return SnapRect(r, 0.5F)
    End Function

    Friend Shared Function SnapRect1(r As SKRect) As SKRect
        Return SnapRect(r, 1.0F)
    End Function

    ''' <summary>
    ''' SKRect is a structure, so the caller's rect is untouched; zero, negative or invalid insets
    ''' return it as it came.
    ''' </summary>
    Friend Shared Function InsetAll(r As SKRect, inset As Single) As SKRect
        If inset <= 0.0F OrElse Single.IsNaN(inset) OrElse Single.IsInfinity(inset) Then
            Return r
        End If

        r.Inflate(-inset, -inset)
        Return r
    End Function

    Friend Shared Function SquareInside(bounds As SKRect, sizePx As Single) As SKRect
        If Not HasArea(bounds) Then Return SKRect.Empty
        ' Sizes of 1 or less, like bounds of 1 or less, produce an empty rect.
        If Single.IsNaN(sizePx) OrElse Single.IsInfinity(sizePx) OrElse sizePx <= 1.0F Then Return SKRect.Empty

        ' Example: bounds 100x40 with size 64 give a 40x40 square centred on the bounds' midpoint.
        Dim s = Math.Min(sizePx, Math.Min(bounds.Width, bounds.Height))
        If s <= 1.0F Then Return SKRect.Empty

        Return New SKRect(bounds.MidX - s * 0.5F,
                      bounds.MidY - s * 0.5F,
                      bounds.MidX + s * 0.5F,
                      bounds.MidY + s * 0.5F)
    End Function

    Friend Shared Function PathInset(edgeInset As Single, strokeW As Single) As Single
        Dim w = strokeW
        If Single.IsNaN(w) OrElse Single.IsInfinity(w) OrElse w < 0.0F Then w = 0.0F

        Dim e = edgeInset
        If Single.IsNaN(e) OrElse Single.IsInfinity(e) OrElse e < 0.0F Then e = 0.0F

        ' Edge inset plus half the stroke width puts the stroke's outer edge at the inset: edge 1
        ' with stroke 2 gives 2.
        Return e + (w / 2.0F)
    End Function

    Friend Shared Function SafeRadius(r As Single) As Single
        If Single.IsNaN(r) OrElse Single.IsInfinity(r) OrElse r < 0.0F Then Return 0.0F

        Return r
    End Function

    ''' <summary>
    ''' Never negative: radius 4 minus inset 6 gives 0, and an invalid inset counts as 0.
    ''' </summary>
    Friend Shared Function RadiusMinus(rad As Single, inset As Single) As Single
        Dim r = SafeRadius(rad)
        Dim i = inset
        If Single.IsNaN(i) OrElse Single.IsInfinity(i) OrElse i < 0.0F Then i = 0.0F

        Return Math.Max(0.0F, r - i)
    End Function

    ''' <summary>
    ''' The comparison is strict, so under the default epsilon a 1x1 rect has no area.
    ''' </summary>
    Friend Shared Function HasArea(r As SKRect, Optional eps As Single = 1.0F) As Boolean
        Return r.Width > eps AndAlso r.Height > eps
    End Function

End Class
End Namespace
