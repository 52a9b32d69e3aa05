Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.StringComparison
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports SkiaSharp

Namespace Platform

    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' Loads one shell icon image on a dedicated STA thread.
        ''' </summary>
        Friend Shared Function LoadIconImage(ByVal request As DRAVOLIOIconRequest) As SKImage

            If request Is Nothing Then Return Nothing

            ' Shell COM calls run on a fresh STA thread, and the caller blocks until that thread
            ' finishes.
            Return RunOnSta(Function() TryLoadIconImageCore(request))

        End Function

        ''' <summary>
        ''' Loads one shell thumbnail image on a dedicated STA thread.
        ''' </summary>
        Friend Shared Function LoadThumbnailImage(ByVal request As DRAVOLIOIconRequest) As SKImage

            If request Is Nothing Then Return Nothing

            ' Ineligible requests return here, before any thread is created.
            If Not CanThumbnail(request) Then Return Nothing

            Return RunOnSta(Function() TryLoadThumbnailImageCore(request))

        End Function

        ''' <summary>
        ''' Core icon loading path. Arbitrary extension requests stay purely file-type based, while real files
        ''' remain pure shell targets even if they also have an extension.
        ''' </summary>
        Private Shared Function TryLoadIconImageCore(ByVal request As DRAVOLIOIconRequest) As SKImage

            ' Order matters: known filesystem folders first, then fixed shell names, then the
            ' request's own path. BuildIconCacheKey follows the same order, so a change here must
            ' be mirrored there or keys stop matching images.
            If request Is Nothing Then Return Nothing

            Dim knownFileSystemPath As String = ResolveKnownFileSystemPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(knownFileSystemPath) Then
                ' If this fails, the known-shell lookup finds nothing for these kinds, so loading
                ' continues with ResolveShellPath.
                Dim knownFileSystemImage As SKImage = TryLoadFileSystemPathIconImage(request, knownFileSystemPath)
                If knownFileSystemImage IsNot Nothing Then Return knownFileSystemImage
            End If

            Dim knownShellPath As String = ResolveKnownShellPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(knownShellPath) Then
                ' Known shell kinds return here even on failure, because they have no path to fall
                ' back to.
                Return TryLoadShellPidlIconImage(request, knownShellPath)
            End If

            Dim shellPath As String = ResolveShellPath(request)
            If String.IsNullOrWhiteSpace(shellPath) Then Return Nothing

            ' A path that does not exist is routed to the file-type lookup inside this call.
            Dim resolvedPathImage As SKImage = TryLoadFileSystemPathIconImage(request, shellPath)
            If resolvedPathImage IsNot Nothing Then Return resolvedPathImage

            ' Last resort for names that are neither existing items nor File kinds, such as shell:
            ' parsing names.
            Return TryLoadShellItemFactoryIconImage(request, shellPath)

        End Function

        ''' <summary>
        ''' Loads one real filesystem target icon natively by path without falling back to shell namespace names.
        ''' </summary>
        Private Shared Function TryLoadFileSystemPathIconImage(
            ByVal request As DRAVOLIOIconRequest,
            ByVal path As String) As SKImage

            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(path) Then Return Nothing
            ' Non-existing paths include the "dummy.ext" names from ResolveShellPath. They get a
            ' file-type icon, or Nothing for kinds other than File.
            If Not (System.IO.File.Exists(path) OrElse System.IO.Directory.Exists(path)) Then
                Return TryLoadFileTypeIconImage(request, path)
            End If

            ' True for every size bucket except 32, i.e. any raw pixel size above 20.
            ' SHGetFileInfo offers only two system sizes, so larger requests try the shell image
            ' factory first.
            If ResolveIconPixelSize(request) > 48 Then

                Dim preferredFactoryImage As SKImage = TryLoadShellItemFactoryIconImage(request, path)
                If preferredFactoryImage IsNot Nothing Then Return preferredFactoryImage

            End If

            Dim info As New SHFILEINFO()
            ' Without USEFILEATTRIBUTES and with zero attributes, the shell inspects the real
            ' item, so per-file icons such as those of executables and shortcuts come through.
            Dim flags As UInteger = SHGFI_ICON Or ResolveShgfiSizeFlag(request)

            Dim result As IntPtr =
                SHGetFileInfoFromPath(
                    path,
                    0UI,
                    info,
                    CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
                    flags)

            If result = IntPtr.Zero OrElse info.hIcon = IntPtr.Zero Then Return Nothing

            ' ConvertHIconToSkImage destroys the icon handle, so info.hIcon must not be used
            ' afterwards.
            Return ConvertHIconToSkImage(info.hIcon)

        End Function

        ''' <summary>
        ''' Loads one file-type icon natively by arbitrary extension through SHGFI_USEFILEATTRIBUTES.
        ''' Folder, drive, and special targets keep their path-based behavior elsewhere in this file.
        ''' </summary>
        Private Shared Function TryLoadFileTypeIconImage(
            ByVal request As DRAVOLIOIconRequest,
            ByVal pathOrDummy As String) As SKImage

            If request Is Nothing Then Return Nothing
            ' Only File kinds have an extension-based icon.
            If request.Kind <> DRAVOLIOIconObjectKind.File Then Return Nothing

            ' Extension precedence is request.Extension, then the extension in the path text, then
            ' ".txt". Example: Extension "PDF" becomes ".pdf", and the shell is asked for
            ' "dummy.pdf".
            Dim extension As String = If(request.Extension, String.Empty).Trim().ToLowerInvariant()

            If String.IsNullOrWhiteSpace(extension) Then extension = ResolveExtensionFromText(pathOrDummy)

            If String.IsNullOrWhiteSpace(extension) Then extension = ".txt"

            If Not extension.StartsWith(".", Ordinal) Then extension = "." & extension

            Dim shellFileName As String = "dummy" & extension

            Dim info As New SHFILEINFO()
            ' USEFILEATTRIBUTES makes the shell answer from the name and FILE_ATTRIBUTE_NORMAL
            ' alone, without touching the disk, so the file need not exist.
            Dim flags As UInteger = SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES Or ResolveShgfiSizeFlag(request)

            Dim result As IntPtr =
                SHGetFileInfoFromPath(
                    shellFileName,
                    FILE_ATTRIBUTE_NORMAL,
                    info,
                    CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
                    flags)

            If result = IntPtr.Zero OrElse info.hIcon = IntPtr.Zero Then Return Nothing

            Return ConvertHIconToSkImage(info.hIcon)

        End Function

        ''' <summary>
        ''' Loads one shell PIDL icon through the shell namespace.
        ''' This path is reserved for non-filesystem shell applets such as Network.
        ''' </summary>
        Private Shared Function TryLoadShellPidlIconImage(
            ByVal request As DRAVOLIOIconRequest,
            ByVal shellNamespacePath As String) As SKImage

            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            'Prefer the shell item image factory
            'so folder/control-panel icons resolve from the
            'high-resolution shell image cache.
            Dim iif As SKImage = TryLoadShellItemFactoryIconImage(request, shellNamespacePath)
            If iif IsNot Nothing Then Return iif

            Dim pidl As IntPtr = IntPtr.Zero
            Dim attributes As UInteger = 0UI

            Try
                ' A non-zero HRESULT and a null PIDL both count as failure; the Finally block
                ' still runs.
                If SHParseDisplayName(shellNamespacePath, IntPtr.Zero, pidl, 0UI, attributes) <> 0 OrElse pidl = IntPtr.Zero Then

                    Return Nothing

                End If

                ' This method owns the returned HICON, and ConvertHIconToSkImage destroys it.
                Dim handle As IntPtr = GetIconFromShellIdList(pidl, ResolveIconPixelSize(request))

                If handle = IntPtr.Zero Then Return Nothing

                Return ConvertHIconToSkImage(handle)

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return Nothing

            Finally

                ' The PIDL is freed on every exit path, including early returns and exceptions.
                If pidl <> IntPtr.Zero Then
                    Try

                        ILFree(pidl)

                    Catch exFree As Exception

                        DRAVOLIOExceptionSilencer.SwallowNativeInterop(exFree)
                    End Try
                End If

            End Try

        End Function

        ''' <summary>
        ''' Loads one shell icon through IShellItemImageFactory using shell namespace names.
        ''' </summary>
        Private Shared Function TryLoadShellItemFactoryIconImage(
            ByVal request As DRAVOLIOIconRequest,
            ByVal shellNamespacePath As String) As SKImage

            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            Dim pixelSize As Integer = ResolveIconPixelSize(request)

            ' ICONONLY keeps the factory from returning a thumbnail, so icon requests stay icons
            ' even for image files.
            Return TryLoadShellItemFactoryBitmap(shellNamespacePath, pixelSize, SIIGBF_ICONONLY Or SIIGBF_BIGGERSIZEOK)
        End Function

        ''' <summary>
        ''' Loads one HICON from a shell namespace PIDL.
        ''' </summary>
        Private Shared Function GetIconFromShellIdList(ByVal pidl As IntPtr, ByVal sizePx As Integer) As IntPtr

            If pidl = IntPtr.Zero Then Return IntPtr.Zero

            Dim flags As UInteger = SHGFI_ICON Or SHGFI_PIDL

            ' The caller passes the bucketed size, whose 32 bucket holds every size up to the
            ' 20-pixel threshold of ResolveShgfiSizeFlag; only the small or large system icon is
            ' available here.
            If sizePx <= 32 Then
                flags = flags Or SHGFI_SMALLICON
            Else
                flags = flags Or SHGFI_LARGEICON
            End If

            Dim info As New SHFILEINFO()
            Dim result As IntPtr =
                SHGetFileInfo(
                pidl,
                0UI,
                info,
                CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
                flags)

            ' A non-zero result with a zero hIcon is passed through, so callers must check the
            ' handle.
            If result = IntPtr.Zero Then Return IntPtr.Zero

            Return info.hIcon

        End Function

    End Class

End Namespace
