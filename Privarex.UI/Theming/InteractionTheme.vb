Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Interaction states of one palette. The constructor takes hover, pressed, focused and
    ''' selected, then the danger states in the same order, then the disabled fill.
    ''' </summary>
    Friend NotInheritable Class InteractionTheme
        Implements IMASInteractionTheme

        ''' <summary>
        ''' Takes the four normal states, then the four danger states in the same order, then one
        ''' disabled layer. Eight parameters share DRAVOLIOInteractionThemeState, so swapping
        ''' pressed and dangerPressed, for example, compiles and only shows on screen.
        ''' </summary>
        Friend Sub New(hover As DRAVOLIOInteractionThemeState,
                       pressed As DRAVOLIOInteractionThemeState,
                       focused As DRAVOLIOInteractionThemeState,
                       selected As DRAVOLIOInteractionThemeState,
                       dangerHover As DRAVOLIOInteractionThemeState,
                       dangerPressed As DRAVOLIOInteractionThemeState,
                       dangerFocused As DRAVOLIOInteractionThemeState,
                       dangerSelected As DRAVOLIOInteractionThemeState,
                       disabledFill As DRAVOLIOInteractionThemeLayer)
            ' Values are stored as given, with no Nothing checks and no derivation. The danger
            ' states are not computed from the normal ones, so each must be supplied explicitly.
            _Hover = hover
            _Pressed = pressed
            _Focused = focused
            _Selected = selected
            _DangerHover = dangerHover
            _DangerPressed = dangerPressed
            _DangerFocused = dangerFocused
            _DangerSelected = dangerSelected
            ' DisabledFill has the type DRAVOLIOInteractionThemeLayer, not a state type like the
            ' other eight. There is a single one, with no danger counterpart in this class.
            _DisabledFill = disabledFill
        End Sub

        ''' <summary>
        ''' Each property implements the same-named IMASInteractionTheme member and is set only in
        ''' the constructor, so an interaction theme stays unchanged for its whole life.
        ''' </summary>
        Public ReadOnly Property Hover As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Hover
        Public ReadOnly Property Pressed As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Pressed
        Public ReadOnly Property Focused As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Focused
        Public ReadOnly Property Selected As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Selected
        Public ReadOnly Property DangerHover As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.DangerHover
        Public ReadOnly Property DangerPressed As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.DangerPressed
        Public ReadOnly Property DangerFocused As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.DangerFocused
        Public ReadOnly Property DangerSelected As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.DangerSelected
        Public ReadOnly Property DisabledFill As DRAVOLIOInteractionThemeLayer Implements IMASInteractionTheme.DisabledFill

    End Class
End Namespace
