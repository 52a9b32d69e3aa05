' Turns a component's resolved contract and a requested interaction state into the overlay spec
' used to draw that state. It also exposes the profile, personality and geometry lookups for the
' contract's surface. Each entry point checks that the contract is consumable and that its role
' and surface family pairing is supported. It then collapses the state flags to one state by
' priority and returns an empty spec when no ranked state is set. A real state must pass two gates
' before the scenario builder runs: the registry must allow it for the role, and the allowed state
' set must contain it.
Option Strict On
Option Explicit On

Namespace Architecture

    ''' <summary>
    ''' Has only Shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionResolver

        Private Sub New()
        End Sub

        Friend Shared Function Build(
        contract As DRAVOLIOResolvedComponentContract,
        state As DRAVOLIOInteractionState,
        theme As Privarex.UI.Theming.IMASAppTheme,
        Optional intent As Privarex.UI.General.DRAVOLIOVisualInteractionIntent = Privarex.UI.General.DRAVOLIOVisualInteractionIntent.Normal
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            ' Runs here, before contract.InteractionStates is read on the next line, as well as
            ' again inside the private overload.
            contract.AssertConsumable()

            Return Build(contract, contract.InteractionStates, state, theme, intent)
        End Function
        Friend Shared Function BuildWithPalette(
        contract As DRAVOLIOResolvedComponentContract,
        state As DRAVOLIOInteractionState,
        interactionTheme As Privarex.UI.Theming.IMASInteractionTheme,
        Optional intent As Privarex.UI.General.DRAVOLIOVisualInteractionIntent = Privarex.UI.General.DRAVOLIOVisualInteractionIntent.Normal
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()

            ' Follows the same path as Build, but the scenario builder receives the narrower
            ' interaction theme instead of the whole app theme.
            Return BuildWithPalette(contract, contract.InteractionStates, state, interactionTheme, intent)
        End Function

        ''' <summary>
        ''' The allowed set is taken from the descriptor through DRAVOLIOInteractionStateResolver, not
        ''' from the resolved contract's InteractionStates. AssertConsumable still runs in the
        ''' private overload.
        ''' </summary>
        Friend Shared Function Build(
        descriptor As DRAVOLIOComponentDescriptor,
        state As DRAVOLIOInteractionState,
        theme As Privarex.UI.Theming.IMASAppTheme,
        Optional intent As Privarex.UI.General.DRAVOLIOVisualInteractionIntent = Privarex.UI.General.DRAVOLIOVisualInteractionIntent.Normal
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' If this returns Nothing, the private overload's null check raises
            ' ArgumentNullException naming contract rather than descriptor.
            Dim contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)

            Dim states As DRAVOLIOInteractionStateSet =
            DRAVOLIOInteractionStateResolver.Resolve(descriptor)

            Return Build(contract, states, state, theme, intent)
        End Function

        ''' <summary>
        ''' Mirrors the private Build step for step; only the theme type handed to the scenario
        ''' builder differs, so any change to the validation order has to be made in both.
        ''' </summary>
        Private Shared Function BuildWithPalette(
        contract As DRAVOLIOResolvedComponentContract,
        allowedStates As DRAVOLIOInteractionStateSet,
        state As DRAVOLIOInteractionState,
        interactionTheme As Privarex.UI.Theming.IMASInteractionTheme,
        intent As Privarex.UI.General.DRAVOLIOVisualInteractionIntent
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If interactionTheme Is Nothing Then
                Throw New ArgumentNullException(NameOf(interactionTheme))
            End If

            contract.AssertConsumable()
            ' Rejects an unsupported role and surface family pairing before the state is examined,
            ' so such a contract throws even when the requested state is None.
            EnsureSupported(contract)

            Dim normalizedState As DRAVOLIOInteractionState = NormalizeState(state)

            ' A state with no flags, or only flags outside the five ranked ones, normalizes to
            ' None. It returns the empty spec without consulting the role or the allowed set, so
            ' an idle request never fails either gate.
            If normalizedState = DRAVOLIOInteractionState.None Then
                Return EmptySpec()
            End If

            ' First gate: the registry decides whether this role may ever show the state,
            ' independent of the particular component.
            If Not DRAVOLIOInteractionContractRegistry.AllowsState(contract.InteractionRole, normalizedState) Then
                Throw New InvalidOperationException(
                "Interaction state is not legal for role. " &
                "Role=" & contract.InteractionRole.ToString() & ", " &
                "State=" & normalizedState.ToString()
            )
            End If

            ' Second gate: the component's own allowed set must also list the state. For example,
            ' a role that allows Pressed still throws here if the set lacks Pressed.
            If Not allowedStates.Has(normalizedState) Then
                Throw New InvalidOperationException(
                "Interaction state was requested but is not declared by the resolved contract: " &
                normalizedState.ToString()
            )
            End If

            ' Only the single normalized state reaches the scenario builder, never the original
            ' flag combination.
            Return Privarex.UI.General.DRAVOLIOVisualInteractionScenarios.Build(
            contract,
            normalizedState,
            interactionTheme,
            intent
        )
        End Function

        ''' <summary>
        ''' Validation core for the app-theme path. It checks both arguments for Nothing, then
        ''' checks consumability and support, before any state handling.
        ''' </summary>
        Private Shared Function Build(
        contract As DRAVOLIOResolvedComponentContract,
        allowedStates As DRAVOLIOInteractionStateSet,
        state As DRAVOLIOInteractionState,
        theme As Privarex.UI.Theming.IMASAppTheme,
        intent As Privarex.UI.General.DRAVOLIOVisualInteractionIntent
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            contract.AssertConsumable()
            EnsureSupported(contract)

            Dim normalizedState As DRAVOLIOInteractionState = NormalizeState(state)

            If normalizedState = DRAVOLIOInteractionState.None Then
                Return EmptySpec()
            End If

            If Not DRAVOLIOInteractionContractRegistry.AllowsState(contract.InteractionRole, normalizedState) Then
                Throw New InvalidOperationException(
                    "Interaction state is not legal for role. " &
                    "Role=" & contract.InteractionRole.ToString() & ", " &
                    "State=" & normalizedState.ToString()
                )
            End If

            If Not allowedStates.Has(normalizedState) Then
                Throw New InvalidOperationException(
                    "Interaction state was requested but is not declared by the resolved contract: " &
                    normalizedState.ToString()
                )
            End If

            Return Privarex.UI.General.DRAVOLIOVisualInteractionScenarios.Build(
            contract,
            normalizedState,
            theme,
            intent
        )
        End Function

        ''' <summary>
        ''' Runs the same contract validation as Build, but the lookup itself is keyed only by
        ''' SurfaceFamily; the role matters only through EnsureSupported.
        ''' </summary>
        Friend Shared Function ResolveProfile(
        contract As DRAVOLIOResolvedComponentContract
    ) As Privarex.UI.Values.InteractionPersonalityProfiles.InteractionProfile
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            EnsureSupported(contract)

            Return Privarex.UI.Values.InteractionPersonalityProfiles.ResolveProfile(contract.SurfaceFamily)
        End Function
        ''' <summary>
        ''' Validation is identical to ResolveProfile. The difference is the call to
        ''' InteractionPersonalityProfiles.Resolve, which yields the personality profile type rather
        ''' than the interaction profile.
        ''' </summary>
        Friend Shared Function ResolvePersonality(
        contract As DRAVOLIOResolvedComponentContract
    ) As Privarex.UI.Values.InteractionPersonalityProfiles.InteractionPersonalityProfile
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            EnsureSupported(contract)

            Return Privarex.UI.Values.InteractionPersonalityProfiles.Resolve(contract.SurfaceFamily)
        End Function

        ''' <summary>
        ''' Looks up geometry by surface family after the same validation as the other resolve
        ''' methods.
        ''' </summary>
        Friend Shared Function ResolveGeometry(
        contract As DRAVOLIOResolvedComponentContract
    ) As Privarex.UI.General.DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            EnsureSupported(contract)

            Return Privarex.UI.General.DRAVOLIOVisualInteractionGeometryProfiles.Resolve(contract.SurfaceFamily)
        End Function

        ''' <summary>
        ''' Shared guard for every validated path: the registry must support this exact role and
        ''' surface family pair. The message names both values so the failing pair can be found.
        ''' </summary>
        Private Shared Sub EnsureSupported(contract As DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If Not DRAVOLIOInteractionContractRegistry.IsSupported(contract.InteractionRole, contract.SurfaceFamily) Then
                Throw New InvalidOperationException(
                "Unsupported interaction contract. " &
                "Role=" & contract.InteractionRole.ToString() & ", " &
                "SurfaceFamily=" & contract.SurfaceFamily.ToString()
            )
            End If
        End Sub

        ''' <summary>
        ''' Collapses a flag combination to the one state with the highest visual priority. For
        ''' example, Hovered Or Pressed returns Pressed, Focused Or Selected returns Selected, and
        ''' any combination containing Disabled returns Disabled.
        ''' </summary>
        Friend Shared Function NormalizeState(state As DRAVOLIOInteractionState) As DRAVOLIOInteractionState
            ' Priorità visiva standard:
            ' Disabled > Pressed > Selected > Focused > Hovered

            If Has(state, DRAVOLIOInteractionState.Disabled) Then
                Return DRAVOLIOInteractionState.Disabled
            End If

            If Has(state, DRAVOLIOInteractionState.Pressed) Then
                Return DRAVOLIOInteractionState.Pressed
            End If

            If Has(state, DRAVOLIOInteractionState.Selected) Then
                Return DRAVOLIOInteractionState.Selected
            End If

            If Has(state, DRAVOLIOInteractionState.Focused) Then
                Return DRAVOLIOInteractionState.Focused
            End If

            If Has(state, DRAVOLIOInteractionState.Hovered) Then
                Return DRAVOLIOInteractionState.Hovered
            End If

            ' Reached when none of the five ranked flags is set.
            Return DRAVOLIOInteractionState.None
        End Function

        ''' <summary>
        ''' True only when every bit of state is also set in value; for a single-flag argument this
        ''' is a plain bit test.
        ''' </summary>
        Private Shared Function Has(value As DRAVOLIOInteractionState, state As DRAVOLIOInteractionState) As Boolean
            Return (value And state) = state
        End Function

        ''' <summary>
        ''' Spec for the idle case: fill and ring are both disabled, colours are transparent, insets
        ''' are zero, and it is tagged with state None.
        ''' </summary>
        Private Shared Function EmptySpec() As Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec
            Return New Privarex.UI.General.DRAVOLIOVisualInteractionOverlaySpec With {
            .FillEnabled = False,
            .RingEnabled = False,
            .Fill = SkiaSharp.SKColors.Transparent,
            .Ring = SkiaSharp.SKColors.Transparent,
            .FillBlendMode = SkiaSharp.SKBlendMode.SrcOver,
            .ExtraFillInsetPx = 0.0F,
            .ExtraRingInsetPx = 0.0F,
            .Shape = Privarex.UI.General.DRAVOLIOVisualInteractionOverlayShape.Closed,
            .State = DRAVOLIOInteractionState.None
            }
        End Function

    End Class

End Namespace
