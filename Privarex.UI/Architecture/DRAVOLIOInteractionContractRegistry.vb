Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' Which interaction states each interaction role may show, and which surface families carry
    ''' interaction profiles.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionContractRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Whether a single visual state (Hovered, Pressed, Selected, Focused or Disabled) is legal
        ''' for the role. None is never a legal state and role None allows nothing. Every other role
        ''' may show hover and disabled, all but Passive focus; pressed and selected belong to the
        ''' roles that can be pressed or selected (floating content neither).
        ''' </summary>
        Friend Shared Function AllowsState(role As DRAVOLIOInteractionRole, state As DRAVOLIOInteractionState) As Boolean
            If role = DRAVOLIOInteractionRole.None Then Return False

            Select Case state
                Case DRAVOLIOInteractionState.Disabled
                    Return True
                Case DRAVOLIOInteractionState.Hovered
                    Return True
                Case DRAVOLIOInteractionState.Focused
                    Return role <> DRAVOLIOInteractionRole.Passive
                Case DRAVOLIOInteractionState.Pressed
                    Select Case role
                        Case DRAVOLIOInteractionRole.Button, DRAVOLIOInteractionRole.Input, DRAVOLIOInteractionRole.Selectable, DRAVOLIOInteractionRole.Menu,
                             DRAVOLIOInteractionRole.Scrollable, DRAVOLIOInteractionRole.Draggable, DRAVOLIOInteractionRole.Composite
                            Return True
                    End Select
                    Return False
                Case DRAVOLIOInteractionState.Selected
                    ' Buttons show Selected too: toggle buttons, and the button surface policy colours it.
                    Return role = DRAVOLIOInteractionRole.Button OrElse
                           role = DRAVOLIOInteractionRole.Selectable OrElse
                           role = DRAVOLIOInteractionRole.Menu OrElse
                           role = DRAVOLIOInteractionRole.Composite
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Roles without pointer states (None, Passive, Floating) fit any family; every other role
        ''' needs a family with an interaction profile.
        ''' </summary>
        Friend Shared Function IsSupported(role As DRAVOLIOInteractionRole, fam As CommonEnums.SurfaceFamily) As Boolean
            Select Case role
                Case DRAVOLIOInteractionRole.None, DRAVOLIOInteractionRole.Passive, DRAVOLIOInteractionRole.Floating
                    Return True
                Case Else
                    Return IsSupported(fam)
            End Select
        End Function

        ''' <summary>
        ''' Families that carry an interaction profile: every concrete control family. None,
        ''' Unknown and the bare float families (MenuSurface, Popup, Flyout) do not.
        ''' </summary>
        Friend Shared Function IsSupported(fam As CommonEnums.SurfaceFamily) As Boolean
            Select Case fam
                Case CommonEnums.SurfaceFamily.None, CommonEnums.SurfaceFamily.Unknown,
                     CommonEnums.SurfaceFamily.MenuSurface, CommonEnums.SurfaceFamily.Popup, CommonEnums.SurfaceFamily.Flyout
                    Return False
                Case Else
                    Return [Enum].IsDefined(GetType(CommonEnums.SurfaceFamily), fam)
            End Select
        End Function

    End Class

End Namespace
