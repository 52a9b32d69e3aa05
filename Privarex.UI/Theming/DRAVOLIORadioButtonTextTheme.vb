Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Radio button label colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadioButtonTextTheme

        ''' <summary>
        ''' Keeps the normal and disabled label colours exactly as given, without checks.
        ''' </summary>
        Friend Sub New(normal As SKColor,
                       disabled As SKColor)
            _Normal = normal
            _Disabled = disabled
        End Sub

        ''' <summary>
        ''' Read-only, so the label theme cannot change after it is built.
        ''' </summary>
        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
