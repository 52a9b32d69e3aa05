Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' One interaction layer (a fill or a ring): drawn only when Enabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionThemeLayer

        ''' <summary>A disabled, transparent layer.</summary>
        Friend Shared ReadOnly None As New DRAVOLIOInteractionThemeLayer(False, SKColors.Transparent)

        Friend Sub New(enabled As Boolean, color As SKColor)
            Me.Enabled = enabled
            Me.Color = color
        End Sub

        Friend ReadOnly Property Enabled As Boolean
        Friend ReadOnly Property Color As SKColor

    End Class
End Namespace
