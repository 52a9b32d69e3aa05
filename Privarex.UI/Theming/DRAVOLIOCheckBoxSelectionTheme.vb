Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Checked box fill, ring and glyph colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCheckBoxSelectionTheme

        ''' <summary>
        ''' The three colours are stored as given. Nothing derives the ring or glyph from the fill.
        ''' </summary>
        Friend Sub New(fillBase As SKColor,
                       ringBase As SKColor,
                       glyphColor As SKColor)
            _FillBase = fillBase
            _RingBase = ringBase
            _GlyphColor = glyphColor
        End Sub

        ''' <summary>
        ''' Read-only properties; a different checked look needs a new instance.
        ''' </summary>
        Friend ReadOnly Property FillBase As SKColor
        Friend ReadOnly Property RingBase As SKColor
        Friend ReadOnly Property GlyphColor As SKColor

    End Class
End Namespace
