' Two more registration providers supply descriptors for composite and floating content through
' the same provider interface. The composition provider returns a single top bar entry. The
' float-runtime provider builds eleven float-content entries: one in the collection initializer
' and ten appended in sequence. Every entry is built by the generic Create factory from fifteen
' role values passed by position. Each call constructs a new list and keeps no state. The float
' entries fall into groups (menus, dialog-like panel shells, the toast, tooltip and popover, and
' the dropdown list) that differ mainly in their float, input and focus roles.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values

Namespace Components

    ''' <summary> Provider registrations for composite/compound visual component contracts. </summary>
    Friend NotInheritable Class DRAVOLIOComponentCompositionArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Returns one descriptor, the top bar. It is the only entry across these providers with
        ''' the CompositeContent category and None radius. Shell material and shadow, Header surface
        ''' and typography, RoutedContainer input and FocusScope focus set it apart from the
        ''' internal surfaces.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' The list is built and returned in one expression, so a new composite component goes
            ' in as another Create call inside this initializer.
            Return New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTopBarComponent)(
                DRAVOLIOComponentCategory.CompositeContent,
                CommonEnums.SurfaceFamily.TopBar,
                DRAVOLIOMaterialRole.Shell,
                DRAVOLIOInteractionRole.Composite,
                DRAVOLIOShadowRole.Shell,
                DRAVOLIORadiusRole.None,
                PrivarexUISurfaceRole.Header,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Passive,
                CommonEnums.ControlKind.TopBar,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope)
            }
        End Function

    End Class

    ''' <summary> Provider registrations for float/runtime visual component contracts. </summary>
    Friend NotInheritable Class DRAVOLIOComponentFloatRuntimeArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Returns eleven descriptors in insertion order, all with the FloatContent category and a
        ''' float role other than None. Only the dropdown menu and the dropdown list pass a control
        ''' kind; every other entry passes Nothing in that slot.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' The dropdown menu sets the pattern that the context menu and the view-mode menu
            ' reuse. That pattern is Popup material and shadow, Menu interaction, surface role,
            ' typography and float role, PointerAndKeyboard input and FocusScope focus.
            Dim descriptors As New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODropDownMenuFloatContract)(
                    DRAVOLIOComponentCategory.FloatContent,
                    CommonEnums.SurfaceFamily.DropDownMenu,
                    DRAVOLIOMaterialRole.Popup,
                    DRAVOLIOInteractionRole.Menu,
                    DRAVOLIOShadowRole.Popup,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.Menu,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Interactive,
                    CommonEnums.ControlKind.DropDownMenu,
                    DRAVOLIOTypographyRole.Menu,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.Menu,
                    DRAVOLIOInputRole.PointerAndKeyboard,
                    DRAVOLIOFocusRole.FocusScope)
            }
            ' Matches the dropdown menu except for the ContextMenu surface family and Nothing for
            ' the control kind.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOContextMenuFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.ContextMenu,
                DRAVOLIOMaterialRole.Popup,
                DRAVOLIOInteractionRole.Menu,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Menu,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Menu,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Menu,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.FocusScope))
            ' The message box, drawer, file explorer and file picker all use the PanelShell
            ' family, Dialog material, shadow and surface role, and ModalFocusScope focus. The
            ' message box and the drawer match in every role and differ only in contract type.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMessageBoxFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                DRAVOLIOInteractionRole.Floating,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Dialog,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Dialog,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.ModalFocusScope))
            ' The toast pairs Passive interaction with an Interactive state role. Besides the
            ' dropdown list, it is the only float entry with PointerOnly input.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToastFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.Toast,
                DRAVOLIOMaterialRole.Toast,
                DRAVOLIOInteractionRole.Passive,
                DRAVOLIOShadowRole.Toast,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Toast,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Toast,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))
            ' The tooltip is the only float entry with Passive input, a Passive state role and
            ' Caption typography.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTooltipFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                DRAVOLIOInteractionRole.Passive,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Tooltip,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Passive,
                Nothing,
                DRAVOLIOTypographyRole.Caption,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Tooltip,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))
            ' The popover keeps the tooltip's surface family, material, shadow and surface role.
            ' It switches to Floating interaction, Interactive state, Body typography, the Popup
            ' float role, PointerAndKeyboard input and a FocusScope.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPopoverFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                DRAVOLIOInteractionRole.Floating,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Tooltip,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Popup,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.FocusScope))
            ' Same roles as the message box in every slot; only the contract type differs.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODrawerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                DRAVOLIOInteractionRole.Floating,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Dialog,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Dialog,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.ModalFocusScope))
            ' The file explorer and file picker share Composite interaction and RoutedContainer
            ' input. They differ only in float role, Explorer versus Picker.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileExplorerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                DRAVOLIOInteractionRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Dialog,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Explorer,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.ModalFocusScope))

            ' Referenced through the FloatRuntime namespace. Its roles match the dropdown menu
            ' exactly, except that it passes Nothing for the control kind.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of FloatRuntime.DRAVOLIOFileExplorerViewModeMenuFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.DropDownMenu,
                DRAVOLIOMaterialRole.Popup,
                DRAVOLIOInteractionRole.Menu,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Menu,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Menu,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Menu,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.FocusScope))
            ' The Picker float role appears only on this entry.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFilePickerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                DRAVOLIOInteractionRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Dialog,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Picker,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.ModalFocusScope))
            ' The dropdown list uses the DropDown family, Popup surface role, Selectable
            ' interaction and the DropDownListOverlay control kind. It takes the Menu float role
            ' like the menus, yet stays PointerOnly and NotFocusable.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of ListPopup.DRAVOLIODropDownListFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                CommonEnums.SurfaceFamily.DropDown,
                DRAVOLIOMaterialRole.Popup,
                DRAVOLIOInteractionRole.Selectable,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Popup,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Interactive,
                CommonEnums.ControlKind.DropDownListOverlay,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Menu,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' Each call returns a new List, so a caller that modifies the returned collection does
            ' not affect later calls.
            Return descriptors
        End Function

    End Class

End Namespace
