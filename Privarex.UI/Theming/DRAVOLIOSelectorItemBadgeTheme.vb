Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selector item badge fill and text colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectorItemBadgeTheme

        ''' <summary>
        ''' Stores the badge background and text colours unchanged; nothing checks that they
        ''' contrast.
        ''' </summary>
        Friend Sub New(backColor As SKColor,
                       textColor As SKColor)
            _BackColor = backColor
            _TextColor = textColor
        End Sub

        ''' <summary>
        ''' Both colours are read-only and set only in the constructor.
        ''' </summary>
        Friend ReadOnly Property BackColor As SKColor
        Friend ReadOnly Property TextColor As SKColor

    End Class
End Namespace
