' Interaction overlays for hover, pressed, selected and focused, given once in a normal set and
' once in a danger set, each a DRAVOLIOInteractionThemeState.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASInteractionTheme

        ReadOnly Property Hover As DRAVOLIOInteractionThemeState
        ReadOnly Property Pressed As DRAVOLIOInteractionThemeState
        ReadOnly Property Selected As DRAVOLIOInteractionThemeState
        ReadOnly Property Focused As DRAVOLIOInteractionThemeState
        ''' <summary>
        ''' The danger set mirrors the four normal states one for one.
        ''' </summary>
        ReadOnly Property DangerHover As DRAVOLIOInteractionThemeState
        ReadOnly Property DangerPressed As DRAVOLIOInteractionThemeState
        ReadOnly Property DangerSelected As DRAVOLIOInteractionThemeState
        ReadOnly Property DangerFocused As DRAVOLIOInteractionThemeState
        ''' <summary>
        ''' Disabled has only a single fill layer rather than a full state, and it has no danger
        ''' variant.
        ''' </summary>
        ReadOnly Property DisabledFill As DRAVOLIOInteractionThemeLayer

    End Interface
End Namespace
