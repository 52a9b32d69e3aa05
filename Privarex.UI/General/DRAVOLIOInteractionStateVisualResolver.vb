Imports System.Runtime.CompilerServices
Imports Privarex.UI.Architecture
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace General
''' <summary>
''' Maps a combined interaction state to one theme colour and one profile strength per layer. Colour
''' and strength are resolved separately.
''' </summary>
Friend NotInheritable Class DRAVOLIOInteractionStateVisualResolver

    ''' <summary>
    ''' The constructor is private and every member is Shared, so the class cannot be created from
    ''' outside and is used only through its Shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the theme colour of the fill layer for the winning state of a possibly combined
    ''' flags value, taking the danger or the normal layer by the danger flag. The matching strength
    ''' comes separately from ResolveFillStrength, so a caller needs both results to draw the fill.
    ''' </summary>
    Friend Shared Function ResolveFillColor(
        ByVal theme As IMASAppTheme,
        ByVal kind As CommonEnums.ControlKind,
        ByVal state As DRAVOLIOInteractionState,
        Optional ByVal danger As Boolean = False) As SKColor

        ' With no theme or no interaction section the result is Transparent, so no fill is drawn.
        If theme Is Nothing Then Return SKColors.Transparent
        ' The theme foundation is looked up again for every access below. Catching a null
        ' Interaction section here keeps the later member accesses from running against Nothing.
        If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then Return SKColors.Transparent

        ' Only the single winning state is used; see NormalizeVisualState. The disabled fill has
        ' no danger variant.
        Select Case NormalizeVisualState(state)
            ' This case runs only when the Disabled bit is set, because NormalizeVisualState puts
            ' Disabled ahead of every other bit. A disabled control that is also hovered or
            ' pressed therefore gets the disabled fill, or Transparent if that fill is switched
            ' off.
            Case DRAVOLIOInteractionState.Disabled
                If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Enabled Then
                    Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Color
                End If

            ' Pressed wins over Selected, Focused and Hovered. A control that is pressed and
            ' selected at once shows the pressed layer here.
            Case DRAVOLIOInteractionState.Pressed
                ' Danger picks only the Danger layer. If that layer is disabled the result is
                ' Transparent, with no fallback to the normal layer.
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerPressed.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerPressed.Fill.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Color
                    End If
                End If

            ' Selected follows the same danger rule as Pressed. Each danger state reads only its
            ' own Danger layer, and it falls through to Transparent when that layer is disabled.
            Case DRAVOLIOInteractionState.Selected
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerSelected.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerSelected.Fill.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Color
                    End If
                End If

            Case DRAVOLIOInteractionState.Focused
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerFocused.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerFocused.Fill.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Color
                    End If
                End If

            ' Hovered has the lowest precedence, so this case runs only when no other known bit is
            ' set. The theme layers are named Hover and DangerHover, not Hovered.
            Case DRAVOLIOInteractionState.Hovered
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerHover.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerHover.Fill.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Color
                    End If
                End If
        End Select

        ' Reached for None, and for any state whose matching layer is disabled.
        Return SKColors.Transparent
    End Function

    ''' <summary>
    ''' Follows ResolveFillColor but reads each layer's Ring instead of its Fill. Its strength
    ''' counterpart is ResolveRingStrength, which also gives 0 for Disabled and None.
    ''' </summary>
    Friend Shared Function ResolveRingColor(
        ByVal theme As IMASAppTheme,
        ByVal kind As CommonEnums.ControlKind,
        ByVal state As DRAVOLIOInteractionState,
        Optional ByVal danger As Boolean = False) As SKColor

        ' Uses the same guards as the fill path, so a missing theme or interaction section gives a
        ' Transparent ring rather than an error.
        If theme Is Nothing Then Return SKColors.Transparent
        If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then Return SKColors.Transparent

        ' There is no Disabled case, so a disabled control always gets a Transparent ring.
        Select Case NormalizeVisualState(state)
            ' For example, Pressed Or Focused normalizes to Pressed. The ring then comes from the
            ' Pressed layer, and the Focused ring is not drawn even if it is enabled.
            Case DRAVOLIOInteractionState.Pressed
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerPressed.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerPressed.Ring.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Color
                    End If
                End If

            Case DRAVOLIOInteractionState.Selected
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerSelected.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerSelected.Ring.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Color
                    End If
                End If

            Case DRAVOLIOInteractionState.Focused
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerFocused.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerFocused.Ring.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Color
                    End If
                End If

            Case DRAVOLIOInteractionState.Hovered
                If danger Then
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerHover.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DangerHover.Ring.Color
                    End If
                Else
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Enabled Then
                        Return DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Color
                    End If
                End If
        End Select

        ' Reached for None and Disabled, and for any state whose ring layer is disabled.
        Return SKColors.Transparent
    End Function

    ''' <summary>
    ''' Looks up the interaction profile for the control kind and returns the strength of the
    ''' winning state's fill layer, clamped to 0..1. It never reads the theme, so it works even when
    ''' the colour methods return Transparent.
    ''' </summary>
    Friend Shared Function ResolveFillStrength(
        ByVal kind As CommonEnums.ControlKind,
        ByVal state As DRAVOLIOInteractionState) As Single

        ' Normalizing first makes a combined flags value pick the same state here as in
        ' ResolveFillColor, so colour and strength stay paired.
        Dim normalizedState As DRAVOLIOInteractionState = NormalizeVisualState(state)
        ' Strength comes from the per-kind profile, not from the theme. Theme colour and profile
        ' strength are separate inputs.
        Dim profile As InteractionPersonalityProfiles.InteractionProfile =
            InteractionPersonalityProfiles.ResolveProfile(kind)

        Select Case normalizedState
            Case DRAVOLIOInteractionState.Hovered
                Return ResolveLayerStrength(profile.Hover.Fill)

            Case DRAVOLIOInteractionState.Pressed
                Return ResolveLayerStrength(profile.Pressed.Fill)

            Case DRAVOLIOInteractionState.Selected
                Return ResolveLayerStrength(profile.Selected.Fill)

            Case DRAVOLIOInteractionState.Focused
                Return ResolveLayerStrength(profile.Focused.Fill)

            Case DRAVOLIOInteractionState.Disabled
                ' The disabled strength comes from the profile's DisabledFill layer. That layer
                ' sits beside the per-state layers that have both Fill and Ring, not inside them.
                Return ResolveLayerStrength(profile.DisabledFill)

            ' Only None reaches here, since NormalizeVisualState returns one of the five named
            ' states or None.
            Case Else
                Return 0.0F
        End Select
    End Function

    ''' <summary>
    ''' Uses the same profile lookup as ResolveFillStrength but reads each state's Ring layer
    ''' instead of its Fill.
    ''' </summary>
    Friend Shared Function ResolveRingStrength(
        ByVal kind As CommonEnums.ControlKind,
        ByVal state As DRAVOLIOInteractionState) As Single

        ' Normalizing first keeps the chosen state in step with ResolveRingColor for the same
        ' flags value.
        Dim normalizedState As DRAVOLIOInteractionState = NormalizeVisualState(state)
        Dim profile As InteractionPersonalityProfiles.InteractionProfile =
            InteractionPersonalityProfiles.ResolveProfile(kind)

        Select Case normalizedState
            Case DRAVOLIOInteractionState.Hovered
                Return ResolveLayerStrength(profile.Hover.Ring)

            Case DRAVOLIOInteractionState.Pressed
                Return ResolveLayerStrength(profile.Pressed.Ring)

            Case DRAVOLIOInteractionState.Selected
                Return ResolveLayerStrength(profile.Selected.Ring)

            Case DRAVOLIOInteractionState.Focused
                Return ResolveLayerStrength(profile.Focused.Ring)

            ' Disabled and None give ring strength 0, matching ResolveRingColor.
            Case Else
                Return 0.0F
        End Select
    End Function

    ''' <summary>
    ''' The precedence is Disabled, then Pressed, Selected, Focused, Hovered. For example, Hovered
    ''' Or Pressed gives Pressed, and Disabled Or Hovered gives Disabled.
    ''' </summary>
    Friend Shared Function NormalizeVisualState(
        ByVal state As DRAVOLIOInteractionState) As DRAVOLIOInteractionState

        ' Disabled is tested first, so it overrides every other bit. Disabled Or Pressed Or
        ' Focused still gives Disabled, so no ring is drawn and ResolveFillStrength reads
        ' DisabledFill.
        If Has(state, DRAVOLIOInteractionState.Disabled) Then Return DRAVOLIOInteractionState.Disabled
        If Has(state, DRAVOLIOInteractionState.Pressed) Then Return DRAVOLIOInteractionState.Pressed
        ' Selected beats Focused and Hovered: Selected Or Focused Or Hovered gives Selected.
        If Has(state, DRAVOLIOInteractionState.Selected) Then Return DRAVOLIOInteractionState.Selected
        If Has(state, DRAVOLIOInteractionState.Focused) Then Return DRAVOLIOInteractionState.Focused
        If Has(state, DRAVOLIOInteractionState.Hovered) Then Return DRAVOLIOInteractionState.Hovered

        ' Returned when none of the five bits is set, for example for None itself. Every resolver
        ' then yields Transparent or 0.
        Return DRAVOLIOInteractionState.None
    End Function

    ''' <summary>
    ''' NormalizeVisualState calls this with one flag at a time, so here the test reduces to
    ''' checking that single bit.
    ''' </summary>
    Private Shared Function Has(
        ByVal value As DRAVOLIOInteractionState,
        ByVal state As DRAVOLIOInteractionState) As Boolean

        ' All bits of state must be set in value. For example, value = Hovered Or Focused passes
        ' for Focused. A zero state would always pass.
        Return (value And state) = state
    End Function

    ''' <summary>
    ''' Turns one profile layer into a strength the callers can use. Both strength methods share it,
    ''' so fill and ring get the same enabled check and the same clamp.
    ''' </summary>
    Private Shared Function ResolveLayerStrength(
        ByVal layer As InteractionPersonalityProfiles.InteractionLayerTuning) As Single

        ' A disabled layer gives 0 whatever its stored strength.
        If Not layer.Enabled Then Return 0.0F
        ' For example, a stored strength of 0.35 passes unchanged, while 1.2 becomes 1.
        Return Clamp01(layer.Strength)
    End Function

    ''' <summary>
    ''' Keeps a strength inside the closed range 0 to 1, so callers can use the result as a factor
    ''' without checking it again.
    ''' </summary>
    Private Shared Function Clamp01(ByVal v As Single) As Single
        ' NaN and both infinities map to 0 and are not clamped. So +Infinity gives 0, not 1, while
        ' 1.4 gives 1 and -0.2 gives 0.
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        ' Values already in 0..1, including both ends, pass through unchanged.
        Return v
    End Function

End Class
End Namespace
