' Works out how a button is painted: a nine-layer surface, an interaction overlay drawn on top of
' it, and a shadow rectangle, all from the button's personality, intent, default flag, interaction
' state and selection. Resolve is the only non-private method. It normalizes the state once and
' passes that same value through a base-surface step, a state-adjustment step, an overlay step and
' a shadow step, then packs the four results into one structure. At each colour step, danger
' intent is checked before personality, and the DRAVOLIO and Tal personalities each have their own
' tables of mix amounts and alphas. When the context, contract or theme is missing, the caller
' gets a transparent result with no overlay and a shadow placed exactly on the input rectangle.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components
    ''' <summary>
    ''' The class holds no fields and every function is Shared, so nothing is kept between calls and
    ''' each result depends only on the arguments and theme objects passed in.
    ''' </summary>
    Friend NotInheritable Class ButtonSurfacePolicy
        ''' <summary>
        ''' The private constructor means the class cannot be instantiated; callers use the shared
        ''' functions directly.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Output of Resolve. CreateFallback gives each field its default, and Resolve overwrites
        ''' all four fields once the context, contract and theme are all present.
        ''' </summary>
        Friend Structure ButtonSurfaceVisualResult
            ''' <summary>
            ''' The state after normalization and DominantState; every other field in the result was
            ''' computed from this value. It is None on the fallback paths.
            ''' </summary>
            Friend DRAVOLIOVisualInteractionState As DRAVOLIOInteractionState
            ''' <summary>
            ''' Nine colour layers in constructor order: FillTop, FillBottom, BorderOuter,
            ''' BorderInner, InnerHighlight, InnerShade, MaterialWash, BodyGlow, TopSheen.
            ''' </summary>
            Friend Surface As DRAVOLIOButtonSurfaceTheme
            ''' <summary>
            ''' Overlay drawn over the surface. ResolveOverlay returns the empty spec for the None
            ''' state, so an idle button gets no overlay.
            ''' </summary>
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            ''' <summary>
            ''' baseRect moved up or down by a dpi-scaled amount; its left and right edges, width
            ''' and height are unchanged.
            ''' </summary>
            Friend ShadowRect As SKRect
        End Structure

        ''' <summary>
        ''' Order matters here: the state is resolved first, the base surface is built, the state
        ''' pass edits that base, and then the overlay and shadow are derived from the same state.
        ''' isSelected is only used when building the state, and dpi only scales the shadow offset.
        ''' </summary>
        Friend Shared Function Resolve(
            ctx As DRAVOLIOThemeContext,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent,
            isDefault As Boolean,
            state As DRAVOLIOButtonState,
            contract As DRAVOLIOResolvedComponentContract,
            isSelected As Boolean,
            baseRect As SKRect,
            dpi As Single) As ButtonSurfaceVisualResult

            ' The fallback is built first and reused as the result object, so the early returns
            ' and the full path start from the same defaults. On the full path all four fields are
            ' overwritten before it is returned.
            Dim fallback = CreateFallback(baseRect)

            ' A missing context or contract returns the fallback instead of throwing: a
            ' transparent surface, an empty overlay, state None, and a shadow equal to baseRect.
            If ctx Is Nothing OrElse contract Is Nothing Then
                Return fallback
            End If

            ' Runs before the theme is read, so the contract's own check happens even when the
            ' theme later turns out to be missing.
            contract.AssertConsumable()

            Dim app = ctx.Theme
            ' A context without a theme also yields the fallback. Every helper below can then
            ' assume app is non-null on this path.
            If app Is Nothing Then
                Return fallback
            End If

            ' Merges the button state with the selection flag into one interaction state before
            ' normalizing it. This is the only place isSelected is used.
            Dim visualInteractionState = DRAVOLIOInteractionResolver.NormalizeState(state.ToDRAVOLIOInteractionState(isSelected))
            ' Every later step receives this single dominant value. The Select Case blocks below
            ' compare for exact equality, so a value that matches none of their cases leaves that
            ' step's input unchanged.
            visualInteractionState = ButtonPolicyDefaults.DominantState(visualInteractionState)

            ' The base surface is built before the state pass because the state pass edits the
            ' colours and alphas of that base. Reversing the order would let the base overwrite
            ' the state changes.
            Dim surface = ResolveBaseSurface(ctx, app, personality, intent, visualInteractionState, isDefault)
            surface = ApplyStateSurface(surface, app, personality, intent, visualInteractionState)

            fallback.DRAVOLIOVisualInteractionState = visualInteractionState
            fallback.Surface = surface
            ' The overlay is resolved separately from the surface: it starts from the contract's
            ' resolver, not from the surface colours computed above.
            fallback.Overlay = ResolveOverlay(ctx, app, contract, personality, intent, visualInteractionState)
            ' The shadow depends only on the rectangle, personality, state and dpi, never on
            ' intent or theme colours.
            fallback.ShadowRect = ResolveShadowRect(baseRect, personality, visualInteractionState, dpi)

            Return fallback

        End Function

        ''' <summary>
        ''' Picks the starting surface before any state change is applied. It reads ctx without a
        ''' null check and relies on Resolve having already rejected a Nothing context. state is
        ''' only passed to the danger path; isDefault is only honoured for non-danger intents.
        ''' </summary>
        Private Shared Function ResolveBaseSurface(
            ctx As DRAVOLIOThemeContext,
            app As IMASAppTheme,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent,
            state As DRAVOLIOInteractionState,
            isDefault As Boolean) As DRAVOLIOButtonSurfaceTheme

            Dim surface As DRAVOLIOButtonSurfaceTheme

            If intent = DRAVOLIOButtonIntent.Danger Then
                surface = ResolveDangerBaseSurface(app, personality, state)
            Else

                ' A button theme on the context takes priority. The foundation colours below are
                ' used only when it is absent.
                Dim buttonTheme = ctx.ButtonTheme

                If buttonTheme IsNot Nothing Then
                    ' The theme returns a surface per personality and intent pair, so each intent
                    ' can have its own base look without code changes here.
                    surface = buttonTheme.Surface(personality, intent)
                Else
                    ' Builds a neutral surface from the foundation's surface and text colours. The
                    ' highlight, shade, glow and sheen layers are text colours at low fixed alphas
                    ' (40, 26, 12 and 14), while the fills, borders and wash keep the foundation's
                    ' own alphas.
                    surface = New DRAVOLIOButtonSurfaceTheme(
                        DRAVOLIOAppThemeContracts.Foundation(app).Surface.SurfaceTop,
                        DRAVOLIOAppThemeContracts.Foundation(app).Surface.SurfaceMid,
                        DRAVOLIOAppThemeContracts.Foundation(app).Surface.BorderOuter,
                        DRAVOLIOAppThemeContracts.Foundation(app).Surface.BorderInner,
                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(40),
                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(26),
                        DRAVOLIOAppThemeContracts.Foundation(app).Surface.MaterialWash,
                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(12),
                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(14)
                    )
                End If

                ' The default accent is applied on top of whichever source supplied the surface,
                ' and before the state pass, so the accent is still visible under hover and press
                ' changes.
                If isDefault Then
                    surface = ApplyDefaultAccent(surface, app, personality)
                End If
            End If


            Return surface
        End Function


        ''' <summary>
        ''' Chooses the per-state adjustment for the base surface. The result keeps the same
        ''' nine-layer shape; only colours and alphas change.
        ''' </summary>
        Private Shared Function ApplyStateSurface(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent,
            state As DRAVOLIOInteractionState) As DRAVOLIOButtonSurfaceTheme

            ' Repeats the theme check so the function can be called on its own; from Resolve, app
            ' is already known to be present.
            If app Is Nothing Then
                Return surface
            End If

            ' An idle button keeps its base surface exactly, with no new object built.
            If state = DRAVOLIOInteractionState.None Then Return surface

            ' Danger is tested before personality, so a danger button never gets the DRAVOLIO or Tal
            ' state adjustments.
            If intent = DRAVOLIOButtonIntent.Danger Then
                Return ApplyDangerStateSurface(surface, app, personality, state)
            End If

            Select Case personality
                Case DRAVOLIOButtonPersonality.DRAVOLIO
                    Return ApplyDravolioStateSurface(surface, app, state)
                Case DRAVOLIOButtonPersonality.Tal
                    Return ApplyTalStateSurface(surface, app, state)
            End Select

            ' Any personality other than DRAVOLIO and Tal keeps its base surface in every state.
            Return surface
        End Function

        ''' <summary>
        ''' Adjusts a DRAVOLIO surface for one interaction state. Most layers are mixed toward a
        ''' theme colour and then given an alpha floor through MaxAlpha, so a layer that is already
        ''' more opaque keeps its own alpha. If any of the three foundation groups is missing, the
        ''' surface is returned untouched, even though only the Disabled case reads Neutrals.
        ''' </summary>
        Private Shared Function ApplyDravolioStateSurface(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme,
            state As DRAVOLIOInteractionState) As DRAVOLIOButtonSurfaceTheme

            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing Then
                Return surface
            End If

            ' Theme colours used as mix targets: inverse text for hover and highlights, primary
            ' text for press, and the Info semantic for selection.
            Dim inverseText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primaryText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim infoTint = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info

            ' Local copies of all nine layers. Each case overwrites only the layers it names, and
            ' the rest pass through to the constructor unchanged.
            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            Select Case state
                ' Hover mixes toward inverse text and raises alphas to floors. For example, a
                ' BorderOuter alpha of 100 becomes 150, while 200 stays 200. InnerShade is the one
                ' layer whose alpha falls: ScaleAlpha(100, 0.88) gives 88.
                Case DRAVOLIOInteractionState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.035F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.018F)
                    borderOuter = ColorMath.Mix(borderOuter, inverseText, 0.055F).WithAlpha(MaxAlpha(borderOuter.Alpha, 150))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.04F).WithAlpha(MaxAlpha(borderInner.Alpha, 120))
                    innerHighlight = ColorMath.Mix(innerHighlight, inverseText, 0.1F).WithAlpha(MaxAlpha(innerHighlight.Alpha, 82))
                    innerShade = innerShade.WithAlpha(ScaleAlpha(innerShade.Alpha, 0.88F))
                    materialWash = ColorMath.Mix(materialWash, inverseText, 0.16F).WithAlpha(MaxAlpha(materialWash.Alpha, 44))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.28F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 46))
                    topSheen = ColorMath.Mix(topSheen, inverseText, 0.18F).WithAlpha(MaxAlpha(topSheen.Alpha, 52))

                ' Press mixes toward primary text, with the bottom fill mixed more heavily (0.14)
                ' than the top (0.08). Highlight, glow and sheen alphas are scaled down; for
                ' example, a TopSheen alpha of 255 times 0.62 is 158.1, which becomes 158.
                Case DRAVOLIOInteractionState.Pressed
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.08F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.14F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.11F).WithAlpha(MaxAlpha(borderOuter.Alpha, 170))
                    borderInner = ColorMath.Mix(borderInner, primaryText, 0.06F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    innerHighlight = innerHighlight.WithAlpha(ScaleAlpha(innerHighlight.Alpha, 0.72F))
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.2F).WithAlpha(MaxAlpha(innerShade.Alpha, 82))
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.12F).WithAlpha(MaxAlpha(materialWash.Alpha, 36))
                    bodyGlow = bodyGlow.WithAlpha(ScaleAlpha(bodyGlow.Alpha, 0.7F))
                    topSheen = topSheen.WithAlpha(ScaleAlpha(topSheen.Alpha, 0.62F))

                ' Selection tints the fills, outer border and wash with the Info colour, and moves
                ' the inner border and glow toward inverse text. InnerShade is left as it is.
                Case DRAVOLIOInteractionState.Selected
                    fillTop = ColorMath.Mix(fillTop, infoTint, 0.055F)
                    fillBottom = ColorMath.Mix(fillBottom, infoTint, 0.08F)
                    borderOuter = ColorMath.Mix(borderOuter, infoTint, 0.16F).WithAlpha(MaxAlpha(borderOuter.Alpha, 176))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.07F).WithAlpha(MaxAlpha(borderInner.Alpha, 128))
                    innerHighlight = innerHighlight.WithAlpha(MaxAlpha(innerHighlight.Alpha, 86))
                    materialWash = ColorMath.Mix(materialWash, infoTint, 0.18F).WithAlpha(MaxAlpha(materialWash.Alpha, 52))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.16F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 42))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 48))

                ' Focus changes only the borders, glow and sheen, so the fills, highlight, shade
                ' and wash stay as they were in the base surface.
                Case DRAVOLIOInteractionState.Focused
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.18F).WithAlpha(MaxAlpha(borderOuter.Alpha, 174))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.045F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    bodyGlow = ColorMath.Mix(bodyGlow, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.12F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 34))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 34))

                ' Disabled sets fixed alphas instead of floors, so a layer can become more or less
                ' opaque than before. The fills mix toward Neutrals.Surface2 and the outer border
                ' toward Semantics.Disabled.
                Case DRAVOLIOInteractionState.Disabled
                    fillTop = ColorMath.Mix(fillTop, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)
            End Select

            ' A new surface is built even when no case matched; in that case it carries the same
            ' nine colours as the input.
            Return New DRAVOLIOButtonSurfaceTheme(
                fillTop,
                fillBottom,
                borderOuter,
                borderInner,
                innerHighlight,
                innerShade,
                materialWash,
                bodyGlow,
                topSheen
            )
        End Function


        ''' <summary>
        ''' Tal counterpart of the DRAVOLIO state pass. It has the same guard, the same mix targets
        ''' and the same copy-then-rebuild structure, but uses different mix amounts and fixed
        ''' alphas.
        ''' </summary>
        Private Shared Function ApplyTalStateSurface(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme,
            state As DRAVOLIOInteractionState) As DRAVOLIOButtonSurfaceTheme

            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing Then
                Return surface
            End If

            Dim inverseText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primaryText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim infoTint = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info

            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            ' Unlike the DRAVOLIO pass, Tal sets a fixed alpha on each border and layer it touches. The
            ' alphas of the incoming surface do not survive, whether they were higher or lower.
            Select Case state
                ' Tal hover mixes the top fill much more than the bottom (0.16 against 0.05) and
                ' tints the wash with Info rather than inverse text.
                Case DRAVOLIOInteractionState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.05F)
                    ' The outer border keeps its colour and only has its alpha set to 212.
                    borderOuter = borderOuter.WithAlpha(212)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.16F).WithAlpha(218)
                    innerHighlight = ColorMath.Mix(innerHighlight, inverseText, 0.18F).WithAlpha(150)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.02F).WithAlpha(54)
                    materialWash = ColorMath.Mix(materialWash, infoTint, 0.18F).WithAlpha(42)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.24F).WithAlpha(52)
                    topSheen = ColorMath.Mix(topSheen, inverseText, 0.2F).WithAlpha(72)

                ' Tal press uses roughly double the DRAVOLIO press amounts; for example,
                ' FillBottom mixes 0.28 toward primary text against 0.14.
                Case DRAVOLIOInteractionState.Pressed
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.28F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.26F).WithAlpha(245)
                    borderInner = ColorMath.Mix(borderInner, primaryText, 0.1F).WithAlpha(145)
                    innerHighlight = innerHighlight.WithAlpha(64)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.32F).WithAlpha(128)
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.18F).WithAlpha(34)
                    bodyGlow = bodyGlow.WithAlpha(12)
                    topSheen = topSheen.WithAlpha(18)

                ' Selection drives the outer border strongly toward Info (0.34) and sets it to
                ' alpha 242. InnerShade stays untouched, as in the DRAVOLIO case.
                Case DRAVOLIOInteractionState.Selected
                    fillTop = ColorMath.Mix(fillTop, infoTint, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, infoTint, 0.22F)
                    borderOuter = ColorMath.Mix(borderOuter, infoTint, 0.34F).WithAlpha(242)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.2F).WithAlpha(215)
                    innerHighlight = innerHighlight.WithAlpha(142)
                    materialWash = ColorMath.Mix(materialWash, infoTint, 0.32F).WithAlpha(68)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.26F).WithAlpha(60)
                    topSheen = topSheen.WithAlpha(74)

                ' Unlike DRAVOLIO focus, Tal focus also moves both fills slightly toward inverse
                ' text.
                Case DRAVOLIOInteractionState.Focused
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.025F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.01F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.14F).WithAlpha(190)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.06F).WithAlpha(155)
                    innerHighlight = innerHighlight.WithAlpha(92)
                    bodyGlow = ColorMath.Mix(bodyGlow, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.06F).WithAlpha(28)
                    topSheen = topSheen.WithAlpha(30)

                ' The numbers here are the same as in the DRAVOLIO Disabled case. The two are
                ' separate copies, so editing one does not change the other.
                Case DRAVOLIOInteractionState.Disabled
                    fillTop = ColorMath.Mix(fillTop, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)
            End Select

            Return New DRAVOLIOButtonSurfaceTheme(
                fillTop,
                fillBottom,
                borderOuter,
                borderInner,
                innerHighlight,
                innerShade,
                materialWash,
                bodyGlow,
                topSheen
            )
        End Function

        ''' <summary>
        ''' Marks the default button by tinting only BorderOuter, BorderInner and MaterialWash
        ''' toward the Info colour. The fills and the other layers are copied unchanged.
        ''' </summary>
        Private Shared Function ApplyDefaultAccent(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme,
            personality As DRAVOLIOButtonPersonality) As DRAVOLIOButtonSurfaceTheme

            ' Without semantics there is no accent colour, so the surface is returned as is.
            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then Return surface

            Dim accent = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info
            ' A fully transparent Info colour means no accent, and the surface is returned without
            ' mixing.
            If accent.Alpha = 0 Then Return surface

            ' Tal gets a lighter tint: 0.08, 0.05 and 0.015 against 0.12, 0.08 and 0.02 for every
            ' other personality. The inner border uses the highlight amount.
            Dim borderTint As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.08F, 0.12F)
            Dim highlightTint As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.05F, 0.08F)
            Dim washTint As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.015F, 0.02F)

            Return New DRAVOLIOButtonSurfaceTheme(
                surface.FillTop,
                surface.FillBottom,
                ColorMath.Mix(surface.BorderOuter, accent, borderTint),
                ColorMath.Mix(surface.BorderInner, accent, highlightTint),
                surface.InnerHighlight,
                surface.InnerShade,
                ColorMath.Mix(surface.MaterialWash, accent, washTint),
                surface.BodyGlow,
                surface.TopSheen
            )

        End Function

        ''' <summary>
        ''' Builds the overlay in three stages: the resolver supplies the starting colours, alphas
        ''' and flags; the button interaction theme recolours them while keeping their alphas; then
        ''' the danger, DRAVOLIO or Tal pass sets its own alphas, enable flags and blend modes.
        ''' </summary>
        Private Shared Function ResolveOverlay(
            ctx As DRAVOLIOThemeContext,
            app As IMASAppTheme,
            contract As DRAVOLIOResolvedComponentContract,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent,
            state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec

            ' None is tested first, so an idle button gets the empty overlay without the contract
            ' being checked again.
            If state = DRAVOLIOInteractionState.None Then Return ButtonPolicyDefaults.EmptyOverlaySpec()
            If app Is Nothing Then Return ButtonPolicyDefaults.EmptyOverlaySpec()
            If contract Is Nothing Then Return ButtonPolicyDefaults.EmptyOverlaySpec()

            ' Repeats the contract check before the contract is handed to the resolver.
            contract.AssertConsumable()

            ' The resolver supplies the starting overlay for danger or normal intent. Its alpha
            ' is what RecolorPreserveAlpha keeps in the next step.
            Dim resolver = DRAVOLIOInteractionResolver.Build(contract, state, app, If(intent = DRAVOLIOButtonIntent.Danger, DRAVOLIOVisualInteractionIntent.Danger, DRAVOLIOVisualInteractionIntent.Normal))
            ' Nothing here, when the context has no button theme, makes the next step return the
            ' resolver's spec unchanged.
            Dim interactionTheme = ResolveInteractionTheme(ctx, personality, intent)

            ' The variable named resolver holds an overlay spec from this point on; each later
            ' pass receives and returns a spec.
            resolver = ApplyThemeOverlayColors(resolver, interactionTheme, intent, state)

            ' Danger overrides personality for the overlay too, so a danger button never gets the
            ' DRAVOLIO or Tal overlay.
            If intent = DRAVOLIOButtonIntent.Danger Then
                Return ApplyDangerOverlay(resolver, app, state)
            End If

            Select Case personality
                Case DRAVOLIOButtonPersonality.DRAVOLIO
                    Return ApplyDravolioOverlay(resolver, app, state)
                Case DRAVOLIOButtonPersonality.Tal
                    Return ApplyTalOverlay(resolver, app, state)
                Case Else
                    ' Personalities other than DRAVOLIO and Tal get the recoloured spec with the
                    ' resolver's alphas and flags as they are.
                    Return resolver
            End Select

        End Function

        ''' <summary>
        ''' Replaces the colour of the fill and ring with the interaction theme's colour for the
        ''' current state and intent, keeping each colour's existing alpha. For example, a resolver
        ''' fill with alpha 60 and a HoverFill of (10, 20, 30, 255) becomes (10, 20, 30, 60). States
        ''' not listed, including None, leave the spec unchanged.
        ''' </summary>
        Private Shared Function ApplyThemeOverlayColors(
            spec As DRAVOLIOVisualInteractionOverlaySpec,
            interactionTheme As DRAVOLIOButtonInteractionTheme,
            intent As DRAVOLIOButtonIntent,
            state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec

            If interactionTheme Is Nothing Then Return spec

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerHoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerHoverRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.HoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.HoverRing)
                    End If

                Case DRAVOLIOInteractionState.Pressed
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerPressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerPressedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.PressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.PressedRing)
                    End If

                Case DRAVOLIOInteractionState.Selected
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerSelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerSelectedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.SelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.SelectedRing)
                    End If

                Case DRAVOLIOInteractionState.Focused
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerFocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerFocusedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.FocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.FocusedRing)
                    End If

                ' Disabled ignores intent: both intents take DisabledFill, and the ring is made
                ' fully transparent.
                Case DRAVOLIOInteractionState.Disabled
                    spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DisabledFill)
                    spec.Ring = SKColors.Transparent
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Keeps the colours set by the previous steps and fixes alpha, enable flags and blend mode
        ''' per state. Hover and press share a fill alpha of 42 but differ in blend: SrcOver for
        ''' hover and Multiply for press, while selection uses Screen.
        ''' </summary>
        Private Shared Function ApplyDravolioOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec, app As IMASAppTheme, state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(42)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(54)
                    spec.FillBlendMode = SKBlendMode.SrcOver

                Case DRAVOLIOInteractionState.Pressed
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(42)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(46)
                    spec.FillBlendMode = SKBlendMode.Multiply

                Case DRAVOLIOInteractionState.Selected
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(38)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(52)
                    spec.FillBlendMode = SKBlendMode.Screen

                ' Focus shows only the ring, at the strongest ring alpha of this table, 72; the
                ' fill is switched off and cleared.
                Case DRAVOLIOInteractionState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.SrcOver

                ' Disabled leaves only a faint fill at alpha 14 and turns the ring off.
                Case DRAVOLIOInteractionState.Disabled
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(14)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Tal changes only the Hovered and Focused states. Pressed, Selected and Disabled keep the
        ''' recoloured spec from the previous steps, including the resolver's alphas and flags.
        ''' </summary>
        Private Shared Function ApplyTalOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec, app As IMASAppTheme, state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return spec
            End If

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    spec.FillEnabled = True
                    ' Hover replaces the fill colour outright with inverse text at alpha 10,
                    ' discarding the theme's hover colour, and drops the ring.
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(10)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.Screen

                Case DRAVOLIOInteractionState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    ' The focus ring colour comes from FocusStrong rather than from the theme's
                    ' focus ring colour.
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong.WithAlpha(62)
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Replaces colours, not just alphas, for hover, press, selection and focus. Disabled is
        ''' not handled here, so it keeps the spec from the theme step, where the ring was already
        ''' made transparent when an interaction theme exists.
        ''' </summary>
        Private Shared Function ApplyDangerOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec, app As IMASAppTheme, state As DRAVOLIOInteractionState) As DRAVOLIOVisualInteractionOverlaySpec
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return spec
            End If

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger.WithAlpha(86)
                    spec.FillBlendMode = SKBlendMode.Screen

                ' Press uses primary text for both fill and ring and multiplies the fill, where
                ' hover and selection screen an inverse-text fill and draw a danger-coloured ring.
                Case DRAVOLIOInteractionState.Pressed
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(34)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.Multiply

                Case DRAVOLIOInteractionState.Selected
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger.WithAlpha(104)
                    spec.FillBlendMode = SKBlendMode.Screen

                Case DRAVOLIOInteractionState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong.WithAlpha(98)
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Builds the danger surface from Semantics.Danger and the text colours alone, never from
        ''' the button theme. Tal gets lighter mixes and lower alphas. With either foundation group
        ''' missing, it returns the transparent surface rather than the button-theme surface.
        ''' </summary>
        Private Shared Function ResolveDangerBaseSurface(
            app As IMASAppTheme,
            personality As DRAVOLIOButtonPersonality,
            state As DRAVOLIOInteractionState) As DRAVOLIOButtonSurfaceTheme

            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing Then
                Return ButtonPolicyDefaults.TransparentSurface()
            End If

            Dim danger = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger
            Dim primaryText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim inverseText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText

            ' The top fill mixes toward inverse text (Tal 0.1, others 0.07) and the bottom fill
            ' toward primary text (Tal 0.34, others 0.42), which gives the fill its vertical
            ' gradient.
            Dim fillTop = ColorMath.Mix(danger, inverseText, If(personality = DRAVOLIOButtonPersonality.Tal, 0.1F, 0.07F))
            Dim fillBottom = ColorMath.Mix(danger, primaryText, If(personality = DRAVOLIOButtonPersonality.Tal, 0.34F, 0.42F))
            ' First mixes danger 0.28 toward primary text, then pulls that result 0.32 back toward
            ' danger, and fixes the alpha at 215.
            Dim borderOuter = ColorMath.Mix(ColorMath.Mix(danger, primaryText, 0.28F), danger, 0.32F).WithAlpha(215)
            Dim borderInner = ColorMath.Mix(danger, inverseText, 0.34F).WithAlpha(155)

            ' The CByte casts keep each If expression typed as Byte, the type WithAlpha takes. The
            ' Tal alphas are lower in every layer; for example, InnerHighlight is 98 against 118.
            Dim baseSurface = New DRAVOLIOButtonSurfaceTheme(
                fillTop,
                fillBottom,
                borderOuter,
                borderInner,
                inverseText.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(98), CByte(118))),
                primaryText.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(64), CByte(92))),
                danger.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(32), CByte(44))),
                ColorMath.Mix(danger, inverseText, 0.16F).WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(18), CByte(34))),
                inverseText.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(32), CByte(48)))
            )

            ' Disabled is applied at base time for danger, unlike DRAVOLIO and Tal, which apply
            ' Disabled in the state pass.
            If ButtonPolicyDefaults.Has(state, DRAVOLIOInteractionState.Disabled) Then
                Return BuildDisabledDangerSurface(baseSurface, app)
            End If

            Return baseSurface
        End Function

        ''' <summary>
        ''' Danger counterpart of the state pass. Most cases set fixed alphas, and hover replaces
        ''' InnerHighlight and TopSheen outright with inverse text instead of mixing them.
        ''' </summary>
        Private Shared Function ApplyDangerStateSurface(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme,
            personality As DRAVOLIOButtonPersonality,
            state As DRAVOLIOInteractionState) As DRAVOLIOButtonSurfaceTheme

            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing Then
                Return surface
            End If

            Dim inverseText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primaryText = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim danger = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger

            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    ' Hover mixes the top fill 0.14 toward inverse text and the bottom only 0.04,
                    ' so the gradient grows stronger.
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.14F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.04F)
                    borderOuter = ColorMath.Mix(borderOuter, inverseText, 0.12F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.22F).WithAlpha(205)
                    innerHighlight = inverseText.WithAlpha(165)
                    materialWash = ColorMath.Mix(materialWash, inverseText, 0.18F).WithAlpha(72)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.32F).WithAlpha(76)
                    topSheen = inverseText.WithAlpha(92)

                Case DRAVOLIOInteractionState.Pressed
                    ' Press mixes both fills and the outer border toward primary text, and pulls
                    ' the inner border toward danger.
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.24F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.24F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, danger, 0.18F).WithAlpha(135)
                    innerHighlight = innerHighlight.WithAlpha(72)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.25F).WithAlpha(130)
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.18F).WithAlpha(42)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(26)

                Case DRAVOLIOInteractionState.Selected
                    ' Selection pushes the bottom fill, outer border and wash further toward
                    ' danger, while the top fill gets a small inverse-text mix.
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.05F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.18F)
                    borderOuter = ColorMath.Mix(borderOuter, danger, 0.32F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.16F).WithAlpha(185)
                    innerHighlight = innerHighlight.WithAlpha(132)
                    materialWash = ColorMath.Mix(materialWash, danger, 0.26F).WithAlpha(62)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.18F).WithAlpha(52)
                    topSheen = topSheen.WithAlpha(72)

                Case DRAVOLIOInteractionState.Focused
                    ' Focus mixes the outer border and glow toward FocusStrong and makes only
                    ' small fill changes.
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.04F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.04F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.14F).WithAlpha(205)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.08F).WithAlpha(150)
                    innerHighlight = innerHighlight.WithAlpha(100)
                    bodyGlow = ColorMath.Mix(bodyGlow, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong, 0.08F).WithAlpha(34)
                    topSheen = topSheen.WithAlpha(34)

                ' Disabled skips the per-layer edits and returns the incoming surface, which
                ' ResolveDangerBaseSurface has already built as the disabled danger surface.
                Case DRAVOLIOInteractionState.Disabled
                    Return surface
            End Select

            ' For states that match none of the cases, the rebuilt surface has the same nine
            ' colours as the input.
            Return New DRAVOLIOButtonSurfaceTheme(
                fillTop,
                fillBottom,
                borderOuter,
                borderInner,
                innerHighlight,
                innerShade,
                materialWash,
                bodyGlow,
                topSheen
            )
        End Function

        ''' <summary>
        ''' Greys out a danger surface with heavy mixes toward Neutrals.Surface2 and
        ''' Semantics.Disabled. If either group is missing, the full-colour danger surface is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function BuildDisabledDangerSurface(
            surface As DRAVOLIOButtonSurfaceTheme,
            app As IMASAppTheme) As DRAVOLIOButtonSurfaceTheme

            If DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return surface
            End If

            Dim disabledFill = DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2
            Dim disabledText = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled

            ' Uses heavier mix amounts than the DRAVOLIO and Tal disabled cases, 0.72 to 0.76 against
            ' 0.28 to 0.34, and sets a fixed alpha on each layer.
            Return New DRAVOLIOButtonSurfaceTheme(
                ColorMath.Mix(surface.FillTop, disabledFill, 0.72F),
                ColorMath.Mix(surface.FillBottom, disabledFill, 0.76F),
                ColorMath.Mix(surface.BorderOuter, disabledText, 0.7F).WithAlpha(150),
                ColorMath.Mix(surface.BorderInner, disabledFill, 0.72F).WithAlpha(120),
                surface.InnerHighlight.WithAlpha(40),
                surface.InnerShade.WithAlpha(28),
                surface.MaterialWash.WithAlpha(18),
                surface.BodyGlow.WithAlpha(10),
                surface.TopSheen.WithAlpha(16)
            )
        End Function

        ''' <summary>
        ''' Returns the interaction theme used to recolour the overlay, or Nothing when there is no
        ''' context or no button theme, in which case the recolour step is skipped.
        ''' </summary>
        Private Shared Function ResolveInteractionTheme(
            ctx As DRAVOLIOThemeContext,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonInteractionTheme

            If ctx Is Nothing Then Return Nothing

            Dim buttonTheme = ctx.ButtonTheme
            If buttonTheme Is Nothing Then Return Nothing

            Return buttonTheme.Interaction(personality, intent)
        End Function

        ''' <summary>
        ''' Moves the shadow only vertically. States other than Hovered, Pressed and Selected, such
        ''' as Focused and Disabled, keep an offset of zero, so the shadow stays on baseRect.
        ''' </summary>
        Private Shared Function ResolveShadowRect(
            baseRect As SKRect,
            personality As DRAVOLIOButtonPersonality,
            state As DRAVOLIOInteractionState,
            dpi As Single) As SKRect
            Dim shadowOffset As Single = 0

            ' The offset is multiplied by dpi. For example, a DRAVOLIO button pressed with dpi 2 adds
            ' 1.6 to both Top and Bottom, where Tal would add 0.24.
            If personality = DRAVOLIOButtonPersonality.Tal Then
                Select Case state
                    Case DRAVOLIOInteractionState.Hovered
                        shadowOffset = -0.22F * dpi
                    Case DRAVOLIOInteractionState.Pressed
                        shadowOffset = 0.12F * dpi
                    Case DRAVOLIOInteractionState.Selected
                        shadowOffset = -0.04F * dpi
                End Select
            Else
                ' Every non-Tal personality uses these larger offsets. For example, a DRAVOLIO
                ' hover at dpi 1.5 gives about -0.9, moving Top 10 and Bottom 40 to about 9.1 and
                ' 39.1. Intent is not considered.
                Select Case state
                    Case DRAVOLIOInteractionState.Hovered
                        shadowOffset = -0.6F * dpi
                    Case DRAVOLIOInteractionState.Pressed
                        shadowOffset = 0.8F * dpi
                    Case DRAVOLIOInteractionState.Selected
                        shadowOffset = -0.3F * dpi
                End Select
            End If
            Return New SKRect(
                        baseRect.Left,
                        baseRect.Top + shadowOffset,
                        baseRect.Right,
                        baseRect.Bottom + shadowOffset)
        End Function

        ''' <summary>
        ''' Builds the default result used on every early return of Resolve and as the starting
        ''' object on its full path.
        ''' </summary>
        Private Shared Function CreateFallback(baseRect As SKRect) As ButtonSurfaceVisualResult
            Return New ButtonSurfaceVisualResult() With {
                .DRAVOLIOVisualInteractionState = DRAVOLIOInteractionState.None,
                .Surface = ButtonPolicyDefaults.TransparentSurface(),
                .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
                .ShadowRect = baseRect
            }
        End Function

        ''' <summary>
        ''' Takes the red, green and blue channels from replacement and the alpha from source. For
        ''' example, source alpha 60 and replacement (10, 20, 30, 255) give (10, 20, 30, 60).
        ''' </summary>
        Private Shared Function RecolorPreserveAlpha(source As SKColor, replacement As SKColor) As SKColor
            Return New SKColor(replacement.Red, replacement.Green, replacement.Blue, source.Alpha)
        End Function

        ''' <summary>
        ''' Raises an alpha to a floor without lowering it: (100, 150) gives 150, and (200, 150)
        ''' stays 200.
        ''' </summary>
        Private Shared Function MaxAlpha(current As Byte, minimum As Byte) As Byte
            Return If(current < minimum, minimum, current)
        End Function

        ''' <summary>
        ''' Multiplies an alpha and clamps the result to 0 to 255. CInt rounds to the nearest
        ''' integer with ties to even. A negative multiplier becomes 0 through Math.Max, and 200
        ''' times 1.5 is 300, which becomes 255.
        ''' </summary>
        Private Shared Function ScaleAlpha(alpha As Byte, mul As Single) As Byte
            Dim value As Integer = CInt(alpha * Math.Max(0.0F, mul))
            If value < 0 Then value = 0
            If value > 255 Then value = 255
            Return CByte(value)
        End Function

        ''' <summary>
        ''' Bitwise flag test: true only when every bit set in state is also set in value.
        ''' </summary>
        Private Shared Function Has(value As DRAVOLIOInteractionState, state As DRAVOLIOInteractionState) As Boolean
            Return (value And state) = state
        End Function

    End Class
End Namespace
