' Shared helpers for Skia viewport rectangles: a usability test, conversion between logical and
' pixel coordinates using a checked DPI scale, the surface viewport rectangle, and a growing
' bounding union. An empty rectangle serves as the neutral value throughout. Conversions turn it
' into SKRect.Empty, and Include treats an empty target as nothing gathered yet.
Imports SkiaSharp
Imports System.ComponentModel
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Namespace Host

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOSkiaViewportTools
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The comparisons are strict, so with the defaults a 1×1 rectangle is rejected; each side must
    ''' be larger than one unit.
    ''' </summary>
    Friend Shared Function IsUsable(bounds As SKRect,
                                    Optional minWidth As Single = 1.0F,
                                    Optional minHeight As Single = 1.0F) As Boolean
        If bounds.IsEmpty Then Return False
        If bounds.Width <= minWidth Then Return False
        If bounds.Height <= minHeight Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A missing context gives scale 1.0; otherwise the context DPI is checked by
    ''' PixelSnap.SafeDpi.
    ''' </summary>
    Friend Shared Function SafeDpi(context As DRAVOLIOThemeContext) As Single
        If context Is Nothing Then Return 1.0F
        Return PixelSnap.SafeDpi(context.Dpi)
    End Function

    Friend Shared Function SafeDpi(dpi As Single) As Single
        Return PixelSnap.SafeDpi(dpi)
    End Function

    ''' <summary>
    ''' Multiplies every edge by the checked DPI, so logical (10, 20, 110, 70) at 1.5 becomes (15,
    ''' 30, 165, 105). PxToLogical divides by the same scale, so the two undo each other apart from
    ''' float rounding.
    ''' </summary>
    Friend Shared Function LogicalToPx(boundsLogical As SKRect, dpi As Single) As SKRect
        If boundsLogical.IsEmpty Then Return SKRect.Empty
        Dim scale As Single = PixelSnap.SafeDpi(dpi)
        Return New SKRect(boundsLogical.Left * scale,
            boundsLogical.Top * scale,
            boundsLogical.Right * scale,
            boundsLogical.Bottom * scale)
    End Function

    Friend Shared Function PxToLogical(boundsPx As SKRect, dpi As Single) As SKRect
        If boundsPx.IsEmpty Then Return SKRect.Empty
        Dim scale As Single = PixelSnap.SafeDpi(dpi)
        Return New SKRect(boundsPx.Left / scale,
                          boundsPx.Top / scale,
                          boundsPx.Right / scale,
                          boundsPx.Bottom / scale)
    End Function

    ''' <summary>
    ''' The fallbackSizePx size is used whenever both its sides are positive; only otherwise is the
    ''' control's current Width and Height read.
    ''' </summary>
    Friend Shared Function SurfaceViewportPx(surface As Control,
                                             Optional fallbackSizePx As SKSizeI = Nothing,
                                             Optional topInsetPx As Single = 0.0F) As SKRect
        Dim wDevice As Single = 0.0F
        Dim hDevice As Single = 0.0F
        If fallbackSizePx.Width > 0 AndAlso fallbackSizePx.Height > 0 Then
            wDevice = fallbackSizePx.Width
            hDevice = fallbackSizePx.Height
        ElseIf surface IsNot Nothing AndAlso Not surface.IsDisposed Then
            wDevice = Math.Max(0, surface.Width)
            hDevice = Math.Max(0, surface.Height)
        End If

        ' A NaN, infinite or negative inset is treated as 0.
        Dim safeTopInset As Single = topInsetPx
        If Single.IsNaN(safeTopInset) OrElse
            Single.IsInfinity(safeTopInset) OrElse
            safeTopInset < 0.0F Then
            safeTopInset = 0.0F
        End If
        ' Returns empty when either side is 1 px or less, or when the inset takes the whole
        ' height. Height 600 with inset 32 gives (0, 32, width, 600).
        If wDevice <= 1.0F OrElse hDevice <= 1.0F OrElse safeTopInset >= hDevice Then
            Return SKRect.Empty
        End If
        Return New SKRect(0.0F, safeTopInset, wDevice, hDevice)
    End Function

    ''' <summary>
    ''' Grows target to cover source and returns whether source was used. A source that is empty, or
    ''' not larger than the minimums, leaves target unchanged. Target (0, 0, 10, 10) with source (5,
    ''' -5, 20, 8) becomes (0, -5, 20, 10).
    ''' </summary>
    Friend Shared Function Include(ByRef target As SKRect,
                                   source As SKRect,
                                   Optional minWidth As Single = 0.0F,
                                   Optional minHeight As Single = 0.0F) As Boolean
        If source.IsEmpty Then Return False
        If source.Width <= minWidth Then Return False
        If source.Height <= minHeight Then Return False

        If target.IsEmpty Then
            target = source
        Else
            target = New SKRect(Math.Min(target.Left, source.Left),
                                Math.Min(target.Top, source.Top),
                                Math.Max(target.Right, source.Right),
                                Math.Max(target.Bottom, source.Bottom))
        End If
        Return True
    End Function

    ''' <summary>
    ''' A null or empty array returns SKRect.Empty. Otherwise each rectangle goes through Include
    ''' with zero minimums, so empty ones add nothing.
    ''' </summary>
    Friend Shared Function UnionNonEmpty(ParamArray rects() As SKRect) As SKRect
        Dim unionBounds As SKRect = SKRect.Empty
        If rects Is Nothing OrElse rects.Length = 0 Then Return unionBounds

        For Each rect In rects
            Include(unionBounds, rect)
        Next
        Return unionBounds
    End Function

End Class
End Namespace
