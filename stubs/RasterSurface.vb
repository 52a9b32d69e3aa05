' Stand-in helper shared by the SkiaSharp.Views.WindowsForms stand-ins (not served here): a raster
' back buffer of a control's client size that Skia draws into and GDI+ shows.
Imports System.Drawing.Imaging
Imports SkiaSharp

Namespace SkiaSharp.Views.Desktop

    Friend NotInheritable Class RasterSurface
        Implements IDisposable

        Private _bitmap As Bitmap
        Private _drawing As Boolean

        ''' <summary>The back buffer, made anew when the client size changes.</summary>
        Friend Function Ensure(width As Integer, height As Integer) As Bitmap
            width = Math.Max(1, width)
            height = Math.Max(1, height)
            If _bitmap Is Nothing OrElse _bitmap.Width <> width OrElse _bitmap.Height <> height Then
                If _bitmap IsNot Nothing Then _bitmap.Dispose()
                _bitmap = New Bitmap(width, height, PixelFormat.Format32bppPArgb)
            End If
            Return _bitmap
        End Function

        ''' <summary>Wraps the back buffer's pixels in an SKSurface for the call of draw.</summary>
        Friend Sub Draw(width As Integer, height As Integer, draw As Action(Of SKSurface, SKImageInfo))
            Dim bmp = Ensure(width, height)
            Dim data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppPArgb)
            _drawing = True
            Try
                Dim info As New SKImageInfo(bmp.Width, bmp.Height, SKColorType.Bgra8888, SKAlphaType.Premul)
                Using surface = SKSurface.Create(info, data.Scan0, data.Stride)
                    draw(surface, info)
                    surface.Canvas.Flush()
                End Using
            Finally
                _drawing = False
                bmp.UnlockBits(data)
                ' Disposed during the draw (the form closed in the paint callback).
                If _bitmap Is Nothing Then bmp.Dispose()
            End Try
        End Sub

        Friend Sub Present(g As Graphics)
            If _bitmap IsNot Nothing Then g.DrawImageUnscaled(_bitmap, 0, 0)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _bitmap IsNot Nothing AndAlso Not _drawing Then _bitmap.Dispose()
            _bitmap = Nothing
        End Sub
    End Class

End Namespace
