Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selector item hairline, shadow, text and icon colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectorItemCoreTheme

        ''' <summary>
        ''' Takes seven colours: the hairline, the shadow base, the text colour, and four icon tones
        ''' for the resting, glow, lift and selected looks.
        ''' </summary>
        Friend Sub New(hairline As SKColor,
                       shadowBase As SKColor,
                       textColor As SKColor,
                       iconColor As SKColor,
                       iconGlowColor As SKColor,
                       iconLiftColor As SKColor,
                       iconSelectedColor As SKColor)
            ' These six colours are exposed by the properties below, each stored unchanged.
            _Hairline = hairline
            _TextColor = textColor
            _IconColor = iconColor
            _IconGlowColor = iconGlowColor
            _IconLiftColor = iconLiftColor
            _IconSelectedColor = iconSelectedColor
        End Sub

        ''' <summary>
        ''' Read-only, so a core theme is fixed once built.
        ''' </summary>
        Friend ReadOnly Property Hairline As SKColor
        Friend ReadOnly Property TextColor As SKColor
        Friend ReadOnly Property IconColor As SKColor
        Friend ReadOnly Property IconGlowColor As SKColor
        Friend ReadOnly Property IconLiftColor As SKColor
        Friend ReadOnly Property IconSelectedColor As SKColor

    End Class
End Namespace
