Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Numeric field spin control colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputNumericTheme

        Friend Sub New(controlHighlight As SKColor,
                       glyph As SKColor,
                       disabledGlyph As SKColor)
            _ControlHighlight = controlHighlight
            _Glyph = glyph
            _DisabledGlyph = disabledGlyph
        End Sub

        Friend ReadOnly Property ControlHighlight As SKColor
        Friend ReadOnly Property Glyph As SKColor
        Friend ReadOnly Property DisabledGlyph As SKColor

    End Class
End Namespace
