Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Colours of media controls: normal and selected fill, border, icon and muted icon.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaControlTheme

        Friend Sub New(fill As SKColor, fillSelected As SKColor, border As SKColor, icon As SKColor, iconMuted As SKColor)
            Me.Fill = fill
            Me.FillSelected = fillSelected
            Me.Border = border
            Me.Icon = icon
        End Sub

        Friend ReadOnly Property Fill As SKColor
        Friend ReadOnly Property FillSelected As SKColor
        Friend ReadOnly Property Border As SKColor
        Friend ReadOnly Property Icon As SKColor

    End Class
End Namespace
