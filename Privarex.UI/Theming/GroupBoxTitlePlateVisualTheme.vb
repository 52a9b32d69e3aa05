Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' One title plate strength: shadow, fill stops and strokes, enabled then disabled.
    ''' </summary>
    Friend NotInheritable Class GroupBoxTitlePlateVisualTheme

        ''' <summary>
        ''' Takes the five enabled colours (shadow, top, bottom, outer stroke, inner stroke), then
        ''' the same five for the disabled state in the same order. All ten are SKColor, so only
        ''' position keeps the enabled and disabled sets apart, and a swap compiles without
        ''' complaint.
        ''' </summary>
        Friend Sub New(shadow As SKColor,
                       top As SKColor,
                       bottom As SKColor,
                       outerStroke As SKColor,
                       innerStroke As SKColor,
                       disabledShadow As SKColor,
                       disabledTop As SKColor,
                       disabledBottom As SKColor,
                       disabledOuterStroke As SKColor,
                       disabledInnerStroke As SKColor)
            _Shadow = shadow
            _Top = top
            _Bottom = bottom
            _OuterStroke = outerStroke
            _InnerStroke = innerStroke
            _DisabledShadow = disabledShadow
            _DisabledTop = disabledTop
            _DisabledBottom = disabledBottom
            _DisabledOuterStroke = disabledOuterStroke
            _DisabledInnerStroke = disabledInnerStroke
        End Sub

        ''' <summary>
        ''' Read-only auto-properties set once in the constructor. Because SKColor is a value type,
        ''' the ten colours are copies, and the plate theme cannot change after it is built.
        ''' </summary>
        Friend ReadOnly Property Shadow As SKColor
        Friend ReadOnly Property Top As SKColor
        Friend ReadOnly Property Bottom As SKColor
        Friend ReadOnly Property OuterStroke As SKColor
        Friend ReadOnly Property InnerStroke As SKColor
        Friend ReadOnly Property DisabledShadow As SKColor
        Friend ReadOnly Property DisabledTop As SKColor
        Friend ReadOnly Property DisabledBottom As SKColor
        Friend ReadOnly Property DisabledOuterStroke As SKColor
        Friend ReadOnly Property DisabledInnerStroke As SKColor

    End Class
End Namespace
