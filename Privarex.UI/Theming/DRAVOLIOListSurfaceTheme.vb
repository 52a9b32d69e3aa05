Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' List surface tones, in the same fourteen slots as the frame surface theme.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListSurfaceTheme

        ''' <summary>
        ''' Every parameter is an SKColor, so arguments given in the wrong order still compile and
        ''' are accepted without complaint.
        ''' </summary>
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
            ' Of the fourteen tones, the border hairline and the top and middle surface stops are
            ' the ones this type exposes, each stored unchanged.
            _BorderHairline = borderHairline
            _SurfaceTop = surfaceTop
            _SurfaceMid = surfaceMid
        End Sub

        ''' <summary>
        ''' These three properties are read-only and set only in the constructor.
        ''' </summary>
        Friend ReadOnly Property BorderHairline As SKColor
        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor

    End Class
End Namespace
