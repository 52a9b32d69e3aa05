Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Tooltip text colour.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTextTheme

        ''' <summary>
        ''' Stores the single text colour as given. Being an SKColor value, it is copied in and
        ''' cannot change afterwards.
        ''' </summary>
        Friend Sub New(text As SKColor)
            _Text = text
        End Sub

        Friend ReadOnly Property Text As SKColor

    End Class
End Namespace
