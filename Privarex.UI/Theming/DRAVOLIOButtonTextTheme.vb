Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Text and icon colours of a button, enabled and disabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonTextTheme

        ''' <summary>
        ''' Enabled and disabled colours are separate arguments; nothing derives the disabled tones
        ''' from the enabled ones.
        ''' </summary>
        Friend Sub New(text As SKColor,
                       icon As SKColor,
                       disabledText As SKColor,
                       disabledIcon As SKColor)
            _Text = text
            _Icon = icon
            _DisabledText = disabledText
            _DisabledIcon = disabledIcon
        End Sub

        ''' <summary>
        ''' All four colours are fixed after construction.
        ''' </summary>
        Friend ReadOnly Property Text As SKColor
        Friend ReadOnly Property Icon As SKColor
        Friend ReadOnly Property DisabledText As SKColor
        Friend ReadOnly Property DisabledIcon As SKColor

    End Class
End Namespace
