' Builds the default icon resolver: a composite of the shell thumbnail resolver behind an async
' cache (512 entries, 2 concurrent loads), the shell icon resolver behind another (1024 entries, 2
' loads), and the uncached built-in resolver.
Imports Privarex.UI.Platform

Namespace Icons
    Friend NotInheritable Class DRAVOLIOIconResolverFactory
        Private Sub New()
        End Sub

        Friend Shared Function CreateDefault() As IMASIconResolver
            Return New CompositeDRAVOLIOIconResolver(
                New DRAVOLIOAsyncCachedIconResolver(
                    New WindowsShellThumbnailResolver(),
                    512,
                    2
                ),
                New DRAVOLIOAsyncCachedIconResolver(
                    New WindowsShellIconResolver(),
                    1024,
                    2
                ),
                New DRAVOLIOBuiltInIconResolver()
            )
        End Function
    End Class
End Namespace
