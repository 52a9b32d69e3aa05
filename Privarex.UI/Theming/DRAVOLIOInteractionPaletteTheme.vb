Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' An interaction theme built from explicit states, for palettes (such as menu bars) that have
    ''' no danger variants: each Danger state is the matching normal state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionPaletteTheme
        Implements IMASInteractionTheme

        ''' <summary>
        ''' The state fields are assigned once in the constructor and never reassigned.
        ''' </summary>
        Private ReadOnly _hover As DRAVOLIOInteractionThemeState
        Private ReadOnly _pressed As DRAVOLIOInteractionThemeState
        Private ReadOnly _selected As DRAVOLIOInteractionThemeState
        Private ReadOnly _focused As DRAVOLIOInteractionThemeState
        Private ReadOnly _disabledFill As DRAVOLIOInteractionThemeLayer

        ''' <summary>
        ''' The four states are stored as given, so a Nothing state stays Nothing; only the disabled
        ''' fill receives a default.
        ''' </summary>
        Friend Sub New(hover As DRAVOLIOInteractionThemeState,
                       pressed As DRAVOLIOInteractionThemeState,
                       selected As DRAVOLIOInteractionThemeState,
                       focused As DRAVOLIOInteractionThemeState,
                       disabledFill As DRAVOLIOInteractionThemeLayer)
            _hover = hover
            _pressed = pressed
            _selected = selected
            _focused = focused
            ' If(disabledFill, None) replaces a Nothing layer with the shared disabled,
            ' transparent layer, so DisabledFill never returns Nothing.
            _disabledFill = If(disabledFill, DRAVOLIOInteractionThemeLayer.None)
        End Sub

        ''' <summary>
        ''' One property implements both Hover and DangerHover, so both interface members return the
        ''' same instance; the same pairing holds for Pressed, Selected and Focused.
        ''' </summary>
        Public ReadOnly Property Hover As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Hover, IMASInteractionTheme.DangerHover
            Get
                Return _hover
            End Get
        End Property

        ''' <summary>
        ''' DangerPressed shares this getter with Pressed.
        ''' </summary>
        Public ReadOnly Property Pressed As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Pressed, IMASInteractionTheme.DangerPressed
            Get
                Return _pressed
            End Get
        End Property

        ''' <summary>
        ''' Selected and DangerSelected both read _selected.
        ''' </summary>
        Public ReadOnly Property Selected As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Selected, IMASInteractionTheme.DangerSelected
            Get
                Return _selected
            End Get
        End Property

        ''' <summary>
        ''' Focused and DangerFocused both read _focused.
        ''' </summary>
        Public ReadOnly Property Focused As DRAVOLIOInteractionThemeState Implements IMASInteractionTheme.Focused, IMASInteractionTheme.DangerFocused
            Get
                Return _focused
            End Get
        End Property

        ''' <summary>
        ''' DisabledFill has no danger counterpart and implements only its own interface member.
        ''' </summary>
        Public ReadOnly Property DisabledFill As DRAVOLIOInteractionThemeLayer Implements IMASInteractionTheme.DisabledFill
            Get
                Return _disabledFill
            End Get
        End Property

    End Class
End Namespace
