' Rebuilds an explicit region layout on demand and again whenever the root host reports a measured
' surface or asks for a size-layout refresh, until Dispose detaches those handlers. Each pass runs
' the caller's build action into a fresh regions builder. It then arranges every usable region
' within its own bounds through one layout engine and merges the resulting control slots into a
' single plan sized to the logical surface. The window controls apply that plan and reconcile it.
' Failures are recorded on the controls under the "LayoutRegions" key. Only ApplyNow rethrows;
' event-driven passes report the exception and return False.
Option Explicit On
Option Strict On

Namespace Application
''' <summary>Keeps explicit Application region layout alive across surface measurement and size-layout refreshes.</summary>
Friend NotInheritable Class DRAVOLIOApplicationControlsRegionLayoutSession

    Private ReadOnly _rootHost As Host.DRAVOLIOSkiaRootHost
    Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
    ''' <summary>
    ''' Invoked again on every pass, so it must be able to describe the regions repeatedly; a null
    ''' action is rejected by the constructor.
    ''' </summary>
    Private ReadOnly _buildAction As System.Action(Of DRAVOLIOApplicationLayoutRegionsBuilder)
    ''' <summary>
    ''' Optional; when Nothing, each pass reads the runtime service's current size profile instead.
    ''' </summary>
    Private ReadOnly _fixedSizeProfile As Layout.DRAVOLIOSizeProfile
    Private ReadOnly _engine As New Layout.DRAVOLIOLayoutEngine()
    Private _disposed As Boolean
    ''' <summary>
    ''' Reentrancy guard: if a pass raises another measurement or refresh event while it is running,
    ''' that event is ignored rather than nested.
    ''' </summary>
    Private _isApplying As Boolean

    Friend Sub New(ByVal rootHost As Host.DRAVOLIOSkiaRootHost,
                   ByVal controls As DRAVOLIOApplicationWindowControls,
                   ByVal buildAction As System.Action(Of DRAVOLIOApplicationLayoutRegionsBuilder),
                   ByVal fixedSizeProfile As Layout.DRAVOLIOSizeProfile)
        If rootHost Is Nothing Then Throw New System.ArgumentNullException(NameOf(rootHost))
        If controls Is Nothing Then Throw New System.ArgumentNullException(NameOf(controls))
        If buildAction Is Nothing Then Throw New System.ArgumentNullException(NameOf(buildAction))
        _rootHost = rootHost
        _controls = controls
        _buildAction = buildAction
        _fixedSizeProfile = fixedSizeProfile
        ' Once subscribed, host events start applying layouts even before ApplyNow is called.
        AddHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        AddHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
    End Sub

    ''' <summary>
    ''' The only caller that passes throwOnError True, so build or apply exceptions reach it wrapped
    ''' in InvalidOperationException. False means the pass was skipped or the diagnostics held
    ''' errors.
    ''' </summary>
    Friend Function ApplyNow() As Boolean
        Return ApplyCore(True, "InitialApply")
    End Function

    ''' <summary>
    ''' Idempotent; only the two host handlers are detached, and later events already queued are
    ''' ignored by the _disposed checks.
    ''' </summary>
    Friend Sub Dispose()
        If _disposed Then Return
        _disposed = True
        RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
    End Sub

    Private Sub RootHost_SurfaceMeasured(ByVal sizePx As SkiaSharp.SKSizeI)
        If _disposed Then Return
        ApplyCore(False, "SurfaceMeasured")
    End Sub

    Private Sub RootHost_SizeLayoutRefreshRequested(ByVal reason As String)
        If _disposed Then Return
        ApplyCore(False, NormalizeRefreshReason(reason))
    End Sub

    ''' <summary>
    ''' Blank reasons fall back to a fixed label so failure records always carry a reason; for
    ''' example "  Resize " becomes "Resize".
    ''' </summary>
    Private Shared Function NormalizeRefreshReason(ByVal reason As String) As String
        If String.IsNullOrWhiteSpace(reason) Then Return "SizeLayoutRefreshRequested"
        Return reason.Trim()
    End Function

    ''' <summary>
    ''' A fixed profile is normalized on every pass. Otherwise the current runtime profile is read,
    ''' so profile changes take effect on the next refresh.
    ''' </summary>
    Private Function ResolveSizeProfile() As Layout.DRAVOLIOSizeProfile
        If _fixedSizeProfile IsNot Nothing Then
            Return Layout.DRAVOLIOSizeProfile.Normalize(_fixedSizeProfile)
        End If
        Return Layout.DRAVOLIORuntimeSizeProfileService.Current
    End Function

    Private Function ApplyCore(ByVal throwOnError As Boolean,
                               ByVal refreshReason As String) As Boolean
        ' These early exits return False without recording a failure.
        If _disposed OrElse _isApplying OrElse _rootHost.IsDisposed Then Return False
        _isApplying = True
        Try
            _rootHost.EnsureThemeContextForComposition()

            Dim surfaceViewportPx = _rootHost.GetSurfaceViewportPx(0F)
            Dim surfaceLogical = _rootHost.PxToLogical(surfaceViewportPx)
            ' A surface of 1 logical unit or less in either dimension counts as not yet measured,
            ' and the pass waits for a later SurfaceMeasured event.
            If surfaceLogical.IsEmpty OrElse surfaceLogical.Width <= 1F OrElse surfaceLogical.Height <= 1F Then Return False

            Dim regions = New DRAVOLIOApplicationLayoutRegionsBuilder()
            ' The build action runs inside the admission bracket. Finally closes the bracket even
            ' if the action throws, and that exception then reaches the Catch below.
            _controls.BeginRetainedLayoutBuildAdmissionInternal()
            Try
                _buildAction(regions)
            Finally
                _controls.EndRetainedLayoutBuildAdmissionInternal()
            End Try
            Dim controlsInPlan As New System.Collections.Generic.List(Of Controls.DRAVOLIOControlBase)()
            ' Gathered from the builder before arranging. This list, not the merged slots, is what
            ' reconciliation receives, so controls from skipped regions are still reconciled.
            regions.CollectControls(controlsInPlan)

            Dim diagnostics As New Layout.DRAVOLIOSizeLayoutDiagnosticBag()
            Dim themeContext = _rootHost.ThemeHostCore.TryGetContext()
            Dim sizeProfile = ResolveSizeProfile()
            Dim integration = Layout.DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, sizeProfile, _rootHost.GetDpi(), Nothing)
            Dim slots As New System.Collections.Generic.Dictionary(Of Controls.DRAVOLIOControlBase, Layout.DRAVOLIOLayoutSlot)()

            For Each region As DRAVOLIOApplicationLayoutRegionEntry In regions.Entries
                ' Null, empty or non-positive regions are skipped without a diagnostic.
                If region Is Nothing OrElse region.BoundsLogical.IsEmpty OrElse region.BoundsLogical.Width <= 0F OrElse region.BoundsLogical.Height <= 0F Then Continue For

                Dim context = New Layout.DRAVOLIOLayoutContext(region.BoundsLogical, integration, diagnostics)
                Dim regionPlan = _engine.Arrange(region.BuildNode(sizeProfile), context)
                ' A region whose plan is missing contributes no slots. Any error the helper adds
                ' stops the whole pass at the HasErrors check below.
                If DRAVOLIOApplicationWindowControls.ShouldBlockMissingApplicationRegionLayoutPlan(regionPlan, diagnostics, "DRAVOLIOLayout.RegionPlanMissing", "An explicit Application layout region did not produce a DRAVOLIOLayout plan.") Then Continue For

                For Each item In regionPlan.Slots
                    If item.Key Is Nothing OrElse item.Value Is Nothing Then Continue For
                    ' The first region to claim a control keeps it. A later claim adds an error,
                    ' and that error makes the pass fail before anything is applied.
                    If slots.ContainsKey(item.Key) Then
                        diagnostics.AddError("DRAVOLIOLayout.RegionDuplicateControl",
                                             "The same control was assigned to more than one explicit layout region.",
                                             "Type=" & item.Key.GetType().Name)
                        Continue For
                    End If
                    slots(item.Key) = item.Value
                Next
            Next

            If diagnostics.HasErrors Then
                _controls.RecordLayoutRefreshDiagnosticsFailureInternal("LayoutRegions", refreshReason, "ArrangeRegions", diagnostics)
                Return False
            End If

            ' The plan is sized to the whole logical surface, not to the union of the regions.
            Dim plan = New Layout.DRAVOLIOLayoutPlan(New SkiaSharp.SKSize(surfaceLogical.Width, surfaceLogical.Height), slots)
            Dim applied = _controls.TryApplySizeLayoutPlanInternal(plan, diagnostics, Nothing)
            ' Checked again so that errors raised while applying are recorded under the
            ' "ApplyRegions" stage rather than "ArrangeRegions".
            If diagnostics.HasErrors Then
                _controls.RecordLayoutRefreshDiagnosticsFailureInternal("LayoutRegions", refreshReason, "ApplyRegions", diagnostics)
                Return False
            End If

            Dim reconciled = _controls.ReconcileLayoutHostedControlsInternal(controlsInPlan)
            ' Repaints only when applying or reconciling reported a change; a successful pass then
            ' clears any earlier LayoutRegions failure.
            If applied OrElse reconciled Then _rootHost.RequestInvalidate()
            _controls.ClearLayoutRefreshFailureInternal("LayoutRegions")
            Return True

        Catch ex As System.Exception
            _controls.RecordLayoutRefreshExceptionFailureInternal("LayoutRegions", refreshReason, "BuildOrApply", ex)
            If throwOnError Then
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Controls.LayoutRegions failed while building or applying the official DRAVOLIOLayout region plan.", ex)
            End If

            ' Event-driven passes report the exception and return False, so a failed refresh does
            ' not propagate out of the host's event.
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                             "Application.Controls.LayoutRegions.ResizeApply",
                                                             Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                             "ApplyCore",
                                                             "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationControlsRegionLayoutSession.vb",
                                                             152)
            Return False
        Finally
            ' Reset in Finally so every exit, including the early Return False paths, lets later
            ' events run a pass again.
            _isApplying = False
        End Try
    End Function

End Class
End Namespace
