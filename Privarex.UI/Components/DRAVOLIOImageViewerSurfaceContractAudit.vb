' Builds a diagnostic report on how DRAVOLIOImageViewer assigns surface materials to its five
' regions: root, toolbar, viewport, footer and overlay. BuildCurrentSurfaceContract resolves each
' region's material key from the policy's composition and then runs checks that do not depend on
' one another. These are registry lookups, rules on how keys are spread across regions, a
' panel-shell measurement, a layout-plan geometry test, reflection over the viewer's methods and
' its assembly's types, a scan of compiled method bodies for one string literal, and an alternate
' profile compared against the default. DetermineStatus reduces the flags to one status, and
' everything goes into a DRAVOLIOImageViewerSurfaceContractReport. The class keeps no state, so
' each call recomputes everything.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Reflection
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering

Namespace Components

	''' <summary>
	''' Diagnostic-only probe for DRAVOLIOImageViewer surface-material governance.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOImageViewerSurfaceContractAudit

		Private Sub New()
		End Sub

		''' <summary>
		''' Every check runs even after an earlier one fails, so the report carries each flag while
		''' the status names only the first failure. The region keys are resolved once here and
		''' shared by the distribution, default-map, registry, panel-shell and profile-switch
		''' checks, so all of them judge the same values.
		''' </summary>
		Friend Shared Function BuildCurrentSurfaceContract() As DRAVOLIOImageViewerSurfaceContractReport
			' The type is referenced at compile time, so this only reports whether
			' DRAVOLIOImageViewerSurfacePolicy is declared non-public.
			Dim hasSurfacePolicy As Boolean = GetType(DRAVOLIOImageViewerSurfacePolicy).IsNotPublic
			' True when the registry resolves the media-surface profile id to an object; the
			' evidence lists this id as the default profile id.
			Dim hasMediaSurfaceProfile As Boolean =
			DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve("surface.material-profile.media-surface") IsNot Nothing

			Dim composition As DRAVOLIOComponentSurfaceMaterialComposition = DRAVOLIOImageViewerSurfacePolicy.CreateComposition()
			' A key becomes an empty string when the composition or its binding is Nothing, so
			' later checks see empty rather than Nothing.
			Dim rootKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Root)
			Dim toolbarKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Toolbar)
			Dim viewportKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Viewport)
			Dim footerKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Footer)
			Dim overlayKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Overlay)

			' Stricter than resolving the key: a region passes only if its binding is marked
			' authored and carries a non-blank key.
			Dim hasRegionBindings As Boolean =
			HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Root) AndAlso
			HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Toolbar) AndAlso
			HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Viewport) AndAlso
			HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Footer) AndAlso
			HasAuthoredBinding(composition, DRAVOLIOComponentSurfaceRegion.Overlay)

			Dim hasIndependentRegionMaterials As Boolean =
			HasIndependentMaterialDistribution(rootKey, toolbarKey, viewportKey, footerKey, overlayKey)
			Dim hasExpectedDefaultMaterialMap As Boolean =
			CheckExpectedDefaultMaterialMap(rootKey, toolbarKey, viewportKey, footerKey, overlayKey)
			Dim hasOfficialMaterials As Boolean =
			HasOfficialMaterial(rootKey) AndAlso
			HasOfficialMaterial(toolbarKey) AndAlso
			HasOfficialMaterial(viewportKey) AndAlso
			HasOfficialMaterial(footerKey) AndAlso
			HasOfficialMaterial(overlayKey)

			Dim hasPanelShellRootProof As Boolean = CheckPanelShellRootProof(rootKey)
			Dim hasLayoutRegionProof As Boolean = CheckLayoutRegionProof()
			Dim hasRenderRouteProof As Boolean = CheckRenderRouteProof()
			Dim hasNoLegacyMediaPainterPath As Boolean = CheckNoLegacyMediaPainterPath()
			' Receives the default keys so it can require the alternate profile to differ from
			' them in at least one region.
			Dim hasProfileSwitchProof As Boolean = CheckProfileSwitchProof(
				rootKey,
				toolbarKey,
				viewportKey,
				footerKey,
				overlayKey)
			Dim hasNoMediaShellLiteralInImageViewer As Boolean = CheckNoMediaShellLiteralInImageViewer()

			Dim status As DRAVOLIOImageViewerSurfaceContractStatus =
			DetermineStatus(
				hasSurfacePolicy,
				hasMediaSurfaceProfile,
				hasRegionBindings,
				hasIndependentRegionMaterials,
				hasExpectedDefaultMaterialMap,
				hasOfficialMaterials,
				hasPanelShellRootProof,
				hasLayoutRegionProof,
				hasRenderRouteProof,
				hasNoLegacyMediaPainterPath,
				hasProfileSwitchProof,
				hasNoMediaShellLiteralInImageViewer)

			Return New DRAVOLIOImageViewerSurfaceContractReport(
				"DRAVOLIOImageViewer Surface Contract",
				status,
				hasSurfacePolicy,
				hasMediaSurfaceProfile,
				hasRegionBindings,
				hasIndependentRegionMaterials,
				hasExpectedDefaultMaterialMap,
				hasOfficialMaterials,
				hasPanelShellRootProof,
				hasLayoutRegionProof,
				hasRenderRouteProof,
				hasNoLegacyMediaPainterPath,
				hasProfileSwitchProof,
				hasNoMediaShellLiteralInImageViewer,
				rootKey,
				toolbarKey,
				viewportKey,
				footerKey,
				overlayKey,
				Evidence(rootKey, toolbarKey, viewportKey, footerKey, overlayKey))
		End Function

		''' <summary>
		''' Returns the first failing check in a fixed order, so the order of the If lines decides
		''' which failure is reported. For example, if both the surface policy and the region
		''' bindings fail, the result is MissingSurfacePolicy. Only when all twelve flags pass is
		''' the status Closed.
		''' </summary>
		Private Shared Function DetermineStatus(
			ByVal hasSurfacePolicy As Boolean,
			ByVal hasMediaSurfaceProfile As Boolean,
			ByVal hasRegionBindings As Boolean,
			ByVal hasIndependentRegionMaterials As Boolean,
			ByVal hasExpectedDefaultMaterialMap As Boolean,
			ByVal hasOfficialMaterials As Boolean,
			ByVal hasPanelShellRootProof As Boolean,
			ByVal hasLayoutRegionProof As Boolean,
			ByVal hasRenderRouteProof As Boolean,
			ByVal hasNoLegacyMediaPainterPath As Boolean,
			ByVal hasProfileSwitchProof As Boolean,
			ByVal hasNoMediaShellLiteralInImageViewer As Boolean) As DRAVOLIOImageViewerSurfaceContractStatus

			If Not hasSurfacePolicy Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingSurfacePolicy
			If Not hasMediaSurfaceProfile Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingMediaSurfaceProfile
			If Not hasRegionBindings Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingRegionBindings
			If Not hasIndependentRegionMaterials Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingIndependentRegionMaterials
			If Not hasExpectedDefaultMaterialMap Then Return DRAVOLIOImageViewerSurfaceContractStatus.UnexpectedDefaultMaterialMap
			If Not hasOfficialMaterials Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingOfficialMaterials
			If Not hasPanelShellRootProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingPanelShellRootProof
			If Not hasLayoutRegionProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingLayoutRegionProof
			If Not hasRenderRouteProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingRenderRouteProof
			If Not hasNoLegacyMediaPainterPath Then Return DRAVOLIOImageViewerSurfaceContractStatus.LegacyMediaPainterPathPresent
			If Not hasProfileSwitchProof Then Return DRAVOLIOImageViewerSurfaceContractStatus.MissingProfileSwitchProof
			If Not hasNoMediaShellLiteralInImageViewer Then Return DRAVOLIOImageViewerSurfaceContractStatus.MediaShellLiteralPresent

			Return DRAVOLIOImageViewerSurfaceContractStatus.Closed
		End Function

		''' <summary>
		''' Asks the composition for the region's binding, passing the policy's fallback key for
		''' that region, and returns the binding's trimmed key. An absent composition or binding
		''' yields an empty string, which every caller treats as a failed region.
		''' </summary>
		Private Shared Function ResolveMaterialKey(
			ByVal composition As DRAVOLIOComponentSurfaceMaterialComposition,
			ByVal region As DRAVOLIOComponentSurfaceRegion) As String
			If composition Is Nothing Then Return String.Empty

			Dim binding As DRAVOLIOComponentSurfaceMaterialBinding =
			composition.Resolve(region, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(region))
			If binding Is Nothing Then Return String.Empty

			Return Normalize(binding.MaterialKey)
		End Function

		''' <summary>
		''' Makes the same Resolve call as ResolveMaterialKey, so a region can have a non-blank key
		''' there and still fail here when IsAuthored is False.
		''' </summary>
		Private Shared Function HasAuthoredBinding(
			ByVal composition As DRAVOLIOComponentSurfaceMaterialComposition,
			ByVal region As DRAVOLIOComponentSurfaceRegion) As Boolean
			If composition Is Nothing Then Return False

			Dim binding As DRAVOLIOComponentSurfaceMaterialBinding =
			composition.Resolve(region, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(region))
			Return binding IsNot Nothing AndAlso binding.IsAuthored AndAlso Normalize(binding.MaterialKey).Length > 0
		End Function

		Private Shared Function HasOfficialMaterial(ByVal materialKey As String) As Boolean
			Dim normalizedKey As String = Normalize(materialKey)
			Return normalizedKey.Length > 0 AndAlso DRAVOLIOSurfaceMaterialRegistry.Contains(normalizedKey)
		End Function

		''' <summary>
		''' Requires all five keys to be non-blank, the root to differ from the toolbar, viewport
		''' and footer, and the footer to differ from the viewport. The overlay is only checked for
		''' presence, and toolbar and footer are never compared. With the expected default map
		''' (platform-default, media-command-rail, frosted-glass, media-footer-chrome,
		''' media-toolbar-glass), every compared pair differs, so the result is True.
		''' </summary>
		Private Shared Function HasIndependentMaterialDistribution(
			ByVal rootKey As String,
			ByVal toolbarKey As String,
			ByVal viewportKey As String,
			ByVal footerKey As String,
			ByVal overlayKey As String) As Boolean
			If Normalize(rootKey).Length = 0 Then Return False
			If Normalize(toolbarKey).Length = 0 Then Return False
			If Normalize(viewportKey).Length = 0 Then Return False
			If Normalize(footerKey).Length = 0 Then Return False
			If Normalize(overlayKey).Length = 0 Then Return False
			If Same(rootKey, toolbarKey) Then Return False
			If Same(rootKey, viewportKey) Then Return False
			If Same(rootKey, footerKey) Then Return False

			' A toolbar and viewport that share a key pass only when that shared key is
			' media-command-rail; any other shared key fails.
			If Same(toolbarKey, viewportKey) AndAlso Not Same(viewportKey, "surface.material.media-command-rail") Then
				Return False
			End If

			If Same(footerKey, viewportKey) Then Return False

			Return True
		End Function

		''' <summary>
		''' Compares each trimmed key ordinally with one fixed default per region, so any deviation
		''' fails, including a difference only in case.
		''' </summary>
		Private Shared Function CheckExpectedDefaultMaterialMap(
			ByVal rootKey As String,
			ByVal toolbarKey As String,
			ByVal viewportKey As String,
			ByVal footerKey As String,
			ByVal overlayKey As String) As Boolean
			Return Same(rootKey, "surface.material.platform-default") AndAlso
				Same(toolbarKey, "surface.material.media-command-rail") AndAlso
				Same(viewportKey, "surface.material.frosted-glass") AndAlso
				Same(footerKey, "surface.material.media-footer-chrome") AndAlso
				Same(overlayKey, "surface.material.media-toolbar-glass")
		End Function

		''' <summary>
		''' Builds a headerless shell for a 920 by 600 area inset by 4 on every side, giving the
		''' rect (4, 4, 916, 596), with padding 1. It then measures the shell and checks the result.
		''' The base rect must start within 0.51 of x 4 and the content rect within 0.51 of x 5, one
		''' past the base for padding 1. Both rects must exceed 1 pixel each way, and the corner
		''' radius must be positive.
		''' </summary>
		Private Shared Function CheckPanelShellRootProof(ByVal rootMaterialKey As String) As Boolean
			If Not HasOfficialMaterial(rootMaterialKey) Then Return False

			Dim bounds As New SKRect(0.0F, 0.0F, 920.0F, 600.0F)
			Dim shellSpec As DRAVOLIOPanelShellSpec =
			DRAVOLIOPanelShellSpec.Create(New SKRect(4.0F, 4.0F, bounds.Right - 4.0F, bounds.Bottom - 4.0F)).
			WithoutHeader().
			WithDensity(DRAVOLIOPanelShellDensity.Normal).
			WithPadding(1.0F).
			WithStrengths(DRAVOLIOPanelShellStrength.Level5, DRAVOLIOPanelShellStrength.Level5).
			WithSurfaceMaterialKey(rootMaterialKey).
			Build()

			Dim result As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Measure(1.0F, shellSpec)
			If result Is Nothing Then Return False
			If result.HasHeader Then Return False
			If result.BaseRectPx.Width <= 1.0F OrElse result.BaseRectPx.Height <= 1.0F Then Return False
			If result.ContentRectPx.Width <= 1.0F OrElse result.ContentRectPx.Height <= 1.0F Then Return False
			If Math.Abs(result.BaseRectPx.Left - 4.0F) > 0.51F Then Return False
			If Math.Abs(result.ContentRectPx.Left - 5.0F) > 0.51F Then Return False

			Return result.RadiusPx > 0.0F
		End Function

		''' <summary>
		''' Resolves a layout plan for an 872 by 552 surface at (24, 24) and tests how its
		''' rectangles nest, with 0.51 of tolerance. Every rect must exceed 1 pixel each way. The
		''' preview frame must be inset from the surface's left and bottom edges. The toolbar must
		''' be docked, not floating, at the surface top and end above the preview frame. The footer
		''' must lie below the stage and inside the frame. The stage must fit the frame
		''' horizontally, and the viewport must fit the stage vertically.
		''' </summary>
		Private Shared Function CheckLayoutRegionProof() As Boolean
			Dim surfaceBounds As New SKRect(24.0F, 24.0F, 896.0F, 576.0F)
			Dim plan As DRAVOLIOMediaContainerLayoutPlan =
			DRAVOLIOMediaContainerLayoutResolver.Resolve(
				surfaceBounds,
				1.0F,
				True,
				True,
				True,
				7,
				1,
				1.0F)

			If plan.Surface.Width <= 1.0F OrElse plan.Surface.Height <= 1.0F Then Return False
			If plan.PreviewFrame.Width <= 1.0F OrElse plan.PreviewFrame.Height <= 1.0F Then Return False
			If plan.PreviewFrame.Left <= plan.Surface.Left + 0.51F Then Return False
			If plan.PreviewFrame.Bottom >= plan.Surface.Bottom - 0.51F Then Return False
			If plan.Toolbar.Width <= 1.0F OrElse plan.Toolbar.Height <= 1.0F Then Return False
			If plan.Stage.Width <= 1.0F OrElse plan.Stage.Height <= 1.0F Then Return False
			If plan.Viewport.Width <= 1.0F OrElse plan.Viewport.Height <= 1.0F Then Return False
			If plan.Footer.Width <= 1.0F OrElse plan.Footer.Height <= 1.0F Then Return False
			If plan.ToolbarFloating Then Return False
			If Math.Abs(plan.Toolbar.Top - plan.Surface.Top) > 0.51F Then Return False
			If plan.Toolbar.Bottom > plan.PreviewFrame.Top - 0.51F Then Return False
			If plan.Footer.Top < plan.Stage.Bottom - 0.51F Then Return False
			If plan.Footer.Bottom > plan.PreviewFrame.Bottom + 0.51F Then Return False
			If plan.Stage.Left < plan.PreviewFrame.Left - 0.51F OrElse plan.Stage.Right > plan.PreviewFrame.Right + 0.51F Then Return False
			If plan.Viewport.Top < plan.Stage.Top - 0.51F OrElse plan.Viewport.Bottom > plan.Stage.Bottom + 0.51F Then Return False

			Return True
		End Function

		''' <summary>
		''' Passes only if each of the six named drawing methods exists with an overload taking the
		''' composition type. Renaming one of them or dropping that parameter fails this check
		''' without causing a compile error.
		''' </summary>
		Private Shared Function CheckRenderRouteProof() As Boolean
			Return HasCompositionParameterRoute("DrawPreviewFrameSurface") AndAlso
				HasCompositionParameterRoute("DrawToolbar") AndAlso
				HasCompositionParameterRoute("DrawFloatingToolbarSurface") AndAlso
				HasCompositionParameterRoute("DrawFooter") AndAlso
				HasCompositionParameterRoute("DrawFooterRailSurface") AndAlso
				HasCompositionParameterRoute("DrawMediaStageSurface")
		End Function

		''' <summary>
		''' Includes inherited methods and matches the name case-sensitively. Any overload with a
		''' parameter whose type is exactly the composition type counts; a derived or base type does
		''' not.
		''' </summary>
		Private Shared Function HasCompositionParameterRoute(ByVal methodName As String) As Boolean
			Dim flags As BindingFlags =
			BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
			Dim methods As MethodInfo() = GetType(DRAVOLIOImageViewer).GetMethods(flags)

			For Each method As MethodInfo In methods
				If Not String.Equals(method.Name, methodName, StringComparison.Ordinal) Then Continue For

				For Each parameter As ParameterInfo In method.GetParameters()
					If parameter.ParameterType Is GetType(DRAVOLIOComponentSurfaceMaterialComposition) Then
						Return True
					End If
				Next
			Next

			Return False
		End Function

		''' <summary>
		''' Looks up five full type names in the assembly that holds DRAVOLIOImageViewer. The False,
		''' False arguments make GetType return Nothing instead of throwing and compare names
		''' case-sensitively, so the check passes only when none of the five is defined there.
		''' </summary>
		Private Shared Function CheckNoLegacyMediaPainterPath() As Boolean
			Dim assembly As Assembly = GetType(DRAVOLIOImageViewer).Assembly

			Return assembly.GetType("Privarex.UI.Components.DRAVOLIOMediaToolbarPainter", False, False) Is Nothing AndAlso
				assembly.GetType("Privarex.UI.Components.DRAVOLIOMediaFooterPainter", False, False) Is Nothing AndAlso
				assembly.GetType("Privarex.UI.Components.DRAVOLIOMediaChromePainter", False, False) Is Nothing AndAlso
				assembly.GetType("Privarex.UI.Components.DRAVOLIOMediaSurfacePainter", False, False) Is Nothing AndAlso
				assembly.GetType("Privarex.UI.Components.DRAVOLIOMediaViewportPainter", False, False) Is Nothing
		End Function

		''' <summary>
		''' Fails as soon as any declared method's compiled body loads the media-shell key as a
		''' string literal; a key assembled at runtime is not detected.
		''' </summary>
		Private Shared Function CheckNoMediaShellLiteralInImageViewer() As Boolean
			Const mediaShellLiteral As String = "surface.material.media-shell"

			Dim flags As BindingFlags =
			BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or
			BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
			' DeclaredOnly limits the scan to methods declared on DRAVOLIOImageViewer itself, unlike
			' the route check, which also sees inherited ones. GetMethods returns no constructors,
			' so their bodies are not scanned.
			For Each method As MethodInfo In GetType(DRAVOLIOImageViewer).GetMethods(flags)
				If MethodContainsStringLiteral(method, mediaShellLiteral) Then Return False
			Next

			Return True
		End Function

		''' <summary>
		''' Walks the IL bytes looking for 0x72, the CIL ldstr opcode, which is followed by a 4-byte
		''' string token. Each token found is resolved through the method's module and compared
		''' ordinally with the literal. Instructions are not decoded, so a 0x72 byte that sits
		''' inside some other operand is tried as well.
		''' </summary>
		Private Shared Function MethodContainsStringLiteral(
			ByVal method As MethodInfo,
			ByVal literal As String) As Boolean
			If method Is Nothing Then Return False

			Dim body As MethodBody = method.GetMethodBody()
			' Methods without a body count as not containing the literal.
			If body Is Nothing Then Return False

			Dim il As Byte() = body.GetILAsByteArray()
			' An ldstr takes one opcode byte plus four token bytes, so a shorter body cannot hold
			' one, and ending the loop at Length - 5 keeps the token read in bounds.
			If il Is Nothing OrElse il.Length < 5 Then Return False

			For i As Integer = 0 To il.Length - 5
				If il(i) <> &H72 Then Continue For

				Dim token As Integer = BitConverter.ToInt32(il, i + 1)
				' A token read after a stray 0x72 byte may not name a string, and ResolveString
				' then throws. The exception is recorded as diagnostic-only and the scan moves on
				' to the next byte, so one bad token does not abort the audit.
				Try
					If String.Equals(method.Module.ResolveString(token), literal, StringComparison.Ordinal) Then
						Return True
					End If
				Catch ex As ArgumentException
					DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
						ex,
						"DRAVOLIOImageViewerSurfaceContractAudit.ContainsLdstr.Argument",
						"MethodContainsStringLiteral")
				Catch ex As InvalidOperationException
					DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
						ex,
						"DRAVOLIOImageViewerSurfaceContractAudit.ContainsLdstr.InvalidOperation",
						"MethodContainsStringLiteral")
				End Try
			Next

			Return False
		End Function

		''' <summary>
		''' Requires the graphite-chrome profile's five keys to be registered materials that pass
		''' the same distribution rules as the default keys. It then passes if at least one region's
		''' key differs from the default. If graphite resolved the very same five keys, every Same
		''' call would be True and the result False.
		''' </summary>
		Private Shared Function CheckProfileSwitchProof(
			ByVal defaultRootKey As String,
			ByVal defaultToolbarKey As String,
			ByVal defaultViewportKey As String,
			ByVal defaultFooterKey As String,
			ByVal defaultOverlayKey As String) As Boolean
			Dim composition As DRAVOLIOComponentSurfaceMaterialComposition =
			DRAVOLIOImageViewerSurfacePolicy.CreateComposition("surface.material-profile.graphite-chrome")

			Dim graphiteRootKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Root)
			Dim graphiteToolbarKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Toolbar)
			Dim graphiteViewportKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Viewport)
			Dim graphiteFooterKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Footer)
			Dim graphiteOverlayKey As String = ResolveMaterialKey(composition, DRAVOLIOComponentSurfaceRegion.Overlay)

			If Not HasOfficialMaterial(graphiteRootKey) OrElse
			   Not HasOfficialMaterial(graphiteToolbarKey) OrElse
			   Not HasOfficialMaterial(graphiteViewportKey) OrElse
			   Not HasOfficialMaterial(graphiteFooterKey) OrElse
			   Not HasOfficialMaterial(graphiteOverlayKey) Then
				Return False
			End If

			If Not HasIndependentMaterialDistribution(
				graphiteRootKey,
				graphiteToolbarKey,
				graphiteViewportKey,
				graphiteFooterKey,
				graphiteOverlayKey) Then
				Return False
			End If

			Return Not Same(defaultRootKey, graphiteRootKey) OrElse
				Not Same(defaultToolbarKey, graphiteToolbarKey) OrElse
				Not Same(defaultViewportKey, graphiteViewportKey) OrElse
				Not Same(defaultFooterKey, graphiteFooterKey) OrElse
				Not Same(defaultOverlayKey, graphiteOverlayKey)
		End Function

		''' <summary>
		''' Only the first five lines reflect resolved keys. The rest are fixed text written
		''' whatever the checks found, so the report's flags, not these lines, show what passed.
		''' </summary>
		Private Shared Function Evidence(
			ByVal rootKey As String,
			ByVal toolbarKey As String,
			ByVal viewportKey As String,
			ByVal footerKey As String,
			ByVal overlayKey As String) As IReadOnlyList(Of String)
			Return New ReadOnlyCollection(Of String)(New List(Of String) From {
				"Root -> " & Normalize(rootKey),
				"Toolbar -> " & Normalize(toolbarKey),
				"Viewport -> " & Normalize(viewportKey),
				"Footer -> " & Normalize(footerKey),
				"Overlay -> " & Normalize(overlayKey),
				"Expected default map -> PlatformDefault / MediaCommandRail / FrostedGlass / MediaFooterChrome / MediaToolbarGlass",
				"PanelShell root material comes from DRAVOLIOImageViewerSurfacePolicy",
				"Toolbar route carries DRAVOLIOComponentSurfaceMaterialComposition",
				"Viewport/Stage route carries DRAVOLIOComponentSurfaceMaterialComposition",
				"Footer route carries DRAVOLIOComponentSurfaceMaterialComposition",
				"Legacy DRAVOLIOMediaToolbarPainter/DRAVOLIOMediaFooterPainter/DRAVOLIOMediaChromePainter/DRAVOLIOMediaSurfacePainter/DRAVOLIOMediaViewportPainter types are absent",
				"DRAVOLIOImageViewer compiled methods contain no MediaShell string literal",
				"Default profile id: surface.material-profile.media-surface",
				"Alternate profile switch proof: surface.material-profile.graphite-chrome"
			})
		End Function

		''' <summary>
		''' Treats Nothing as empty and trims whitespace, so Nothing, empty and blank keys all
		''' normalize to the same empty string.
		''' </summary>
		Private Shared Function Normalize(ByVal value As String) As String
			Return If(value, String.Empty).Trim()
		End Function

		''' <summary>
		''' Ordinal comparison after normalizing, so it is case-sensitive and Same(Nothing, "") is
		''' True.
		''' </summary>
		Private Shared Function Same(ByVal left As String, ByVal right As String) As Boolean
			Return String.Equals(Normalize(left), Normalize(right), StringComparison.Ordinal)
		End Function

	End Class

End Namespace
