Namespace Rendering
''' <summary>
''' PlatformDefault is the fallback frame and chrome key in DRAVOLIOSurfaceVisualStyle.
''' </summary>
Friend NotInheritable Class DRAVOLIOSurfaceChromeIds
    Friend Const PlatformDefault As String = "platform.default"

    Private Sub New()
    End Sub
End Class
End Namespace
