' Names the material, frame and chrome keys, the role and the feature set a surface uses. Each
' missing value is filled with a platform default at construction.
Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceVisualStyle
    Friend Sub New(id As String, surfaceMaterialKey As String, surfaceFrameKey As String, surfaceChromeKey As String, surfaceRole As DRAVOLIOSurfaceRole, features As DRAVOLIOSurfaceVisualStyleFeatures)
        ' Normalize only trims, so a key that differs from a known key only in letter case is kept
        ' as written. Nothing, empty or all-blank input takes the fallback.
        Me.Id = Normalize(id, "platform.dialog-frame")
        Me.SurfaceMaterialKey = Normalize(surfaceMaterialKey, "surface.material.platform-default")
        Me.SurfaceFrameKey = Normalize(surfaceFrameKey, DRAVOLIOSurfaceChromeIds.PlatformDefault)
        Me.SurfaceChromeKey = Normalize(surfaceChromeKey, DRAVOLIOSurfaceChromeIds.PlatformDefault)
        ' A role whose underlying value is 0 is treated as unset and becomes PanelShell. A missing
        ' feature set becomes PlatformDialogFrame.
        Me.SurfaceRole = If(CInt(surfaceRole) = 0, DRAVOLIOSurfaceRole.PanelShell, surfaceRole)
        Me.Features = If(features, DRAVOLIOSurfaceVisualStyleFeatures.PlatformDialogFrame)
    End Sub

    Friend ReadOnly Property Id As String

    Friend ReadOnly Property SurfaceMaterialKey As String

    Friend ReadOnly Property SurfaceFrameKey As String

    Friend ReadOnly Property SurfaceChromeKey As String

    Friend ReadOnly Property SurfaceRole As DRAVOLIOSurfaceRole

    Friend ReadOnly Property Features As DRAVOLIOSurfaceVisualStyleFeatures

    Private Shared Function Normalize(value As String, fallback As String) As String
        Dim normalized = If(value, String.Empty).Trim()
        Return If(normalized.Length = 0, fallback, normalized)
    End Function
End Class
End Namespace
