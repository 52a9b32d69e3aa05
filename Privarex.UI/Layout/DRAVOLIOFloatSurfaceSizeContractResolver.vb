Imports SkiaSharp
Imports Privarex.UI.Diagnostics

Namespace Layout

    ''' <summary>
    ''' Asks a float surface for its own size through IMASFloatSurfaceSizeContract and centres it
    ''' in the available area. Callers fall back to DRAVOLIOFloatSurfaceSizeResolver when this gives
    ''' SKRect.Empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeContractResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Empty when there is no surface, no usable area, no usable measured size, or the surface
        ''' throws while measuring.
        ''' </summary>
        Friend Shared Function TryResolveCenteredBoundsPixel(surface As IMASFloatSurfaceSizeContract,
                                                             context As DRAVOLIOSizeContext,
                                                             availableBoundsPx As SKRect,
                                                             dpi As Single,
                                                             intent As DRAVOLIOSize) As SKRect
            If surface Is Nothing OrElse context Is Nothing Then Return SKRect.Empty
            If availableBoundsPx.IsEmpty OrElse availableBoundsPx.Width <= 1.0F OrElse availableBoundsPx.Height <= 1.0F Then Return SKRect.Empty
            Dim safeDpi = Math.Max(0.01F, dpi)
            Dim result As DRAVOLIOSizeResult
            Try
                result = surface.MeasureFloatSurface(context, context.AvailableSize, DRAVOLIOSize.Normalize(intent))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFloatSurfaceSizeContractResolver.Measure")
                Return SKRect.Empty
            End Try
            If result Is Nothing OrElse Not result.HasUsableDesiredSize Then Return SKRect.Empty
            Return DRAVOLIOFloatSurfaceSizeResolver.CenterPixel(result.DesiredSize, availableBoundsPx, safeDpi)
        End Function

    End Class

End Namespace
