' Produces a DRAVOLIOVisualInteractionOverlaySpec, that is the fill color, ring color, fill blend
' mode, shape and pixel insets of the overlay, for one interaction state and intent. Callers start
' from a resolved component contract, a control kind or a surface family. Each path gathers an
' interaction tuning profile, a personality profile and a geometry profile, then passes them with
' the theme's interaction colors to BuildFromProfile. BuildFromProfile starts from a transparent,
' all-off spec. For an active state it then sets colors from the intent's theme slot scaled by the
' tuning strength, picks a blend mode, and converts geometry units to pixels. Disabled gets a
' separate fill-only path.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values
Imports SkiaSharp


Namespace General

    ''' <summary>
    ''' Has no state. All members are shared and work only on their arguments.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualInteractionScenarios

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The contract is null-checked and AssertConsumable is called before the theme is checked.
        ''' The theme must supply interaction colors through its foundation contract, or the call
        ''' throws InvalidOperationException.
        ''' </summary>
        Friend Shared Function Build(
    ByVal contract As DRAVOLIOResolvedComponentContract,
    ByVal state As DRAVOLIOInteractionState,
    ByVal theme As Theming.IMASAppTheme,
    Optional ByVal intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) As DRAVOLIOVisualInteractionOverlaySpec

            If contract Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()

            If theme Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(theme))
            End If

            If Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
                Throw New System.InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            ' All three profiles come from the contract through DRAVOLIOInteractionResolver, so
            ' contract-level geometry resolution applies here, unlike in BuildByKind.
            Dim interactionProfile As InteractionPersonalityProfiles.InteractionProfile = DRAVOLIOInteractionResolver.ResolveProfile(contract)
            Dim personality As InteractionPersonalityProfiles.InteractionPersonalityProfile = DRAVOLIOInteractionResolver.ResolvePersonality(contract)
            Dim geometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile = DRAVOLIOInteractionResolver.ResolveGeometry(contract)

            Return BuildFromProfile(
        DRAVOLIOInteractionResolver.NormalizeState(state),
        interactionProfile,
        Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Interaction,
        personality,
        geometry,
        intent)

        End Function

        ''' <summary>
        ''' Same as the theme overload, but it takes the interaction colors directly, so there is no
        ''' foundation lookup and no "does not provide interaction colors" check.
        ''' </summary>
        Friend Shared Function Build(
    ByVal contract As DRAVOLIOResolvedComponentContract,
    ByVal state As DRAVOLIOInteractionState,
    ByVal interactionTheme As Theming.IMASInteractionTheme,
    Optional ByVal intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) As DRAVOLIOVisualInteractionOverlaySpec

            If contract Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()

            If interactionTheme Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(interactionTheme))
            End If

            Dim interactionProfile As InteractionPersonalityProfiles.InteractionProfile = DRAVOLIOInteractionResolver.ResolveProfile(contract)
            Dim personality As InteractionPersonalityProfiles.InteractionPersonalityProfile = DRAVOLIOInteractionResolver.ResolvePersonality(contract)
            Dim geometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile = DRAVOLIOInteractionResolver.ResolveGeometry(contract)

            Return BuildFromProfile(
        DRAVOLIOInteractionResolver.NormalizeState(state),
        interactionProfile,
        interactionTheme,
        personality,
        geometry,
        intent)

        End Function

        ''' <summary>
        ''' Only the mapped family is used. Kind-specific geometry overrides in
        ''' DRAVOLIOVisualInteractionGeometryProfiles.Resolve(kind) therefore do not apply here, although
        ''' ResolveGeometryStateByKind does apply them.
        ''' </summary>
        Friend Shared Function BuildByKind(
    ByVal state As DRAVOLIOInteractionState,
    ByVal kind As CommonEnums.ControlKind,
    ByVal theme As Theming.IMASAppTheme,
    Optional ByVal intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) As DRAVOLIOVisualInteractionOverlaySpec

            If theme Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(theme))
            End If

            If Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
                Throw New System.InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            ' Unlike the contract paths, no component contract is involved. The kind only chooses
            ' a family.
            Dim fam As CommonEnums.SurfaceFamily = CommonEnums.MapKindToFamily(kind)

            Return BuildByFamily(state, fam, theme, intent)

        End Function

        ''' <summary>
        ''' All three profiles are resolved from the family alone. A family without a geometry
        ''' baseline throws NotSupportedException from
        ''' DRAVOLIOVisualInteractionGeometryProfiles.Resolve.
        ''' </summary>
        Friend Shared Function BuildByFamily(
    ByVal state As DRAVOLIOInteractionState,
    ByVal family As CommonEnums.SurfaceFamily,
    ByVal theme As Theming.IMASAppTheme,
    Optional ByVal intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) As DRAVOLIOVisualInteractionOverlaySpec

            If theme Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(theme))
            End If

            If Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
                Throw New System.InvalidOperationException($"Theme '{theme.Id}' does not provide interaction colors.")
            End If

            Dim interactionProfile As InteractionPersonalityProfiles.InteractionProfile = InteractionPersonalityProfiles.ResolveProfile(family)
            Dim personality As InteractionPersonalityProfiles.InteractionPersonalityProfile = InteractionPersonalityProfiles.Resolve(family)
            Dim geometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile = DRAVOLIOVisualInteractionGeometryProfiles.Resolve(family)

            Return BuildFromProfile(
        DRAVOLIOInteractionResolver.NormalizeState(state),
        interactionProfile,
        Theming.DRAVOLIOAppThemeContracts.Foundation(theme).Interaction,
        personality,
        geometry,
        intent)
        End Function

        ''' <summary>
        ''' Goes through Resolve(kind), so the row and toggle overrides apply here, unlike in
        ''' BuildByKind.
        ''' </summary>
        Friend Shared Function ResolveGeometryStateByKind(
            ByVal kind As CommonEnums.ControlKind,
            ByVal state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile

            Return DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(kind, state)

        End Function

        Friend Shared Function ResolveGeometryStateByFamily(
            ByVal family As CommonEnums.SurfaceFamily,
            ByVal state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile

            Return DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(family, state)

        End Function

        ''' <summary>
        ''' The order inside each active case matters. ApplyState sets FillEnabled first,
        ''' ApplyPressedBehavior reads FillEnabled to choose the blend mode, and ApplyGeometryState
        ''' then sets shape and insets.
        ''' </summary>
        Private Shared Function BuildFromProfile(
    ByVal state As DRAVOLIOInteractionState,
    ByVal interactionProfile As InteractionPersonalityProfiles.InteractionProfile,
    ByVal themeInteraction As Theming.IMASInteractionTheme,
    ByVal personality As InteractionPersonalityProfiles.InteractionPersonalityProfile,
    ByVal geometry As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryProfile,
    ByVal intent As DRAVOLIOVisualInteractionIntent) As DRAVOLIOVisualInteractionOverlaySpec

            ' The value saved in spec.State is the normalized one, and the switch below works on
            ' it.
            Dim normalizedState As DRAVOLIOInteractionState = DRAVOLIOInteractionResolver.NormalizeState(state)
            ' These defaults are the complete answer for None. Disabled also keeps their shape and
            ' zero insets.
            Dim spec As DRAVOLIOVisualInteractionOverlaySpec = New DRAVOLIOVisualInteractionOverlaySpec() With {
        .FillEnabled = False,
        .RingEnabled = False,
        .Fill = SKColors.Transparent,
        .Ring = SKColors.Transparent,
        .FillBlendMode = SKBlendMode.SrcOver,
        .ExtraFillInsetPx = 0.0F,
        .ExtraRingInsetPx = 0.0F,
        .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed,
        .State = normalizedState
    }

            Select Case normalizedState

                ' None returns the defaults: no fill, no ring, SrcOver, Closed and zero insets.
                Case DRAVOLIOInteractionState.None
                    Return spec

                Case DRAVOLIOInteractionState.Hovered
                    ApplyState(spec, interactionProfile.Hover, ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplyHoverBehavior(spec, personality)
                    ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case DRAVOLIOInteractionState.Pressed
                    ApplyState(spec, interactionProfile.Pressed, ResolveThemeState(themeInteraction, normalizedState, intent))
                    ' For a pressed spec whose fill ends up disabled, the blend mode stays
                    ' SrcOver.
                    ApplyPressedBehavior(spec, personality)
                    ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case DRAVOLIOInteractionState.Selected
                    ApplyState(spec, interactionProfile.Selected, ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplySelectedBehavior(spec, personality)
                    ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                Case DRAVOLIOInteractionState.Focused
                    ApplyState(spec, interactionProfile.Focused, ResolveThemeState(themeInteraction, normalizedState, intent))
                    ApplyFocusedBehavior(spec, personality)
                    ApplyGeometryState(spec, DRAVOLIOVisualInteractionGeometryProfiles.ResolveState(geometry, normalizedState))

                ' Disabled reads the DisabledFill slots directly and ignores intent, because
                ' ResolveThemeState returns None for this state. The ring is always off, and no
                ' geometry is applied, so the insets stay at 0.
                Case DRAVOLIOInteractionState.Disabled
                    spec.FillEnabled = interactionProfile.DisabledFill.Enabled AndAlso themeInteraction.DisabledFill.Enabled
                    spec.RingEnabled = False

                    If spec.FillEnabled Then
                        spec.Fill = ApplyStrength(themeInteraction.DisabledFill.Color, interactionProfile.DisabledFill.Strength)
                    Else
                        spec.Fill = SKColors.Transparent
                    End If

                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.SrcOver

                ' Reached only for normalized values other than the six listed states.
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction state: {CInt(normalizedState)}")

            End Select

            Return spec

        End Function

        ''' <summary>
        ''' Maps a state and intent to a theme slot. None and Disabled get
        ''' DRAVOLIOInteractionThemeState.None under either intent.
        ''' </summary>
        Private Shared Function ResolveThemeState(
    ByVal themeInteraction As Theming.IMASInteractionTheme,
    ByVal state As DRAVOLIOInteractionState,
    ByVal intent As DRAVOLIOVisualInteractionIntent) As Theming.DRAVOLIOInteractionThemeState

            ' This check is reached only for the four active states. None and Disabled never call
            ' this method.
            If themeInteraction Is Nothing Then
                Throw New System.ArgumentNullException(NameOf(themeInteraction))
            End If
            Select Case intent
                Case DRAVOLIOVisualInteractionIntent.Normal
                    Select Case state
                        Case DRAVOLIOInteractionState.Hovered
                            Return themeInteraction.Hover

                        Case DRAVOLIOInteractionState.Pressed
                            Return themeInteraction.Pressed

                        Case DRAVOLIOInteractionState.Selected
                            Return themeInteraction.Selected

                        Case DRAVOLIOInteractionState.Focused
                            Return themeInteraction.Focused

                        Case Else
                            Return Theming.DRAVOLIOInteractionThemeState.None
                    End Select

                ' Danger uses parallel theme slots for the same four states.
                Case DRAVOLIOVisualInteractionIntent.Danger
                    Select Case state
                        Case DRAVOLIOInteractionState.Hovered
                            Return themeInteraction.DangerHover

                        Case DRAVOLIOInteractionState.Pressed
                            Return themeInteraction.DangerPressed

                        Case DRAVOLIOInteractionState.Selected
                            Return themeInteraction.DangerSelected

                        Case DRAVOLIOInteractionState.Focused
                            Return themeInteraction.DangerFocused

                        Case Else
                            Return Theming.DRAVOLIOInteractionThemeState.None
                    End Select


                ' Any intent other than Normal or Danger throws, whatever the state.
                Case Else
                    Throw New NotSupportedException($"Unsupported interaction intent: {CInt(intent)}")

            End Select

        End Function

        ''' <summary>
        ''' A channel is on only when both the tuning and the theme slot enable it. Its color is the
        ''' theme color with alpha scaled by the tuning strength. A channel that is off is set to
        ''' Transparent, so a color from the defaults cannot survive.
        ''' </summary>
        Private Shared Sub ApplyState(
            ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
            ByVal tuning As InteractionPersonalityProfiles.InteractionStateTuning,
            ByVal themed As Theming.DRAVOLIOInteractionThemeState)

            spec.FillEnabled = tuning.Fill.Enabled AndAlso themed.Fill.Enabled
            spec.RingEnabled = tuning.Ring.Enabled AndAlso themed.Ring.Enabled

            If spec.FillEnabled Then
                spec.Fill = ApplyStrength(themed.Fill.Color, tuning.Fill.Strength)
            Else
                spec.Fill = SKColors.Transparent
            End If

            If spec.RingEnabled Then
                spec.Ring = ApplyStrength(themed.Ring.Color, tuning.Ring.Strength)
            Else
                spec.Ring = SKColors.Transparent
            End If

        End Sub

        ''' <summary>
        ''' Overwrites the default shape and both insets with the resolved state's geometry,
        ''' converting units to pixels.
        ''' </summary>
        Private Shared Sub ApplyGeometryState(
            ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
            ByVal stateProfile As DRAVOLIOVisualInteractionGeometryProfiles.InteractionGeometryStateProfile)

            spec.Shape = stateProfile.Shape
            spec.ExtraFillInsetPx = UnitsToPx(stateProfile.ExtraFillInsetUnits)
            spec.ExtraRingInsetPx = UnitsToPx(stateProfile.ExtraRingInsetUnits)

        End Sub

        ''' <summary>
        ''' Units are multiplied by a fixed 0.5 px step. Zero, negative, NaN and infinite inputs all
        ''' give 0 px. For example, 0.9 units gives 0.45 px and 0.35 units gives 0.175 px.
        ''' </summary>
        Private Shared Function UnitsToPx(ByVal units As Single) As Single
            Dim snapStepPx As Single = 0.5F
            Dim extraPx As Single

            If Single.IsNaN(snapStepPx) OrElse
               Single.IsInfinity(snapStepPx) OrElse
               snapStepPx <= 0.0F Then

                Throw New InvalidOperationException("Tokens.SurfaceFx.SnapStepPx must be a valid positive value.")
            End If

            ' Non-usable values become 0 here instead of throwing, unlike the geometry table,
            ' which throws on them.
            If Single.IsNaN(units) OrElse
               Single.IsInfinity(units) OrElse
               units <= 0.0F Then

                extraPx = 0.0F
            Else
                extraPx = units * snapStepPx
            End If

            Return extraPx
        End Function

        ''' <summary>
        ''' A pressed fill uses Multiply, so its color darkens what lies beneath it instead of being
        ''' painted over it. Without a fill the mode stays SrcOver.
        ''' </summary>
        Private Shared Sub ApplyPressedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                  ByVal personality As InteractionPersonalityProfiles.InteractionPersonalityProfile)
            If Not spec.FillEnabled Then
                spec.FillBlendMode = SKBlendMode.SrcOver
            Else
                spec.FillBlendMode = SKBlendMode.Multiply
            End If
        End Sub

        ''' <summary>
        ''' Hover, Selected and Focused always paint their fill with SrcOver.
        ''' </summary>
        Private Shared Sub ApplyHoverBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                              ByVal personality As InteractionPersonalityProfiles.InteractionPersonalityProfile)
            spec.FillBlendMode = SKBlendMode.SrcOver
        End Sub

        Private Shared Sub ApplySelectedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                                 ByVal personality As InteractionPersonalityProfiles.InteractionPersonalityProfile)
            spec.FillBlendMode = SKBlendMode.SrcOver
        End Sub

        Private Shared Sub ApplyFocusedBehavior(ByRef spec As DRAVOLIOVisualInteractionOverlaySpec,
                                                ByVal personality As InteractionPersonalityProfiles.InteractionPersonalityProfile)
            spec.FillBlendMode = SKBlendMode.SrcOver
        End Sub

        ''' <summary>
        ''' Strength must be finite and within 0 to 1. It scales the theme color's alpha. A theme
        ''' color with alpha 0 is treated as 255, so its strength alone sets the opacity. For
        ''' example, alpha 200 at strength 0.25 gives 50, and alpha 0 at strength 0.5 gives 127.5,
        ''' which becomes 128.
        ''' </summary>
        Private Shared Function ApplyStrength(ByVal color As SKColor, ByVal strength As Single) As SKColor
            If Single.IsNaN(strength) OrElse Single.IsInfinity(strength) Then
                Throw New InvalidOperationException("Interaction strength must be finite.")
            End If

            If strength < 0.0F OrElse strength > 1.0F Then
                Throw New InvalidOperationException("Interaction strength must be between 0.0 and 1.0.")
            End If

            Dim baseAlpha As Integer = color.Alpha

            If baseAlpha <= 0 Then
                baseAlpha = 255
            End If

            ' CInt rounds halves to the nearest even number; it does not truncate. So 127.5
            ' becomes 128 and 76.5 becomes 76.
            Dim a As Integer = CInt(baseAlpha * strength)

            ' These clamps keep the value within the 0 to 255 range that CByte accepts without
            ' overflowing.
            If a < 0 Then
                a = 0
            End If

            If a > 255 Then
                a = 255
            End If

            Return ColorMath.WithAlpha(color, CByte(a))
        End Function

        ''' <summary>
        ''' Input overlays go through the TextBox kind, then BuildByKind, then the kind's mapped
        ''' family. The family-level geometry is used.
        ''' </summary>
        Friend Shared Function BuildInputSpec(
    ByVal state As DRAVOLIOInteractionState,
    ByVal theme As Theming.IMASAppTheme,
    Optional ByVal intent As DRAVOLIOVisualInteractionIntent = DRAVOLIOVisualInteractionIntent.Normal) As DRAVOLIOVisualInteractionOverlaySpec

            Return DRAVOLIOVisualInteractionScenarios.BuildByKind(state, CommonEnums.ControlKind.TextBox, theme, intent)
        End Function

    End Class

End Namespace
