Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Input interaction states and the disabled fill.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputStateTheme

        ''' <summary>
        ''' Keeps the three state objects and the disabled fill layer by reference, as given; a
        ''' Nothing argument is stored as Nothing, because none is replaced with a None instance
        ''' here.
        ''' </summary>
        Friend Sub New(hover As DRAVOLIOInteractionThemeState,
                       pressed As DRAVOLIOInteractionThemeState,
                       focused As DRAVOLIOInteractionThemeState,
                       disabledFill As DRAVOLIOInteractionThemeLayer)
            _Hover = hover
            _Pressed = pressed
            _Focused = focused
            _DisabledFill = disabledFill
        End Sub

        ''' <summary>
        ''' Hover, Pressed and Focused each pair a fill layer with a ring layer, while DisabledFill
        ''' is a single layer rather than a fill-and-ring state.
        ''' </summary>
        Friend ReadOnly Property Hover As DRAVOLIOInteractionThemeState
        Friend ReadOnly Property Pressed As DRAVOLIOInteractionThemeState
        Friend ReadOnly Property Focused As DRAVOLIOInteractionThemeState
        Friend ReadOnly Property DisabledFill As DRAVOLIOInteractionThemeLayer

    End Class
End Namespace
