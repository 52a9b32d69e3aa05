Option Strict On
Option Explicit On

Namespace Architecture

    ''' <summary>
    ''' Derives the declared interaction states of a component as the union of the states implied by
    ''' each of its role axes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionStateResolver

        ''' <summary>
        ''' The private constructor blocks instantiation, so the class is used only through its
        ''' shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null registry entries are skipped, so the result can be shorter than the registry. An
        ''' unsupported role on any descriptor throws and aborts the whole list.
        ''' </summary>
        Friend Shared Function ResolveAll() As IReadOnlyList(Of DRAVOLIOComponentStateSnapshot)
            ' The snapshots are added in registry order, and each non-null descriptor produces
            ' exactly one.
            Dim result As New List(Of DRAVOLIOComponentStateSnapshot)

            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                If descriptor IsNot Nothing Then
                    ' The component type is passed on unchecked, so a descriptor with a Nothing
                    ' ComponentType still produces a snapshot.
                    result.Add(New DRAVOLIOComponentStateSnapshot(
                        descriptor.ComponentType,
                        Resolve(descriptor)
                    ))
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Builds a flags value one axis at a time and wraps it in a DRAVOLIOInteractionStateSet.
        ''' Passing Nothing throws ArgumentNullException, and an unlisted role on any axis throws
        ''' NotSupportedException, so no partial set is ever returned. For example, an Input role
        ''' with TextInput, Focusable and no overlay or float gives
        ''' Visible|Enabled|Disabled|Hovered|Pressed|Focused|Editing.
        ''' </summary>
        Friend Shared Function Resolve(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionStateSet
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' Visible is always present. Enabled and Disabled are added for every role except
            ' None, Passive included.
            Dim states As DRAVOLIOInteractionState = DRAVOLIOInteractionState.Visible

            ' A descriptor whose roles are all None resolves to Visible alone.
            If descriptor.InteractionRole <> DRAVOLIOInteractionRole.None Then
                states = states Or DRAVOLIOInteractionState.Enabled Or DRAVOLIOInteractionState.Disabled
            End If

            ' The axes are OR-ed, so overlaps are harmless. For example, Button with
            ' PointerAndKeyboard and Focusable gives
            ' Visible|Enabled|Disabled|Hovered|Pressed|Selected|Focused.
            states = states Or ResolveInputStates(descriptor)
            ' Focused can also come from the Input and Composite interaction roles. A component
            ' may therefore show Focused even when its FocusRole is NotFocusable.
            states = states Or ResolveFocusStates(descriptor)
            states = states Or ResolveRoleStates(descriptor)
            states = states Or ResolveOverlayStates(descriptor)
            ' The interaction, overlay and float axes can all add Opened and Closed. For example,
            ' a Floating role with a Popup overlay gives Visible|Enabled|Disabled|Opened|Closed.
            states = states Or ResolveFloatStates(descriptor)

            Return New DRAVOLIOInteractionStateSet(states)
        End Function

        ''' <summary>
        ''' Gives only Hovered or nothing. Pressed, Editing and the other pointer states come from
        ''' the interaction role instead.
        ''' </summary>
        Private Shared Function ResolveInputStates(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionState
            ' Only pointer or text input yields Hovered; KeyboardOnly contributes nothing.
            Select Case descriptor.InputRole
                Case DRAVOLIOInputRole.None,
                 DRAVOLIOInputRole.Passive,
                 DRAVOLIOInputRole.KeyboardOnly,
                 DRAVOLIOInputRole.RoutedContainer
                    Return DRAVOLIOInteractionState.None

                Case DRAVOLIOInputRole.PointerOnly,
                 DRAVOLIOInputRole.PointerAndKeyboard,
                 DRAVOLIOInputRole.TextInput,
                 DRAVOLIOInputRole.IMETextInput
                    Return DRAVOLIOInteractionState.Hovered

                ' A new enum member must be listed here, or Resolve throws for any component using
                ' it.
                Case Else
                    ' The message names the enum value, so the failing member can be seen from the
                    ' exception alone.
                    Throw New NotSupportedException("Unsupported input role: " & descriptor.InputRole.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Returns Focused for the same three focus roles that make DRAVOLIORenderProfileResolver
        ''' add a Focus layer.
        ''' </summary>
        Private Shared Function ResolveFocusStates(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionState
            Select Case descriptor.FocusRole
                Case DRAVOLIOFocusRole.None,
                 DRAVOLIOFocusRole.NotFocusable
                    Return DRAVOLIOInteractionState.None

                Case DRAVOLIOFocusRole.Focusable,
                 DRAVOLIOFocusRole.FocusScope,
                 DRAVOLIOFocusRole.ModalFocusScope
                    Return DRAVOLIOInteractionState.Focused

                Case Else
                    ' A new focus role must be added to this list, and to the matching list in
                    ' DRAVOLIORenderProfileResolver, or both resolvers throw for it.
                    Throw New NotSupportedException("Unsupported focus role: " & descriptor.FocusRole.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Floating gets no pointer states, only Opened and Closed.
        ''' </summary>
        Private Shared Function ResolveRoleStates(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionState
            ' Every listed role maps to a fixed combination of states. Among these, Selected comes
            ' only from Button, Selectable, Menu and Composite.
            Select Case descriptor.InteractionRole
                Case DRAVOLIOInteractionRole.None,
                 DRAVOLIOInteractionRole.Passive
                    Return DRAVOLIOInteractionState.None

                Case DRAVOLIOInteractionRole.Button
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Selected

                ' Input gets Focused and Editing here whatever its FocusRole and InputRole are.
                Case DRAVOLIOInteractionRole.Input
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Focused Or
                           DRAVOLIOInteractionState.Editing

                ' Selectable is the only role that adds Checked.
                Case DRAVOLIOInteractionRole.Selectable
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Selected Or
                           DRAVOLIOInteractionState.Checked

                ' Menu adds Opened without Closed. Closed comes only from Floating or from a
                ' non-None overlay or float role.
                Case DRAVOLIOInteractionRole.Menu
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Selected Or
                           DRAVOLIOInteractionState.Opened

                Case DRAVOLIOInteractionRole.Floating
                    Return DRAVOLIOInteractionState.Opened Or
                           DRAVOLIOInteractionState.Closed

                ' Dragging is added only for these two roles.
                Case DRAVOLIOInteractionRole.Scrollable,
                 DRAVOLIOInteractionRole.Draggable
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Dragging

                ' Active is added only for Composite.
                Case DRAVOLIOInteractionRole.Composite
                    Return DRAVOLIOInteractionState.Hovered Or
                           DRAVOLIOInteractionState.Pressed Or
                           DRAVOLIOInteractionState.Focused Or
                           DRAVOLIOInteractionState.Selected Or
                           DRAVOLIOInteractionState.Active

                Case Else
                    ' A new interaction role must be listed here and in
                    ' DRAVOLIORenderProfileResolver.AddInteractionLayers, or both throw.
                    Throw New NotSupportedException("Unsupported interaction role: " & descriptor.InteractionRole.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Modal is added only for Dialog and Blocking overlays.
        ''' </summary>
        Private Shared Function ResolveOverlayStates(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionState
            ' Every non-None overlay adds the Opened and Closed pair. The only difference between
            ' the branches is whether Modal is added.
            Select Case descriptor.OverlayRole
                Case DRAVOLIOOverlayRole.None
                    Return DRAVOLIOInteractionState.None

                Case DRAVOLIOOverlayRole.Dialog,
                 DRAVOLIOOverlayRole.Blocking
                    Return DRAVOLIOInteractionState.Opened Or
                           DRAVOLIOInteractionState.Closed Or
                           DRAVOLIOInteractionState.Modal

                ' These overlays can open and close but do not add Modal.
                Case DRAVOLIOOverlayRole.Popup,
                 DRAVOLIOOverlayRole.Toast,
                 DRAVOLIOOverlayRole.Tooltip,
                 DRAVOLIOOverlayRole.ContextMenu,
                 DRAVOLIOOverlayRole.Menu,
                 DRAVOLIOOverlayRole.Flyout
                    Return DRAVOLIOInteractionState.Opened Or
                           DRAVOLIOInteractionState.Closed

                Case Else
                    Throw New NotSupportedException("Unsupported overlay role: " & descriptor.OverlayRole.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Picker, Panel and Explorer count as modal, like Dialog and Blocking.
        ''' </summary>
        Private Shared Function ResolveFloatStates(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOInteractionState
            ' Follows the same pattern as the overlay axis, but the modal group is larger.
            Select Case descriptor.FloatRole
                Case DRAVOLIOFloatRole.None
                    Return DRAVOLIOInteractionState.None

                Case DRAVOLIOFloatRole.Dialog,
                 DRAVOLIOFloatRole.Blocking,
                 DRAVOLIOFloatRole.Picker,
                 DRAVOLIOFloatRole.Panel,
                 DRAVOLIOFloatRole.Explorer
                    Return DRAVOLIOInteractionState.Opened Or
                           DRAVOLIOInteractionState.Closed Or
                           DRAVOLIOInteractionState.Modal

                ' These float roles add Opened and Closed without Modal.
                Case DRAVOLIOFloatRole.Popup,
                 DRAVOLIOFloatRole.Menu,
                 DRAVOLIOFloatRole.Tooltip,
                 DRAVOLIOFloatRole.Flyout,
                 DRAVOLIOFloatRole.Toast
                    Return DRAVOLIOInteractionState.Opened Or
                           DRAVOLIOInteractionState.Closed

                Case Else
                    ' A new float role must be listed here and in
                    ' DRAVOLIORenderProfileResolver.AddFloatLayers.
                    Throw New NotSupportedException("Unsupported float role: " & descriptor.FloatRole.ToString())
            End Select
        End Function

    End Class

End Namespace
