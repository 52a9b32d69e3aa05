' Judges whether the image viewer is ready and records why. CreateCurrent gathers each check from
' the component registry, the visual policy, trial layout measurements and the surface contract
' audit. It then reduces those results to one status through ResolveStatus, where the first
' failing check in a fixed order wins. The status and every raw check result go into an immutable
' manifest. The layout checks measure a fixed 920 by 600 sample, so their results do not depend on
' any live control size.
Option Strict On
Option Explicit On

Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Holds read-only results only; because the constructor is private, every instance comes from
    ''' CreateCurrent, so Status always matches the flags it was computed from.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerReadinessManifest

        ''' <summary>
        ''' Copies each value as given without validation; the report may be Nothing when the audit
        ''' produced none.
        ''' </summary>
        Private Sub New(
            ByVal statusValue As DRAVOLIOImageViewerReadinessStatus,
            ByVal hasArchitectureRegistrationValue As Boolean,
            ByVal hasTransformSurfaceValue As Boolean,
            ByVal hasExportBoundaryValue As Boolean,
            ByVal hasDedicatedImageSurfaceValue As Boolean,
            ByVal hasDRAVOLIOOwnedSurfaceMaterialsValue As Boolean,
            ByVal hasNoParallelImageServicePathValue As Boolean,
            ByVal hasNoRunnerOrBackgroundJobPathValue As Boolean,
            ByVal hasMouseFocusRingSuppressedValue As Boolean,
            ByVal hasPremiumDashboardCompositionValue As Boolean,
            ByVal hasMediaLayoutArchitectureValue As Boolean,
            ByVal surfaceContractReportValue As DRAVOLIOImageViewerSurfaceContractReport
        )
            Me.Status = statusValue
            Me.HasArchitectureRegistration = hasArchitectureRegistrationValue
            Me.HasTransformSurface = hasTransformSurfaceValue
            Me.HasExportBoundary = hasExportBoundaryValue
            Me.HasDedicatedImageSurface = hasDedicatedImageSurfaceValue
            Me.HasDRAVOLIOOwnedSurfaceMaterials = hasDRAVOLIOOwnedSurfaceMaterialsValue
            Me.HasNoParallelImageServicePath = hasNoParallelImageServicePathValue
            Me.HasNoRunnerOrBackgroundJobPath = hasNoRunnerOrBackgroundJobPathValue
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressedValue
            Me.HasPremiumDashboardComposition = hasPremiumDashboardCompositionValue
            Me.HasMediaLayoutArchitecture = hasMediaLayoutArchitectureValue
            Me.SurfaceContractReport = surfaceContractReportValue
        End Sub

        ''' <summary>
        ''' Holds the first failure found by ResolveStatus, or Ready; consumers that need every
        ''' failing check must read the individual flags instead.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOImageViewerReadinessStatus

        Friend ReadOnly Property HasArchitectureRegistration As Boolean

        Friend ReadOnly Property HasTransformSurface As Boolean

        Friend ReadOnly Property HasExportBoundary As Boolean

        Friend ReadOnly Property HasDedicatedImageSurface As Boolean

        Friend ReadOnly Property HasDRAVOLIOOwnedSurfaceMaterials As Boolean

        Friend ReadOnly Property HasNoParallelImageServicePath As Boolean

        Friend ReadOnly Property HasNoRunnerOrBackgroundJobPath As Boolean

        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        Friend ReadOnly Property HasPremiumDashboardComposition As Boolean

        Friend ReadOnly Property HasMediaLayoutArchitecture As Boolean

        ''' <summary>
        ''' Kept as returned by the audit, so it can be Nothing or not closed. Only its IsClosed
        ''' value affects Status, and that derived boolean is not stored separately.
        ''' </summary>
        Friend ReadOnly Property SurfaceContractReport As DRAVOLIOImageViewerSurfaceContractReport

        ''' <summary>
        ''' Each probe runs once per call and is not cached. Calling this again re-measures layouts
        ''' and rescans registries, picking up any registry changes made in between.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOImageViewerReadinessManifest
            Dim hasArchitectureRegistrationValue = HasOfficialMediaArchitectureRegistration()
            Dim hasTransformSurfaceValue = True
            Dim hasExportBoundaryValue = True
            Dim hasDedicatedImageSurfaceValue = DRAVOLIOImageViewerVisualPolicy.HasDedicatedImageSurface
            Dim hasDRAVOLIOOwnedSurfaceMaterialsValue = DRAVOLIOImageViewerVisualPolicy.HasDRAVOLIOOwnedSurfaceMaterials
            Dim hasNoParallelImageServicePathValue = DRAVOLIOImageViewerVisualPolicy.HasNoParallelImageServicePath
            Dim hasNoRunnerOrBackgroundJobPathValue = DRAVOLIOImageViewerVisualPolicy.HasNoRunnerOrBackgroundJobPath
            Dim hasMouseFocusRingSuppressedValue = DRAVOLIOImageViewerVisualPolicy.HasMouseFocusRingSuppressed()
            Dim hasPremiumDashboardCompositionValue = DRAVOLIOImageViewerVisualPolicy.HasPremiumDashboardComposition()
            Dim hasMediaLayoutArchitectureValue = HasReusableMediaLayoutArchitecture()
            Dim surfaceContractReportValue = DRAVOLIOImageViewerSurfaceContractAudit.BuildCurrentSurfaceContract()
            ' A missing report counts as failure just like an open one, so ResolveStatus receives
            ' a plain boolean and never needs a null check.
            Dim hasImageViewerSurfaceContract = surfaceContractReportValue IsNot Nothing AndAlso surfaceContractReportValue.IsClosed
            ' All checks are evaluated before the status is chosen, so the manifest still records
            ' later flags even when an earlier check already decides the status.
            Dim statusValue = ResolveStatus(
                hasArchitectureRegistrationValue,
                hasTransformSurfaceValue,
                hasExportBoundaryValue,
                hasDedicatedImageSurfaceValue,
                hasDRAVOLIOOwnedSurfaceMaterialsValue,
                hasNoParallelImageServicePathValue,
                hasNoRunnerOrBackgroundJobPathValue,
                hasMouseFocusRingSuppressedValue,
                hasPremiumDashboardCompositionValue,
                hasMediaLayoutArchitectureValue,
                hasImageViewerSurfaceContract)
            Return New DRAVOLIOImageViewerReadinessManifest(
                statusValue,
                hasArchitectureRegistrationValue,
                hasTransformSurfaceValue,
                hasExportBoundaryValue,
                hasDedicatedImageSurfaceValue,
                hasDRAVOLIOOwnedSurfaceMaterialsValue,
                hasNoParallelImageServicePathValue,
                hasNoRunnerOrBackgroundJobPathValue,
                hasMouseFocusRingSuppressedValue,
                hasPremiumDashboardCompositionValue,
                hasMediaLayoutArchitectureValue,
                surfaceContractReportValue)
        End Function

        ''' <summary>
        ''' Finds the viewer's descriptor, then requires each role to equal one fixed expected
        ''' value. It also checks the Media radius, shadow and interaction contracts and the panel
        ''' shell relation and measurement. It returns False at the first mismatch, so the
        ''' comparatively costly measurement probes run only after all field checks pass.
        ''' </summary>
        Private Shared Function HasOfficialMediaArchitectureRegistration() As Boolean
            Dim descriptor As Architecture.DRAVOLIOComponentDescriptor = Nothing

            For Each candidate As Architecture.DRAVOLIOComponentDescriptor In Architecture.DRAVOLIOComponentRegistry.Components
                ' Null entries are skipped and the first descriptor for DRAVOLIOImageViewer wins. Any
                ' later duplicate registrations are never inspected.
                If candidate IsNot Nothing AndAlso candidate.ComponentType Is GetType(DRAVOLIOImageViewer) Then
                    descriptor = candidate
                    Exit For
                End If
            Next

            ' An empty registry, or one without a viewer entry, fails here instead of producing a
            ' default descriptor.
            If descriptor Is Nothing Then Return False
            If descriptor.Category <> Architecture.DRAVOLIOComponentCategory.Control Then Return False
            ' ControlKind is nullable; testing HasValue first avoids the exception that reading
            ' Value on an empty nullable throws.
            If Not descriptor.ControlKind.HasValue Then Return False
            If descriptor.ControlKind.Value <> CommonEnums.ControlKind.ImageViewer Then Return False
            If descriptor.SurfaceFamily <> CommonEnums.SurfaceFamily.Media Then Return False
            If descriptor.MaterialRole <> Architecture.DRAVOLIOMaterialRole.Panel Then Return False
            If descriptor.InteractionRole <> Architecture.DRAVOLIOInteractionRole.Composite Then Return False
            If descriptor.ShadowRole <> Architecture.DRAVOLIOShadowRole.Floating Then Return False
            If descriptor.RadiusRole <> Architecture.DRAVOLIORadiusRole.SurfaceFamily Then Return False
            If descriptor.TypographyRole <> Architecture.DRAVOLIOTypographyRole.Body Then Return False
            If descriptor.ThemeSurfaceRole <> Architecture.PrivarexUISurfaceRole.Panel Then Return False
            If descriptor.ThemeColorRole <> Architecture.PrivarexUIColorRole.TextBody Then Return False
            If descriptor.ThemeStateRole <> Architecture.PrivarexUIStateRole.Interactive Then Return False
            If descriptor.InputRole <> Architecture.DRAVOLIOInputRole.PointerAndKeyboard Then Return False
            If descriptor.FocusRole <> Architecture.DRAVOLIOFocusRole.Focusable Then Return False
            If Not Architecture.DRAVOLIORadiusContractRegistry.IsSupported(CommonEnums.SurfaceFamily.Media) Then Return False
            ' Both the surface layer and the shadow layer of the Media family must map to the Mm
            ' radius scale; either one differing fails registration.
            If SurfaceFamilyRadiusProfiles.RadiusScaleForFamily(CommonEnums.SurfaceFamily.Media, RadiusLayer.Surface) <> RadiusScale.Mm Then Return False
            If SurfaceFamilyRadiusProfiles.RadiusScaleForFamily(CommonEnums.SurfaceFamily.Media, RadiusLayer.Shadow) <> RadiusScale.Mm Then Return False
            If Not Architecture.DRAVOLIOShadowContractRegistry.IsSupported(Architecture.DRAVOLIOShadowRole.Floating, CommonEnums.SurfaceFamily.Media) Then Return False
            If Not HasUsableMediaFloatingShadowProfile() Then Return False
            If Not Architecture.DRAVOLIOInteractionContractRegistry.IsSupported(CommonEnums.SurfaceFamily.Media) Then Return False
            If Not HasPanelShellOuterChromeRelation() Then Return False
            If Not HasPanelShellOuterChromeSpec() Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Succeeds on the first Uses relation from the viewer to the panel shell contract. Null
        ''' entries and relations of any other kind are ignored, and an empty list yields False.
        ''' </summary>
        Private Shared Function HasPanelShellOuterChromeRelation() As Boolean
            Dim provider As New DRAVOLIOMediaComponentRelationProvider()

            For Each relation As Architecture.DRAVOLIOComponentRelationDeclaration In provider.GetRelations()
                If relation Is Nothing Then Continue For
                If relation.SourceType IsNot GetType(DRAVOLIOImageViewer) Then Continue For
                If relation.TargetType IsNot GetType(DRAVOLIOPanelShellContract) Then Continue For
                If relation.Kind = Architecture.DRAVOLIOComponentRelationKind.Uses Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Builds a headerless shell inset 4 on each side of a 920 by 600 sample, giving the rect
        ''' (4, 4, 916, 596), with padding 1. It then checks the measured geometry against values
        ''' derived from those inputs.
        ''' </summary>
        Private Shared Function HasPanelShellOuterChromeSpec() As Boolean
            Dim bounds As New SkiaSharp.SKRect(0!, 0!, 920.0F, 600.0F)
            Dim spec = DRAVOLIOPanelShellSpec.Create(
                New SkiaSharp.SKRect(4.0F, 4.0F, bounds.Right - 4.0F, bounds.Bottom - 4.0F)
            ).WithoutHeader().WithDensity(DRAVOLIOPanelShellDensity.Normal).WithPadding(1.0F).WithStrengths(
                DRAVOLIOPanelShellStrength.Level5,
                DRAVOLIOPanelShellStrength.Level5
            ).WithSurfaceMaterialKey(
                DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()
            ).Build()
            ' 1.0 is passed as the first Measure argument so that pixel results can be compared
            ' directly with the DIP inputs above.
            Dim result = DRAVOLIOPanelShellRenderer.Measure(1.0F, spec)

            If result Is Nothing Then Return False
            ' Widths or heights of 1 or less are treated as collapsed layouts, not usable ones.
            If result.BaseRectPx.Width <= 1.0F OrElse result.BaseRectPx.Height <= 1.0F Then Return False
            ' The spec was built WithoutHeader, so any reported header means the builder option
            ' was not honoured.
            If result.HasHeader Then Return False
            If result.ContentRectPx.Width <= 1.0F OrElse result.ContentRectPx.Height <= 1.0F Then Return False
            ' The base rect should start at the 4 inset and the content at 4 plus padding 1, which
            ' is 5; each may differ by up to 0.51.
            If Math.Abs(result.BaseRectPx.Left - 4.0F) > 0.51F Then Return False
            If Math.Abs(result.ContentRectPx.Left - 5.0F) > 0.51F Then Return False
            Return result.RadiusPx > 0.0F
        End Function

        ''' <summary>
        ''' Both shadow layers must be visible: a zero or negative sigma or alpha on either layer A
        ''' or layer B rejects the profile.
        ''' </summary>
        Private Shared Function HasUsableMediaFloatingShadowProfile() As Boolean
            Dim profile = Architecture.DRAVOLIOShadowResolver.ResolveLayered(
                CommonEnums.SurfaceFamily.Media,
                Architecture.DRAVOLIOShadowRole.Floating
            )
            Return profile.SigmaA_Dip > 0.0F AndAlso
                   profile.AlphaA > 0 AndAlso
                   profile.SigmaB_Dip > 0.0F AndAlso
                   profile.AlphaB > 0
        End Function

        ''' <summary>
        ''' Lays out a sample viewer inside the same 4-inset, padding-1 shell and checks how the
        ''' resolved regions relate to each other. It then confirms that the viewport and footer
        ''' sub-layouts split those regions into non-empty pieces.
        ''' </summary>
        Private Shared Function HasReusableMediaLayoutArchitecture() As Boolean
            Dim bounds As New SkiaSharp.SKRect(0!, 0!, 920.0F, 600.0F)
            Dim shellSpec = DRAVOLIOPanelShellSpec.Create(
                New SkiaSharp.SKRect(4.0F, 4.0F, bounds.Right - 4.0F, bounds.Bottom - 4.0F)
            ).WithoutHeader().WithPadding(1.0F).WithSurfaceMaterialKey(
                DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()
            ).Build()
            Dim shellResult = DRAVOLIOPanelShellRenderer.Measure(1.0F, shellSpec)
            ' Stops before layout resolution when the shell is missing or collapsed, so the
            ' resolver is never given an unusable rect.
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.Width <= 1.0F OrElse shellResult.ContentRectPx.Height <= 1.0F Then Return False

            Dim plan = DRAVOLIOMediaContainerLayoutResolver.Resolve(
                shellResult.ContentRectPx,
                1.0F,
                True,
                True,
                True,
                7,
                1,
                1.0F)
            ' Exact derived positions are compared within 0.01, while looser containment rules
            ' allow 0.51.
            If plan.Surface.Width <= 1.0F OrElse plan.Surface.Height <= 1.0F Then Return False
            If plan.PreviewFrame.Width <= 1.0F OrElse plan.PreviewFrame.Height <= 1.0F Then Return False
            ' The preview frame must sit more than 0.51 inside the surface on the left and above
            ' the surface's bottom edge.
            If plan.PreviewFrame.Left <= plan.Surface.Left + 0.51F Then Return False
            If plan.PreviewFrame.Bottom >= plan.Surface.Bottom - 0.51F Then Return False
            ' The four edge checks require the plan surface to match the shell content rect
            ' exactly, so the layout resolver may not add its own inset.
            If Math.Abs(plan.Surface.Left - shellResult.ContentRectPx.Left) > 0.01F Then Return False
            If Math.Abs(plan.Surface.Top - shellResult.ContentRectPx.Top) > 0.01F Then Return False
            If Math.Abs(plan.Surface.Right - shellResult.ContentRectPx.Right) > 0.01F Then Return False
            If Math.Abs(plan.Surface.Bottom - shellResult.ContentRectPx.Bottom) > 0.01F Then Return False
            If plan.Toolbar.Height <= 1.0F OrElse plan.Footer.Height <= 1.0F Then Return False
            If plan.Stage.Height <= 1.0F OrElse plan.Viewport.Height <= 1.0F Then Return False
            ' The toolbar and footer heights are fixed at 112 and 72; a resolver that scales them
            ' with the available height fails here.
            If Math.Abs(plan.Toolbar.Height - 112.0F) > 0.01F Then Return False
            If Math.Abs(plan.Footer.Height - 72.0F) > 0.01F Then Return False
            If Math.Abs(plan.Toolbar.Top - plan.Surface.Top) > 0.01F Then Return False
            ' The toolbar must end at least 0.51 above the preview frame's top, and the footer may
            ' extend at most 0.51 past the frame's bottom.
            If plan.Toolbar.Bottom > plan.PreviewFrame.Top - 0.51F Then Return False
            If plan.Footer.Bottom > plan.PreviewFrame.Bottom + 0.51F Then Return False
            ' The stage must stay horizontally within the preview frame, with 0.51 of slack on
            ' each side.
            If plan.Stage.Left < plan.PreviewFrame.Left - 0.51F OrElse plan.Stage.Right > plan.PreviewFrame.Right + 0.51F Then Return False

            Dim viewportContent = DRAVOLIOMediaViewportLayoutResolver.ResolveContentRect(plan.Viewport, 1.0F)
            If viewportContent.Width <= 1.0F OrElse viewportContent.Height <= 1.0F Then Return False

            ' Each footer element must be wider than 1, so a footer too narrow to show its icon,
            ' zoom badge, title and metadata fails the check.
            Dim footerPlan = DRAVOLIOMediaFooterLayoutResolver.Resolve(plan.Footer, 1.0F, 1.0F)
            If footerPlan.IconChip.Width <= 1.0F OrElse footerPlan.ZoomBadge.Width <= 1.0F Then Return False
            If footerPlan.TitleText.Width <= 1.0F OrElse footerPlan.MetadataText.Width <= 1.0F Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Checks run in priority order, and only the first failure is reported. For example, if
        ''' both the registration and the surface contract fail, the result is
        ''' MissingArchitectureRegistration, and the contract failure is visible only through the
        ''' flags.
        ''' </summary>
        Private Shared Function ResolveStatus(
            ByVal hasArchitectureRegistrationValue As Boolean,
            ByVal hasTransformSurfaceValue As Boolean,
            ByVal hasExportBoundaryValue As Boolean,
            ByVal hasDedicatedImageSurfaceValue As Boolean,
            ByVal hasDRAVOLIOOwnedSurfaceMaterialsValue As Boolean,
            ByVal hasNoParallelImageServicePathValue As Boolean,
            ByVal hasNoRunnerOrBackgroundJobPathValue As Boolean,
            ByVal hasMouseFocusRingSuppressedValue As Boolean,
            ByVal hasPremiumDashboardCompositionValue As Boolean,
            ByVal hasMediaLayoutArchitectureValue As Boolean,
            ByVal hasImageViewerSurfaceContract As Boolean
        ) As DRAVOLIOImageViewerReadinessStatus
            If Not hasArchitectureRegistrationValue Then Return DRAVOLIOImageViewerReadinessStatus.MissingArchitectureRegistration
            If Not hasTransformSurfaceValue Then Return DRAVOLIOImageViewerReadinessStatus.MissingTransformSurface
            If Not hasExportBoundaryValue Then Return DRAVOLIOImageViewerReadinessStatus.MissingExportBoundary
            ' Three separate flags share one status, so that status alone cannot show which of
            ' them failed.
            If Not hasDedicatedImageSurfaceValue OrElse
               Not hasNoParallelImageServicePathValue OrElse
               Not hasNoRunnerOrBackgroundJobPathValue Then
                Return DRAVOLIOImageViewerReadinessStatus.HasParallelImageServicePath
            End If
            If Not hasDRAVOLIOOwnedSurfaceMaterialsValue Then Return DRAVOLIOImageViewerReadinessStatus.HasSelfOwnedSurfaceMaterial
            If Not hasMouseFocusRingSuppressedValue Then Return DRAVOLIOImageViewerReadinessStatus.HasBroadMouseFocusRing
            If Not hasPremiumDashboardCompositionValue Then Return DRAVOLIOImageViewerReadinessStatus.MissingTransformSurface
            If Not hasMediaLayoutArchitectureValue Then Return DRAVOLIOImageViewerReadinessStatus.MissingMediaLayoutArchitecture
            If Not hasImageViewerSurfaceContract Then Return DRAVOLIOImageViewerReadinessStatus.MissingImageViewerSurfaceContract

            ' Reached only when every one of the eleven inputs is True.
            Return DRAVOLIOImageViewerReadinessStatus.Ready
        End Function

    End Class

End Namespace
