Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Plain group box surface stops and the alpha scale used when disabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGroupBoxSurfaceTheme

        ''' <summary>
        ''' The three plain stops are stored as given and keep their top, mid and bottom order.
        ''' </summary>
        Friend Sub New(plainTop As SKColor,
                       plainMid As SKColor,
                       plainBottom As SKColor,
                       plainDisabledAlphaScale As Single)
            _PlainTop = plainTop
            _PlainMid = plainMid
            _PlainBottom = plainBottom
            ' The disabled alpha scale is a Single stored without clamping. Any range rule must be
            ' applied where the scale is used.
            _PlainDisabledAlphaScale = plainDisabledAlphaScale
        End Sub

        Friend ReadOnly Property PlainTop As SKColor
        Friend ReadOnly Property PlainMid As SKColor
        Friend ReadOnly Property PlainBottom As SKColor
        Friend ReadOnly Property PlainDisabledAlphaScale As Single

    End Class
End Namespace
