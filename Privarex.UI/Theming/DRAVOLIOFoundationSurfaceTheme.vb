Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Foundation surface tones. The constructor takes them in derivation order: the edge glow is
    ''' the darker bottom stop and the glass highlight the mid stop.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSurfaceTheme
        Implements IMASFoundationSurfaceTheme

        ''' <summary>
        ''' The third and eighth arguments fill SurfaceBot and SurfaceMid, not properties named
        ''' after them. Both are SKColor, so passing them in swapped order compiles and exchanges
        ''' the bottom and mid stops.
        ''' </summary>
        Friend Sub New(backgroundColdTint As SKColor,
                       materialWash As SKColor,
                       edgeGlow As SKColor,
                       surfaceTop As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       shadowBase As SKColor,
                       glassHighlight As SKColor)
            _BackgroundColdTint = backgroundColdTint
            _MaterialWash = materialWash
            ' SurfaceBot is assigned from edgeGlow here; no property named EdgeGlow exists.
            _SurfaceBot = edgeGlow
            _SurfaceTop = surfaceTop
            _BorderOuter = borderOuter
            _BorderInner = borderInner
            _ShadowBase = shadowBase
            ' SurfaceMid is assigned last, from glassHighlight, even though it sits between
            ' SurfaceTop and SurfaceBot in the gradient.
            _SurfaceMid = glassHighlight
        End Sub

        ''' <summary>
        ''' These properties implement IMASFoundationSurfaceTheme and are read-only. Consumers see
        ''' the stop names, not the constructor's derivation names.
        ''' </summary>
        Public ReadOnly Property BackgroundColdTint As SKColor Implements IMASFoundationSurfaceTheme.BackgroundColdTint
        Public ReadOnly Property MaterialWash As SKColor Implements IMASFoundationSurfaceTheme.MaterialWash
        Public ReadOnly Property SurfaceBot As SKColor Implements IMASFoundationSurfaceTheme.SurfaceBot
        Public ReadOnly Property SurfaceTop As SKColor Implements IMASFoundationSurfaceTheme.SurfaceTop
        Public ReadOnly Property BorderOuter As SKColor Implements IMASFoundationSurfaceTheme.BorderOuter
        Public ReadOnly Property BorderInner As SKColor Implements IMASFoundationSurfaceTheme.BorderInner
        Public ReadOnly Property ShadowBase As SKColor Implements IMASFoundationSurfaceTheme.ShadowBase
        Public ReadOnly Property SurfaceMid As SKColor Implements IMASFoundationSurfaceTheme.SurfaceMid

    End Class
End Namespace
