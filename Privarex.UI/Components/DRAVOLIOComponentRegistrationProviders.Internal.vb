' Two registration providers supply descriptor lists through the shared provider interface. The
' rendering provider builds a new list of eight descriptors on every call and tags all of them as
' internal surfaces. Each descriptor comes from the generic Create factory, which takes a contract
' or control type and fifteen role values passed by position. The theme/system provider
' contributes nothing, so a caller that gathers descriptors from several providers gets zero
' entries from it. Neither provider keeps state between calls, so repeated calls in any order give
' the same content.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values

Namespace Components

    ''' <summary> Provider registrations for rendering/components visual component contracts. </summary>
    Friend NotInheritable Class DRAVOLIOComponentRenderingArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Returns the descriptors in insertion order: six from the collection initializer, then
        ''' the segmented control and the panel shell appended by Add. The positional order for
        ''' Create is category, surface family, material, interaction, shadow, radius, surface role,
        ''' color role, state role, control kind, typography, overlay, float, input and focus.
        ''' Nothing converts to any parameter type, so it is the argument most easily put in the
        ''' wrong slot without a compile error.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' The tree row and list row entries match in every role and differ only in contract
            ' type and control kind, TreeRow versus ListRow. The tile differs from them in surface
            ' family, ListSurface material and Control shadow. The tab item is the only entry here
            ' with PointerAndKeyboard input and Focusable focus, and it passes Nothing instead of
            ' a control kind. The scroll bar alone uses Border color, Interactive state and no
            ' typography.
            Dim descriptors As New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of Scroll.DRAVOLIOScrollBarContract)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.ScrollBar,
                    DRAVOLIOMaterialRole.Control,
                    DRAVOLIOInteractionRole.Scrollable,
                    DRAVOLIOShadowRole.Soft,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.Control,
                    PrivarexUIColorRole.Border,
                    PrivarexUIStateRole.Interactive,
                    CommonEnums.ControlKind.ScrollBar,
                    DRAVOLIOTypographyRole.None,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerOnly,
                    DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of ListRendering.DRAVOLIOTreeRowContract)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.Row,
                    DRAVOLIOMaterialRole.Control,
                    DRAVOLIOInteractionRole.Selectable,
                    DRAVOLIOShadowRole.Soft,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.List,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Selectable,
                    CommonEnums.ControlKind.TreeRow,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerOnly,
                    DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTileItemContract)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.Tile,
                    DRAVOLIOMaterialRole.ListSurface,
                    DRAVOLIOInteractionRole.Selectable,
                    DRAVOLIOShadowRole.Control,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.List,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Selectable,
                    CommonEnums.ControlKind.Tile,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerOnly,
                    DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTabItemContract)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.TabItem,
                    DRAVOLIOMaterialRole.Control,
                    DRAVOLIOInteractionRole.Selectable,
                    DRAVOLIOShadowRole.Control,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.Control,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Selectable,
                    Nothing,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerAndKeyboard,
                    DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of ListRendering.DRAVOLIOListRowContract)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.Row,
                    DRAVOLIOMaterialRole.Control,
                    DRAVOLIOInteractionRole.Selectable,
                    DRAVOLIOShadowRole.Soft,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.List,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Selectable,
                    CommonEnums.ControlKind.ListRow,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerOnly,
                    DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOCard)(
                    DRAVOLIOComponentCategory.InternalSurface,
                    CommonEnums.SurfaceFamily.Card,
                    DRAVOLIOMaterialRole.Panel,
                    DRAVOLIOInteractionRole.Passive,
                    DRAVOLIOShadowRole.Soft,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    PrivarexUISurfaceRole.Panel,
                    PrivarexUIColorRole.TextBody,
                    PrivarexUIStateRole.Passive,
                    CommonEnums.ControlKind.Card,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.Passive,
                    DRAVOLIOFocusRole.NotFocusable)
            }
            ' Appended after the initializer, so it is seventh in the returned list. It shares the
            ' tab item's roles, including Nothing for the control kind, except for its own surface
            ' family, PointerOnly input and NotFocusable focus.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of SegmentedControl)(
                DRAVOLIOComponentCategory.InternalSurface,
                CommonEnums.SurfaceFamily.SegmentedControl,
                DRAVOLIOMaterialRole.Control,
                DRAVOLIOInteractionRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Control,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Selectable,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))
            ' The panel shell pairs Dialog material, shadow and surface role with Composite
            ' interaction, yet its state and input roles are Passive and it is NotFocusable. The
            ' float-runtime dialogs that reuse the PanelShell family instead use Interactive state
            ' and a modal focus scope.
            descriptors.Add(DRAVOLIOComponentDescriptor.Create(Of Rendering.DRAVOLIOPanelShellContract)(
                DRAVOLIOComponentCategory.InternalSurface,
                CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                DRAVOLIOInteractionRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Dialog,
                PrivarexUIColorRole.TextBody,
                PrivarexUIStateRole.Passive,
                CommonEnums.ControlKind.PanelShell,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Callers receive this List instance itself, typed as IEnumerable, and each call
            ' creates a new one.
            Return descriptors
        End Function

    End Class

    ''' <summary> Provider registrations for theme/system visual component contracts. </summary>
    Friend NotInheritable Class DRAVOLIOComponentThemeSystemArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Contributes no descriptors, so consumers get an empty sequence from this provider.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' Array.Empty returns a cached zero-length array, so repeated calls allocate nothing.
            Return Array.Empty(Of DRAVOLIOComponentDescriptor)()
        End Function

    End Class

End Namespace
