Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Search field glyph colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputSearchTheme

        Friend Sub New(glyph As SKColor,
                       disabledGlyph As SKColor)
            _Glyph = glyph
            _DisabledGlyph = disabledGlyph
        End Sub

        Friend ReadOnly Property Glyph As SKColor
        Friend ReadOnly Property DisabledGlyph As SKColor

    End Class
End Namespace
