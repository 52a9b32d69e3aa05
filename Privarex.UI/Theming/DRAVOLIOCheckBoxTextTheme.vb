Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Check box label colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCheckBoxTextTheme

        ''' <summary>
        ''' Both label colours are stored unchanged and cannot be modified afterwards.
        ''' </summary>
        Friend Sub New(normal As SKColor,
                       disabled As SKColor)
            _Normal = normal
            _Disabled = disabled
        End Sub

        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
