Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The resolved surface colours of a theme in three parts: material, frame and chrome. Built by
    ''' <see cref="DRAVOLIOSurfaceThemeProfileResolver"/>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceThemeProfile

        Friend Sub New(material As DRAVOLIOSurfaceMaterialThemeProfile,
                       frame As DRAVOLIOSurfaceFrameThemeProfile,
                       chrome As DRAVOLIOSurfaceChromeThemeProfile)
            Me.Material = material
            Me.Frame = frame
            Me.Chrome = chrome
        End Sub

        Friend ReadOnly Property Material As DRAVOLIOSurfaceMaterialThemeProfile
        Friend ReadOnly Property Frame As DRAVOLIOSurfaceFrameThemeProfile
        Friend ReadOnly Property Chrome As DRAVOLIOSurfaceChromeThemeProfile

    End Class

End Namespace
