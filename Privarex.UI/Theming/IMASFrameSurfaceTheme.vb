' Frame surface colors as SkiaSharp values: a fallback fill, a three-stop surface ramp from top
' through middle to bottom, a material wash and cold tint, border and separator hairlines, outer,
' inner and accent borders, a shadow base, and top lift and bottom anchor colors. Every member is
' a read-only SKColor, and the contract is marked Advanced for editor browsing.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASFrameSurfaceTheme

        ReadOnly Property FallbackFill As SKColor
        ReadOnly Property BorderHairline As SKColor
        ReadOnly Property SeparatorHairline As SKColor
        ReadOnly Property SurfaceTop As SKColor
        ReadOnly Property SurfaceMid As SKColor
        ReadOnly Property SurfaceBot As SKColor
        ReadOnly Property MaterialWash As SKColor
        ReadOnly Property ColdTint As SKColor
        ReadOnly Property BorderOuter As SKColor
        ReadOnly Property BorderInner As SKColor
        ReadOnly Property ShadowBase As SKColor
        ReadOnly Property BorderAccent As SKColor
        ReadOnly Property TopLift As SKColor
        ReadOnly Property BottomAnchor As SKColor

    End Interface
End Namespace
