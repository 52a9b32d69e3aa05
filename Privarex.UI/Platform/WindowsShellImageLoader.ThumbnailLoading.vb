' Gets images through IShellItemImageFactory: thumbnails for existing files with a listed
' extension, and icon images for paths or shell names. TryLoadShellItemFactoryBitmap creates a
' shell item from a parsing name and requests a bitmap at a size clamped to 16..256. It converts
' the bitmap with ConvertHBitmapToSkImage, then frees the HBITMAP and the COM object in Finally.
' The public entry points reach this code through RunOnSta.
Option Strict On
Option Explicit On

Imports System.IO.File
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports SkiaSharp

Namespace Platform

    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' IShellItemImageFactory is a standard Windows Shell COM interface used to get high-quality encoded shell
        ''' thumbnails (images, videos, PDF first-page previews, shortcuts, etc.) instead of fallback file icons.
        ''' </summary>
        <ComImport()>
        <Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b")>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IShellItemImageFactory

            ''' <summary>
            ''' Because PreserveSig defaults to False for interop interfaces, a failing HRESULT
            ''' throws, and that is caught at the loader's Catch.
            ''' </summary>
            Sub GetImage(
            ByVal size As SIZE,
            ByVal flags As UInteger,
            ByRef phbm As IntPtr)

        End Interface

        ''' <summary>
        ''' Loads one shell-backed thumbnail image with Windows thumbnail extraction semantics.
        ''' </summary>
        Private Shared Function TryLoadThumbnailImageCore(ByVal request As DRAVOLIOIconRequest) As SKImage

            If request Is Nothing Then Return Nothing

            If String.IsNullOrWhiteSpace(request.Path) Then Return Nothing

            ' File.Exists rejects directories, so only real files reach thumbnail extraction.
            If Not Exists(request.Path) Then Return Nothing

            Dim pixelSize As Integer = ResolveThumbnailPixelSize(request)
            ' THUMBNAILONLY keeps the result empty rather than falling back to an icon, and
            ' BIGGERSIZEOK lets the shell return a larger cached image.
            Dim flags As UInteger = SIIGBF_THUMBNAILONLY Or SIIGBF_BIGGERSIZEOK

            Return TryLoadShellItemFactoryBitmap(request.Path, pixelSize, flags)

        End Function

        ''' <summary>
        ''' Loads one shell item image bitmap through IShellItemImageFactory.
        ''' </summary>
        Private Shared Function TryLoadShellItemFactoryBitmap(
            ByVal shellNamespacePath As String,
            ByVal pixelSize As Integer,
            ByVal flags As UInteger) As SKImage

            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            Dim shellItem As Object = Nothing
            Dim hBitmap As IntPtr = IntPtr.Zero

            Try

                ' The IID comes from the interface's Guid attribute, so the request always matches
                ' the declared interface.
                Dim IID_IShellItemImageFactory As Guid = GetType(IShellItemImageFactory).GUID

                ' With PreserveSig False, a name that does not parse throws here instead of
                ' leaving shellItem empty.
                SHCreateItemFromParsingName(shellNamespacePath, IntPtr.Zero, IID_IShellItemImageFactory, shellItem)

                Dim factory As IShellItemImageFactory = TryCast(shellItem, IShellItemImageFactory)

                If factory Is Nothing Then Return Nothing

                ' For example, 300 becomes 256 and 8 becomes 16. Icon buckets and thumbnail sizes
                ' already fall within this range.
                Dim safeSize As Integer = Math.Max(16, Math.Min(256, pixelSize))
                Dim imageSize As New SIZE()

                imageSize.cx = safeSize
                imageSize.cy = safeSize

                factory.GetImage(imageSize, flags, hBitmap)

                If hBitmap = IntPtr.Zero Then Return Nothing

                ' The conversion finishes before Finally deletes the bitmap, so it reads a live
                ' handle.
                Return ConvertHBitmapToSkImage(hBitmap)

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                Return Nothing

            Finally

                ' This method owns the HBITMAP and deletes it on every path, including failed
                ' conversions.
                If hBitmap <> IntPtr.Zero Then

                    Try

                        DeleteObject(hBitmap)

                    Catch exDeleteBitmap As Exception

                        DRAVOLIOExceptionSilencer.SwallowNativeInterop(exDeleteBitmap)

                    End Try

                End If

                ' FinalReleaseComObject drops every runtime reference to the shell item at once.
                If shellItem IsNot Nothing AndAlso Marshal.IsComObject(shellItem) Then

                    Try

                        Marshal.FinalReleaseComObject(shellItem)

                    Catch exReleaseComObject As Exception

                        DRAVOLIOExceptionSilencer.SwallowNativeInterop(exReleaseComObject)

                    End Try

                End If

            End Try
        End Function

        ''' <summary>
        ''' Returns True when the request is eligible for shell thumbnail extraction.
        ''' </summary>
        Private Shared Function CanThumbnail(ByVal request As DRAVOLIOIconRequest) As Boolean

            If request Is Nothing Then Return False
            If request.Kind <> DRAVOLIOIconObjectKind.File Then Return False
            If String.IsNullOrWhiteSpace(request.Path) Then Return False
            If Not Exists(request.Path) Then Return False

            ' Eligibility comes from request.Extension, not from Path, and the dot is required:
            ' ".JPG" passes as ".jpg", but "jpg" fails.
            Dim ext As String = If(request.Extension, String.Empty).Trim().ToLowerInvariant()

            Select Case ext

                ' Only these image, video and PDF types are offered for thumbnails; any other type
                ' returns False.
                Case ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp", ".tif", ".tiff", ".mp4", ".mov", ".avi", ".mkv", ".wmv", ".pdf"

                    Return True

                Case Else

                    Return False

            End Select
        End Function

    End Class

End Namespace
