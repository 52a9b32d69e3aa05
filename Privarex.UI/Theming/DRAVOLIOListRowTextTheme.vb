Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Text colours of list rows: normal and disabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListRowTextTheme

        Friend Sub New(normal As SKColor, disabled As SKColor)
            Me.Normal = normal
            Me.Disabled = disabled
        End Sub

        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
