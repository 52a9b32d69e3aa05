' Updates a button's hover, press, focus and enabled flags in response to pointer, keyboard, focus
' and enable events. Each handler copies the incoming state and changes only the flags its event
' affects. ShouldInvalidate is set only when a flag actually flips, so repeating an identical
' event asks for no repaint. The caller must store each returned State and pass it into the next
' call. A pointer click is reported only by HandleMouseUp after a press recorded by
' HandleMouseDown; HandleKeyboardActivate reports one whenever the button is enabled.
Option Strict On
Option Explicit On

Namespace Components

    ''' <summary>
    ''' Pure transitions on DRAVOLIOButtonState. Each handler returns a new state and whether a repaint
    ''' is needed, and keeps no state of its own.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonInteractionController

        ''' <summary>
        ''' The isEnabled argument is written into the state before anything else, keeping it in
        ''' step with the host between HandleEnabledChanged calls. While disabled, hover and press
        ''' are cleared but focus is kept, and isInside is ignored.
        ''' </summary>
        Friend Function HandleMouseMove(ByVal state As DRAVOLIOButtonState,
                                        ByVal isEnabled As Boolean,
                                        ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult

            ' DRAVOLIOButtonState is a structure, so this copies. The caller's value changes only when
            ' it stores the returned State.
            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsEnabled <> isEnabled Then
                nextState.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If nextState.IsHovered Then
                    nextState.IsHovered = False
                    changed = True
                End If

                If nextState.IsPressed Then
                    nextState.IsPressed = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = nextState,
                    .ShouldInvalidate = changed
                }
            End If

            ' Hover simply follows whether the pointer is inside.
            If nextState.IsHovered <> isInside Then
                nextState.IsHovered = isInside
                changed = True
            End If

            ' Leaving the button cancels the press, and moving back in does not restore it. So
            ' after down inside, move out, move in and up inside, wasPressed in HandleMouseUp is
            ' False and no click is reported.
            If nextState.IsPressed AndAlso Not isInside Then
                nextState.IsPressed = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' A press outside the bounds changes nothing except the enabled sync. A press inside also
        ''' sets hover, in case no move event arrived first.
        ''' </summary>
        Friend Function HandleMouseDown(ByVal state As DRAVOLIOButtonState,
                                        ByVal isEnabled As Boolean,
                                        ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult

            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsEnabled <> isEnabled Then
                nextState.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If nextState.IsHovered Then
                    nextState.IsHovered = False
                    changed = True
                End If

                If nextState.IsPressed Then
                    nextState.IsPressed = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = nextState,
                    .ShouldInvalidate = changed
                }
            End If

            If isInside Then
                If Not nextState.IsPressed Then
                    nextState.IsPressed = True
                    changed = True
                End If

                If Not nextState.IsHovered Then
                    nextState.IsHovered = True
                    changed = True
                End If
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Unlike move and down, the disabled path here also clears focus.
        ''' </summary>
        Friend Function HandleMouseUp(ByVal state As DRAVOLIOButtonState,
                                      ByVal isEnabled As Boolean,
                                      ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult

            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsEnabled <> isEnabled Then
                nextState.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If nextState.IsPressed Then
                    nextState.IsPressed = False
                    changed = True
                End If

                If nextState.IsHovered Then
                    nextState.IsHovered = False
                    changed = True
                End If

                If nextState.IsFocused Then
                    nextState.IsFocused = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = nextState,
                    .ShouldInvalidate = changed
                }
            End If

            ' The pressed flag is read from the input state because nextState.IsPressed is cleared
            ' just below. Pressed True with release outside gives no click, and the press is still
            ' cleared.
            Dim wasPressed As Boolean = state.IsPressed

            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If

            If nextState.IsHovered <> isInside Then
                nextState.IsHovered = isInside
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed,
                .IsClick = wasPressed AndAlso isInside
            }
        End Function

        ''' <summary>
        ''' Asks for a repaint only when the button was not already focused.
        ''' </summary>
        Friend Function HandleFocus(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = Not nextState.IsFocused
            nextState.IsFocused = True

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Clearing the press here means a pointer press in progress at blur can no longer end in a
        ''' click. Hover is left as it is.
        ''' </summary>
        Friend Function HandleBlur(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = nextState.IsFocused OrElse nextState.IsPressed

            nextState.IsFocused = False
            nextState.IsPressed = False

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Enabled activation always reports a click, even when repeated, and gives focus without
        ''' touching IsPressed. When disabled, only the enabled flag is synced and no click is
        ''' reported.
        ''' </summary>
        Friend Function HandleKeyboardActivate(ByVal state As DRAVOLIOButtonState,
                                               ByVal isEnabled As Boolean) As DRAVOLIOButtonInteractionResult

            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsEnabled <> isEnabled Then
                nextState.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                Return New DRAVOLIOButtonInteractionResult With {
                    .State = nextState,
                    .ShouldInvalidate = changed
                }
            End If

            If Not nextState.IsFocused Then
                nextState.IsFocused = True
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed,
                .IsClick = True
            }
        End Function

        ''' <summary>
        ''' Clears hover and press but keeps focus and the enabled flag.
        ''' </summary>
        Friend Function HandleCancel(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If

            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Clears every transient flag, including focus, but leaves IsEnabled untouched.
        ''' </summary>
        Friend Function HandleHostLostFocus(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If

            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If

            If nextState.IsFocused Then
                nextState.IsFocused = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Re-enabling changes only IsEnabled. Hover is not restored until the next HandleMouseMove
        ''' reports the pointer position.
        ''' </summary>
        Friend Function HandleEnabledChanged(ByVal state As DRAVOLIOButtonState,
                                             ByVal isEnabled As Boolean) As DRAVOLIOButtonInteractionResult

            Dim nextState As DRAVOLIOButtonState = state
            Dim changed As Boolean = False

            If nextState.IsEnabled <> isEnabled Then
                nextState.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If nextState.IsHovered Then
                    nextState.IsHovered = False
                    changed = True
                End If

                If nextState.IsPressed Then
                    nextState.IsPressed = False
                    changed = True
                End If

                If nextState.IsFocused Then
                    nextState.IsFocused = False
                    changed = True
                End If
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = nextState,
                .ShouldInvalidate = changed
            }
        End Function

    End Class

End Namespace
