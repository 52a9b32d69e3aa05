' Exposes one shared entry point per kind of UI surface and turns each into a call on
' DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual with a fixed consumer kind, role and default
' strength levels. There are two routes. The slot route also fixes a slot and calls
' TryDrawMaterialSlotSurfaceVisual. The runtime route calls TryDrawRuntimeSurfaceVisual and
' carries an explicit-override flag. The toolbar, panel-shell and progress methods paint a theme
' frame through one shared painter when their material route returns False. Composed variants
' first resolve a per-region material binding, and small helpers convert levels, regions and
' visual styles for these calls.
Imports SkiaSharp
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Rendering
    ''' <summary>
    ''' The private constructor blocks instances, so the only state is the one shared fallback
    ''' painter; every method takes its canvas, theme context and geometry as arguments. A True from
    ''' the toolbar, panel-shell or progress methods can mean that only the fallback frame was
    ''' painted, not the material itself.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialComponentGateway

        ''' <summary>
        ''' Created once with the class and reused by every TryDrawFrameFallback call from every
        ''' caller, so any state the painter keeps between draws is shared across all surfaces that
        ''' fall back.
        ''' </summary>
        Private Shared ReadOnly _frameFallbackPainter As New DRAVOLIOSurfaceFramePainter()

        ''' <summary>
        ''' Private so the class cannot be instantiated; every member is Shared and called on the
        ''' type.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Draws the outer surface of a card through the slot route with consumer kind CardSurface,
        ''' slot Root and role Card. Its defaults (surface 4, border 3, frame Level3) are one step
        ''' stronger than the viewport and control-body variants, which default to 3 and 2. There is
        ''' no frame fallback, so a False from the slot route reaches the caller unchanged.
        ''' </summary>
        Friend Shared Function TryDrawCardRootSurface(canvas As SKCanvas,
                                                      ctx As DRAVOLIOThemeContext,
                                                      boundsPx As SKRect,
                                                      materialKey As String,
                                                      dpi As Single,
                                                      cornerRadiusPx As Single,
                                                      Optional opacity As Single = 1.0F,
                                                      Optional surfaceStrengthLevel As Integer = 4,
                                                      Optional borderStrengthLevel As Integer = 3,
                                                      Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            ' Every argument the caller can set is forwarded as given; only the consumer kind,
            ' slot and role are fixed by this method, and drawFrame keeps its default of True.
            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Root,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.Card,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Same consumer kind and role as TryDrawCardRootSurface, but targets the Viewport slot
        ''' with lighter defaults (surface 3, border 2, frame Level3). An inner region of a card can
        ''' therefore share the card's treatment while the slot tells the two apart. No fallback
        ''' frame is drawn when the slot route returns False.
        ''' </summary>
        Friend Shared Function TryDrawCardViewportSurface(canvas As SKCanvas,
                                                          ctx As DRAVOLIOThemeContext,
                                                          boundsPx As SKRect,
                                                          materialKey As String,
                                                          dpi As Single,
                                                          cornerRadiusPx As Single,
                                                          Optional opacity As Single = 1.0F,
                                                          Optional surfaceStrengthLevel As Integer = 3,
                                                          Optional borderStrengthLevel As Integer = 2,
                                                          Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Viewport,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.Card,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Shares the CardSurface consumer kind and the defaults of TryDrawCardViewportSurface, but
        ''' uses the Body slot and the Control role. Only the slot and the role separate it from the
        ''' card methods, so changing either changes how control bodies are told apart from cards.
        ''' </summary>
        Friend Shared Function TryDrawControlBodySurface(canvas As SKCanvas,
                                                         ctx As DRAVOLIOThemeContext,
                                                         boundsPx As SKRect,
                                                         materialKey As String,
                                                         dpi As Single,
                                                         cornerRadiusPx As Single,
                                                         Optional opacity As Single = 1.0F,
                                                         Optional surfaceStrengthLevel As Integer = 3,
                                                         Optional borderStrengthLevel As Integer = 2,
                                                         Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Body,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.Control,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Draws an action-control body only for a key that is explicit and is not one of the
        ''' runtime switch's switchable defaults; otherwise it returns False without reaching the
        ''' runtime route. The runtime call passes a border strength of 0 and drawFrame False,
        ''' asking for a frameless body. It passes hasExplicitMaterialOverride as True because the
        ''' two guards have already established that the key is explicit.
        ''' </summary>
        Friend Shared Function TryDrawActionChromeMaterialBody(canvas As SKCanvas,
                                                               ctx As DRAVOLIOThemeContext,
                                                               boundsPx As SKRect,
                                                               materialKey As String,
                                                               dpi As Single,
                                                               cornerRadiusPx As Single,
                                                               Optional opacity As Single = 1.0F,
                                                               Optional surfaceStrengthLevel As Integer = 3,
                                                               Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            ' The two guards run in this order, and either one ends the call with False;
            ' IsExplicitMaterial alone decides which keys count as explicit.
            If Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) Then
                Return False
            End If
            ' Even an explicit key is rejected when the runtime switch reports it as a switchable
            ' default key, so such keys never reach the runtime route from this method, and no
            ' fallback frame is painted.
            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey) Then
                Return False
            End If

            ' The trailing arguments 0, True and False mean no border strength, the override flag
            ' set, and no frame drawn.
            Return TryDrawRuntimeSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                         materialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         DRAVOLIOSurfaceRole.Control,
                                         surfaceStrengthLevel,
                                         0,
                                         frameStrength,
                                         True,
                                         False)
        End Function

        ''' <summary>
        ''' Like TryDrawActionChromeMaterialBody but without the key guards and with
        ''' hasExplicitMaterialOverride False, so every key, explicit or not, goes to the runtime
        ''' route and the decision about it is left there. Border strength 0 and drawFrame False
        ''' again ask for a frameless body, and a False result is returned without a fallback.
        ''' </summary>
        Friend Shared Function TryDrawInputFieldMaterialBody(canvas As SKCanvas,
                                                             ctx As DRAVOLIOThemeContext,
                                                             boundsPx As SKRect,
                                                             materialKey As String,
                                                             dpi As Single,
                                                             cornerRadiusPx As Single,
                                                             Optional opacity As Single = 1.0F,
                                                             Optional surfaceStrengthLevel As Integer = 3,
                                                             Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawRuntimeSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                         materialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         DRAVOLIOSurfaceRole.Control,
                                         surfaceStrengthLevel,
                                         0,
                                         frameStrength,
                                         False,
                                         False)
        End Function

        ''' <summary>
        ''' Passes exactly the same arguments as TryDrawInputFieldMaterialBody, so a selector and an
        ''' input field render alike for the same key and levels. A change meant for only one of
        ''' them has to be made by splitting the two here.
        ''' </summary>
        Friend Shared Function TryDrawSelectorChromeMaterialBody(canvas As SKCanvas,
                                                                 ctx As DRAVOLIOThemeContext,
                                                                 boundsPx As SKRect,
                                                                 materialKey As String,
                                                                 dpi As Single,
                                                                 cornerRadiusPx As Single,
                                                                 Optional opacity As Single = 1.0F,
                                                                 Optional surfaceStrengthLevel As Integer = 3,
                                                                 Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawRuntimeSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                         materialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         DRAVOLIOSurfaceRole.Control,
                                         surfaceStrengthLevel,
                                         0,
                                         frameStrength,
                                         False,
                                         False)
        End Function

        ''' <summary>
        ''' Draws an application background through the slot route with consumer kind
        ''' BackgroundSurface, slot Background and role ApplicationChrome. It is the only method
        ''' whose corner radius is optional, defaulting to 0 for square edges. Its border and frame
        ''' defaults (1 and Level1) are the lightest among the slot-route methods.
        ''' </summary>
        Friend Shared Function TryDrawBackgroundSurface(canvas As SKCanvas,
                                                        ctx As DRAVOLIOThemeContext,
                                                        boundsPx As SKRect,
                                                        materialKey As String,
                                                        dpi As Single,
                                                        Optional cornerRadiusPx As Single = 0.0F,
                                                        Optional opacity As Single = 1.0F,
                                                        Optional surfaceStrengthLevel As Integer = 3,
                                                        Optional borderStrengthLevel As Integer = 1,
                                                        Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Background,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.ApplicationChrome,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Goes through the runtime route with the BackgroundSurface consumer kind but the Control
        ''' role, a frame drawn, and light defaults (surface 2, border 1, frame Level1).
        ''' hasExplicitMaterialOverride defaults to True, so a direct call treats the key as
        ''' explicit; TryDrawComposedMediaStageSurface passes the binding's own flag instead. No
        ''' fallback frame is drawn on failure.
        ''' </summary>
        Friend Shared Function TryDrawMediaStageSurface(canvas As SKCanvas,
                                                        ctx As DRAVOLIOThemeContext,
                                                        boundsPx As SKRect,
                                                        materialKey As String,
                                                        dpi As Single,
                                                        cornerRadiusPx As Single,
                                                        Optional opacity As Single = 1.0F,
                                                        Optional surfaceStrengthLevel As Integer = 2,
                                                        Optional borderStrengthLevel As Integer = 1,
                                                        Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1,
                                                        Optional hasExplicitMaterialOverride As Boolean = True) As Boolean

            ' The final True is drawFrame, so unlike the chrome body methods the runtime route is
            ' asked to draw the frame as well as the body.
            Return TryDrawRuntimeSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                                         materialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         DRAVOLIOSurfaceRole.Control,
                                         surfaceStrengthLevel,
                                         borderStrengthLevel,
                                         frameStrength,
                                         hasExplicitMaterialOverride,
                                         True)
        End Function

        ''' <summary>
        ''' Tries the slot route first and, if it returns False, paints the theme frame through
        ''' TryDrawFrameFallback with the same surface and border levels. drawFrame is forwarded
        ''' only to the material attempt; the fallback always paints a frame. Example with defaults:
        ''' surface 3 and border 2 become Level3 and Level2 in the painter, and the method returns
        ''' True if canvas, context, bounds and theme profile are all usable.
        ''' </summary>
        Friend Shared Function TryDrawToolbarSurface(canvas As SKCanvas,
                                                     ctx As DRAVOLIOThemeContext,
                                                     boundsPx As SKRect,
                                                     materialKey As String,
                                                     dpi As Single,
                                                     cornerRadiusPx As Single,
                                                     Optional opacity As Single = 1.0F,
                                                     Optional surfaceStrengthLevel As Integer = 3,
                                                     Optional borderStrengthLevel As Integer = 2,
                                                     Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                     Optional drawFrame As Boolean = True) As Boolean

            ' This is the only public method that passes drawFrame into the slot route; the other
            ' slot-route methods rely on its default of True.
            If TryDrawSlotSurface(canvas,
                                  ctx,
                                  boundsPx,
                                  DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                                  materialKey,
                                  DRAVOLIOSurfaceSlot.Toolbar,
                                  dpi,
                                  cornerRadiusPx,
                                  opacity,
                                  DRAVOLIOSurfaceRole.ApplicationChrome,
                                  surfaceStrengthLevel,
                                  borderStrengthLevel,
                                  frameStrength,
                                  drawFrame) Then
                ' A successful material draw ends here, so the fallback frame is never painted on
                ' top of a drawn toolbar.
                Return True
            End If

            ' opacity, materialKey, frameStrength and drawFrame are not forwarded: the fallback
            ' depends only on the theme's frame settings and the two integer levels.
            Return TryDrawFrameFallback(canvas,
                                        ctx,
                                        boundsPx,
                                        dpi,
                                        cornerRadiusPx,
                                        surfaceStrengthLevel,
                                        borderStrengthLevel)
        End Function

        ''' <summary>
        ''' Slot route with consumer kind TopBarSurface, slot Header and role ApplicationChrome. Its
        ''' defaults (surface 5, border 4, frame Level4) equal those of TryDrawPopupSurface and are
        ''' stronger than the toolbar's. There is no fallback, so a False result reaches the caller
        ''' directly.
        ''' </summary>
        Friend Shared Function TryDrawTopBarSurface(canvas As SKCanvas,
                                                    ctx As DRAVOLIOThemeContext,
                                                    boundsPx As SKRect,
                                                    materialKey As String,
                                                    dpi As Single,
                                                    cornerRadiusPx As Single,
                                                    Optional opacity As Single = 1.0F,
                                                    Optional surfaceStrengthLevel As Integer = 5,
                                                    Optional borderStrengthLevel As Integer = 4,
                                                    Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level4) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Header,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.ApplicationChrome,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Draws a registry material directly, bypassing both routes: it looks the key up in
        ''' DRAVOLIOSurfaceMaterialRegistry, builds a material context and calls the material's own
        ''' Draw. No opacity, border strength, frame strength or fallback is involved, and the role
        ''' is used as given. It returns False for a missing canvas, degenerate bounds, an unknown
        ''' key or a Nothing material, and True once Draw has been called.
        ''' </summary>
        Friend Shared Function TryDrawAuthoredMaterialSurface(canvas As SKCanvas,
                                                              ctx As DRAVOLIOThemeContext,
                                                              boundsPx As SKRect,
                                                              materialKey As String,
                                                              dpi As Single,
                                                              cornerRadiusPx As Single,
                                                              surfaceStrengthLevel As Integer,
                                                              surfaceRole As DRAVOLIOSurfaceRole) As Boolean

            If canvas Is Nothing Then Return False
            ' Rejects bounds that are empty or not more than one pixel in either direction; for
            ' example 1.0 by 40 is rejected while 1.5 by 40 is drawn. TryDrawFrameFallback applies
            ' the same test.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            Dim material As IMASSurfaceMaterial = Nothing
            ' An unknown key ends the call with False rather than drawing a default material; no
            ' fallback frame follows.
            If Not DRAVOLIOSurfaceMaterialRegistry.TryResolve(materialKey, material) Then
                Return False
            End If
            ' Checked apart from the TryResolve result, so Draw is never called on Nothing.
            If material Is Nothing Then Return False

            ' The third argument is passed as Nothing, and only dpi, theme context, surface
            ' strength, bounds, corner radius and role go into the context; the material sees no
            ' opacity or border level from this path.
            Dim context = DRAVOLIOSurfaceMaterialContext.Create(dpi,
                                                           ctx,
                                                           Nothing,
                                                           surfaceStrengthLevel,
                                                           boundsPx,
                                                           cornerRadiusPx,
                                                           surfaceRole)
            ' The material draws directly onto the caller's canvas; this method adds no save,
            ' restore or clip around the call.
            material.Draw(canvas, context)
            ' True means Draw was called, not that the material produced visible output.
            Return True
        End Function

        ''' <summary>
        ''' Runtime route with consumer kind PanelShellSurface and a role from
        ''' ResolvePanelShellRole, so a visual style can set the role while a missing style yields
        ''' PanelShell. If the runtime route returns False the theme frame is painted instead, as
        ''' for toolbars and progress bars. hasExplicitMaterialOverride defaults to True for direct
        ''' calls.
        ''' </summary>
        Friend Shared Function TryDrawPanelShellSurface(canvas As SKCanvas,
                                                        ctx As DRAVOLIOThemeContext,
                                                        boundsPx As SKRect,
                                                        materialKey As String,
                                                        dpi As Single,
                                                        cornerRadiusPx As Single,
                                                        Optional opacity As Single = 1.0F,
                                                        Optional surfaceStrengthLevel As Integer = 4,
                                                        Optional borderStrengthLevel As Integer = 3,
                                                        Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                        Optional visualStyle As DRAVOLIOSurfaceVisualStyle = Nothing,
                                                        Optional hasExplicitMaterialOverride As Boolean = True) As Boolean

            ' The final True asks the runtime route to draw the frame together with the material.
            If TryDrawRuntimeSurface(canvas,
                                     ctx,
                                     boundsPx,
                                     DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                                     materialKey,
                                     dpi,
                                     cornerRadiusPx,
                                     opacity,
                                     ResolvePanelShellRole(visualStyle),
                                     surfaceStrengthLevel,
                                     borderStrengthLevel,
                                     frameStrength,
                                     hasExplicitMaterialOverride,
                                     True) Then
                Return True
            End If

            ' The fallback ignores visualStyle and role, so a styled shell whose material cannot
            ' be drawn gets the same frame as an unstyled one with equal levels.
            Return TryDrawFrameFallback(canvas,
                                        ctx,
                                        boundsPx,
                                        dpi,
                                        cornerRadiusPx,
                                        surfaceStrengthLevel,
                                        borderStrengthLevel)
        End Function

        ''' <summary>
        ''' Shares the PanelShellSurface consumer kind with TryDrawPanelShellSurface but fixes the
        ''' role to Popup and passes hasExplicitMaterialOverride as False. Its defaults are stronger
        ''' (surface 5, border 4, frame Level4). Unlike the panel shell it has no fallback frame, so
        ''' a False result leaves the popup to its caller.
        ''' </summary>
        Friend Shared Function TryDrawPopupSurface(canvas As SKCanvas,
                                                   ctx As DRAVOLIOThemeContext,
                                                   boundsPx As SKRect,
                                                   materialKey As String,
                                                   dpi As Single,
                                                   cornerRadiusPx As Single,
                                                   Optional opacity As Single = 1.0F,
                                                   Optional surfaceStrengthLevel As Integer = 5,
                                                   Optional borderStrengthLevel As Integer = 4,
                                                   Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level4) As Boolean

            Return TryDrawRuntimeSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                                         materialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         DRAVOLIOSurfaceRole.Popup,
                                         surfaceStrengthLevel,
                                         borderStrengthLevel,
                                         frameStrength,
                                         False,
                                         True)
        End Function

        ''' <summary>
        ''' Slot route under consumer kind GroupBoxSurface with the Root slot and the PanelShell
        ''' role, the same role TryDrawPanelShellSurface uses when no visual style is given. Its
        ''' defaults mirror the card root (4, 3, Level3), but it reaches the visual through the slot
        ''' route rather than the runtime route and has no fallback.
        ''' </summary>
        Friend Shared Function TryDrawGroupBoxSurface(canvas As SKCanvas,
                                                      ctx As DRAVOLIOThemeContext,
                                                      boundsPx As SKRect,
                                                      materialKey As String,
                                                      dpi As Single,
                                                      cornerRadiusPx As Single,
                                                      Optional opacity As Single = 1.0F,
                                                      Optional surfaceStrengthLevel As Integer = 4,
                                                      Optional borderStrengthLevel As Integer = 3,
                                                      Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Root,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.PanelShell,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Slot route with consumer kind TooltipSurface, the Floating slot and the Popup role,
        ''' using the same defaults as the card root (4, 3, Level3). A False result from the slot
        ''' route is returned as is.
        ''' </summary>
        Friend Shared Function TryDrawFloatingTooltipSurface(canvas As SKCanvas,
                                                             ctx As DRAVOLIOThemeContext,
                                                             boundsPx As SKRect,
                                                             materialKey As String,
                                                             dpi As Single,
                                                             cornerRadiusPx As Single,
                                                             Optional opacity As Single = 1.0F,
                                                             Optional surfaceStrengthLevel As Integer = 4,
                                                             Optional borderStrengthLevel As Integer = 3,
                                                             Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Floating,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.Popup,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)
        End Function

        ''' <summary>
        ''' Shares the Floating slot with tooltips but uses consumer kind ToastSurface, the Toast
        ''' role and the strongest defaults in the class: surface 6, border 6 and frame Level6.
        ''' </summary>
        Friend Shared Function TryDrawFloatingToastSurface(canvas As SKCanvas,
                                                           ctx As DRAVOLIOThemeContext,
                                                           boundsPx As SKRect,
                                                           materialKey As String,
                                                           dpi As Single,
                                                           cornerRadiusPx As Single,
                                                           Optional opacity As Single = 1.0F,
                                                           Optional surfaceStrengthLevel As Integer = 6,
                                                           Optional borderStrengthLevel As Integer = 6,
                                                           Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6) As Boolean

            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                                      materialKey,
                                      DRAVOLIOSurfaceSlot.Floating,
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      DRAVOLIOSurfaceRole.Toast,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)

        End Function

        ''' <summary>
        ''' Runtime route under consumer kind ProgressSurface with the Control role.
        ''' hasExplicitMaterialOverride is a required parameter here, so each caller must state
        ''' whether the key was chosen explicitly. On a False result it paints the fallback frame
        ''' with the same surface and border levels, so a True return does not prove the material
        ''' was drawn.
        ''' </summary>
        Friend Shared Function TryDrawProgressSurface(canvas As SKCanvas,
                                                      ctx As DRAVOLIOThemeContext,
                                                      boundsPx As SKRect,
                                                      materialKey As String,
                                                      dpi As Single,
                                                      cornerRadiusPx As Single,
                                                      hasExplicitMaterialOverride As Boolean,
                                                      Optional opacity As Single = 1.0F,
                                                      Optional surfaceStrengthLevel As Integer = 3,
                                                      Optional borderStrengthLevel As Integer = 2,
                                                      Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            ' The final True asks for the frame as part of the material draw; if this call fails
            ' the frame comes from the fallback instead.
            If TryDrawRuntimeSurface(canvas,
                                     ctx,
                                     boundsPx,
                                     DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                                     materialKey,
                                     dpi,
                                     cornerRadiusPx,
                                     opacity,
                                     DRAVOLIOSurfaceRole.Control,
                                     surfaceStrengthLevel,
                                     borderStrengthLevel,
                                     frameStrength,
                                     hasExplicitMaterialOverride,
                                     True) Then
                Return True
            End If

            ' With the defaults, surface 3 and border 2 reach the fallback painter as Level3 and
            ' Level2; frameStrength and opacity play no part there.
            Return TryDrawFrameFallback(canvas,
                                        ctx,
                                        boundsPx,
                                        dpi,
                                        cornerRadiusPx,
                                        surfaceStrengthLevel,
                                        borderStrengthLevel)
        End Function

        ''' <summary>
        ''' Resolves the material for region from the composition, then draws it through the slot
        ''' route with the card consumer kind, the slot that ToSurfaceSlot maps from region, and
        ''' fallbackRole (Card by default) as the role. Only the binding's key is used; its override
        ''' flag is dropped. Example: region Footer maps to the Footer slot, and a region outside
        ''' ToSurfaceSlot's list maps to Root.
        ''' </summary>
        Friend Shared Function TryDrawComposedCardSurface(canvas As SKCanvas,
                                                          ctx As DRAVOLIOThemeContext,
                                                          boundsPx As SKRect,
                                                          composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                          region As DRAVOLIOComponentSurfaceRegion,
                                                          fallbackMaterialKey As String,
                                                          dpi As Single,
                                                          cornerRadiusPx As Single,
                                                          Optional opacity As Single = 1.0F,
                                                          Optional surfaceStrengthLevel As Integer = 4,
                                                          Optional borderStrengthLevel As Integer = 3,
                                                          Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                          Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Card) As Boolean

            ' With a Nothing composition the binding is inherited from the application for this
            ' region, and fallbackMaterialKey is not consulted at all.
            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            ' Unlike the other composed methods, the slot here follows the region, so the same
            ' composition can drive header, body, footer and other regions of one card.
            Return TryDrawSlotSurface(canvas,
                                      ctx,
                                      boundsPx,
                                      DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                                      binding.MaterialKey,
                                      ToSurfaceSlot(region),
                                      dpi,
                                      cornerRadiusPx,
                                      opacity,
                                      fallbackRole,
                                      surfaceStrengthLevel,
                                      borderStrengthLevel,
                                      frameStrength)

        End Function

        ''' <summary>
        ''' Resolves the region's binding and then delegates to TryDrawCardRootSurface, so the slot
        ''' is always Root and the role always Card whatever region is passed; region only chooses
        ''' which binding supplies the key.
        ''' </summary>
        Friend Shared Function TryDrawComposedCardRootSurface(canvas As SKCanvas,
                                                              ctx As DRAVOLIOThemeContext,
                                                              boundsPx As SKRect,
                                                              composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                              region As DRAVOLIOComponentSurfaceRegion,
                                                              fallbackMaterialKey As String,
                                                              dpi As Single,
                                                              cornerRadiusPx As Single,
                                                              Optional opacity As Single = 1.0F,
                                                              Optional surfaceStrengthLevel As Integer = 4,
                                                              Optional borderStrengthLevel As Integer = 3,
                                                              Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawCardRootSurface(canvas,
                                          ctx,
                                          boundsPx,
                                          binding.MaterialKey,
                                          dpi,
                                          cornerRadiusPx,
                                          opacity,
                                          surfaceStrengthLevel,
                                          borderStrengthLevel,
                                          frameStrength)
        End Function

        ''' <summary>
        ''' Resolves the region's binding and delegates to TryDrawCardViewportSurface, so the
        ''' Viewport slot and Card role are fixed here too; the binding's override flag is not used.
        ''' </summary>
        Friend Shared Function TryDrawComposedCardViewportSurface(canvas As SKCanvas,
                                                                  ctx As DRAVOLIOThemeContext,
                                                                  boundsPx As SKRect,
                                                                  composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                                  region As DRAVOLIOComponentSurfaceRegion,
                                                                  fallbackMaterialKey As String,
                                                                  dpi As Single,
                                                                  cornerRadiusPx As Single,
                                                                  Optional opacity As Single = 1.0F,
                                                                  Optional surfaceStrengthLevel As Integer = 3,
                                                                  Optional borderStrengthLevel As Integer = 2,
                                                                  Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As Boolean

            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawCardViewportSurface(canvas,
                                              ctx,
                                              boundsPx,
                                              binding.MaterialKey,
                                              dpi,
                                              cornerRadiusPx,
                                              opacity,
                                              surfaceStrengthLevel,
                                              borderStrengthLevel,
                                              frameStrength)
        End Function

        ''' <summary>
        ''' Delegates to TryDrawToolbarSurface after resolving the binding, so when the resolved key
        ''' cannot be drawn the fallback frame still appears and the method returns True. drawFrame
        ''' is forwarded unchanged.
        ''' </summary>
        Friend Shared Function TryDrawComposedToolbarSurface(canvas As SKCanvas,
                                                             ctx As DRAVOLIOThemeContext,
                                                             boundsPx As SKRect,
                                                             composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                             region As DRAVOLIOComponentSurfaceRegion,
                                                             fallbackMaterialKey As String,
                                                             dpi As Single,
                                                             cornerRadiusPx As Single,
                                                             Optional opacity As Single = 1.0F,
                                                             Optional surfaceStrengthLevel As Integer = 3,
                                                             Optional borderStrengthLevel As Integer = 2,
                                                             Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
                                                             Optional drawFrame As Boolean = True) As Boolean

            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            Return TryDrawToolbarSurface(canvas,
                                         ctx,
                                         boundsPx,
                                         binding.MaterialKey,
                                         dpi,
                                         cornerRadiusPx,
                                         opacity,
                                         surfaceStrengthLevel,
                                         borderStrengthLevel,
                                         frameStrength,
                                         drawFrame)
        End Function

        ''' <summary>
        ''' The only composed method that forwards the binding's HasExplicitMaterialOverride, so the
        ''' runtime route sees the binding's own flag instead of the direct method's default of
        ''' True.
        ''' </summary>
        Friend Shared Function TryDrawComposedMediaStageSurface(canvas As SKCanvas,
                                                                ctx As DRAVOLIOThemeContext,
                                                                boundsPx As SKRect,
                                                                composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                                region As DRAVOLIOComponentSurfaceRegion,
                                                                fallbackMaterialKey As String,
                                                                dpi As Single,
                                                                cornerRadiusPx As Single,
                                                                Optional opacity As Single = 1.0F,
                                                                Optional surfaceStrengthLevel As Integer = 2,
                                                                Optional borderStrengthLevel As Integer = 1,
                                                                Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1) As Boolean

            Dim binding = ResolveRegionBinding(composition, region, fallbackMaterialKey)
            ' The binding's key and its override flag go together to TryDrawMediaStageSurface;
            ' every other argument is passed through as given.
            Return TryDrawMediaStageSurface(canvas,
                                            ctx,
                                            boundsPx,
                                            binding.MaterialKey,
                                            dpi,
                                            cornerRadiusPx,
                                            opacity,
                                            surfaceStrengthLevel,
                                            borderStrengthLevel,
                                            frameStrength,
                                            binding.HasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' Returns the key the runtime visual settles on for a panel shell, without drawing
        ''' anything. The integer border level becomes a frame strength through ToFrameStrength, for
        ''' example 3 gives Level3 and 0 gives Level1, so callers working with integer levels get
        ''' the same clamping as the fallback painter.
        ''' </summary>
        Friend Shared Function ResolvePanelShellRuntimeMaterialKey(materialKey As String,
                                                                   borderStrengthLevel As Integer,
                                                                   hasExplicitMaterialOverride As Boolean) As String

            ' The consumer kind is fixed to PanelShellSurface, matching TryDrawPanelShellSurface,
            ' so the key returned here is resolved under the same consumer kind as the shell drawn
            ' through the runtime route.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(
                DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                materialKey,
                ToFrameStrength(borderStrengthLevel),
                hasExplicitMaterialOverride)
        End Function

        ''' <summary>
        ''' Packages the inputs for panel-shell header chrome into a DRAVOLIOSurfaceChromeContext
        ''' without drawing. The role comes from ResolvePanelShellRole, the same rule
        ''' TryDrawPanelShellSurface uses, so a header built for a visual style carries the same
        ''' role as its shell. Both the header bounds and a base bounds are kept, and visualState
        ''' defaults to Normal.
        ''' </summary>
        Friend Shared Function CreatePanelShellHeaderChromeContext(themeContext As DRAVOLIOThemeContext,
                                                                   surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                                                                   materialKey As String,
                                                                   boundsPx As SKRect,
                                                                   baseBoundsPx As SKRect,
                                                                   cornerRadiusPx As Single,
                                                                   borderStrengthLevel As Integer,
                                                                   surfaceStrengthLevel As Integer,
                                                                   dpi As Single,
                                                                   visualStyle As DRAVOLIOSurfaceVisualStyle,
                                                                   Optional visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal) As DRAVOLIOSurfaceChromeContext

            ' The arguments are passed in the order the chrome context constructor takes them;
            ' only the role is computed here, everything else is handed over as given.
            Return New DRAVOLIOSurfaceChromeContext(themeContext,
                                               surfaceTheme,
                                               materialKey,
                                               boundsPx,
                                               baseBoundsPx,
                                               cornerRadiusPx,
                                               borderStrengthLevel,
                                               surfaceStrengthLevel,
                                               dpi,
                                               ResolvePanelShellRole(visualStyle),
                                               visualState)
        End Function

        ''' <summary>
        ''' Clamps an integer level into the six frame strengths: anything at or below 1, including
        ''' 0 and negatives, becomes Level1; 2 to 5 map one to one; anything above 5 becomes Level6.
        ''' For example -2 and 0 give Level1, 4 gives Level4 and 9 gives Level6, so any integer
        ''' yields a defined member.
        ''' </summary>
        Friend Shared Function ToFrameStrength(level As Integer) As DRAVOLIOSurfaceFrameStrength
            If level <= 1 Then Return DRAVOLIOSurfaceFrameStrength.Level1
            If level = 2 Then Return DRAVOLIOSurfaceFrameStrength.Level2
            If level = 3 Then Return DRAVOLIOSurfaceFrameStrength.Level3
            If level = 4 Then Return DRAVOLIOSurfaceFrameStrength.Level4
            If level = 5 Then Return DRAVOLIOSurfaceFrameStrength.Level5
            Return DRAVOLIOSurfaceFrameStrength.Level6
        End Function

        ''' <summary>
        ''' A missing visual style means PanelShell; otherwise the style's SurfaceRole is used as it
        ''' stands, even if it names a role other than a shell.
        ''' </summary>
        Private Shared Function ResolvePanelShellRole(visualStyle As DRAVOLIOSurfaceVisualStyle) As DRAVOLIOSurfaceRole
            If visualStyle Is Nothing Then Return DRAVOLIOSurfaceRole.PanelShell
            Return visualStyle.SurfaceRole
        End Function

        ''' <summary>
        ''' Maps each named component region to the slot of the same name. Any other value,
        ''' including a number outside the enum's named members, falls through to Root, so an
        ''' unrecognized region is still drawn, as the root slot.
        ''' </summary>
        Private Shared Function ToSurfaceSlot(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOSurfaceSlot
            Select Case region
                Case DRAVOLIOComponentSurfaceRegion.Background
                    Return DRAVOLIOSurfaceSlot.Background
                Case DRAVOLIOComponentSurfaceRegion.Header
                    Return DRAVOLIOSurfaceSlot.Header
                Case DRAVOLIOComponentSurfaceRegion.Body
                    Return DRAVOLIOSurfaceSlot.Body
                Case DRAVOLIOComponentSurfaceRegion.Content
                    Return DRAVOLIOSurfaceSlot.Content
                Case DRAVOLIOComponentSurfaceRegion.Footer
                    Return DRAVOLIOSurfaceSlot.Footer
                Case DRAVOLIOComponentSurfaceRegion.Toolbar
                    Return DRAVOLIOSurfaceSlot.Toolbar
                Case DRAVOLIOComponentSurfaceRegion.Chrome
                    Return DRAVOLIOSurfaceSlot.Chrome
                Case DRAVOLIOComponentSurfaceRegion.Overlay
                    Return DRAVOLIOSurfaceSlot.Overlay
                Case DRAVOLIOComponentSurfaceRegion.Floating
                    Return DRAVOLIOSurfaceSlot.Floating
                Case DRAVOLIOComponentSurfaceRegion.Item
                    Return DRAVOLIOSurfaceSlot.Item
                Case DRAVOLIOComponentSurfaceRegion.SelectedItem
                    Return DRAVOLIOSurfaceSlot.SelectedItem
                Case DRAVOLIOComponentSurfaceRegion.Viewport
                    Return DRAVOLIOSurfaceSlot.Viewport
                Case DRAVOLIOComponentSurfaceRegion.Badge
                    Return DRAVOLIOSurfaceSlot.Badge
                Case DRAVOLIOComponentSurfaceRegion.Separator
                    Return DRAVOLIOSurfaceSlot.Separator
                Case Else
                    Return DRAVOLIOSurfaceSlot.Root
            End Select
        End Function

        ''' <summary>
        ''' Without a composition the binding inherits the application's material for the region and
        ''' fallbackMaterialKey is ignored; with one, the composition decides how the region and
        ''' fallback key combine. All four composed draw methods and TryDrawComposedCardSurface go
        ''' through here, so changing this rule changes all of them.
        ''' </summary>
        Private Shared Function ResolveRegionBinding(composition As DRAVOLIOComponentSurfaceMaterialComposition,
                                                     region As DRAVOLIOComponentSurfaceRegion,
                                                     fallbackMaterialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding

            If composition Is Nothing Then
                Return DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(region)
            End If

            Return composition.Resolve(region, fallbackMaterialKey)
        End Function

        ''' <summary>
        ''' Single funnel for every slot-route call, so the public slot methods differ only in the
        ''' values they pass. drawFrame defaults to True, and only the toolbar path passes it
        ''' explicitly.
        ''' </summary>
        Private Shared Function TryDrawSlotSurface(canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 boundsPx As SKRect,
                                                 consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                 materialKey As String,
                                                 slot As DRAVOLIOSurfaceSlot,
                                                 dpi As Single,
                                                 cornerRadiusPx As Single,
                                                 opacity As Single,
                                                 role As DRAVOLIOSurfaceRole,
                                                 surfaceStrengthLevel As Integer,
                                                 borderStrengthLevel As Integer,
                                                 frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                 Optional drawFrame As Boolean = True) As Boolean

            ' DRAVOLIOSurfaceRole.Unknown is inserted before the caller's role and
            ' DRAVOLIOSurfaceFrameStrength.Level3 before the caller's frame strength, so those two
            ' positions always receive the same fixed values no matter which public method called.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(canvas,
                                                                                            ctx,
                                                                                            boundsPx,
                                                                                            consumerKind,
                                                                                            slot,
                                                                                            materialKey,
                                                                                            dpi,
                                                                                            cornerRadiusPx,
                                                                                            opacity,
                                                                                            DRAVOLIOSurfaceRole.Unknown,
                                                                                            role,
                                                                                            surfaceStrengthLevel,
                                                                                            borderStrengthLevel,
                                                                                            DRAVOLIOSurfaceFrameStrength.Level3,
                                                                                            frameStrength,
                                                                                            drawFrame)
        End Function

        ''' <summary>
        ''' Paints a plain theme frame with no material. It needs a canvas, a theme context, bounds
        ''' more than one pixel on each side and a surface theme profile resolved from the context;
        ''' any missing piece returns False and paints nothing. Both integer levels pass through
        ''' ToFrameStrength, so a border level of 0 is drawn as Level1.
        ''' </summary>
        Private Shared Function TryDrawFrameFallback(canvas As SKCanvas,
                                                     ctx As DRAVOLIOThemeContext,
                                                     boundsPx As SKRect,
                                                     dpi As Single,
                                                     cornerRadiusPx As Single,
                                                     surfaceStrengthLevel As Integer,
                                                     borderStrengthLevel As Integer) As Boolean

            ' Unlike TryDrawAuthoredMaterialSurface this also requires a theme context, because
            ' the frame settings come from the profile resolved from it.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return False
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            ' A context for which no profile resolves gets no fallback at all, and the caller
            ' receives False.
            Dim surfaceTheme = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            If surfaceTheme Is Nothing Then Return False

            ' The frame settings come from the profile's Frame; the surface level is converted to
            ' a frame strength just like the border level, e.g. surface 4 and border 3 arrive as
            ' Level4 and Level3.
            _frameFallbackPainter.Draw(canvas,
                                       boundsPx,
                                       cornerRadiusPx,
                                       dpi,
                                       surfaceTheme.Frame,
                                       ToFrameStrength(surfaceStrengthLevel),
                                       ToFrameStrength(borderStrengthLevel))
            ' True is returned once the painter has been called; the painter's own result is not
            ' checked.
            Return True
        End Function

        ''' <summary>
        ''' Single funnel for every runtime-route call; it forwards all arguments unchanged and in
        ''' order, so the public methods differ only in what they pass. drawFrame defaults to True,
        ''' while the action, input-field and selector body methods pass False.
        ''' </summary>
        Private Shared Function TryDrawRuntimeSurface(canvas As SKCanvas,
                                                      ctx As DRAVOLIOThemeContext,
                                                      boundsPx As SKRect,
                                                      consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                      materialKey As String,
                                                      dpi As Single,
                                                      cornerRadiusPx As Single,
                                                      opacity As Single,
                                                      role As DRAVOLIOSurfaceRole,
                                                      surfaceStrengthLevel As Integer,
                                                      borderStrengthLevel As Integer,
                                                      frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                      hasExplicitMaterialOverride As Boolean,
                                                      Optional drawFrame As Boolean = True) As Boolean

            ' Every argument, including the consumer kind and the override flag, goes on as
            ' received; no key checks or level clamping happen on this path.
            Return DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(canvas,
                                                                                      ctx,
                                                                                      boundsPx,
                                                                                      consumerKind,
                                                                                      materialKey,
                                                                                      dpi,
                                                                                      cornerRadiusPx,
                                                                                      opacity,
                                                                                      role,
                                                                                      surfaceStrengthLevel,
                                                                                      borderStrengthLevel,
                                                                                      frameStrength,
                                                                                      hasExplicitMaterialOverride,
                                                                                      drawFrame)

        End Function

    End Class
End Namespace
