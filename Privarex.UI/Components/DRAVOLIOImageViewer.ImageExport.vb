' Renders the current image into a new bitmap with the viewer's rotation and flips applied, but
' not its zoom or pan, and can encode that bitmap to a file. CreateTransformedBitmap builds the
' pixels. ExportTransformedImage raises ExportRequested, encodes through the visual policy's
' format and quality mapping, writes the file and raises ImageExported on success, reporting each
' failure as False.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports System.IO
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOImageViewer

        ''' <summary>
        ''' Returns a new bitmap that the caller must dispose, or Nothing when there is no image. A
        ''' quarter turn swaps the sides: a 400×300 image at 90° gives a 300×400 result, and the
        ''' 400×300 destination rect, centred at (150, 200) and turned, fills it exactly. Scale is
        ''' issued after RotateDegrees, so the flip acts in the image's own axes, the same way
        ''' DrawImage shows it on screen.
        ''' </summary>
        Public Function CreateTransformedBitmap() As SKBitmap
            If Not HasImage Then Return Nothing

            Dim swap As Boolean = (_rotationDegrees Mod 180) <> 0
            Dim outW As Integer = If(swap, _bitmap.Height, _bitmap.Width)
            Dim outH As Integer = If(swap, _bitmap.Width, _bitmap.Height)
            If outW <= 0 OrElse outH <= 0 Then Return Nothing

            ' The third argument marks the bitmap as not opaque, so the transparent clear survives
            ' in any uncovered area.
            Dim result As New SKBitmap(outW, outH, False)
            Using canvas As New SKCanvas(result)
                canvas.Clear(SKColors.Transparent)
                canvas.Translate(outW / 2.0F, outH / 2.0F)
                canvas.RotateDegrees(_rotationDegrees)
                canvas.Scale(If(_flippedHorizontal, -1.0F, 1.0F), If(_flippedVertical, -1.0F, 1.0F))
                Using paint As New SKPaint() With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
                    Dim dest As New SKRect(-_bitmap.Width / 2.0F, -_bitmap.Height / 2.0F, _bitmap.Width / 2.0F, _bitmap.Height / 2.0F)
                    canvas.DrawBitmap(_bitmap, dest, paint)
                End Using
            End Using
            Return result
        End Function

        Public Function ExportTransformedImage(filePath As String,
                                               Optional format As DRAVOLIOImageExportFormat = DRAVOLIOImageExportFormat.Png,
                                               Optional quality As Integer = 100) As Boolean
            ' This is checked before ExportRequested is raised, so a blank path or an empty viewer
            ' raises no events.
            If String.IsNullOrWhiteSpace(filePath) OrElse Not HasImage Then Return False
            RaiseExportRequestedSafe()
            Try
                Using bmp As SKBitmap = CreateTransformedBitmap()
                    If bmp Is Nothing Then Return False
                    Using img As SKImage = SKImage.FromBitmap(bmp)
                        If img Is Nothing Then Return False
                        Using data As SKData = img.Encode(DRAVOLIOImageViewerVisualPolicy.MapExportFormat(format), DRAVOLIOImageViewerVisualPolicy.NormalizeExportQuality(quality))
                            If data Is Nothing Then Return False
                            ' FileMode.Create overwrites an existing file, and FileShare.None
                            ' holds the file exclusively until the Using block closes it.
                            Using stream As FileStream = File.Open(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                                data.SaveTo(stream)
                            End Using
                        End Using
                    End Using
                End Using
                RaiseImageExportedSafe()
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "DRAVOLIOImageViewer.ExportTransformedImage")
                Return False
            End Try
        End Function

    End Class
End Namespace
