Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' One card palette: surface stops, sheen, shade, wash, borders, cold tones, hover accent and
    ''' its stop weights.
    ''' </summary>
    Friend NotInheritable Class CardVisualPalette

        ''' <summary>
        ''' The parameter names differ from the property names: highlightTint is stored as Sheen,
        ''' shadow as InnerShade, wash as NoiseTint, outer and inner as the two borders, and hover
        ''' as AccentTint. Read the assignments below before passing arguments by name.
        ''' </summary>
        Friend Sub New(top As SKColor,
                       mid As SKColor,
                       bottom As SKColor,
                       highlightTint As SKColor,
                       shadow As SKColor,
                       wash As SKColor,
                       outer As SKColor,
                       inner As SKColor,
                       coldShadow As SKColor,
                       coldTint As SKColor,
                       hover As SKColor,
                       accentTopT As Single,
                       accentMidT As Single,
                       accentBotT As Single)
            ' The three surface stops keep their top, mid and bottom order, so swapping top and
            ' bottom arguments inverts the gradient without any error.
            _SurfaceTop = top
            _SurfaceMid = mid
            _SurfaceBot = bottom
            _Sheen = highlightTint
            _InnerShade = shadow
            _NoiseTint = wash
            _BorderOuter = outer
            _BorderInner = inner
            _ColdTint = coldTint
            _AccentTint = hover
            ' The three accent stop weights are stored unchecked, and nothing here enforces their
            ' order or a 0 to 1 range. Any such rule must hold where the palette is built.
            _AccentTopT = accentTopT
            _AccentMidT = accentMidT
            _AccentBotT = accentBotT
        End Sub

        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor
        Friend ReadOnly Property SurfaceBot As SKColor
        Friend ReadOnly Property Sheen As SKColor
        Friend ReadOnly Property InnerShade As SKColor
        Friend ReadOnly Property NoiseTint As SKColor
        Friend ReadOnly Property BorderOuter As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property ColdTint As SKColor
        Friend ReadOnly Property AccentTint As SKColor
        ''' <summary>
        ''' These Single weights pair with AccentTint. Every property here is read-only, so the
        ''' palette cannot change after construction.
        ''' </summary>
        Friend ReadOnly Property AccentTopT As Single
        Friend ReadOnly Property AccentMidT As Single
        Friend ReadOnly Property AccentBotT As Single

    End Class
End Namespace
