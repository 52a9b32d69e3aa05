Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Resting fill and border of a list row.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListRowSurfaceTheme

        Friend Sub New(fill As SKColor,
                       border As SKColor)
            _Fill = fill
            _Border = border
        End Sub

        Friend ReadOnly Property Fill As SKColor
        Friend ReadOnly Property Border As SKColor

    End Class
End Namespace
