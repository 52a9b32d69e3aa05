' Stores overlay geometry per interaction state: a shape and extra fill and ring insets for Hover,
' Pressed, Selected and Focused, looked up by surface family or by control kind. Resolve(family)
' picks a family baseline. Resolve(kind) starts from the baseline of the kind's mapped family and
' then swaps in a fixed profile for a few kinds. Both validate the result before returning it.
' ResolveState then picks one state's entry, after normalizing the state, and returns a zero-inset
' Closed entry for None and Disabled. Insets are checked twice: when MakeState builds each entry,
' and again by ValidateProfile, which also checks that the shape is a defined enum value.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values

Namespace General

    ''' <summary>
    ''' Static table of overlay geometry for each interaction state, looked up by surface family or
    ''' control kind. Insets are in units, and DRAVOLIOVisualInteractionScenarios.UnitsToPx turns one
    ''' unit into 0.5 px.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualInteractionGeometryProfiles

        ''' <summary>
        ''' The private constructor stops instances from being made, so every member is used through
        ''' the class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Geometry for one state. A default-constructed value has both insets at zero, so an entry
        ''' that is never assigned adds no inset.
        ''' </summary>
        Friend Structure InteractionGeometryStateProfile
            Friend Shape As DRAVOLIOVisualInteractionOverlayShape
            Friend ExtraFillInsetUnits As Single
            Friend ExtraRingInsetUnits As Single
        End Structure

        ''' <summary>
        ''' Holds only the four active states. None and Disabled have no slot here, and ResolveState
        ''' answers them with a fixed Closed, zero-inset entry.
        ''' </summary>
        Friend Structure InteractionGeometryProfile
            Friend Hover As InteractionGeometryStateProfile
            Friend Pressed As InteractionGeometryStateProfile
            Friend Selected As InteractionGeometryStateProfile
            Friend Focused As InteractionGeometryStateProfile
        End Structure

        ''' <summary>
        ''' Any family without a case in ResolveFamilyBaseline throws NotSupportedException.
        ''' Validation errors carry a "family=..." prefix, so a failure points at the requested
        ''' family.
        ''' </summary>
        Friend Shared Function Resolve(ByVal fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
            Dim p As InteractionGeometryProfile = ResolveFamilyBaseline(fam)
            ValidateProfile(p, $"family={fam}")
            Return p
        End Function

        ''' <summary>
        ''' The family baseline is resolved before the kind overrides are checked. A kind whose
        ''' mapped family has no baseline therefore throws, even when the kind is one of the
        ''' overridden ones below.
        ''' </summary>
        Friend Shared Function Resolve(ByVal kind As CommonEnums.ControlKind) As InteractionGeometryProfile
            Dim p As InteractionGeometryProfile = ResolveFamilyBaseline(CommonEnums.MapKindToFamily(kind))

            Select Case kind
                Case CommonEnums.ControlKind.ListRow,
                     CommonEnums.ControlKind.TreeRow,
                     CommonEnums.ControlKind.ListViewRow,
                     CommonEnums.ControlKind.ListViewHeader
                    ' Replaces the family baseline completely. Row-like kinds get only a pressed
                    ' fill inset of 0.35 units and no ring inset.
                    p = BuildListRowProfile()

                Case CommonEnums.ControlKind.ToggleSwitch,
                     CommonEnums.ControlKind.TreeView,
                     CommonEnums.ControlKind.ListView
                    ' These kinds use the regular pressed insets (0.9 fill, 0.6 ring), whatever
                    ' baseline their mapped family would give.
                    p = BuildRegularClosedProfile()
            End Select

            ValidateProfile(p, $"kind={kind}")
            Return p
        End Function

        ''' <summary>
        ''' Builds and validates the whole profile on every call, then picks one state from it.
        ''' </summary>
        Friend Shared Function ResolveState(
    ByVal fam As CommonEnums.SurfaceFamily,
    ByVal state As DRAVOLIOInteractionState) As InteractionGeometryStateProfile

            Return ResolveState(Resolve(fam), state)

        End Function

        Friend Shared Function ResolveState(
    ByVal kind As CommonEnums.ControlKind,
    ByVal state As DRAVOLIOInteractionState) As InteractionGeometryStateProfile

            Return ResolveState(Resolve(kind), state)

        End Function

        ''' <summary>
        ''' The switch only sees the value returned by NormalizeState, so a raw state is handled as
        ''' whatever it normalizes to. A normalized value outside the six listed states throws
        ''' NotSupportedException.
        ''' </summary>
        Friend Shared Function ResolveState(
    ByVal profile As InteractionGeometryProfile,
    ByVal state As DRAVOLIOInteractionState) As InteractionGeometryStateProfile

            Dim normalized As DRAVOLIOInteractionState = DRAVOLIOInteractionResolver.NormalizeState(state)

            Select Case normalized
                Case DRAVOLIOInteractionState.Hovered
                    Return profile.Hover
                Case DRAVOLIOInteractionState.Pressed
                    Return profile.Pressed
                Case DRAVOLIOInteractionState.Selected
                    Return profile.Selected
                Case DRAVOLIOInteractionState.Focused
                    Return profile.Focused
                Case DRAVOLIOInteractionState.None,
                     DRAVOLIOInteractionState.Disabled
                    ' A new zero-inset Closed entry is built on each call, because the profile has
                    ' no slot for None or Disabled.
                    Return MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction state: {CInt(normalized)}")
            End Select

        End Function

        ''' <summary>
        ''' Every family needs an explicit case here. Any other family, including a newly added enum
        ''' member, falls through to the Else and throws.
        ''' </summary>
        Private Shared Function ResolveFamilyBaseline(ByVal fam As CommonEnums.SurfaceFamily) As InteractionGeometryProfile
            Select Case fam
                Case CommonEnums.SurfaceFamily.TextBox,
                     CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.Generic,
                     CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.CheckBox,
                     CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.Toast,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Chart,
                     CommonEnums.SurfaceFamily.Media
                    ' The default group: only Pressed shrinks the overlay (see
                    ' BuildRegularClosedProfile).
                    Return BuildRegularClosedProfile()

                Case CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid
                    ' List-like surfaces share the row profile, so a pressed row insets only its
                    ' fill.
                    Return BuildListRowProfile()

                Case CommonEnums.SurfaceFamily.ButtonTal
                    ' ButtonTal gets smaller pressed insets than the regular profile.
                    Return BuildTalButtonProfile()

                Case CommonEnums.SurfaceFamily.Tooltip
                    ' For tooltips every state has zero insets, so the overlay keeps the same
                    ' bounds in every state.
                    Return BuildNoneProfile()

                Case Else
                    Throw New NotSupportedException($"No interaction geometry baseline defined for family: {fam}")
            End Select
        End Function

        ''' <summary>
        ''' Only Pressed is inset. Fill 0.9 units becomes 0.9 × 0.5 = 0.45 px in UnitsToPx, and the
        ''' ring 0.6 units becomes 0.3 px. Hover, Selected and Focused stay at the edge.
        ''' </summary>
        Private Shared Function BuildRegularClosedProfile() As InteractionGeometryProfile
            Dim p As New InteractionGeometryProfile()

            p.Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.9F, 0.6F)
            p.Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)

            Return p
        End Function

        Private Shared Function BuildTalButtonProfile() As InteractionGeometryProfile
            Dim p As New InteractionGeometryProfile()

            p.Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            ' At 0.5 px per unit, the pressed fill moves in by 0.275 px and the ring by 0.175 px.
            p.Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.55F, 0.35F)
            p.Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)

            Return p
        End Function

        Private Shared Function BuildListRowProfile() As InteractionGeometryProfile
            Dim p As New InteractionGeometryProfile()

            p.Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            ' The pressed fill moves in by 0.175 px, and a zero ring inset leaves the ring at the
            ' row edge.
            p.Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.35F, 0.0F)
            p.Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)

            Return p
        End Function

        ''' <summary>
        ''' Every state is Closed with zero insets, the same entry ResolveState gives for None and
        ''' Disabled.
        ''' </summary>
        Private Shared Function BuildNoneProfile() As InteractionGeometryProfile
            Dim p As New InteractionGeometryProfile()

            p.Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)
            p.Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, 0.0F, 0.0F)

            Return p
        End Function

        ''' <summary>
        ''' Lets callers define a custom all-Closed profile. A negative, NaN or infinite argument is
        ''' rejected by MakeState with its own message before ValidateProfile runs.
        ''' </summary>
        Friend Shared Function BuildClosedUniformProfile(
            ByVal hoverFillUnits As Single,
            ByVal hoverRingUnits As Single,
            ByVal pressedFillUnits As Single,
            ByVal pressedRingUnits As Single,
            ByVal selectedFillUnits As Single,
            ByVal selectedRingUnits As Single,
            ByVal focusedFillUnits As Single,
            ByVal focusedRingUnits As Single) As InteractionGeometryProfile

            Dim p As New InteractionGeometryProfile()

            p.Hover = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, hoverFillUnits, hoverRingUnits)
            p.Pressed = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, pressedFillUnits, pressedRingUnits)
            p.Selected = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, selectedFillUnits, selectedRingUnits)
            p.Focused = MakeState(DRAVOLIOVisualInteractionOverlayShape.Closed, focusedFillUnits, focusedRingUnits)

            ValidateProfile(p, "BuildClosedUniformProfile")
            Return p
        End Function

        ''' <summary>
        ''' Checks the states in the order Hover, Pressed, Selected, Focused and stops at the first
        ''' failure. The message path reads like "kind=ListRow/Pressed".
        ''' </summary>
        Private Shared Sub ValidateProfile(ByVal profile As InteractionGeometryProfile, ByVal source As String)
            ValidateState(profile.Hover, $"{source}/Hover")
            ValidateState(profile.Pressed, $"{source}/Pressed")
            ValidateState(profile.Selected, $"{source}/Selected")
            ValidateState(profile.Focused, $"{source}/Focused")
        End Sub

        Private Shared Sub ValidateState(ByVal state As InteractionGeometryStateProfile, ByVal source As String)
            ' MakeState does not check the shape, so this is the only place where a shape cast
            ' from an undefined integer is caught.
            If Not [Enum].IsDefined(GetType(DRAVOLIOVisualInteractionOverlayShape), state.Shape) Then
                Throw New InvalidOperationException($"Invalid interaction overlay shape at {source}.")
            End If

            ' Repeats the MakeState checks. This still catches values written straight into the
            ' Friend fields instead of going through MakeState.
            If Single.IsNaN(state.ExtraFillInsetUnits) OrElse
               Single.IsInfinity(state.ExtraFillInsetUnits) OrElse
               state.ExtraFillInsetUnits < 0.0F Then

                Throw New InvalidOperationException($"Invalid ExtraFillInsetUnits at {source}.")
            End If

            If Single.IsNaN(state.ExtraRingInsetUnits) OrElse
               Single.IsInfinity(state.ExtraRingInsetUnits) OrElse
               state.ExtraRingInsetUnits < 0.0F Then

                Throw New InvalidOperationException($"Invalid ExtraRingInsetUnits at {source}.")
            End If
        End Sub

        ''' <summary>
        ''' Every built-in entry goes through here, so invalid inset values fail at build time, not
        ''' at draw time.
        ''' </summary>
        Private Shared Function MakeState(
            ByVal shape As DRAVOLIOVisualInteractionOverlayShape,
            ByVal extraFillInsetUnits As Single,
            ByVal extraRingInsetUnits As Single) As InteractionGeometryStateProfile

            Return New InteractionGeometryStateProfile() With {
                .Shape = shape,
                .ExtraFillInsetUnits = SafeNonNegative(extraFillInsetUnits),
                .ExtraRingInsetUnits = SafeNonNegative(extraRingInsetUnits)
            }
        End Function

        ''' <summary>
        ''' Zero is allowed. NaN, either infinity and any negative value throw instead of being
        ''' clamped.
        ''' </summary>
        Private Shared Function SafeNonNegative(ByVal v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then
                Throw New InvalidOperationException("Interaction geometry units must be finite and non-negative.")
            End If

            Return v
        End Function

    End Class


End Namespace
