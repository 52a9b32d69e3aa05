Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Search field glyph colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputSearchTheme

        ''' <summary>
        ''' Constructor taking the search glyph colour and the glyph colour for a disabled field.
        ''' </summary>
        Friend Sub New(glyph As SKColor,
                       disabledGlyph As SKColor)
        End Sub

    End Class
End Namespace
