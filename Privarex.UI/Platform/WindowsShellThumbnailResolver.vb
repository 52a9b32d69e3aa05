' Adapts WindowsShellImageLoader to the icon resolver and cache-key interfaces. ResolveIcon
' returns an empty result for a null request, for a request the loader says it can't thumbnail, or
' when loading yields no image; otherwise it wraps the image with the Thumbnail role.
' BuildCacheKey passes the request straight to the loader's thumbnail key builder, so keys and
' images come from the same loader.
Option Strict On
Option Explicit On

Namespace Platform

    ''' <summary>
    ''' Shell-backed thumbnail resolver for the icon pipeline.
    ''' This resolver stays thumbnail-only so full icon priority remains deterministic.
    ''' </summary>
    Friend NotInheritable Class WindowsShellThumbnailResolver
        Inherits Object
        Implements Icons.IMASIconResolver, Icons.IMASIconCacheKeyProvider

        Public Sub New()
            MyBase.New()
        End Sub

        Public Function ResolveIcon(ByVal request As Icons.DRAVOLIOIconRequest) As Icons.DRAVOLIOIconResult Implements Icons.IMASIconResolver.ResolveIcon

            If request Is Nothing Then Return Icons.DRAVOLIOIconResult.None()
            If Not WindowsShellImageLoader.SupportsThumbnail(request) Then Return Icons.DRAVOLIOIconResult.None()

            Dim lImage As SkiaSharp.SKImage = WindowsShellImageLoader.LoadThumbnailImage(request)
            If lImage Is Nothing Then Return Icons.DRAVOLIOIconResult.None()

            Return Icons.DRAVOLIOIconResult.FromImage(lImage, Icons.DRAVOLIOIconImageRole.Thumbnail)

        End Function

        Public Function BuildCacheKey(ByVal request As Icons.DRAVOLIOIconRequest) As String Implements Icons.IMASIconCacheKeyProvider.BuildCacheKey

            Return WindowsShellImageLoader.BuildThumbnailCacheKey(request)

        End Function

    End Class

End Namespace
