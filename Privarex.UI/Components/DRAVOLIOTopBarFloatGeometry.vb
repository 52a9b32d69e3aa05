Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Layout

Namespace Components

    ''' <summary>
    ''' Where top bar menus may float: the bar's width from its top edge down by the bar height plus
    ''' the tallest drop-down menu, widened by a small margin for shadows and pointer slop.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTopBarFloatGeometry

        Private Const InputMarginDip As Single = 8.0F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' SKRect.Empty for an empty or degenerate bar.
        ''' </summary>
        Friend Shared Function BuildInitialFloatRectPx(barRectPx As SKRect, dpi As Single) As SKRect
            If barRectPx.IsEmpty OrElse barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then Return SKRect.Empty
            Dim scale = Math.Max(0.01F, dpi)
            Dim menuHeightPx = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuMaxHeightDip * scale
            Return New SKRect(barRectPx.Left, barRectPx.Top, barRectPx.Right, barRectPx.Bottom + menuHeightPx)
        End Function

        Friend Shared Function BuildInputBoundsRectPx(floatRectPx As SKRect, dpi As Single) As SKRect
            If floatRectPx.IsEmpty Then Return SKRect.Empty
            Dim marginPx = InputMarginDip * Math.Max(0.01F, dpi)
            Return New SKRect(Math.Max(0.0F, floatRectPx.Left - marginPx),
                              Math.Max(0.0F, floatRectPx.Top - marginPx),
                              floatRectPx.Right + marginPx,
                              floatRectPx.Bottom + marginPx)
        End Function

    End Class

End Namespace
