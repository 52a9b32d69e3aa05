' Turns icon requests into the cache keys, shell paths and pixel sizes that the loading code uses.
' BuildIconCacheKey follows the same order as the icon loader: known filesystem kinds, then known
' shell namespace kinds, then the path from ResolveShellPath. Thumbnail keys add file length and
' last-write ticks, so a rewritten file gets a new key. Icon sizes snap to buckets of 32, 64, 96,
' 128 or 256 pixels, and thumbnail sizes clamp to 64..256.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.StringComparison
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports SkiaSharp

Namespace Platform

    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' Builds one stable icon cache key for the request.
        ''' </summary>
        Friend Shared Function BuildIconCacheKey(ByVal request As DRAVOLIOIconRequest) As String

            ' A null request gives the same empty key as a request with no resolvable shell path.
            If request Is Nothing Then Return String.Empty

            Dim pixelSize As Integer = ResolveIconPixelSize(request)
            Dim knownFileSystemPath As String = ResolveKnownFileSystemPath(request.Kind)

            ' The resolved folder path is part of the key, so a relocated Documents folder gets a
            ' separate entry. For example, Documents at 32 dip and scale 1.5 gives 48 pixels,
            ' bucket 64, and the key "windows-shell-icon|known-fs|documents|64|" followed by the
            ' lowercased folder path.
            If Not String.IsNullOrWhiteSpace(knownFileSystemPath) Then
                Return "windows-shell-icon|known-fs|" & request.Kind.ToString().ToLowerInvariant() & "|" & pixelSize.ToString() & "|" & knownFileSystemPath.Trim().ToLowerInvariant()
            End If

            If Not String.IsNullOrWhiteSpace(ResolveKnownShellPath(request.Kind)) Then
                ' A known shell kind always maps to one constant namespace path, so the kind and
                ' size are enough to key it.
                Return "windows-shell-icon|known-shell|" & request.Kind.ToString().ToLowerInvariant() & "|" & pixelSize.ToString()
            End If

            Dim shellPath As String = ResolveShellPath(request)

            If String.IsNullOrWhiteSpace(shellPath) Then Return String.Empty

            Return BuildIconCacheKeyCore(request, shellPath)

        End Function

        ''' <summary>
        ''' Builds one stable thumbnail cache key for the request.
        ''' </summary>
        Friend Shared Function BuildThumbnailCacheKey(ByVal request As DRAVOLIOIconRequest) As String

            If request Is Nothing Then Return String.Empty

            ' Thumbnails use only the explicit path, never ResolveShellPath defaults, so a request
            ' without a path gets no key.
            Dim thumbnailPath As String = If(request.Path, String.Empty).Trim()

            If String.IsNullOrWhiteSpace(thumbnailPath) Then Return String.Empty

            Dim pixelSize As Integer = ResolveThumbnailPixelSize(request)
            ' The path is lowercased for the key, while the version lookup uses the original path.
            Dim shellPath As String = thumbnailPath.ToLowerInvariant()
            Dim version As String = ResolveFileVersionKey(thumbnailPath)

            ' For example, 96 pixels for a photo gives "windows-shell-thumbnail|96|<lowercased
            ' path>|<length>|<ticks>".
            Return "windows-shell-thumbnail|" & pixelSize.ToString() & "|" & shellPath & "|" & version

        End Function

        ''' <summary>
        ''' Returns True when the request is eligible for native shell thumbnail extraction.
        ''' </summary>
        Friend Shared Function SupportsThumbnail(ByVal request As DRAVOLIOIconRequest) As Boolean

            ' This delegates to CanThumbnail, which also checks that the file exists, so the
            ' answer can change as files are created or deleted.
            Return CanThumbnail(request)

        End Function

        ''' <summary>
        ''' Resolves one safe filesystem path for known filesystem kinds.
        ''' </summary>
        Private Shared Function ResolveKnownFileSystemPath(ByVal kind As DRAVOLIOIconObjectKind) As String

            ' These kinds come from local folder paths rather than shell names. Any other kind
            ' returns empty and falls through to the shell namespace or path rules.
            Select Case kind

                Case DRAVOLIOIconObjectKind.Desktop

                    Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

                Case DRAVOLIOIconObjectKind.Documents

                    Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)

                Case DRAVOLIOIconObjectKind.Downloads

                    Dim profile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

                    ' Without this guard, Path.Combine would return the relative name "Downloads".
                    If String.IsNullOrWhiteSpace(profile) Then Return String.Empty

                    Return Path.Combine(profile, "Downloads")

                Case Else

                    Return String.Empty

            End Select
        End Function


        ''' <summary>
        ''' Resolves one known shell namespace path for non-filesystem shell kinds.
        ''' </summary>
        Private Shared Function ResolveKnownShellPath(ByVal kind As DRAVOLIOIconObjectKind) As String

            ' Each of these five kinds maps to a fixed shell namespace name, which the icon loader
            ' sends through TryLoadShellPidlIconImage.
            Select Case kind

                Case DRAVOLIOIconObjectKind.Computer

                    Return ThisPcShellPath

                Case DRAVOLIOIconObjectKind.RecycleBin

                    Return RecycleBinShellPath

                Case DRAVOLIOIconObjectKind.ControlPanel

                    Return ControlPanelShellPath

                Case DRAVOLIOIconObjectKind.Network

                    Return NetworkShellPath

                Case DRAVOLIOIconObjectKind.UserProfile

                    Return UserProfileShellPath

                Case Else

                    Return String.Empty

            End Select
        End Function

        ''' <summary>
        ''' Resolves one safe shell path for the request.
        ''' </summary>
        Private Shared Function ResolveShellPath(ByVal request As DRAVOLIOIconRequest) As String

            If request Is Nothing Then Return String.Empty

            ' UserProfile never resolves to a path, even when the request carries one, so it can
            ' only use its shell namespace name.
            If request.Kind = DRAVOLIOIconObjectKind.UserProfile Then Return String.Empty

            ' An explicit path wins for every kind except UserProfile.
            If Not String.IsNullOrWhiteSpace(request.Path) Then Return request.Path

            Select Case request.Kind

                Case DRAVOLIOIconObjectKind.Drive

                    ' A drive request with no path uses the C:\ root icon.
                    Return "C:\"

                Case DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.Special

                    ' Folder and Special requests with no path borrow the Windows directory as a
                    ' generic folder icon source.
                    Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)

                Case DRAVOLIOIconObjectKind.File

                    ' The dummy name is not on disk, so TryLoadFileSystemPathIconImage hands it to
                    ' the extension-based lookup. "PDF" becomes "dummy.pdf", and a blank extension
                    ' becomes "dummy.txt".
                    Dim ext As String = If(request.Extension, String.Empty).Trim().ToLowerInvariant()

                    If Not String.IsNullOrWhiteSpace(ext) Then

                        If Not ext.StartsWith(".", Ordinal) Then
                            ext = "." & ext
                        End If

                        Return "dummy" & ext
                    End If

                    Return "dummy.txt"
            End Select

            ' Kinds without a rule resolve to empty, which means no icon and no cache key.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Builds one stable icon cache key from the request and resolved shell path.
        ''' </summary>
        Private Shared Function BuildIconCacheKeyCore(
            ByVal request As DRAVOLIOIconRequest,
            ByVal shellPath As String) As String

            If request Is Nothing Then Return String.Empty

            Dim pixelSize As Integer = ResolveIconPixelSize(request)
            Dim kind As String = request.Kind.ToString().ToLowerInvariant()
            Dim shellKey As String = If(shellPath, String.Empty).Trim().ToLowerInvariant()

            ' Extension-only file requests are keyed by extension rather than by the dummy name,
            ' while files with a path keep per-path keys. A file with neither path nor extension
            ' keeps the key "dummy.txt".
            If request.Kind = DRAVOLIOIconObjectKind.File Then
                Dim ext As String = If(request.Extension, String.Empty).Trim().ToLowerInvariant()

                If String.IsNullOrWhiteSpace(request.Path) AndAlso Not String.IsNullOrWhiteSpace(ext) Then
                    If Not ext.StartsWith(".", Ordinal) Then
                        ext = "." & ext
                    End If

                    shellKey = "extension|" & ext
                End If
            End If

            ' For example, a File with extension "PDF" at 64 pixels gives
            ' "windows-shell-icon|file|64|extension|.pdf".
            Return "windows-shell-icon|" & kind & "|" & pixelSize.ToString() & "|" & shellKey

        End Function

        ''' <summary>
        ''' Resolves a lightweight file existence and modification version key.
        ''' </summary>
        Private Shared Function ResolveFileVersionKey(ByVal path As String) As String

            ' "none", "missing" and "unknown" can never look like the "length|ticks" form, so each
            ' state keys separately.
            If String.IsNullOrWhiteSpace(path) Then Return "none"

            Try
                Dim info As New FileInfo(path)

                If Not info.Exists Then Return "missing"

                ' A 1024-byte file gives "1024|" followed by its UTC write ticks; changing either
                ' the size or the write time changes the key.
                Return info.Length.ToString() & "|" & info.LastWriteTimeUtc.Ticks.ToString()

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                ' A path that FileInfo rejects or cannot read versions as "unknown", not as an
                ' exception.
                Return "unknown"
            End Try
        End Function

        ''' <summary>
        ''' Extracts one normalized file extension from a filename or path-like input.
        ''' </summary>
        Private Shared Function ResolveExtensionFromText(ByVal value As String) As String

            If String.IsNullOrWhiteSpace(value) Then Return String.Empty

            Try
                ' GetExtension keeps the dot, so "Photo.JPG" becomes ".jpg", and a name with no
                ' extension gives an empty string.
                Dim ext As String = Path.GetExtension(value)

                If ext Is Nothing Then Return String.Empty

                Return ext.Trim().ToLowerInvariant()

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Resolves the shell icon size flag used by SHGetFileInfo.
        ''' </summary>
        Private Shared Function ResolveShgfiSizeFlag(ByVal request As DRAVOLIOIconRequest) As UInteger

            ' A null request falls back to the large system icon.
            If request Is Nothing Then Return SHGFI_LARGEICON

            ' The 32 bucket of ResolveIconPixelSize holds every raw size up to 20 pixels, the same
            ' threshold GetIconFromShellIdList uses.
            If ResolveIconPixelSize(request) <= 32 Then Return SHGFI_SMALLICON

            Return SHGFI_LARGEICON

        End Function

        ''' <summary>
        ''' Resolves one shell icon pixel size from dip size and device scale.
        ''' </summary>
        Private Shared Function ResolveIconPixelSize(ByVal request As DRAVOLIOIconRequest) As Integer

            ' A null request uses the smallest bucket.
            If request Is Nothing Then Return 32

            Dim dpi As Single = request.Dpi

            ' The dpi value is used as a scale factor, so 1.0 means no scaling; invalid values
            ' fall back to 1.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim sizeDip As Single = request.SizeDip

            If sizeDip <= 0.0F OrElse Single.IsNaN(sizeDip) OrElse Single.IsInfinity(sizeDip) Then sizeDip = 32.0F

            ' The ceiling rounds partial pixels up: 24 dip at scale 1.25 is 30 pixels, which lands
            ' in the 64 bucket, and 16 dip at scale 1 lands in the 32 bucket.
            Dim pixels As Integer = CInt(Math.Ceiling(CDbl(sizeDip * dpi)))

            If pixels <= 20 Then Return 32
            If pixels <= 48 Then Return 64
            If pixels <= 72 Then Return 96
            If pixels <= 96 Then Return 128

            ' Anything over 96 pixels uses the largest bucket, which
            ' TryLoadShellItemFactoryBitmap's 256 cap also allows.
            Return 256

        End Function

        ''' <summary>
        ''' Resolves one thumbnail pixel size from dip size and device scale.
        ''' </summary>
        Private Shared Function ResolveThumbnailPixelSize(ByVal request As DRAVOLIOIconRequest) As Integer

            ' A null request uses the 64-pixel floor.
            If request Is Nothing Then Return 64

            Dim dpi As Single = request.Dpi

            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim sizeDip As Single = request.SizeDip

            If sizeDip <= 0.0F OrElse Single.IsNaN(sizeDip) OrElse Single.IsInfinity(sizeDip) Then sizeDip = 32.0F

            ' Unlike icons, thumbnails keep the exact size, so 48 dip at scale 1.5 gives 72
            ' pixels.
            Dim pixels As Integer = CInt(Math.Ceiling(CDbl(sizeDip * dpi)))

            ' Together these lines clamp the size to 64..256: 20 becomes 64 and 300 becomes 256.
            If pixels < 32 Then pixels = 32
            If pixels < 64 Then pixels = 64
            If pixels > 256 Then pixels = 256

            Return pixels

        End Function
    End Class

End Namespace
