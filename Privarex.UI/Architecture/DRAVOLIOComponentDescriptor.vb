Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' The declared architecture roles of one component type, as registered by a provider.
    ''' Immutable; the contract resolver derives layers, states and capabilities from it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentDescriptor

        ''' <summary>
        ''' The constructor is private and only Create calls it, so ComponentType always comes from
        ''' GetType(TComponent) and is never Nothing.
        ''' </summary>
        Private Sub New(componentType As Type,
                        category As DRAVOLIOComponentCategory,
                        surfaceFamily As CommonEnums.SurfaceFamily,
                        materialRole As DRAVOLIOMaterialRole,
                        interactionRole As DRAVOLIOInteractionRole,
                        shadowRole As DRAVOLIOShadowRole,
                        radiusRole As DRAVOLIORadiusRole,
                        themeSurfaceRole As PrivarexUISurfaceRole,
                        themeColorRole As PrivarexUIColorRole,
                        themeStateRole As PrivarexUIStateRole,
                        controlKind As CommonEnums.ControlKind?,
                        typographyRole As DRAVOLIOTypographyRole,
                        overlayRole As DRAVOLIOOverlayRole,
                        floatRole As DRAVOLIOFloatRole,
                        inputRole As DRAVOLIOInputRole,
                        focusRole As DRAVOLIOFocusRole)
            ' Each role is assigned once to a read-only property, so a descriptor cannot change
            ' after registration; the contracts derived from it are cached per type and would go
            ' stale otherwise.
            Me.ComponentType = componentType
            Me.Category = category
            Me.SurfaceFamily = surfaceFamily
            Me.MaterialRole = materialRole
            Me.InteractionRole = interactionRole
            Me.ShadowRole = shadowRole
            Me.RadiusRole = radiusRole
            Me.ThemeSurfaceRole = themeSurfaceRole
            Me.ThemeColorRole = themeColorRole
            Me.ThemeStateRole = themeStateRole
            Me.ControlKind = controlKind
            Me.TypographyRole = typographyRole
            Me.OverlayRole = overlayRole
            Me.FloatRole = floatRole
            Me.InputRole = inputRole
            Me.FocusRole = focusRole
        End Sub

        ''' <summary>
        ''' Declares TComponent with every role, in the shared positional order from category
        ''' through focus role. controlKind may be Nothing for parts that are no control kind.
        ''' </summary>
        Friend Shared Function Create(Of TComponent)(category As DRAVOLIOComponentCategory,
                                                     surfaceFamily As CommonEnums.SurfaceFamily,
                                                     materialRole As DRAVOLIOMaterialRole,
                                                     interactionRole As DRAVOLIOInteractionRole,
                                                     shadowRole As DRAVOLIOShadowRole,
                                                     radiusRole As DRAVOLIORadiusRole,
                                                     themeSurfaceRole As PrivarexUISurfaceRole,
                                                     themeColorRole As PrivarexUIColorRole,
                                                     themeStateRole As PrivarexUIStateRole,
                                                     controlKind As CommonEnums.ControlKind?,
                                                     typographyRole As DRAVOLIOTypographyRole,
                                                     overlayRole As DRAVOLIOOverlayRole,
                                                     floatRole As DRAVOLIOFloatRole,
                                                     inputRole As DRAVOLIOInputRole,
                                                     focusRole As DRAVOLIOFocusRole) As DRAVOLIOComponentDescriptor
            ' The arguments are forwarded in the constructor's order, with the type taken from the
            ' generic parameter instead of a parameter.
            Return New DRAVOLIOComponentDescriptor(GetType(TComponent), category, surfaceFamily, materialRole, interactionRole,
                                                   shadowRole, radiusRole, themeSurfaceRole, themeColorRole, themeStateRole,
                                                   controlKind, typographyRole, overlayRole, floatRole, inputRole, focusRole)
        End Function

        ''' <summary>
        ''' This is the key of the runtime index; because it is the exact type, GetDescriptor does
        ''' not match a derived type through its base type's descriptor.
        ''' </summary>
        Friend ReadOnly Property ComponentType As Type
        Friend ReadOnly Property Category As DRAVOLIOComponentCategory
        ''' <summary>
        ''' The surface family is checked against the radius, shadow and interaction registries, and
        ''' Unknown is reported as an error.
        ''' </summary>
        Friend ReadOnly Property SurfaceFamily As CommonEnums.SurfaceFamily
        Friend ReadOnly Property MaterialRole As DRAVOLIOMaterialRole
        Friend ReadOnly Property InteractionRole As DRAVOLIOInteractionRole
        ''' <summary>
        ''' A shadow role that does not fit the surface family gives only a validation warning.
        ''' </summary>
        Friend ReadOnly Property ShadowRole As DRAVOLIOShadowRole
        ''' <summary>
        ''' The SurfaceFamily value makes the radius come from the surface family's radius contract,
        ''' which must then exist.
        ''' </summary>
        Friend ReadOnly Property RadiusRole As DRAVOLIORadiusRole
        Friend ReadOnly Property ThemeSurfaceRole As PrivarexUISurfaceRole
        Friend ReadOnly Property ThemeColorRole As PrivarexUIColorRole
        Friend ReadOnly Property ThemeStateRole As PrivarexUIStateRole
        ''' <summary>
        ''' HasValue is False when no control kind was given.
        ''' </summary>
        Friend ReadOnly Property ControlKind As CommonEnums.ControlKind?
        ''' <summary>
        ''' The typography role must be supported by the typography registry, on its own and without
        ''' regard to the surface family.
        ''' </summary>
        Friend ReadOnly Property TypographyRole As DRAVOLIOTypographyRole
        Friend ReadOnly Property OverlayRole As DRAVOLIOOverlayRole
        Friend ReadOnly Property FloatRole As DRAVOLIOFloatRole
        Friend ReadOnly Property InputRole As DRAVOLIOInputRole
        Friend ReadOnly Property FocusRole As DRAVOLIOFocusRole

    End Class

End Namespace
