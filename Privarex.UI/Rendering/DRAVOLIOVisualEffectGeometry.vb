' Resolves a snapped base rectangle for visual effects, handing back the dpi, interaction-ring
' metrics and rect through ByRef parameters.
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOVisualEffectGeometry

        Private Sub New()
        End Sub

        Friend Shared Function TryResolveBaseRect(
        r As SKRect,
        ByRef dpi As Single,
        ByRef m As DRAVOLIOSurfaceInteractionRing.Metrics,
        ByRef baseRect As SKRect) As Boolean

            dpi = PixelSnap.SafeDpi(dpi)
            m = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            baseRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, m)

            ' Returns False when the snapped rect is one pixel or less in either dimension.
            Return Not (baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F)
        End Function

    End Class

End Namespace
