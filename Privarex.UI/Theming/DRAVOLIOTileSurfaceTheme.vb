Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Tile surface stops, borders and inner light and shade.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileSurfaceTheme

        ''' <summary>
        ''' Takes the three base stops as top, middle and bottom, then the two border colours, then
        ''' the inner light values. All are SKColor and are stored without reordering or blending,
        ''' so position alone decides which colour becomes which stop.
        ''' </summary>
        Friend Sub New(baseTop As SKColor,
                       baseMid As SKColor,
                       baseBottom As SKColor,
                       borderHairline As SKColor,
                       borderInner As SKColor,
                       innerHighlight As SKColor,
                       innerShade As SKColor)
            _BaseTop = baseTop
            _BaseMid = baseMid
            _BaseBottom = baseBottom
            _BorderHairline = borderHairline
            _BorderInner = borderInner
            _InnerHighlight = innerHighlight
        End Sub

        ''' <summary>
        ''' Read-only auto-properties assigned only in the constructor. All are SKColor value types,
        ''' so the surface theme never changes once built.
        ''' </summary>
        Friend ReadOnly Property BaseTop As SKColor
        Friend ReadOnly Property BaseMid As SKColor
        Friend ReadOnly Property BaseBottom As SKColor
        Friend ReadOnly Property BorderHairline As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property InnerHighlight As SKColor

    End Class
End Namespace
