Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering

    ''' <summary>
    ''' The runtime route that paints a surface with a registered material. A default key ("auto"
    ''' or the platform default) takes the application material while the runtime switch is
    ''' active. With the switch off, "auto" preserves the consumer's current visual (the Try methods
    ''' return False and the caller paints its own fallback) and the platform default key paints
    ''' the platform default material. An explicit key is painted as given.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual

        ''' <summary>
        ''' Every default or fallback resolution reports this key, and it is the last result of
        ''' ResolveRuntimeMaterialKey.
        ''' </summary>
        Private Const PlatformDefaultKey As String = "surface.material.platform-default"

        ''' <summary>
        ''' One painter is created for the type and reused by every DrawMaterial call that draws a
        ''' frame.
        ''' </summary>
        Private Shared ReadOnly _framePainter As New DRAVOLIOSurfaceFramePainter()

        ''' <summary>
        ''' The private constructor keeps this type from being instantiated; every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' How a consumer's material request resolves for the current runtime.
        ''' </summary>
        Friend NotInheritable Class RuntimeResolution

            Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                           resolvedMaterialKey As String,
                           frameStrength As DRAVOLIOSurfaceFrameStrength,
                           compatibilityStatus As DRAVOLIOSurfaceTreatmentCompatibilityStatus)
                ' Blocked resolutions pass String.Empty, and Nothing is also stored as "", so
                ' ResolvedMaterialKey is never Nothing.
                Me.ResolvedMaterialKey = If(resolvedMaterialKey, String.Empty)
                Me.CompatibilityStatus = compatibilityStatus
            End Sub

            Friend ReadOnly Property ResolvedMaterialKey As String
            Friend ReadOnly Property CompatibilityStatus As DRAVOLIOSurfaceTreatmentCompatibilityStatus

            ''' <summary>True for every resolved status; False when blocked or unknown.</summary>
            Friend ReadOnly Property IsCompatibleForCurrentRuntime As Boolean
                Get
                    ' Compatibility is broader than readiness. Fallback and migration-required
                    ' statuses still pass, so the capture and alignment builders accept a consumer
                    ' whose key fell back to the platform default.
                    Select Case CompatibilityStatus
                        Case DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual,
                             DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady,
                             DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideRequiresConsumerMigration,
                             DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback
                            Return True
                        Case Else
                            Return False
                    End Select
                End Get
            End Property

            ''' <summary>True when the consumer can paint the resolved key as it is.</summary>
            Friend ReadOnly Property IsReadyForCurrentRuntimeConsumption As Boolean
                Get
                    ' Only the two statuses that need no change in the consumer qualify.
                    ' ResolvedWithMaterialFallback and ResolvedOverrideRequiresConsumerMigration
                    ' are compatible but not ready.
                    Return CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual OrElse
                           CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady
                End Get
            End Property

        End Class

        ''' <summary>
        ''' The material the consumer paints: an explicit key that overrides, the active application
        ''' material, an explicit key, or the platform default, in that order.
        ''' </summary>
        Friend Shared Function ResolveRuntimeMaterialKey(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                         materialKey As String,
                                                         frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                         hasExplicitMaterialOverride As Boolean) As String
            ' Nothing and blanks become "" and surrounding spaces are trimmed, so " auto " is
            ' classified like "auto".
            Dim key As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            ' The runtime switch's rule decides what counts as a default key here, not the
            ' normalizer's IsExplicitMaterial.
            Dim isExplicit As Boolean = Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(key)

            ' Trace: an explicit "surface.material.crystal-ice" with the override flag returns at
            ' once, even while the switch is active. Without the flag, and with the switch active,
            ' the application material wins.
            If isExplicit AndAlso hasExplicitMaterialOverride Then Return key
            ' Unknown consumers skip the switch, so they get their explicit key or the platform
            ' default.
            If consumerKind <> DRAVOLIOSurfaceTreatmentConsumerKind.Unknown AndAlso DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive Then
                ' The switch's key is returned as it is, without normalizing or a registry check.
                ' ResolveRuntimeResolution and DrawMaterial check the registry afterwards.
                Return DRAVOLIOSurfaceMaterialRuntimeSwitch.ActiveMaterialKey
            End If
            ' Reached with the switch off or for an Unknown consumer. An explicit key is kept here
            ' whether or not the override flag was set.
            If isExplicit Then Return key

            ' A default request with the switch off ends here, so "auto" becomes the platform
            ' default key.
            Return PlatformDefaultKey
        End Function

        ''' <summary>
        ''' Resolves without painting. Unknown consumers are blocked; an unregistered key, or a
        ''' translucent material while reduced transparency is on, falls back to the platform
        ''' default.
        ''' </summary>
        Friend Shared Function ResolveRuntimeResolution(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                        materialKey As String,
                                                        frameStrength As DRAVOLIOSurfaceFrameStrength,
                                                        Optional reducedTransparencyActive As Boolean = False) As RuntimeResolution
            ' Unknown and non-catalog kinds are blocked before resolving, so they never read the
            ' switch or the registry.
            If consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.Unknown OrElse
               Not DRAVOLIOSurfaceTreatmentConsumerCatalog.IsSurfaceTreatmentConsumer(consumerKind) Then
                ' A blocked resolution carries an empty key and is neither compatible nor ready.
                Return New RuntimeResolution(consumerKind, String.Empty, frameStrength, DRAVOLIOSurfaceTreatmentCompatibilityStatus.BlockedByUnknownConsumer)
            End If

            ' The override flag is passed as True, so an explicit key always beats the active
            ' switch material here. Only a default key can pick up the application material.
            Dim resolved As String = ResolveRuntimeMaterialKey(consumerKind, materialKey, frameStrength, True)

            ' When resolution still ends on a switchable default key, it reports the platform
            ' default and counts as both compatible and ready.
            If DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(resolved) Then
                Return New RuntimeResolution(consumerKind, PlatformDefaultKey, frameStrength, DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual)
            End If

            ' The registry check runs first. IsTranslucentMaterial runs only when reduced
            ' transparency is requested, because AndAlso short-circuits. Example: a registered
            ' crystal-ice key with reducedTransparencyActive True still falls back.
            If Not DRAVOLIOSurfaceMaterialRegistry.Contains(resolved) OrElse
               (reducedTransparencyActive AndAlso IsTranslucentMaterial(resolved)) Then
                ' The fallback reports the platform default key, not the requested one. Callers
                ' learn that the material was replaced only from this status.
                Return New RuntimeResolution(consumerKind, PlatformDefaultKey, frameStrength, DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback)
            End If

            ' The key is registered and allowed. Runtime surface visual consumers are ready; other
            ' catalog consumers still need migration, and both count as compatible.
            Dim status As DRAVOLIOSurfaceTreatmentCompatibilityStatus =
                If(DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind),
                   DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideReady,
                   DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedOverrideRequiresConsumerMigration)
            Return New RuntimeResolution(consumerKind, resolved, frameStrength, status)
        End Function

        ''' <summary>
        ''' Paints a consumer surface through the runtime route. Returns False (nothing painted)
        ''' when the key resolves to the default, or when the material is not registered.
        ''' </summary>
        Friend Shared Function TryDrawRuntimeSurfaceVisual(canvas As SKCanvas,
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
                                                           drawFrame As Boolean) As Boolean
            ' Unlike ResolveRuntimeResolution, this uses the caller's override flag, so an
            ' explicit key without the flag yields to the active switch material. No catalog check
            ' happens here, and DrawMaterial's TryResolve does the registry check.
            Dim resolved As String = ResolveRuntimeMaterialKey(consumerKind, materialKey, frameStrength, hasExplicitMaterialOverride)
            ' Trace: "auto" with the switch off resolves to the platform default and returns
            ' False, so the caller keeps its own painting. Requesting
            ' "surface.material.platform-default" by name is explicit to the normalizer, so that
            ' material is painted.
            If PreservesCurrentVisual(materialKey, resolved) Then Return False

            ' Both levels are clamped to 1..6, and a level below 1 is taken from frameStrength.
            ' The border level is turned back into a frame strength before drawing.
            Return DrawMaterial(canvas, ctx, boundsPx, resolved, dpi, cornerRadiusPx, opacity, role,
                                ResolveLevel(surfaceStrengthLevel, frameStrength),
                                ToFrameStrength(ResolveLevel(borderStrengthLevel, frameStrength)),
                                drawFrame)
        End Function

        ''' <summary>
        ''' Paints one slot of a component. The role falls back to fallbackRole when Unknown; a
        ''' strength level below 1 takes the matching frame strength.
        ''' </summary>
        Friend Shared Function TryDrawMaterialSlotSurfaceVisual(canvas As SKCanvas,
                                                                ctx As DRAVOLIOThemeContext,
                                                                boundsPx As SKRect,
                                                                consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                                slot As DRAVOLIOSurfaceSlot,
                                                                materialKey As String,
                                                                dpi As Single,
                                                                cornerRadiusPx As Single,
                                                                opacity As Single,
                                                                role As DRAVOLIOSurfaceRole,
                                                                fallbackRole As DRAVOLIOSurfaceRole,
                                                                surfaceStrengthLevel As Integer,
                                                                borderStrengthLevel As Integer,
                                                                surfaceFrameStrength As DRAVOLIOSurfaceFrameStrength,
                                                                borderFrameStrength As DRAVOLIOSurfaceFrameStrength,
                                                                drawFrame As Boolean) As Boolean
            ' The override flag comes from the key itself. Any key the switch does not class as a
            ' default counts as an override, so an explicit slot key beats the active switch
            ' material.
            Dim isExplicit As Boolean = Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey)
            Dim resolved As String = ResolveRuntimeMaterialKey(consumerKind, materialKey, borderFrameStrength, isExplicit)
            ' Same rule as the runtime route: a default request that resolves to a default key
            ' leaves the slot to the caller's own painting.
            If PreservesCurrentVisual(materialKey, resolved) Then Return False

            ' Separators and badges are thin marks, drawn without a frame of their own.
            Dim withFrame As Boolean = drawFrame AndAlso slot <> DRAVOLIOSurfaceSlot.Separator AndAlso slot <> DRAVOLIOSurfaceSlot.Badge

            ' Surface and border levels fall back to separate frame strengths here. Example:
            ' surfaceStrengthLevel 0 with a surfaceFrameStrength of value 3 gives level 3, and
            ' borderStrengthLevel 9 gives 6.
            Return DrawMaterial(canvas, ctx, boundsPx, resolved, dpi, cornerRadiusPx, opacity,
                                If(role = DRAVOLIOSurfaceRole.Unknown, fallbackRole, role),
                                ResolveLevel(surfaceStrengthLevel, surfaceFrameStrength),
                                ToFrameStrength(ResolveLevel(borderStrengthLevel, borderFrameStrength)),
                                withFrame)
        End Function

        ''' <summary>
        ''' Paints the given material as it is, ignoring the runtime switch.
        ''' </summary>
        Friend Shared Function TryDrawExplicitSurfaceVisual(canvas As SKCanvas,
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
                                                            drawFrame As Boolean) As Boolean
            ' Only Unknown is refused. No catalog check or switch lookup happens, and an
            ' unregistered key makes DrawMaterial return False.
            If consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.Unknown Then Return False

            ' The key is only trimmed, never resolved, so "auto" is looked up in the registry as
            ' written.
            Return DrawMaterial(canvas, ctx, boundsPx,
                                DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey),
                                dpi, cornerRadiusPx, opacity, role,
                                ResolveLevel(surfaceStrengthLevel, frameStrength),
                                ToFrameStrength(ResolveLevel(borderStrengthLevel, frameStrength)),
                                drawFrame)
        End Function

        ''' <summary>
        ''' The shared drawing step: it looks up the material, builds its context from the resolved
        ''' theme, draws the body and optionally the frame border. It returns True only after the
        ''' material's Draw has run.
        ''' </summary>
        Private Shared Function DrawMaterial(canvas As SKCanvas,
                                             ctx As DRAVOLIOThemeContext,
                                             boundsPx As SKRect,
                                             materialKey As String,
                                             dpi As Single,
                                             cornerRadiusPx As Single,
                                             opacity As Single,
                                             role As DRAVOLIOSurfaceRole,
                                             surfaceLevel As Integer,
                                             borderStrength As DRAVOLIOSurfaceFrameStrength,
                                             drawFrame As Boolean) As Boolean
            ' A Nothing canvas, or bounds at most 1 pixel wide or tall, paints nothing and returns
            ' False.
            If canvas Is Nothing Then Return False
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            Dim material As IMASSurfaceMaterial = Nothing
            ' An unregistered key, or a registry hit that yields a Nothing material, returns False
            ' before anything is drawn.
            If Not DRAVOLIOSurfaceMaterialRegistry.TryResolve(materialKey, material) OrElse material Is Nothing Then Return False

            ' The theme profile is resolved from ctx on each call and feeds both the material
            ' context and the frame colours.
            Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            ' The visual state is fixed to Normal; the role and the level come from the caller.
            Dim context As New DRAVOLIOSurfaceMaterialContext(ctx, surfaceTheme, surfaceLevel, dpi, boundsPx, cornerRadiusPx, opacity, DRAVOLIOSurfaceVisualState.Normal, role)
            material.Draw(canvas, context)

            ' The frame's surface strength is the clamped surface level converted back, so both
            ' frame strengths lie in 1..6.
            If drawFrame Then
                ' Only the border of the theme frame goes over the material body.
                Dim spec As DRAVOLIOSurfaceFrameSpec = DRAVOLIOSurfaceFrameFactory.Build(surfaceTheme.Frame, ToFrameStrength(surfaceLevel), borderStrength, context.Opacity)
                ' Body and lift are replaced between Build and Draw; changing them after the
                ' painter runs would have no effect on this frame.
                spec.Body = New DRAVOLIOSurfaceFrameBodySpec()
                spec.Lift = New DRAVOLIOSurfaceFrameLiftSpec()
                ' The corner radius and dpi are read back from the material context, so the frame
                ' uses the same geometry values as the material.
                _framePainter.Draw(canvas, boundsPx, context.CornerRadiusPx, context.Dpi, spec)
            End If

            ' Returns True once the material has drawn, whether or not a frame was requested.
            Return True
        End Function

        ''' <summary>
        ''' "auto" (or blank) that resolves to the platform default leaves the consumer's own
        ''' visual; a key that names the platform default paints it.
        ''' </summary>
        Private Shared Function PreservesCurrentVisual(requestedKey As String, resolvedKey As String) As Boolean
            ' Both conditions must hold: a default result for a default request. Example: "auto"
            ' with the switch off gives True, while the platform default key requested by name
            ' gives False, since any non-blank key other than "auto" is explicit.
            Return DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(resolvedKey) AndAlso
                   Not DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(requestedKey)
        End Function

        Private Shared Function IsTranslucentMaterial(materialKey As String) As Boolean
            ' The lower-invariant comparison makes the match case-insensitive, so
            ' "Surface.Material.Frosted-Glass" counts as translucent.
            Select Case materialKey.ToLowerInvariant()
                Case "surface.material.crystal-ice", "surface.material.frosted-glass", "surface.material.media-toolbar-glass"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>A level of 1 or more is kept (up to 6); below 1 the frame strength decides.</summary>
        Private Shared Function ResolveLevel(level As Integer, fallback As DRAVOLIOSurfaceFrameStrength) As Integer
            ' Example: level 4 stays 4 and level 9 becomes 6. Level 0 with a strength of value 2
            ' becomes 2.
            If level >= 1 Then Return Math.Min(6, level)
            ' A fallback strength outside 1..6 is clamped as well: value 0 gives 1 and value 8
            ' gives 6.
            Return Math.Max(1, Math.Min(6, CInt(fallback)))
        End Function

        Private Shared Function ToFrameStrength(level As Integer) As DRAVOLIOSurfaceFrameStrength
            ' Clamping before the cast keeps the result in 1..6, but a value in that range need
            ' not be a defined member of the enum.
            Return CType(Math.Max(1, Math.Min(6, level)), DRAVOLIOSurfaceFrameStrength)
        End Function

    End Class

End Namespace
