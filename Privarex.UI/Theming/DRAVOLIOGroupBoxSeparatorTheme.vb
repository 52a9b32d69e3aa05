Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Group box separator colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGroupBoxSeparatorTheme

        ''' <summary>
        ''' Both colours are stored as given. The disabled separator is its own argument and is not
        ''' derived from the normal one.
        ''' </summary>
        Friend Sub New(color As SKColor,
                       disabledColor As SKColor)
            _Color = color
            _DisabledColor = disabledColor
        End Sub

        Friend ReadOnly Property Color As SKColor
        Friend ReadOnly Property DisabledColor As SKColor

    End Class
End Namespace
