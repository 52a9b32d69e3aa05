' Converts native shell image handles into SkiaSharp images. For an HBITMAP, GetObject reads the
' BITMAP header. A 32-bit DIB with direct pixel bits is copied row by row into a premultiplied
' BGRA SKBitmap, and bottom-up rows are flipped on the way. A failed GetObject call, missing bits,
' another bit depth or an exception instead goes through System.Drawing and a PNG round trip.
' HICONs always take that PNG route and are destroyed here, while the HBITMAP stays with its
' caller.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Platform

    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' Converts one HBITMAP into one SkiaSharp image while preserving shell icon alpha.
        ''' </summary>
        Private Shared Function ConvertHBitmapToSkImage(ByVal hBitmap As IntPtr) As SKImage

            If hBitmap = IntPtr.Zero Then Return Nothing

            Try

                Dim info As New NativeBitmapInfo()
                Dim infoSize As Integer = Marshal.SizeOf(GetType(NativeBitmapInfo))

                ' GetObject returns 0 when it cannot describe the handle, so the System.Drawing
                ' route gets a try instead.
                If GetObjectBitmap(hBitmap, infoSize, info) = 0 Then Return ConvertHBitmapToSkImageFallback(hBitmap)

                ' A zero width or height has nothing to copy and returns Nothing without the
                ' fallback; a negative height is allowed because it marks top-down rows.
                If info.bmWidth <= 0 OrElse info.bmHeight = 0 Then Return Nothing

                ' bmBits is zero when the bitmap does not expose its pixels in memory, so they
                ' cannot be copied directly.
                If info.bmBits = IntPtr.Zero Then Return ConvertHBitmapToSkImageFallback(hBitmap)

                ' Only 32 bits per pixel map byte for byte onto Bgra8888.
                If info.bmBitsPixel <> 32 Then Return ConvertHBitmapToSkImageFallback(hBitmap)

                Dim width As Integer = info.bmWidth
                Dim height As Integer = Math.Abs(info.bmHeight)
                Dim rowBytes As Integer = Math.Abs(info.bmWidthBytes)

                If rowBytes <= 0 Then Return Nothing

                ' A positive height means the last image row comes first in memory. With height 4,
                ' destination row 0 reads source row 3 and row 3 reads source row 0.
                Dim isBottomUp As Boolean = info.bmHeight > 0

                Dim imageInfo As New SKImageInfo(width, height, SKColorType.Bgra8888, SKAlphaType.Premul)

                Using skBitmap As New SKBitmap(imageInfo)

                    Dim dstPixels As IntPtr = skBitmap.GetPixels()

                    If dstPixels = IntPtr.Zero Then Return Nothing

                    Dim dstRowBytes As Integer = imageInfo.RowBytes
                    ' Copying the smaller stride keeps each row copy within both buffers; a
                    ' 48-pixel row is 192 bytes on each side.
                    Dim byteCount As Integer = Math.Min(rowBytes, dstRowBytes)

                    For y As Integer = 0 To height - 1

                        Dim sourceRowIndex As Integer = If(isBottomUp, height - 1 - y, y)
                        Dim srcRow As IntPtr = IntPtr.Add(info.bmBits, sourceRowIndex * rowBytes)
                        Dim dstRow As IntPtr = IntPtr.Add(dstPixels, y * dstRowBytes)

                        CopyMemory(dstRow, srcRow, CType(CULng(byteCount), UIntPtr))

                    Next

                    ' The image is created before the Using block disposes skBitmap.
                    Return SKImage.FromBitmap(skBitmap)

                End Using

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                ' Any exception in the direct copy still gets a try through System.Drawing.
                Return ConvertHBitmapToSkImageFallback(hBitmap)

            End Try

        End Function

        ''' <summary>
        ''' Fallback bitmap-to-image conversion path through one System.Drawing bitmap.
        ''' </summary>
        Private Shared Function ConvertHBitmapToSkImageFallback(ByVal hBitmap As IntPtr) As SKImage

            If hBitmap = IntPtr.Zero Then Return Nothing

            Try

                ' The PNG encode lets Skia decode the pixels through SKImage.FromEncodedData, with
                ' no manual pixel mapping.
                Using bmp As Bitmap = Image.FromHbitmap(hBitmap)
                    Using stream As New MemoryStream()

                        bmp.Save(stream, ImageFormat.Png)

                        ' The stream is rewound so SKData.Create reads the PNG from its first
                        ' byte.
                        stream.Position = 0

                        Using data As SKData = SKData.Create(stream)
                            If data Is Nothing Then Return Nothing
                            Return SKImage.FromEncodedData(data)
                        End Using

                    End Using
                End Using

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Converts one HICON into one SkiaSharp image, destroys the native icon, and returns the converted image.
        ''' </summary>
        Private Shared Function ConvertHIconToSkImage(ByVal hIcon As IntPtr) As SKImage

            If hIcon = IntPtr.Zero Then Return Nothing

            Try

                ' The Icon wrapper from FromHandle does not own the handle, so disposing it leaves
                ' the icon alive; the Finally block destroys it.
                Using shellIcon As Icon = Icon.FromHandle(hIcon)
                    Using bmp As Bitmap = shellIcon.ToBitmap()
                        Using stream As New MemoryStream()

                            bmp.Save(stream, ImageFormat.Png)

                            stream.Position = 0

                            Using data As SKData = SKData.Create(stream)

                                If data Is Nothing Then Return Nothing

                                Return SKImage.FromEncodedData(data)
                            End Using
                        End Using
                    End Using
                End Using

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                Return Nothing

            Finally
                ' DestroyIcon runs on every exit, including the early Nothing return and
                ' exceptions, so callers must not use hIcon after this call.
                Try
                    DestroyIcon(hIcon)
                Catch exDestroy As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(exDestroy)
                End Try
            End Try

        End Function

    End Class

End Namespace
