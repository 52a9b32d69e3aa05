Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' List surface tones, in the same fourteen slots as the frame surface theme.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListSurfaceTheme

        Friend Sub New(fallbackFill As SKColor,
                       borderHairline As SKColor,
                       separatorHairline As SKColor,
                       surfaceTop As SKColor,
                       surfaceMid As SKColor,
                       surfaceBot As SKColor,
                       materialWash As SKColor,
                       coldTint As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       shadowBase As SKColor,
                       borderAccent As SKColor,
                       topLift As SKColor,
                       bottomAnchor As SKColor)
            _FallbackFill = fallbackFill
            _BorderHairline = borderHairline
            _SeparatorHairline = separatorHairline
            _SurfaceTop = surfaceTop
            _SurfaceMid = surfaceMid
            _SurfaceBot = surfaceBot
            _MaterialWash = materialWash
            _ColdTint = coldTint
            _BorderOuter = borderOuter
            _BorderInner = borderInner
            _ShadowBase = shadowBase
            _BorderAccent = borderAccent
            _TopLift = topLift
            _BottomAnchor = bottomAnchor
        End Sub

        Friend ReadOnly Property FallbackFill As SKColor
        Friend ReadOnly Property BorderHairline As SKColor
        Friend ReadOnly Property SeparatorHairline As SKColor
        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor
        Friend ReadOnly Property SurfaceBot As SKColor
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
