Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering

    ''' <summary>
    ''' What a surface material needs to paint one surface: theme, resolved surface profile,
    ''' strength, dpi, bounds, radius, opacity, state and role.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialContext

        ''' <summary>
        ''' The constructor normalises its inputs so that painters can use them without further
        ''' checks. A NaN, zero or negative dpi becomes 1. A NaN radius becomes 0 and a negative
        ''' radius is raised to 0. A NaN opacity becomes 1, and any other opacity is clamped into
        ''' 0..1, so 1.4 gives 1 and -0.2 gives 0. Bounds and strength level are kept exactly as
        ''' given.
        ''' </summary>
        Friend Sub New(themeContext As DRAVOLIOThemeContext,
                       surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                       surfaceStrengthLevel As Integer,
                       dpi As Single,
                       boundsPx As SKRect,
                       cornerRadiusPx As Single,
                       opacity As Single,
                       visualState As DRAVOLIOSurfaceVisualState,
                       surfaceRole As DRAVOLIOSurfaceRole)
            Me.ThemeContext = themeContext
            ' Without a profile the theme's own is resolved, so a material always has colours.
            Me.SurfaceTheme = If(surfaceTheme, DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext))
            Me.SurfaceStrengthLevel = surfaceStrengthLevel
            ' For example, a dpi of 0 becomes 1, while a dpi of 1.5 is kept.
            Me.Dpi = If(Single.IsNaN(dpi) OrElse dpi <= 0.0F, 1.0F, dpi)
            Me.BoundsPx = boundsPx
            Me.CornerRadiusPx = If(Single.IsNaN(cornerRadiusPx), 0.0F, Math.Max(0.0F, cornerRadiusPx))
            Me.Opacity = If(Single.IsNaN(opacity), 1.0F, Math.Max(0.0F, Math.Min(1.0F, opacity)))
            Me.VisualState = visualState
        End Sub

        ''' <summary>
        ''' Shortcut that always starts in the Normal visual state. Note that dpi comes first here
        ''' but is the fourth argument of the constructor.
        ''' </summary>
        Friend Shared Function Create(dpi As Single,
                                      themeContext As DRAVOLIOThemeContext,
                                      surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                                      surfaceStrengthLevel As Integer,
                                      boundsPx As SKRect,
                                      cornerRadiusPx As Single,
                                      surfaceRole As DRAVOLIOSurfaceRole,
                                      Optional opacity As Single = 1.0F) As DRAVOLIOSurfaceMaterialContext
            Return New DRAVOLIOSurfaceMaterialContext(themeContext, surfaceTheme, surfaceStrengthLevel, dpi, boundsPx, cornerRadiusPx, opacity, DRAVOLIOSurfaceVisualState.Normal, surfaceRole)
        End Function

        Friend ReadOnly Property ThemeContext As DRAVOLIOThemeContext
        Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
        ''' <summary>
        ''' Not clamped here; the theme resolver passes it through LevelFactor, which clamps it to
        ''' 1..6.
        ''' </summary>
        Friend ReadOnly Property SurfaceStrengthLevel As Integer
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property BoundsPx As SKRect
        Friend ReadOnly Property CornerRadiusPx As Single
        Friend ReadOnly Property Opacity As Single
        Friend ReadOnly Property VisualState As DRAVOLIOSurfaceVisualState

    End Class

End Namespace
