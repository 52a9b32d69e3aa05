Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' Builds resolved contracts from registered descriptors.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResolvedComponentContractResolver

        ''' <summary>
        ''' The private constructor means the type is never created; its shared members are called
        ''' directly.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves the contract of a descriptor that is registered in DRAVOLIOComponentRegistry (the
        ''' same instance). Any other descriptor throws, as does a role a resolver does not support.
        ''' </summary>
        Friend Shared Function ResolveRegistered(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOResolvedComponentContract
            ' This null check comes before the registry lookup, so a null descriptor fails with
            ' ArgumentNullException and not with the "not registered" error.
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))

            ' Matching is by instance identity, not by equality. A separately built descriptor
            ' with the same values is rejected. Each call scans the whole registry, and the first
            ' call also triggers the registry's lazy collection.
            If Not DRAVOLIOComponentRegistry.Components.Any(Function(d) ReferenceEquals(d, descriptor)) Then
                Throw New InvalidOperationException(
                    "Descriptor is not registered in the DRAVOLIO component registry: " &
                    If(descriptor.ComponentType Is Nothing, "<unknown>", descriptor.ComponentType.FullName))
            End If

            ' Nothing is cached: every call builds a new contract object around the same
            ' descriptor. An exception from either sub-resolver propagates out of this call.
            Return New DRAVOLIOResolvedComponentContract(
                descriptor,
                DRAVOLIORenderProfileResolver.Resolve(descriptor),
                DRAVOLIOInteractionStateResolver.Resolve(descriptor),
                ResolveCapabilities(descriptor))
        End Function

        ''' <summary>
        ''' Never throws. Resolves and validates the contract of a registered component type; on
        ''' failure resolved is Nothing.
        ''' </summary>
        Friend Shared Function TryResolve(componentType As Type, ByRef resolved As DRAVOLIOResolvedComponentContract) As Boolean
            ' The guard's error message is thrown away, so callers of TryResolve learn only the
            ' Boolean result and the resolved contract.
            Dim errorMessage As String = Nothing
            Return DRAVOLIOArchitectureGuard.TryValidateComponentType(componentType, resolved, errorMessage)
        End Function

        ''' <summary>
        ''' Capabilities follow from the input, focus, interaction, overlay and float roles, the
        ''' category and the control kind.
        ''' </summary>
        Private Shared Function ResolveCapabilities(d As DRAVOLIOComponentDescriptor) As DRAVOLIOCapability
            ' Each Select below ORs in independent bits from one descriptor field. The order of
            ' the sections therefore does not change the result.
            Dim caps As DRAVOLIOCapability = DRAVOLIOCapability.None

            ' Input roles not listed here add nothing. RoutedContainer adds only Container, not
            ' PointerInput or KeyboardInput. The TextInput and IMETextInput roles add
            ' KeyboardInput, which makes the contract's RequiresKeyboard True.
            Select Case d.InputRole
                Case DRAVOLIOInputRole.PointerOnly
                    caps = caps Or DRAVOLIOCapability.PointerInput
                Case DRAVOLIOInputRole.KeyboardOnly
                    caps = caps Or DRAVOLIOCapability.KeyboardInput
                Case DRAVOLIOInputRole.PointerAndKeyboard
                    caps = caps Or DRAVOLIOCapability.PointerInput Or DRAVOLIOCapability.KeyboardInput
                Case DRAVOLIOInputRole.TextInput, DRAVOLIOInputRole.IMETextInput
                    caps = caps Or DRAVOLIOCapability.PointerInput Or DRAVOLIOCapability.KeyboardInput Or
                           DRAVOLIOCapability.TextInput Or DRAVOLIOCapability.TextEditing
                Case DRAVOLIOInputRole.RoutedContainer
                    caps = caps Or DRAVOLIOCapability.Container
            End Select

            ' These are the same three focus roles that DRAVOLIOFocusResolver.HasFocusableRole
            ' accepts, so the Focusable bit agrees with that check.
            Select Case d.FocusRole
                Case DRAVOLIOFocusRole.Focusable, DRAVOLIOFocusRole.FocusScope, DRAVOLIOFocusRole.ModalFocusScope
                    caps = caps Or DRAVOLIOCapability.Focusable
            End Select

            ' Button, Input, Menu, Passive, Floating and None add no bit here.
            Select Case d.InteractionRole
                Case DRAVOLIOInteractionRole.Selectable
                    caps = caps Or DRAVOLIOCapability.Selectable
                Case DRAVOLIOInteractionRole.Scrollable
                    caps = caps Or DRAVOLIOCapability.Scrollable
                Case DRAVOLIOInteractionRole.Draggable
                    caps = caps Or DRAVOLIOCapability.Draggable
                Case DRAVOLIOInteractionRole.Composite
                    caps = caps Or DRAVOLIOCapability.Composite
            End Select

            ' The None case is deliberately empty. Any overlay value not named below still gets
            ' OverlayContent, without Dialog or Popup. For example, Blocking gives OverlayContent
            ' Or Dialog, and ContextMenu gives OverlayContent Or Popup.
            Select Case d.OverlayRole
                Case DRAVOLIOOverlayRole.None
                Case DRAVOLIOOverlayRole.Dialog, DRAVOLIOOverlayRole.Blocking
                    caps = caps Or DRAVOLIOCapability.OverlayContent Or DRAVOLIOCapability.Dialog
                Case DRAVOLIOOverlayRole.Popup, DRAVOLIOOverlayRole.Menu, DRAVOLIOOverlayRole.ContextMenu, DRAVOLIOOverlayRole.Flyout
                    caps = caps Or DRAVOLIOCapability.OverlayContent Or DRAVOLIOCapability.Popup
                Case Else
                    caps = caps Or DRAVOLIOCapability.OverlayContent
            End Select

            ' FloatContent is set if either the float role or the category indicates floating. A
            ' FloatContent category with FloatRole None still gets the bit.
            If d.FloatRole <> DRAVOLIOFloatRole.None OrElse d.Category = DRAVOLIOComponentCategory.FloatContent Then
                caps = caps Or DRAVOLIOCapability.FloatContent
            End If
            ' Container may already be set by a RoutedContainer input role. Because OR is
            ' idempotent, a Shell with that input role still ends up with a single Container bit.
            If d.Category = DRAVOLIOComponentCategory.HostContent OrElse d.Category = DRAVOLIOComponentCategory.Shell Then
                caps = caps Or DRAVOLIOCapability.OverlayHost Or DRAVOLIOCapability.Container
            End If

            ' A descriptor without a ControlKind, or with a kind not listed here, gets no kind
            ' bit. Each listed kind adds exactly one bit. For example, a descriptor with InputRole
            ' TextInput, FocusRole Focusable and ControlKind PasswordBox resolves to PointerInput,
            ' KeyboardInput, TextInput, TextEditing, Focusable and PasswordEditing.
            If d.ControlKind.HasValue Then
                Select Case d.ControlKind.Value
                    Case CommonEnums.ControlKind.CheckBox, CommonEnums.ControlKind.RadioButton, CommonEnums.ControlKind.ToggleSwitch
                        caps = caps Or DRAVOLIOCapability.Toggleable
                    Case CommonEnums.ControlKind.ListBox, CommonEnums.ControlKind.ListView, CommonEnums.ControlKind.ListRow, CommonEnums.ControlKind.ListViewRow
                        caps = caps Or DRAVOLIOCapability.ListPresentation
                    Case CommonEnums.ControlKind.TreeView, CommonEnums.ControlKind.TreeRow, CommonEnums.ControlKind.TreeGrid
                        caps = caps Or DRAVOLIOCapability.TreePresentation
                    Case CommonEnums.ControlKind.Tile, CommonEnums.ControlKind.TileBox
                        caps = caps Or DRAVOLIOCapability.TilePresentation
                    Case CommonEnums.ControlKind.NumericInput
                        caps = caps Or DRAVOLIOCapability.NumericEditing
                    Case CommonEnums.ControlKind.PathTextBox
                        caps = caps Or DRAVOLIOCapability.PathEditing
                    Case CommonEnums.ControlKind.SearchBox
                        caps = caps Or DRAVOLIOCapability.SearchEditing
                    Case CommonEnums.ControlKind.PasswordBox
                        caps = caps Or DRAVOLIOCapability.PasswordEditing
                    Case CommonEnums.ControlKind.ColorPicker
                        caps = caps Or DRAVOLIOCapability.ColorEditing
                    Case CommonEnums.ControlKind.Breadcrumb, CommonEnums.ControlKind.Pagination,
                         CommonEnums.ControlKind.NavigationRail, CommonEnums.ControlKind.FileExplorerNavigationBar,
                         CommonEnums.ControlKind.TabControl
                        caps = caps Or DRAVOLIOCapability.Navigation
                End Select
            End If

            ' If no section matched, the result is None, and the contract then reports
            ' RequiresKeyboard as False.
            Return caps
        End Function

    End Class

End Namespace
