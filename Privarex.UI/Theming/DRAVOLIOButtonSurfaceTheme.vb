Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Nine button surface layers, from the two fill stops down to the top sheen. Values are stored
    ''' as given.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonSurfaceTheme

        ''' <summary>
        ''' The nine SKColor arguments run from fill stops through borders, inner highlight and
        ''' shade, wash and glow to the top sheen. Since all share one type, a misordered call
        ''' compiles and silently shifts layers.
        ''' </summary>
        Friend Sub New(fillTop As SKColor,
                       fillBottom As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       innerHighlight As SKColor,
                       innerShade As SKColor,
                       materialWash As SKColor,
                       bodyGlow As SKColor,
                       topSheen As SKColor)
            ' Each parameter maps to the property of the same name, unlike the renamed fields in
            ' CardVisualPalette.
            _FillTop = fillTop
            _FillBottom = fillBottom
            _BorderOuter = borderOuter
            _BorderInner = borderInner
            _InnerHighlight = innerHighlight
            _InnerShade = innerShade
            _MaterialWash = materialWash
            _BodyGlow = bodyGlow
            _TopSheen = topSheen
        End Sub

        ''' <summary>
        ''' These properties are read-only; a surface differing in one layer needs a new instance.
        ''' </summary>
        Friend ReadOnly Property FillTop As SKColor
        Friend ReadOnly Property FillBottom As SKColor
        Friend ReadOnly Property BorderOuter As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property InnerHighlight As SKColor
        Friend ReadOnly Property InnerShade As SKColor
        Friend ReadOnly Property MaterialWash As SKColor
        Friend ReadOnly Property BodyGlow As SKColor
        Friend ReadOnly Property TopSheen As SKColor

    End Class
End Namespace
