' Computes pixel rectangles inside an input control's bounds: a text area that leaves room for a
' right icon, a left icon slot, a right accessory slot, and the content area. Each method first
' passes dpi through PixelSnap.SafeDpi and then multiplies the DIP amounts by it. The accessory
' and content rectangles are also pulled in by the interaction ring's path inset. The icon slot
' and the content area both start from the same 14 DIP left pad.
Option Explicit On
Option Strict On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.General

Namespace Layout

    ''' <summary>
    ''' Layout-system primitives for Size/Layout-era controls.
    ''' Shape Form/UI Kit controls should consume these instead of maintaining control-local layout rulebooks.
    ''' </summary>
    Friend NotInheritable Class InputLayoutPrimitives
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only the left edge moves in by the pad and only the right edge moves in by the icon
        ''' block and right pad, while top and bottom are kept. For example, with a base of 0 to
        ''' 200, dpi 1.5, an icon block of 24 and the default pads, left becomes 21 and right
        ''' becomes 200 − 36 − 0 = 164.
        ''' </summary>
        Friend Shared Function ComputeTextBoundsForRightIcon(rBase As SKRect,
                                                               dpi As Single,
                                                               iconBlockWidthDip As Single,
                                                               Optional leftPadDip As Single = -1.0F,
                                                               Optional rightPadDip As Single = 0.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            ' Any negative value stands for the default of 14 DIP, so an explicit 0 still means no
            ' left pad.
            If leftPadDip < 0.0F Then leftPadDip = 14.0F

            Dim leftPad As Single = leftPadDip * dpi
            Dim rightPad As Single = rightPadDip * dpi
            Dim iconBlock As Single = iconBlockWidthDip * dpi
            Return New SKRect(rBase.Left + leftPad, rBase.Top, rBase.Right - iconBlock - rightPad, rBase.Bottom)
        End Function

        ''' <summary>
        ''' The side is min(18·dpi, max(8·dpi, 0.55·height)), centered vertically on MidY. For
        ''' example, at dpi 1 a height of 40 gives max(8, 22) = 22, capped to 18, while a height of
        ''' 20 gives 11.
        ''' </summary>
        Friend Shared Function ComputeInputIconSlotRect(r As SKRect, dpi As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim leftPadPx As Single = 14.0F * dpi
            Dim iconSizePx As Single = 18.0F * dpi
            Dim iconSide As Single = Math.Max(8.0F * dpi, r.Height * 0.55F)
            Dim side As Single = Math.Min(iconSizePx, iconSide)
            Return New SKRect(r.Left + leftPadPx, r.MidY - side / 2.0F, r.Left + leftPadPx + side, r.MidY + side / 2.0F)
        End Function

        ''' <summary>
        ''' Returns Empty for a non-positive width, or for one under 1 px after scaling, for example
        ''' 0.5 DIP at dpi 1. Otherwise the slot sits flush right inside the ring inset.
        ''' </summary>
        Friend Shared Function ComputeInputRightAccessoryRect(r As SKRect, dpi As Single, reservedWidthDip As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            If reservedWidthDip <= 0.0F Then Return SKRect.Empty

            Dim ringInset As Single = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi).RingPathInsetPx
            Dim reservedPx As Single = reservedWidthDip * dpi
            If reservedPx <= 1.0F Then Return SKRect.Empty

            Return New SKRect(r.Right - ringInset - reservedPx, r.Top + ringInset, r.Right - ringInset, r.Bottom - ringInset)
        End Function

        ''' <summary>
        ''' With ring inset i, the left edge is r.Left + 14·dpi + i, plus 28·dpi when there is an
        ''' icon, and the right edge is r.Right − 14·dpi − i minus the reserved width. For example,
        ''' a width of 200 at dpi 1 with an icon and 40 reserved gives a left edge of 42 + i and a
        ''' right edge of 146 − i.
        ''' </summary>
        Friend Shared Function ComputeInputContentRect(r As SKRect, dpi As Single, hasIcon As Boolean, Optional rightReservedWidthDip As Single = 0.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim leftPadPx As Single = 14.0F * dpi
            Dim ringInset As Single = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi).RingPathInsetPx
            Dim contentLeft As Single = r.Left + leftPadPx + ringInset
            Dim contentRight As Single = r.Right - leftPadPx - ringInset

            If hasIcon Then contentLeft += 28.0F * dpi

            If rightReservedWidthDip > 0.0F Then
                contentRight -= rightReservedWidthDip * dpi
            End If

            Dim contentTop As Single = r.Top + ringInset
            Dim contentBottom As Single = r.Bottom - ringInset
            ' When the pads exceed the width, the rectangle collapses to zero width at contentLeft
            ' instead of being inverted.
            If contentRight < contentLeft Then contentRight = contentLeft
            Return New SKRect(contentLeft, contentTop, contentRight, contentBottom)
        End Function
    End Class

End Namespace
