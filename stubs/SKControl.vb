' Stand-in for SkiaSharp.Views.Desktop.SKControl and SKPaintSurfaceEventArgs of
' SkiaSharp.Views.WindowsForms (not served here): on paint it draws through a raster SKSurface of
' the client size and shows the pixels on the control.
Imports SkiaSharp

Namespace SkiaSharp.Views.Desktop

    Public Class SKPaintSurfaceEventArgs
        Inherits EventArgs

        Public Sub New(surface As SKSurface, info As SKImageInfo)
            Me.Surface = surface
            Me.Info = info
        End Sub

        Public ReadOnly Property Surface As SKSurface
        Public ReadOnly Property Info As SKImageInfo
    End Class

    Public Class SKControl
        Inherits Control

        Private ReadOnly _buffer As New RasterSurface()

        Public Event PaintSurface As EventHandler(Of SKPaintSurfaceEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            _buffer.Draw(ClientSize.Width, ClientSize.Height,
                         Sub(surface, info)
                             ' This stub clears the back buffer to transparent before each
                             ' PaintSurface, so handlers never see the previous frame's pixels;
                             ' SkiaSharp's SKControl raises the event without clearing.
                             surface.Canvas.Clear(SKColors.Transparent)
                             OnPaintSurface(New SKPaintSurfaceEventArgs(surface, info))
                         End Sub)
            _buffer.Present(e.Graphics)
        End Sub

        Protected Overridable Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
            RaiseEvent PaintSurface(Me, e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _buffer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
