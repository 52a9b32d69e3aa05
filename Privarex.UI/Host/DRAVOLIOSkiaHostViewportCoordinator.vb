Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace Host

    ''' <summary>
    ''' Converts between logical units and surface pixels with the host's current DPI scale and
    ''' gives the drawable viewport of the surface.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostViewportCoordinator

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _getDpi As Func(Of Single)

        Friend Sub New(sk As SKGLControl, getSurfaceSizePx As Func(Of SKSizeI), getDpi As Func(Of Single))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _sk = sk
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            _getDpi = If(getDpi, Function() 1.0F)
        End Sub

        ''' <summary>
        ''' The measured surface size wins over the control size; the top inset is given in
        ''' logical units and scaled to pixels.
        ''' </summary>
        Friend Function GetSurfaceViewportPx(topInsetLogical As Single) As SKRect
            Dim dpi = DRAVOLIOSkiaViewportTools.SafeDpi(_getDpi.Invoke())
            Return DRAVOLIOSkiaViewportTools.SurfaceViewportPx(_sk, _getSurfaceSizePx.Invoke(), topInsetLogical * dpi)
        End Function

        Friend Function LogicalToPx(boundsLogical As SKRect) As SKRect
            Return DRAVOLIOSkiaViewportTools.LogicalToPx(boundsLogical, _getDpi.Invoke())
        End Function

        Friend Function PxToLogical(boundsPx As SKRect) As SKRect
            Return DRAVOLIOSkiaViewportTools.PxToLogical(boundsPx, _getDpi.Invoke())
        End Function

        Friend Function PxToLogical(xPx As Integer, yPx As Integer) As SKPoint
            Dim scale = DRAVOLIOSkiaViewportTools.SafeDpi(_getDpi.Invoke())
            Return New SKPoint(xPx / scale, yPx / scale)
        End Function

    End Class

End Namespace
