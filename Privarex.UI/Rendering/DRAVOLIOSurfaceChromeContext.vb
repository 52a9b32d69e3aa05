' Gathers what the chrome code needs about one surface into a single read-only object, sanitized
' once at construction. Readers such as the header chrome planner can then use the values without
' rechecking them. The constructor fills a missing surface theme from the theme context and turns
' an empty material key into "auto". It also clamps strength levels to 1 through 6, zeroes
' unusable radii and settles on a usable DPI.
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceChromeContext
    Friend ReadOnly Property ThemeContext As DRAVOLIOThemeContext
    Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
    Friend ReadOnly Property MaterialId As String
    Friend ReadOnly Property BoundsPx As SKRect
    Friend ReadOnly Property BaseBoundsPx As SKRect
    Friend ReadOnly Property CornerRadiusPx As Single
    Friend ReadOnly Property BorderStrengthLevel As Integer
    Friend ReadOnly Property SurfaceStrengthLevel As Integer
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property SurfaceRole As DRAVOLIOSurfaceRole
    Friend ReadOnly Property VisualState As DRAVOLIOSurfaceVisualState

    Friend Sub New(themeContext As DRAVOLIOThemeContext,
                   surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                   materialId As String,
                   boundsPx As SKRect,
                   baseBoundsPx As SKRect,
                   cornerRadiusPx As Single,
                   borderStrengthLevel As Integer,
                   surfaceStrengthLevel As Integer,
                   dpi As Single,
                   Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                   Optional visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal)
        Me.ThemeContext = themeContext
        ' The profile resolver always returns a new profile, so SurfaceTheme is never Nothing
        ' after construction, even when the theme context is Nothing.
        Me.SurfaceTheme = If(surfaceTheme, DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext))
        Me.MaterialId = NormalizeMaterialId(materialId)
        Me.BoundsPx = boundsPx
        Me.BaseBoundsPx = baseBoundsPx
        Me.CornerRadiusPx = SafeRadius(cornerRadiusPx)
        Me.BorderStrengthLevel = ClampLevel(borderStrengthLevel)
        Me.SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
        Me.Dpi = SafeDpi(dpi, themeContext)
        Me.SurfaceRole = surfaceRole
        Me.VisualState = visualState
    End Sub

    ''' <summary>
    ''' Any key that normalizes to empty becomes "auto", which the header planner treats as having
    ''' no material-driven header.
    ''' </summary>
    Private Shared Function NormalizeMaterialId(value As String) As String
        Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
        Return If(normalized.Length = 0, "auto", normalized)
    End Function

    ''' <summary>
    ''' Example: 0 becomes 1, 9 becomes 6, and 4 stays 4.
    ''' </summary>
    Private Shared Function ClampLevel(value As Integer) As Integer
        Return Math.Min(6, Math.Max(1, value))
    End Function

    Private Shared Function SafeRadius(value As Single) As Single
        Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
    End Function

    ''' <summary>
    ''' A positive theme-context DPI always wins over the argument: passing 2 with a context DPI of
    ''' 1.5 yields 1.5. Otherwise the argument is used, and a zero, negative, NaN or infinite result
    ''' falls back to 1.
    ''' </summary>
    Private Shared Function SafeDpi(value As Single, themeContext As DRAVOLIOThemeContext) As Single
        Dim normalized = value
        If themeContext IsNot Nothing AndAlso themeContext.Dpi > 0.0F Then normalized = themeContext.Dpi
        Return If(normalized <= 0.0F OrElse Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized), 1.0F, normalized)
    End Function
End Class
End Namespace
