Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Application

    ''' <summary>
    ''' Renders a layered form's scene into a premultiplied 32-bit bitmap and presents it with
    ''' UpdateLayeredWindow. The scene is drawn at supersampleScale and scaled down for smooth
    ''' edges, inside a transparent border of renderPadding pixels. Where the Win32 call is
    ''' missing, the bitmap becomes the form's background image instead.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayeredWindowPresenter

        ''' <summary>
        ''' ULW_ALPHA makes UpdateLayeredWindow blend with per-pixel alpha. AC_SRC_ALPHA declares
        ''' the source bitmap premultiplied per pixel.
        ''' </summary>
        Private Const ULW_ALPHA As Integer = 2
        Private Const AC_SRC_OVER As Byte = 0
        Private Const AC_SRC_ALPHA As Byte = 1

        ''' <summary>
        ''' Sequential layout matches the Win32 POINT structure; NativeSize likewise matches SIZE.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure NativePoint
            Friend X As Integer
            Friend Y As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure NativeSize
            Friend Width As Integer
            Friend Height As Integer
        End Structure

        ''' <summary>
        ''' Pack 1 keeps the four bytes contiguous, as BLENDFUNCTION requires.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)>
        Private Structure BlendFunction
            Friend BlendOp As Byte
            Friend BlendFlags As Byte
            Friend SourceConstantAlpha As Byte
            Friend AlphaFormat As Byte
        End Structure

        ''' <summary>
        ''' SetLastError lets PresentLayered read the failure code through
        ''' Marshal.GetLastWin32Error.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function UpdateLayeredWindow(hwnd As IntPtr, hdcDst As IntPtr, ByRef pptDst As NativePoint, ByRef psize As NativeSize, hdcSrc As IntPtr, ByRef pptSrc As NativePoint, crKey As Integer, ByRef pblend As BlendFunction, dwFlags As Integer) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetDC(hwnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Shared Function ReleaseDC(hwnd As IntPtr, hdc As IntPtr) As Integer
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function DeleteDC(hdc As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function SelectObject(hdc As IntPtr, hgdiobj As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function

        Private ReadOnly _owner As Form
        Private ReadOnly _renderPadding As Integer
        Private ReadOnly _supersampleScale As Integer
        ''' <summary>
        ''' Latched by the first missing-DLL or missing-entry-point error. After that, every frame
        ''' goes straight to the BackgroundImage path without retrying.
        ''' </summary>
        Private _nativePresentUnavailable As Boolean

        Friend Sub New(owner As Form, renderPadding As Integer, supersampleScale As Integer)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            ' Negative padding becomes 0, and the supersample scale is held to 1..4. For example,
            ' 6 becomes 4 and 0 becomes 1.
            _renderPadding = Math.Max(0, renderPadding)
            _supersampleScale = Math.Max(1, Math.Min(4, supersampleScale))
        End Sub

        ''' <summary>
        ''' draw receives the canvas and the scene size in pixels, the client size less the
        ''' padding on each side.
        ''' </summary>
        Friend Sub Render(draw As Action(Of SKCanvas, Integer, Integer))
            ' Nothing can be drawn without a callback or a live window handle, so the frame is
            ' skipped silently.
            If draw Is Nothing OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return
            Dim width = _owner.ClientSize.Width
            Dim height = _owner.ClientSize.Height
            ' Padding is taken from both sides. For example, a 300x200 client with padding 10
            ' gives a 280x180 scene. Padding of at least half a side leaves no scene, and the
            ' method returns below.
            Dim sceneWidth = width - 2 * _renderPadding
            Dim sceneHeight = height - 2 * _renderPadding
            If sceneWidth <= 0 OrElse sceneHeight <= 0 Then Return

            ' The bitmap covers the whole client, padding included. The scene is placed in its
            ' centre.
            Dim bitmap As New Bitmap(width, height, PixelFormat.Format32bppPArgb)
            Try
                RenderInto(bitmap, draw, sceneWidth, sceneHeight)
                Present(bitmap)
            Finally
                ' The bitmap is disposed unless the fallback made it the form's background. The
                ' form then keeps it until the next frame replaces and disposes it. It is also
                ' disposed when rendering throws.
                If _owner.BackgroundImage IsNot bitmap Then bitmap.Dispose()
            End Try
        End Sub

        Private Sub RenderInto(bitmap As Bitmap, draw As Action(Of SKCanvas, Integer, Integer), sceneWidth As Integer, sceneHeight As Integer)
            Dim scale = _supersampleScale
            ' The offscreen surface is scale times larger, and Canvas.Scale lets draw work in
            ' scene pixels. For example, a 280x180 scene at scale 2 draws on 560x360.
            Using large = SKSurface.Create(New SKImageInfo(sceneWidth * scale, sceneHeight * scale, SKColorType.Bgra8888, SKAlphaType.Premul))
                large.Canvas.Clear(SKColors.Transparent)
                large.Canvas.Scale(scale, scale)
                draw(large.Canvas, sceneWidth, sceneHeight)
                large.Canvas.Flush()

                ' Skia writes straight into the locked GDI+ pixels. Premultiplied Bgra8888 has the
                ' same memory layout as Format32bppPArgb.
                Dim data = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb)
                Try
                    Using target = SKSurface.Create(New SKImageInfo(bitmap.Width, bitmap.Height, SKColorType.Bgra8888, SKAlphaType.Premul), data.Scan0, data.Stride)
                        ' Clearing first leaves the padding border fully transparent, since only
                        ' the inner rectangle is drawn.
                        target.Canvas.Clear(SKColors.Transparent)
                        Using image = large.Snapshot()
                            Using paint As New SKPaint() With {.FilterQuality = SKFilterQuality.High, .IsAntialias = True}
                                ' The large snapshot is scaled down with high-quality filtering
                                ' into the scene rectangle, offset by the padding.
                                target.Canvas.DrawImage(image, New SKRect(_renderPadding, _renderPadding, _renderPadding + sceneWidth, _renderPadding + sceneHeight), paint)
                            End Using
                        End Using
                        target.Canvas.Flush()
                    End Using
                Finally
                    ' The bits are unlocked even if drawing throws, so the bitmap stays usable and
                    ' can be disposed.
                    bitmap.UnlockBits(data)
                End Try
            End Using
        End Sub

        Private Sub Present(bitmap As Bitmap)
            ' Success returns early. A False result from UpdateLayeredWindow is only logged inside
            ' PresentLayered and does not switch to the fallback.
            If Not _nativePresentUnavailable Then
                Try
                    PresentLayered(bitmap)
                    Return
                Catch ex As DllNotFoundException
                    _nativePresentUnavailable = True
                Catch ex As EntryPointNotFoundException
                    _nativePresentUnavailable = True
                End Try
            End If

            ' Without UpdateLayeredWindow the form shows the frame as its background.
            Dim previous = _owner.BackgroundImage
            ' The new frame is assigned before the old one is disposed, so the form never holds a
            ' disposed image.
            _owner.BackgroundImage = bitmap
            If previous IsNot Nothing Then previous.Dispose()
        End Sub

        Private Sub PresentLayered(bitmap As Bitmap)
            Dim screenDc = GetDC(IntPtr.Zero)
            Dim memoryDc = CreateCompatibleDC(screenDc)
            ' GetHbitmap creates a separate GDI bitmap, which must be freed with DeleteObject in
            ' the Finally block.
            Dim hBitmap = bitmap.GetHbitmap(Color.FromArgb(0))
            ' The DC's original bitmap is saved so it can be selected back before hBitmap is
            ' deleted. GDI will not delete a bitmap that is still selected into a DC.
            Dim oldBitmap = SelectObject(memoryDc, hBitmap)
            Try
                ' The window is placed at its client origin in screen coordinates. It takes the
                ' full bitmap size, and the source is read from the memory DC's top-left.
                Dim origin = _owner.PointToScreen(Point.Empty)
                Dim destination As New NativePoint() With {.X = origin.X, .Y = origin.Y}
                Dim size As New NativeSize() With {.Width = bitmap.Width, .Height = bitmap.Height}
                Dim source As New NativePoint()
                ' A constant alpha of 255 leaves each pixel's own alpha unscaled.
                Dim blend As New BlendFunction() With {
                    .BlendOp = AC_SRC_OVER,
                    .SourceConstantAlpha = 255,
                    .AlphaFormat = AC_SRC_ALPHA
                }
                ' Failure is reported through the silencer rather than thrown, so a bad frame does
                ' not break the render loop.
                If Not UpdateLayeredWindow(_owner.Handle, screenDc, destination, size, memoryDc, source, 0, blend, ULW_ALPHA) Then
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(New ComponentModel.Win32Exception(Marshal.GetLastWin32Error()), "DRAVOLIOLayeredWindowPresenter.UpdateLayeredWindow")
                End If
            Finally
                ' Cleanup runs in reverse order of acquisition: reselect, delete the bitmap,
                ' delete the memory DC, release the screen DC.
                SelectObject(memoryDc, oldBitmap)
                DeleteObject(hBitmap)
                DeleteDC(memoryDc)
                ReleaseDC(IntPtr.Zero, screenDc)
            End Try
        End Sub

    End Class

End Namespace
