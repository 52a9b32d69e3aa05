Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Numeric field spin control colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputNumericTheme

        ''' <summary>
        ''' Constructor taking the spin control highlight, the glyph colour and the glyph colour for
        ''' a disabled field.
        ''' </summary>
        Friend Sub New(controlHighlight As SKColor,
                       glyph As SKColor,
                       disabledGlyph As SKColor)
        End Sub

    End Class
End Namespace
