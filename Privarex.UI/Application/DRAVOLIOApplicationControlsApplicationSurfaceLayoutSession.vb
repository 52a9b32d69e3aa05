' Builds and maintains the application window's surface layout. A caller-supplied build action
' fills a fresh layout builder on each pass. The builder yields a model of region entries and
' background entries. Each region is arranged either by the workspace scroll state or by the
' layout engine, and the resulting slots are merged into one plan that is applied to the window
' controls. The session subscribes to root host events when it is constructed: measurement and
' size-refresh requests re-run the apply, while the render events paint the application
' background, the per-region card backgrounds and the scroll overlay. The background entries
' stored after a successful arrangement are compared with the next set, so a repaint is requested
' only when something differs.
Imports System.Windows.Forms

Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Application


    ''' <summary>
    ''' Handed to every layout builder so it can pick styles for command and region backgrounds.
    ''' Both properties resolve to the default card style and the constructor sets up no state, so
    ''' one shared instance per session is enough.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceBackgroundRegistry

        Public Sub New()
            ' Application background registry does not keep per-background caches.
        End Sub

        Friend ReadOnly Property CommandBackgroundVisualStyle As DRAVOLIOCardVisualStyle
            Get
                Return DRAVOLIOCardVisualStyle.Default
            End Get
        End Property

        Friend ReadOnly Property RegionBackgroundVisualStyle As DRAVOLIOCardVisualStyle
            Get
                Return DRAVOLIOCardVisualStyle.Default
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Immutable description of one background rectangle in logical units, with its card style and
    ''' material key. The session compares these field by field to decide whether backgrounds
    ''' changed, and paints them before the controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceBackgroundEntry
        Friend ReadOnly Property BoundsLogical As SkiaSharp.SKRect
        Friend ReadOnly Property VisualStyle As DRAVOLIOCardVisualStyle
        Friend ReadOnly Property SurfaceMaterialKey As String

        Friend Sub New(boundsLogical As SkiaSharp.SKRect, visualStyle As DRAVOLIOCardVisualStyle, Optional surfaceMaterialKey As String = Nothing)
            Me.BoundsLogical = boundsLogical
            Me.VisualStyle = visualStyle
            ' The key is normalized once here, so the session's case-insensitive comparison and
            ' the painter both see the stored form.
            Me.SurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(surfaceMaterialKey)
        End Sub
    End Class

    ''' <summary>
    ''' Result of one build pass: the regions to arrange and the backgrounds to paint behind them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceLayoutModel
        Private ReadOnly _regionEntries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
        Private ReadOnly _backgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)

        Friend Sub New(
            regionEntries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry),
            backgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry))

            ' Null lists become empty arrays, so callers can enumerate both properties without
            ' null checks.
            _regionEntries = If(regionEntries, Array.Empty(Of DRAVOLIOApplicationLayoutRegionEntry)())
            _backgroundEntries = If(backgroundEntries, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
        End Sub

        Friend ReadOnly Property RegionEntries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
            Get
                Return _regionEntries
            End Get
        End Property

        Friend ReadOnly Property BackgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)
            Get
                Return _backgroundEntries
            End Get
        End Property

        ''' <summary>
        ''' ApplyCore uses this to gather every control the model places, then passes that list to
        ''' the host-control reconciliation. A null target is ignored, and null regions are skipped.
        ''' </summary>
        Friend Sub CollectControls(target As IList(Of Controls.DRAVOLIOControlBase))
            If target Is Nothing Then Return

            For Each regionEntry As DRAVOLIOApplicationLayoutRegionEntry In _regionEntries
                If regionEntry Is Nothing Then Continue For
                regionEntry.CollectControls(target)
            Next
        End Sub

    End Class


    ''' <summary>
    ''' Owns one application-surface layout for a root host, from construction until Dispose. All
    ''' layout work goes through ApplyCore, whether triggered by the first apply, a measurement, a
    ''' size-refresh request or a workspace scroll.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
        Private ReadOnly _buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder)
        Private ReadOnly _fixedSizeProfile As DRAVOLIOSizeProfile
        ''' <summary>
        ''' A single engine instance is reused for every region on every apply.
        ''' </summary>
        Private ReadOnly _engine As New DRAVOLIOLayoutEngine()
        Private ReadOnly _backgrounds As New DRAVOLIOApplicationSurfaceBackgroundRegistry()
        ''' <summary>
        ''' Paints the whole surface before any region backgrounds are drawn.
        ''' </summary>
        Private ReadOnly _applicationBackground As New DRAVOLIOBackground()
        Private ReadOnly _backgroundPainter As New DRAVOLIOCardSurfacePainter()
        Private ReadOnly _workspaceScroll As DRAVOLIOApplicationWorkspaceScrollState

        ''' <summary>
        ''' Backgrounds from the last arrangement that passed diagnostics. The render handler reads
        ''' this list. It starts empty, so frames drawn before the first apply show only the
        ''' application background.
        ''' </summary>
        Private _currentBackgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry) = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()

        Private _disposed As Boolean
        ''' <summary>
        ''' Guards against re-entrant applies: a measurement or scroll callback raised while
        ''' ApplyCore is running returns False instead of nesting a second build.
        ''' </summary>
        Private _isApplying As Boolean

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, controls As DRAVOLIOApplicationWindowControls, buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder), fixedSizeProfile As DRAVOLIOSizeProfile)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))
            If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

            _rootHost = rootHost
            _controls = controls
            _buildAction = buildAction
            ' May be Nothing, in which case ResolveSizeProfile falls back to the runtime profile
            ' on each apply.
            _fixedSizeProfile = fixedSizeProfile
            ' The scroll state calls back here to re-run the full layout. Because throwOnError is
            ' False, failures during scrolling are recorded and swallowed rather than thrown.
            _workspaceScroll = New DRAVOLIOApplicationWorkspaceScrollState(
                _rootHost,
                Sub()
                    ApplyCore(throwOnError:=False, refreshReason:="WorkspaceScroll")
                End Sub)

            ' Registers the pointer handlers with Me as owner. Dispose clears the router with the
            ' same owner.
            _rootHost.AttachApplicationScrollPointerRouter(
                Me,
                New Func(Of Integer, Integer, MouseButtons, Boolean)(AddressOf ApplicationScroll_PointerDown),
                New Func(Of Integer, Integer, Boolean)(AddressOf ApplicationScroll_PointerMove),
                New Func(Of Integer, Integer, MouseButtons, Boolean)(AddressOf ApplicationScroll_PointerUp),
                New Func(Of Integer, Integer, Integer, Boolean)(AddressOf ApplicationScroll_PointerWheel),
                New Func(Of Boolean)(AddressOf ApplicationScroll_PointerLeave),
                New Func(Of Boolean)(AddressOf ApplicationScroll_PointerCancel),
                New Func(Of Integer, Integer, Boolean)(AddressOf ApplicationScroll_WantsPointer),
                New Func(Of Boolean)(AddressOf ApplicationScroll_HasCapture))
            ' Dispose removes exactly these four handlers.
            AddHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
            AddHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
            AddHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
            AddHandler _rootHost.RenderAfterControls, AddressOf RootHost_RenderAfterControls
        End Sub

        ''' <summary>
        ''' The initial apply is the only path that throws: failures surface as an
        ''' InvalidOperationException wrapping the cause. It still returns False when the apply is
        ''' skipped or the diagnostics report errors.
        ''' </summary>
        Friend Function ApplyNow() As Boolean
            Return ApplyCore(throwOnError:=True, refreshReason:="InitialApply")
        End Function

        Friend Sub Dispose()
            If _disposed Then Return

            ' Must be read before the entries are cleared below; otherwise it would always be
            ' False.
            Dim hadApplicationBackgroundWork As Boolean =
                ShouldInvalidateAfterApplicationSurfaceDispose(_currentBackgroundEntries)

            ' Set first so that any handler or pointer callback reaching this instance afterwards
            ' returns early.
            _disposed = True
            RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
            RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
            RemoveHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
            RemoveHandler _rootHost.RenderAfterControls, AddressOf RootHost_RenderAfterControls
            _rootHost.ClearApplicationScrollPointerRouter(Me)

            _currentBackgroundEntries = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()

            ' Repaints only if backgrounds were being drawn, so the host redraws without them. A
            ' host that is already disposed is left alone.
            If hadApplicationBackgroundWork AndAlso Not _rootHost.IsDisposed Then
                _rootHost.RequestInvalidate()
            End If

            ' Each owned resource is disposed in its own Try, so one failure does not stop the
            ' others from being released.
            Try
                _workspaceScroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                _backgroundPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                _applicationBackground.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Null or empty lists mean nothing was painted, so no invalidation is needed.
        ''' </summary>
        Friend Shared Function ShouldInvalidateAfterApplicationSurfaceDispose(entries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
            Return entries IsNot Nothing AndAlso entries.Count > 0
        End Function

        Private Sub RootHost_SurfaceMeasured(sizePx As SkiaSharp.SKSizeI)
            If _disposed Then Return
            ApplyCore(throwOnError:=False, refreshReason:="SurfaceMeasured")
        End Sub

        Private Sub RootHost_SizeLayoutRefreshRequested(reason As String)
            If _disposed Then Return
            ApplyCore(throwOnError:=False, refreshReason:=NormalizeRefreshReason(reason))
        End Sub

        Private Shared Function NormalizeRefreshReason(reason As String) As String
            ' Example: " Dpi " becomes "Dpi", while Nothing or an all-space string becomes
            ' "SizeLayoutRefreshRequested".
            Return If(String.IsNullOrWhiteSpace(reason), "SizeLayoutRefreshRequested", reason.Trim())
        End Function

        Private Function ResolveSizeProfile() As DRAVOLIOSizeProfile
            ' A fixed profile is normalized on every call. Without one, the current runtime
            ' profile is read each time, so runtime changes take effect on the next apply.
            Return If(_fixedSizeProfile IsNot Nothing, DRAVOLIOSizeProfile.Normalize(_fixedSizeProfile), DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' Always stores the new list, even when it is equal to the old one, and reports whether
        ''' the content differed. Nothing becomes an empty array first.
        ''' </summary>
        Private Function ReplaceBackgroundEntries(entries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
            Dim normalized As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry) =
                If(entries, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
            Dim changed As Boolean = Not AreSameBackgroundEntries(_currentBackgroundEntries, normalized)
            _currentBackgroundEntries = normalized
            Return changed
        End Function

        Private Shared Function AreSameBackgroundEntries(left As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry), right As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
            ' The same reference, including both being Nothing, counts as equal without a scan.
            If Object.ReferenceEquals(left, right) Then Return True

            left = If(left, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
            right = If(right, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
            If left.Count <> right.Count Then Return False

            ' The comparison is order-sensitive: the same entries in a different order count as a
            ' change and trigger a repaint.
            For index As Integer = 0 To left.Count - 1
                Dim l As DRAVOLIOApplicationSurfaceBackgroundEntry = left(index)
                Dim r As DRAVOLIOApplicationSurfaceBackgroundEntry = right(index)
                If l Is Nothing AndAlso r Is Nothing Then Continue For
                If l Is Nothing OrElse r Is Nothing Then Return False
                If l.VisualStyle <> r.VisualStyle Then Return False
                ' Material keys are compared ignoring case, so "Glass" and "glass" are treated as
                ' the same background.
                If Not String.Equals(l.SurfaceMaterialKey, r.SurfaceMaterialKey, System.StringComparison.OrdinalIgnoreCase) Then Return False
                If Not IsSameRect(l.BoundsLogical, r.BoundsLogical) Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Each edge may drift by up to 0.01 logical units. For example, a Left of 10.000 versus
        ''' 10.008 is the same rectangle, but 10.000 versus 10.02 is not, which avoids repaints from
        ''' tiny float differences between layout passes.
        ''' </summary>
        Private Shared Function IsSameRect(left As SkiaSharp.SKRect, right As SkiaSharp.SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        Private Sub RootHost_RenderBeforeControls(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As DRAVOLIOThemeContext)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            Try
                ' The material key is re-read from the host on every frame, so a material change
                ' shows up without a new layout pass.
                _applicationBackground.SurfaceMaterial = _rootHost.ApplicationSurfaceMaterialKeyCore
                _applicationBackground.Render(canvas, ctx, info.Width, info.Height)
            Catch ex As Exception
                ' A failure here is swallowed so that region backgrounds and controls still draw.
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "Application.Controls.LayoutApplicationSurface.ApplicationBackgroundRender")
            End Try

            ' Read once, so the loop works on a single list even if an apply replaces the field.
            Dim entries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry) = _currentBackgroundEntries
            If entries Is Nothing OrElse entries.Count = 0 Then Return

            Try
                Dim dpi As Single = _rootHost.GetDpi()
                ' DPI falls back from the host to the theme context, and then to 1.0. For example,
                ' if the host reports NaN and the context reports 0, then 1.0 is used.
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = ctx.Dpi
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

                For Each entry As DRAVOLIOApplicationSurfaceBackgroundEntry In entries
                    If entry Is Nothing Then Continue For
                    ' Entries 1 logical unit or smaller in either dimension are skipped. The check
                    ' is repeated after conversion, because the pixel size can differ from the
                    ' logical size.
                    If entry.BoundsLogical.IsEmpty OrElse entry.BoundsLogical.Width <= 1.0F OrElse entry.BoundsLogical.Height <= 1.0F Then Continue For

                    Dim bounds As SkiaSharp.SKRect = _rootHost.LogicalToPx(entry.BoundsLogical)
                    If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Continue For

                    _backgroundPainter.Draw(canvas, ctx, bounds, dpi, entry.VisualStyle, entry.SurfaceMaterialKey)
                Next
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "Application.Controls.LayoutApplicationSurface.ApplicationSurfaceBackgroundRender")
            End Try
        End Sub

        Private Sub RootHost_RenderAfterControls(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            ' Drawn after the controls, so the scroll overlay sits on top of them.
            _workspaceScroll.Render(canvas, ctx)
        End Sub

        ''' <summary>
        ''' Every pointer handler returns False after disposal, telling the host the event was not
        ''' consumed.
        ''' </summary>
        Private Function ApplicationScroll_PointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerDown(xPx, yPx, button)
        End Function

        Private Function ApplicationScroll_PointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerMove(xPx, yPx)
        End Function

        Private Function ApplicationScroll_PointerUp(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerUp(xPx, yPx, button)
        End Function

        Private Function ApplicationScroll_PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerWheel(xPx, yPx, delta)
        End Function

        ''' <summary>
        ''' Leave and cancel both map to the same scroll-state reset.
        ''' </summary>
        Private Function ApplicationScroll_PointerLeave() As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerLeaveOrCancel()
        End Function

        Private Function ApplicationScroll_PointerCancel() As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.PointerLeaveOrCancel()
        End Function

        Private Function ApplicationScroll_WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            If _disposed Then Return False
            Return _workspaceScroll.WantsPointer(xPx, yPx)
        End Function

        Private Function ApplicationScroll_HasCapture() As Boolean
            Return Not _disposed AndAlso _workspaceScroll.HasPointerCapture
        End Function

        Private Function ApplyCore(throwOnError As Boolean, refreshReason As String) As Boolean
            ' Returns False without recording anything when disposed, already applying, or when
            ' the host is gone.
            If _disposed OrElse _isApplying OrElse _rootHost.IsDisposed Then Return False
            _isApplying = True

            Try
                ' Must run before TryGetContext below, so the integration context is built from a
                ' theme context.
                _rootHost.EnsureThemeContextForComposition()

                Dim measuredViewportPx As SkiaSharp.SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
                Dim viewportLogical As SkiaSharp.SKRect = _rootHost.PxToLogical(measuredViewportPx)
                ' A viewport 1 logical unit or smaller, as before the first real measurement,
                ' abandons the pass quietly.
                If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then Return False

                ' One bag collects diagnostics from both the arrangement and the apply steps. An
                ' error from either step aborts the pass.
                Dim diagnostics As New DRAVOLIOSizeLayoutDiagnosticBag()
                Dim ctx As DRAVOLIOThemeContext = _rootHost.ThemeHostCore.TryGetContext()
                Dim sizeProfile As DRAVOLIOSizeProfile = ResolveSizeProfile()
                Dim integration As DRAVOLIOSizeLayoutIntegrationContext =
                    DRAVOLIOSizeLayoutIntegrationGateway.Create(ctx, sizeProfile, _rootHost.GetDpi(), Nothing)

                ' A new builder each pass means the model holds only what the build action adds
                ' this time.
                Dim surfaceLayoutBuilder As New DRAVOLIOApplicationSurfaceLayoutBuilder(_backgrounds)
                ' The admission bracket wraps the build action, and the Finally closes it even if
                ' the action throws.
                _controls.BeginRetainedLayoutBuildAdmissionInternal()
                Try
                    _buildAction(surfaceLayoutBuilder)
                Finally
                    _controls.EndRetainedLayoutBuildAdmissionInternal()
                End Try

                Dim layoutModel As DRAVOLIOApplicationSurfaceLayoutModel = surfaceLayoutBuilder.BuildLayoutModel(viewportLogical, sizeProfile)
                Dim backgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry) = layoutModel.BackgroundEntries
                Dim arrangedControls As New List(Of Controls.DRAVOLIOControlBase)()
                layoutModel.CollectControls(arrangedControls)

                ' Slots and nested bounds accumulate across all regions into one combined plan.
                Dim mergedSlots As New Dictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
                Dim nestedBounds As New Dictionary(Of Controls.DRAVOLIOControlBase, SkiaSharp.SKRect)()
                Dim scrollableInvalidated As Boolean = False
                For Each regionEntry As DRAVOLIOApplicationLayoutRegionEntry In layoutModel.RegionEntries
                    If regionEntry Is Nothing Then Continue For
                    ' Regions with zero or negative size are skipped. This threshold is looser
                    ' than the 1-unit limit used for painting backgrounds.
                    If regionEntry.BoundsLogical.IsEmpty OrElse regionEntry.BoundsLogical.Width <= 0.0F OrElse regionEntry.BoundsLogical.Height <= 0.0F Then Continue For

                    ' A region that the scroll state arranges itself, with its slots and bounds
                    ' going into the shared dictionaries, skips the engine path.
                    If _workspaceScroll.ArrangeScrollableRegion(
                        regionEntry,
                        sizeProfile,
                        integration,
                        diagnostics,
                        _engine,
                        mergedSlots,
                        nestedBounds,
                        scrollableInvalidated) Then
                        Continue For
                    End If

                    Dim regionContext As New DRAVOLIOLayoutContext(regionEntry.BoundsLogical, integration, diagnostics)
                    ' Each region is arranged independently within its own logical bounds.
                    Dim regionPlan As DRAVOLIOLayoutPlan = _engine.Arrange(regionEntry.BuildNode(sizeProfile), regionContext)
                    ' When the helper says the plan must be blocked, none of its slots are merged.
                    If Not DRAVOLIOApplicationWindowControls.ShouldBlockMissingApplicationRegionLayoutPlan(
                        regionPlan,
                        diagnostics,
                        "DRAVOLIOLayout.ApplicationSurfaceRegionPlanMissing",
                        "A semantic application-surface region did not produce a DRAVOLIOLayout plan.") Then
                        For Each slot As KeyValuePair(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot) In regionPlan.Slots
                            If slot.Key Is Nothing OrElse slot.Value Is Nothing Then Continue For
                            ' The first region to claim a control keeps it. A later claim is
                            ' logged as an error, which makes the whole pass fail at the HasErrors
                            ' check below.
                            If mergedSlots.ContainsKey(slot.Key) Then
                                diagnostics.AddError(
                                    "DRAVOLIOLayout.ApplicationSurfaceDuplicateControl",
                                    "The same control was assigned to more than one semantic application-surface region.",
                                    "Type=" & slot.Key.GetType().Name)
                                Continue For
                            End If

                            mergedSlots(slot.Key) = slot.Value
                        Next
                    End If
                Next

                ' Nothing has been applied yet, so the controls and the stored backgrounds keep
                ' their previous state.
                If diagnostics.HasErrors Then
                    _controls.RecordLayoutRefreshDiagnosticsFailureInternal(
                        "LayoutApplicationSurface",
                        refreshReason,
                        "ArrangeApplicationSurface",
                        diagnostics)
                    Return False
                End If

                ' Backgrounds are stored before the controls are applied, so they stay replaced
                ' even if the apply step then reports errors.
                Dim backgroundChanged As Boolean = ReplaceBackgroundEntries(backgroundEntries)
                ' The combined plan spans the full logical viewport.
                Dim combinedPlan As New DRAVOLIOLayoutPlan(
                    New SkiaSharp.SKSize(viewportLogical.Width, viewportLogical.Height),
                    mergedSlots)

                ' The nested bounds gathered from scrollable regions are passed alongside the
                ' plan.
                Dim applied As Boolean = _controls.TryApplySizeLayoutPlanInternal(combinedPlan, diagnostics, nestedBounds)
                If diagnostics.HasErrors Then
                    _controls.RecordLayoutRefreshDiagnosticsFailureInternal(
                        "LayoutApplicationSurface",
                        refreshReason,
                        "ApplyApplicationSurface",
                        diagnostics)
                    Return False
                End If

                ' Brings the host's set of controls in line with the controls this model placed.
                Dim hostedControlsChanged As Boolean = _controls.ReconcileLayoutHostedControlsInternal(arrangedControls)

                ' A single invalidation covers any combination of changed slots, backgrounds,
                ' hosted controls or scroll state.
                If applied OrElse backgroundChanged OrElse hostedControlsChanged OrElse scrollableInvalidated Then
                    _rootHost.RequestInvalidate()
                End If

                ' Clears any earlier recorded failure now that a pass has completed.
                _controls.ClearLayoutRefreshFailureInternal("LayoutApplicationSurface")

                Return True
            Catch ex As Exception
                _controls.RecordLayoutRefreshExceptionFailureInternal(
                    "LayoutApplicationSurface",
                    refreshReason,
                    "BuildOrApply",
                    ex)

                If throwOnError Then
                    Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Controls.LayoutApplicationSurface failed while building or applying the official DRAVOLIOLayout application-surface plan.", ex)
                End If

                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutApplicationSurface.ResizeApply", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            Finally
                ' Reset in Finally, so early Return False paths and exceptions never leave the
                ' session locked out of future applies.
                _isApplying = False
            End Try
        End Function

    End Class
End Namespace
