Option Strict On
Option Explicit On

Namespace Architecture

    ''' <summary>
    ''' Maps descriptor roles onto the drawing layers a component needs.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderProfileResolver

        ''' <summary>
        ''' The private constructor blocks instantiation, so the class is used only through the
        ''' shared Resolve function.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new layer set on each call and passes it to every Add step in turn. Each step
        ''' reads one or more role axes and adds layers to the set. Passing Nothing throws
        ''' ArgumentNullException, and an unlisted enum member on any axis throws
        ''' NotSupportedException, so no partial profile is returned.
        ''' </summary>
        Friend Shared Function Resolve(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIORenderProfile
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' The call order below does not change the result, since the set ignores duplicates.
            ' Each step throws on an enum member it does not list.
            Dim layers As New DRAVOLIORenderLayerSet()

            ' For example, a descriptor with Control material, Control shadow, a non-None radius
            ' and surface family, a non-border colour, a typography role, the Button role,
            ' Focusable and no overlay or float gets Surface, Shadow, Border, Text, Hover, Pressed
            ' and Focus.
            AddSurfaceLayers(descriptor, layers)
            AddMaterialLayers(descriptor, layers)
            AddShadowLayers(descriptor, layers)
            AddBorderLayers(descriptor, layers)
            AddContentLayers(descriptor, layers)
            AddInteractionLayers(descriptor, layers)
            AddFocusLayers(descriptor, layers)
            AddOverlayLayers(descriptor, layers)
            AddFloatLayers(descriptor, layers)

            ' The profile wraps the set that was filled above.
            Return New DRAVOLIORenderProfile(layers)
        End Function

        Private Shared Sub AddSurfaceLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            ' A surface is drawn when either a material or a theme surface role is set.
            If descriptor.MaterialRole <> DRAVOLIOMaterialRole.None OrElse
               descriptor.ThemeSurfaceRole <> PrivarexUISurfaceRole.None Then

                ' A theme surface role alone is enough to add Surface, even when MaterialRole is
                ' None.
                layers.Add(DRAVOLIORenderLayer.Surface)
            End If
        End Sub

        ''' <summary>
        ''' The floating materials add FloatingChrome, and the overlay or float steps can add it
        ''' again. The set keeps only one copy.
        ''' </summary>
        Private Shared Sub AddMaterialLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            ' Only floating materials add FloatingChrome here; the rest rely on Surface.
            Select Case descriptor.MaterialRole
                Case DRAVOLIOMaterialRole.None,
                 DRAVOLIOMaterialRole.Control,
                 DRAVOLIOMaterialRole.Action,
                 DRAVOLIOMaterialRole.Input,
                 DRAVOLIOMaterialRole.ListSurface,
                 DRAVOLIOMaterialRole.Shell,
                 DRAVOLIOMaterialRole.Panel
                    ' These materials add no layer in this step.
                    Return

                Case DRAVOLIOMaterialRole.Popup,
                 DRAVOLIOMaterialRole.Dialog,
                 DRAVOLIOMaterialRole.Toast,
                 DRAVOLIOMaterialRole.Tooltip
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    ' A new material role must be listed in one of the two groups, or every
                    ' profile that uses it fails.
                    Throw New NotSupportedException("Unsupported material role: " & descriptor.MaterialRole.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' Adds a single Shadow layer for any shadow role except None. The depth of the shadow does
        ''' not change the layer.
        ''' </summary>
        Private Shared Sub AddShadowLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.ShadowRole
                Case DRAVOLIOShadowRole.None
                    Return

                ' This is a numeric range. Any member declared between Control and Tooltip gets
                ' a shadow, and members outside it throw, so reordering the enum changes the
                ' result.
                Case DRAVOLIOShadowRole.Control To DRAVOLIOShadowRole.Tooltip
                    layers.Add(DRAVOLIORenderLayer.Shadow)

                Case Else
                    Throw New NotSupportedException("Unsupported shadow role: " & descriptor.ShadowRole.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' Uses the border colour roles first and falls back to a three-way check of material,
        ''' radius and surface family.
        ''' </summary>
        Private Shared Sub AddBorderLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.ThemeColorRole
                ' Field outline colours always get a border. Otherwise a border needs material,
                ' radius and surface family all set.
                Case PrivarexUIColorRole.Border,
                 PrivarexUIColorRole.BorderStrong
                    layers.Add(DRAVOLIORenderLayer.Border)

                Case Else
                    ' For example, Control material with RadiusRole None and a set surface family
                    ' gets no Border, because all three conditions must hold.
                    If descriptor.MaterialRole <> DRAVOLIOMaterialRole.None AndAlso
                       descriptor.RadiusRole <> DRAVOLIORadiusRole.None AndAlso
                       descriptor.SurfaceFamily <> Values.CommonEnums.SurfaceFamily.None Then

                        layers.Add(DRAVOLIORenderLayer.Border)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Only the typography role decides whether the Text layer is added.
        ''' </summary>
        Private Shared Sub AddContentLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            If descriptor.TypographyRole <> DRAVOLIOTypographyRole.None Then
                layers.Add(DRAVOLIORenderLayer.Text)
            End If
        End Sub

        ''' <summary>
        ''' Floating roles get no Hover or Pressed layer here, even when their InputRole leads the
        ''' state resolver to grant Hovered.
        ''' </summary>
        Private Shared Sub AddInteractionLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.InteractionRole
                ' Hover and Pressed are always added as a pair here, whatever states
                ' DRAVOLIOInteractionStateResolver grants the role.
                Case DRAVOLIOInteractionRole.Button,
                 DRAVOLIOInteractionRole.Input,
                 DRAVOLIOInteractionRole.Selectable,
                 DRAVOLIOInteractionRole.Menu,
                 DRAVOLIOInteractionRole.Scrollable,
                 DRAVOLIOInteractionRole.Draggable,
                 DRAVOLIOInteractionRole.Composite
                    layers.Add(DRAVOLIORenderLayer.Hover)
                    layers.Add(DRAVOLIORenderLayer.Pressed)

                Case DRAVOLIOInteractionRole.None,
                 DRAVOLIOInteractionRole.Passive,
                 DRAVOLIOInteractionRole.Floating
                    Return

                Case Else
                    ' A new interaction role must be listed here and in
                    ' DRAVOLIOInteractionStateResolver.ResolveRoleStates.
                    Throw New NotSupportedException("Unsupported interaction role: " & descriptor.InteractionRole.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' Focused states that come from the Input or Composite role do not add a Focus layer. Only
        ''' these focus roles do.
        ''' </summary>
        Private Shared Sub AddFocusLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.FocusRole
                Case DRAVOLIOFocusRole.None,
                 DRAVOLIOFocusRole.NotFocusable
                    Return

                Case DRAVOLIOFocusRole.Focusable,
                 DRAVOLIOFocusRole.FocusScope,
                 DRAVOLIOFocusRole.ModalFocusScope
                    layers.Add(DRAVOLIORenderLayer.Focus)

                Case Else
                    Throw New NotSupportedException("Unsupported focus role: " & descriptor.FocusRole.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' Every non-None overlay adds FloatingChrome. Dialog and Blocking also add FloatingDim.
        ''' </summary>
        Private Shared Sub AddOverlayLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.OverlayRole
                Case DRAVOLIOOverlayRole.None
                    Return

                ' Blocking kinds add a dim layer beneath the chrome; the others add chrome only.
                Case DRAVOLIOOverlayRole.Dialog,
                 DRAVOLIOOverlayRole.Blocking
                    layers.Add(DRAVOLIORenderLayer.FloatingDim)
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case DRAVOLIOOverlayRole.Popup,
                 DRAVOLIOOverlayRole.Toast,
                 DRAVOLIOOverlayRole.Tooltip,
                 DRAVOLIOOverlayRole.ContextMenu,
                 DRAVOLIOOverlayRole.Menu,
                 DRAVOLIOOverlayRole.Flyout
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    ' A new overlay role must be listed here and in
                    ' DRAVOLIOInteractionStateResolver.ResolveOverlayStates.
                    Throw New NotSupportedException("Unsupported overlay role: " & descriptor.OverlayRole.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' The dim group here is the same set of roles that ResolveFloatStates marks as Modal, so a
        ''' modal float role always gets FloatingDim.
        ''' </summary>
        Private Shared Sub AddFloatLayers(descriptor As DRAVOLIOComponentDescriptor, layers As DRAVOLIORenderLayerSet)
            Select Case descriptor.FloatRole
                Case DRAVOLIOFloatRole.None
                    Return

                ' Picker, Panel and Explorer dim the background, like Dialog.
                Case DRAVOLIOFloatRole.Dialog,
                 DRAVOLIOFloatRole.Blocking,
                 DRAVOLIOFloatRole.Picker,
                 DRAVOLIOFloatRole.Panel,
                 DRAVOLIOFloatRole.Explorer
                    layers.Add(DRAVOLIORenderLayer.FloatingDim)
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case DRAVOLIOFloatRole.Popup,
                 DRAVOLIOFloatRole.Menu,
                 DRAVOLIOFloatRole.Tooltip,
                 DRAVOLIOFloatRole.Flyout,
                 DRAVOLIOFloatRole.Toast
                    ' These float roles add chrome only, with no dim layer, and they match the
                    ' non-modal float roles in the state resolver.
                    layers.Add(DRAVOLIORenderLayer.FloatingChrome)

                Case Else
                    ' A new float role must be listed here and in
                    ' DRAVOLIOInteractionStateResolver.ResolveFloatStates.
                    Throw New NotSupportedException("Unsupported float role: " & descriptor.FloatRole.ToString())
            End Select
        End Sub

    End Class

End Namespace
