' Turns the stage into a viewport rectangle, and the viewport into a content rectangle inset by
' fixed dpi-scaled margins plus a frame safe inset of at least one pixel. Any rectangle of one
' pixel or less in width or height collapses to Empty at each step.
Imports System.Math
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaViewportLayoutResolver

        Private Sub New()
        End Sub

        Friend Shared Function ResolveViewportRect(stage As SKRect, dpi As Single) As SKRect
            If stage.Width <= 1.0F OrElse stage.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            ' The gap is zero for every dpi, so the viewport equals the stage whenever the stage
            ' is larger than one pixel each way.
            Dim stageGapPx = Max(0.0F, 0.0F * dpi)
            Dim rawViewport As New SKRect(stage.Left + stageGapPx, stage.Top + stageGapPx, stage.Right - stageGapPx, stage.Bottom - stageGapPx)
            If rawViewport.Width <= 1.0F OrElse rawViewport.Height <= 1.0F Then Return SKRect.Empty
            Return rawViewport
        End Function

        ''' <summary>
        ''' The content is inset by 3 units on the sides and top and 7 on the bottom, with the frame
        ''' safe inset added to each side. With SafeDpi returning 2, the total is 8 on the sides and
        ''' top and 16 on the bottom.
        ''' </summary>
        Friend Shared Function ResolveContentRect(viewport As SKRect, dpi As Single) As SKRect
            If viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim sideInsetPx = 3.0F * dpi
            Dim topInsetPx = 3.0F * dpi
            Dim bottomInsetPx = 7.0F * dpi
            Dim safeInsetPx = ResolveFrameSafeInsetPx(dpi)
            Dim rawContent As New SKRect(
                viewport.Left + sideInsetPx + safeInsetPx,
                viewport.Top + topInsetPx + safeInsetPx,
                viewport.Right - sideInsetPx - safeInsetPx,
                viewport.Bottom - bottomInsetPx - safeInsetPx)
            If rawContent.Width <= 1.0F OrElse rawContent.Height <= 1.0F Then Return SKRect.Empty
            Return PixelSnap.SnapRect(rawContent, dpi)
        End Function

        ''' <summary>
        ''' The value is at least one pixel even when the scaled inset is NaN, infinite or below 1,
        ''' so the frame line is always cleared.
        ''' </summary>
        Friend Shared Function ResolveFrameSafeInsetPx(dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim rawInsetPx = 1.0F * dpi
            If Single.IsNaN(rawInsetPx) OrElse Single.IsInfinity(rawInsetPx) OrElse rawInsetPx < 0.0F Then
                rawInsetPx = 0.0F
            End If
            Return Max(1.0F, rawInsetPx)
        End Function

        Friend Shared Function ResolveFixedContentWindow(content As SKRect) As SKRect
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return SKRect.Empty
            Return content
        End Function

    End Class

End Namespace
