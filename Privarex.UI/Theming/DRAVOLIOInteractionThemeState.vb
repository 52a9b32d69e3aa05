Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' One interaction state: a fill layer and a ring layer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionThemeState

        Friend Sub New(fill As DRAVOLIOInteractionThemeLayer,
                       ring As DRAVOLIOInteractionThemeLayer)
            _Fill = fill
            _Ring = ring
        End Sub

        Friend ReadOnly Property Fill As DRAVOLIOInteractionThemeLayer
        Friend ReadOnly Property Ring As DRAVOLIOInteractionThemeLayer

        ''' <summary>A state whose fill and ring are both disabled.</summary>
        Friend Shared ReadOnly None As New DRAVOLIOInteractionThemeState(DRAVOLIOInteractionThemeLayer.None, DRAVOLIOInteractionThemeLayer.None)

    End Class
End Namespace
