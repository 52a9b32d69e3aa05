Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Colours of one toast tone: the accent and the lifetime bar.
    ''' </summary>
    Friend NotInheritable Class ToastTonePaletteTheme

        Friend Sub New(accent As SKColor, lifetimeBar As SKColor)
            Me.Accent = accent
            Me.LifetimeBar = lifetimeBar
        End Sub

        Friend ReadOnly Property Accent As SKColor
        Friend ReadOnly Property LifetimeBar As SKColor

    End Class
End Namespace
