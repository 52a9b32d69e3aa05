Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Tab navigation glyph colour.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabNavTheme

        ''' <summary>
        ''' Stores the one glyph colour as given. SKColor is a value type, so the theme holds its
        ''' own copy and cannot change afterwards.
        ''' </summary>
        Friend Sub New(iconColor As SKColor)
            _IconColor = iconColor
        End Sub

        Friend ReadOnly Property IconColor As SKColor

    End Class
End Namespace
