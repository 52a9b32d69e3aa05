Option Strict On
Option Explicit On

Namespace Platform

    ''' <summary>
    ''' Shell-backed icon resolver for the icon pipeline (file-type, folder, drive and known shell
    ''' icons). Thumbnails stay with WindowsShellThumbnailResolver.
    ''' </summary>
    Friend NotInheritable Class WindowsShellIconResolver
        Implements Icons.IMASIconResolver, Icons.IMASIconCacheKeyProvider

        ''' <summary>
        ''' Returns None for a null request or when the shell gives no image (always under Mono).
        ''' </summary>
        Public Function ResolveIcon(ByVal request As Icons.DRAVOLIOIconRequest) As Icons.DRAVOLIOIconResult Implements Icons.IMASIconResolver.ResolveIcon
            If request Is Nothing Then Return Icons.DRAVOLIOIconResult.None()

            Dim lImage As SkiaSharp.SKImage = WindowsShellImageLoader.LoadIconImage(request)
            If lImage Is Nothing Then Return Icons.DRAVOLIOIconResult.None()

            Return Icons.DRAVOLIOIconResult.FromImage(lImage, Icons.DRAVOLIOIconImageRole.Icon)
        End Function

        Public Function BuildCacheKey(ByVal request As Icons.DRAVOLIOIconRequest) As String Implements Icons.IMASIconCacheKeyProvider.BuildCacheKey
            Return WindowsShellImageLoader.BuildIconCacheKey(request)
        End Function

    End Class

End Namespace
