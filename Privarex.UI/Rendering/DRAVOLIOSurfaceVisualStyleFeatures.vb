' Three flags, fixed after construction, saying whether a surface visual style uses material,
' frame and chrome. The shared PlatformDialogFrame instance has all three set, and the registry's
' default style uses it.
Option Explicit On
Option Strict On

Imports Privarex.UI.Values

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleFeatures

    Friend Shared ReadOnly PlatformDialogFrame As New DRAVOLIOSurfaceVisualStyleFeatures(usesSurfaceMaterial:=True, usesSurfaceFrame:=True, usesSurfaceChrome:=True)

    Friend Sub New(usesSurfaceMaterial As Boolean,
                   usesSurfaceFrame As Boolean,
                   usesSurfaceChrome As Boolean)
        _UsesSurfaceMaterial = usesSurfaceMaterial
        _UsesSurfaceFrame = usesSurfaceFrame
        _UsesSurfaceChrome = usesSurfaceChrome
    End Sub

    Friend ReadOnly Property UsesSurfaceMaterial As Boolean
    Friend ReadOnly Property UsesSurfaceFrame As Boolean
    Friend ReadOnly Property UsesSurfaceChrome As Boolean

End Class
End Namespace
