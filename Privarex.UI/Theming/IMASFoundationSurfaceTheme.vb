Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Only read-only SkiaSharp colors are exposed, so users of this interface can read surface,
    ''' wash, border, shadow and tint values but never assign them; the Advanced editor-browsable
    ''' state keeps it out of default completion lists.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASFoundationSurfaceTheme

        ''' <summary>
        ''' SurfaceTop, SurfaceMid and SurfaceBot share their names with slots in
        ''' IMASFrameSurfaceTheme.
        ''' </summary>
        ReadOnly Property SurfaceTop As SKColor
        ReadOnly Property SurfaceMid As SKColor
        ReadOnly Property SurfaceBot As SKColor
        ReadOnly Property MaterialWash As SKColor
        ''' <summary>
        ''' BorderOuter and BorderInner are separate slots, so the two border colors can differ.
        ''' </summary>
        ReadOnly Property BorderOuter As SKColor
        ReadOnly Property BorderInner As SKColor
        ReadOnly Property ShadowBase As SKColor
        ReadOnly Property BackgroundColdTint As SKColor

    End Interface
End Namespace
