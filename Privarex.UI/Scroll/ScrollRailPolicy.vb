Imports System
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Scroll
''' <summary>
''' Computes the vertical scroll rail and the content area beside it.
''' </summary>
Friend NotInheritable Class ScrollRailPolicy
    Friend Structure Metrics
        Friend HostRect As SKRect
        Friend ContentRect As SKRect
        Friend RailRect As SKRect
        Friend RailWidth As Single
        Friend GapPx As Single
        Friend ThicknessPx As Single
    End Structure

    Private Sub New()
    End Sub

    ' Splits the host rect into the vertical rail at the right edge, a gap,
    ' and the content area to the left of it.
    Friend Shared Function Build(ByVal hostRectPx As SKRect, ByVal dpi As Single) As Metrics
        Dim result As New Metrics With {
            .HostRect = hostRectPx,
            .ContentRect = hostRectPx,
            .RailRect = SKRect.Empty,
            .RailWidth = 0.0F,
            .GapPx = 0.0F,
            .ThicknessPx = 0.0F
        }

        ' Hosts narrower or shorter than 10 px get no rail, and the whole host stays content.
        If hostRectPx.IsEmpty OrElse hostRectPx.Width < 10F OrElse hostRectPx.Height < 10F Then Return result

        dpi = PixelSnap.SafeDpi(dpi)
        ' At dpi 1.5 the rail is 15 px and the gap 4.5 px, so content ends 19.5 px left of the
        ' host's right edge.
        Dim thicknessPx = 10.0F * dpi
        Dim gapPx = 3.0F * dpi
        thicknessPx = Math.Max(4.0F * dpi, thicknessPx)
        gapPx = Math.Max(0F, gapPx)

        Dim railRight = hostRectPx.Right - thicknessPx
        Dim contentRight = railRight - gapPx

        Dim railRect = PixelSnap.SnapRectHalf(New SKRect(railRight, hostRectPx.Top, hostRectPx.Right, hostRectPx.Bottom))
        Dim contentRect = PixelSnap.SnapRectHalf(New SKRect(hostRectPx.Left, hostRectPx.Top, contentRight, hostRectPx.Bottom))

        result.RailRect = railRect
        result.ContentRect = contentRect
        ' RailWidth and ThicknessPx keep the unsnapped value, so they can differ slightly from the
        ' snapped width of RailRect.
        result.RailWidth = thicknessPx
        result.GapPx = gapPx
        result.ThicknessPx = thicknessPx
        Return result
    End Function
End Class
End Namespace
