Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' The runtime contract of one registered component type: its descriptor (Source) with the
    ''' render layers, interaction states and capabilities derived from it. Renderers and resolvers
    ''' read roles only through this contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResolvedComponentContract

        Friend Sub New(source As DRAVOLIOComponentDescriptor,
                       renderProfile As DRAVOLIORenderProfile,
                       interactionStates As DRAVOLIOInteractionStateSet,
                       capabilities As DRAVOLIOCapability)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            Me.Source = source
            Me.RenderProfile = renderProfile
            Me.InteractionStates = interactionStates
            Me.Capabilities = capabilities
        End Sub

        ''' <summary>The registered descriptor this contract was resolved from.</summary>
        Friend ReadOnly Property Source As DRAVOLIOComponentDescriptor
        Friend ReadOnly Property RenderProfile As DRAVOLIORenderProfile
        Friend ReadOnly Property InteractionStates As DRAVOLIOInteractionStateSet
        Friend ReadOnly Property Capabilities As DRAVOLIOCapability

        Friend ReadOnly Property ComponentType As Type
            Get
                Return Source.ComponentType
            End Get
        End Property

        Friend ReadOnly Property SurfaceFamily As CommonEnums.SurfaceFamily
            Get
                Return Source.SurfaceFamily
            End Get
        End Property

        Friend ReadOnly Property InteractionRole As DRAVOLIOInteractionRole
            Get
                Return Source.InteractionRole
            End Get
        End Property

        Friend ReadOnly Property ShadowRole As DRAVOLIOShadowRole
            Get
                Return Source.ShadowRole
            End Get
        End Property

        Friend ReadOnly Property RadiusRole As DRAVOLIORadiusRole
            Get
                Return Source.RadiusRole
            End Get
        End Property

        ''' <summary>True when the render profile carries a Shadow layer.</summary>
        Friend ReadOnly Property RequiresShadowConsumption As Boolean
            Get
                Return HasLayer(DRAVOLIORenderLayer.Shadow)
            End Get
        End Property

        ''' <summary>True when the component takes keyboard input (its capabilities include it).</summary>
        Friend ReadOnly Property RequiresKeyboard As Boolean
            Get
                Return (Capabilities And DRAVOLIOCapability.KeyboardInput) = DRAVOLIOCapability.KeyboardInput
            End Get
        End Property

        ''' <summary>True when the render profile carries a Focus layer.</summary>
        Friend ReadOnly Property RequiresFocusConsumption As Boolean
            Get
                Return HasLayer(DRAVOLIORenderLayer.Focus)
            End Get
        End Property

        Friend Function HasLayer(layer As DRAVOLIORenderLayer) As Boolean
            Return RenderProfile IsNot Nothing AndAlso RenderProfile.HasLayer(layer)
        End Function

        ''' <summary>
        ''' Throws InvalidOperationException unless the contract is complete: a component type, a
        ''' render profile and a declared state set.
        ''' </summary>
        Friend Sub AssertConsumable()
            If ComponentType Is Nothing Then
                Throw New InvalidOperationException("DRAVOLIO contract is not consumable: it has no component type.")
            End If
            If RenderProfile Is Nothing Then
                Throw New InvalidOperationException("DRAVOLIO contract is not consumable: no render profile for " & ComponentType.FullName & ".")
            End If
            If InteractionStates Is Nothing Then
                Throw New InvalidOperationException("DRAVOLIO contract is not consumable: no interaction states for " & ComponentType.FullName & ".")
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return If(ComponentType Is Nothing, "<unknown>", ComponentType.Name) &
                " [Family=" & SurfaceFamily.ToString() &
                ", Interaction=" & InteractionRole.ToString() &
                ", Layers=" & If(RenderProfile Is Nothing, "<none>", RenderProfile.ToString()) & "]"
        End Function

    End Class

End Namespace
