Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Frame surface colours: fill, hairlines, the three gradient stops, wash, cold tint, borders,
    ''' shadow, accent, top lift and bottom anchor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFrameThemeProfile

        ''' <summary>
        ''' The constructor stores fourteen colours unchanged. Because every parameter is an
        ''' SKColor, a swapped positional argument compiles without complaint and only shows as a
        ''' wrong colour.
        ''' </summary>
        Friend Sub New(fallbackFill As SKColor, borderHairline As SKColor, separatorHairline As SKColor,
                       surfaceTop As SKColor, surfaceMid As SKColor, surfaceBottom As SKColor,
                       materialWash As SKColor, coldTint As SKColor, borderOuter As SKColor, borderInner As SKColor,
                       shadowBase As SKColor, borderAccent As SKColor, topLift As SKColor, bottomAnchor As SKColor)
            ' No colour is checked, so a fully transparent value is kept as given.
            Me.FallbackFill = fallbackFill
            Me.BorderHairline = borderHairline
            Me.SeparatorHairline = separatorHairline
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBottom = surfaceBottom
            Me.MaterialWash = materialWash
            Me.ColdTint = coldTint
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.ShadowBase = shadowBase
            Me.BorderAccent = borderAccent
            Me.TopLift = topLift
            Me.BottomAnchor = bottomAnchor
        End Sub

        ''' <summary>
        ''' Every property is read-only and assigned only in the constructor, so a profile stays
        ''' fixed after it is built.
        ''' </summary>
        Friend ReadOnly Property FallbackFill As SKColor
        Friend ReadOnly Property BorderHairline As SKColor
        Friend ReadOnly Property SeparatorHairline As SKColor
        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor
        Friend ReadOnly Property SurfaceBottom As SKColor
        Friend ReadOnly Property MaterialWash As SKColor
        Friend ReadOnly Property ColdTint As SKColor
        Friend ReadOnly Property BorderOuter As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property ShadowBase As SKColor
        Friend ReadOnly Property BorderAccent As SKColor
        Friend ReadOnly Property TopLift As SKColor
        Friend ReadOnly Property BottomAnchor As SKColor

    End Class

End Namespace
