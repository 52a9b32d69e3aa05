' Holds a button's four interaction flags as a value type and converts them into the shared
' DRAVOLIOInteractionState flag set used for theming. Because it is a structure, assignments copy
' it, which is why the interaction controller returns new states.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture

Namespace Components

    Friend Structure DRAVOLIOButtonState

        Friend IsEnabled As Boolean
        Friend IsHovered As Boolean
        Friend IsPressed As Boolean
        Friend IsFocused As Boolean

        ''' <summary>
        ''' Starts with hover, press and focus off; only the enabled flag can be chosen.
        ''' </summary>
        Friend Shared Function CreateDefault(Optional ByVal isEnabled As Boolean = True) As DRAVOLIOButtonState
            Return New DRAVOLIOButtonState With {
                .IsEnabled = isEnabled,
                .IsHovered = False,
                .IsPressed = False,
                .IsFocused = False
            }
        End Function

        ''' <summary>
        ''' Each true flag is Or-ed in, and Disabled comes from IsEnabled being False. Selection is
        ''' not stored here and is supplied by the caller. For example, enabled, hovered, pressed
        ''' and isSelected True give Hovered|Pressed|Selected. Conflicting combinations such as
        ''' Disabled|Hovered are kept as they are, and DominantState decides between them.
        ''' </summary>
        Friend Function ToDRAVOLIOInteractionState(Optional ByVal isSelected As Boolean = False) As DRAVOLIOInteractionState
            Dim state As DRAVOLIOInteractionState = DRAVOLIOInteractionState.None

            If Not IsEnabled Then
                state = state Or DRAVOLIOInteractionState.Disabled
            End If

            If IsHovered Then
                state = state Or DRAVOLIOInteractionState.Hovered
            End If

            If IsPressed Then
                state = state Or DRAVOLIOInteractionState.Pressed
            End If

            If IsFocused Then
                state = state Or DRAVOLIOInteractionState.Focused
            End If

            If isSelected Then
                state = state Or DRAVOLIOInteractionState.Selected
            End If

            Return state
        End Function

        Friend Function ToDRAVOLIOInteractionStateSet(Optional ByVal isSelected As Boolean = False) _
            As DRAVOLIOInteractionStateSet

            Return New DRAVOLIOInteractionStateSet(ToDRAVOLIOInteractionState(isSelected))
        End Function

    End Structure

End Namespace
