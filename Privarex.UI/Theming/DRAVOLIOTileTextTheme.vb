Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Tile text colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileTextTheme

        ''' <summary>
        ''' Stores the normal, muted and disabled colours in that order, unchanged. All three are
        ''' SKColor, so a swapped argument compiles and only shows as a wrong text tone.
        ''' </summary>
        Friend Sub New(normal As SKColor,
                       muted As SKColor,
                       disabled As SKColor)
            _Normal = normal
            _Muted = muted
            _Disabled = disabled
        End Sub

        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Muted As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
