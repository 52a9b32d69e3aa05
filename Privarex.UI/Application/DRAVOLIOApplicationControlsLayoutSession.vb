' Keeps a window's retained controls laid out against the root host's drawing surface. The
' constructor subscribes to two host events, and both those events and ApplyNow run ApplyCore.
' ApplyCore rebuilds the page through the caller's build action, arranges it with the layout
' engine and applies the resulting plan to the controls. Each pass makes a fresh page builder,
' diagnostics bag and layout context, so only the engine, the controls object and the two flags
' carry over between passes. ApplyNow throws on failure, while event-driven passes record the
' failure and swallow it. Dispose detaches the handlers, and after that every entry point returns
' early.
Option Strict On
Option Explicit On

Namespace Application
    Friend NotInheritable Class DRAVOLIOApplicationControlsLayoutSession

        Private ReadOnly _rootHost As Privarex.UI.Host.DRAVOLIOSkiaRootHost
        Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
        Private ReadOnly _buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)
        ''' <summary>
        ''' May be Nothing, in which case each pass uses the runtime size profile that is current at
        ''' that moment.
        ''' </summary>
        Private ReadOnly _fixedSizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile
        Private ReadOnly _engine As New Privarex.UI.Layout.DRAVOLIOLayoutEngine()
        Private _disposed As Boolean
        ''' <summary>
        ''' Reentrancy guard: if a host event fires while ApplyCore is still running, the nested
        ''' call returns False instead of starting a second pass on top of a half-applied one.
        ''' </summary>
        Private _isApplying As Boolean

        Friend Sub New(
        ByVal rootHost As Privarex.UI.Host.DRAVOLIOSkiaRootHost,
        ByVal controls As DRAVOLIOApplicationWindowControls,
        ByVal buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
        ByVal fixedSizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile)

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If controls Is Nothing Then
                Throw New ArgumentNullException(NameOf(controls))
            End If

            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If

            _rootHost = rootHost
            _controls = controls
            _buildAction = buildAction
            ' fixedSizeProfile is deliberately not null-checked, because Nothing means follow the
            ' runtime profile.
            _fixedSizeProfile = fixedSizeProfile

            ' The handlers are attached here, so a measure or refresh event can trigger a pass
            ' before ApplyNow is ever called.
            AddHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
            AddHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
        End Sub

        ''' <summary>
        ''' Used for the first layout. Any exception comes back wrapped in an
        ''' InvalidOperationException. A skipped pass (disposed, reentrant, or viewport too small)
        ''' and a pass with diagnostic errors still return False without throwing.
        ''' </summary>
        Friend Function ApplyNow() As Boolean
            Return ApplyCore(throwOnError:=True, refreshReason:="InitialApply")
        End Function

        ''' <summary>
        ''' Idempotent. It only detaches the two handlers and leaves the host and the controls to
        ''' their owners.
        ''' </summary>
        Friend Sub Dispose()
            If _disposed Then
                Return
            End If

            _disposed = True
            RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
            RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
        End Sub

        Private Sub RootHost_SurfaceMeasured(ByVal sizePx As SkiaSharp.SKSizeI)
            If _disposed Then
                Return
            End If

            ' sizePx is not used, because ApplyCore reads the viewport from the host itself.
            ApplyCore(throwOnError:=False, refreshReason:="SurfaceMeasured")
        End Sub

        Private Sub RootHost_SizeLayoutRefreshRequested(ByVal reason As String)
            If _disposed Then
                Return
            End If

            ApplyCore(throwOnError:=False, refreshReason:=NormalizeRefreshReason(reason))
        End Sub

        ''' <summary>
        ''' The reason only labels recorded failures. For example, "  Resize " becomes "Resize", and
        ''' Nothing or whitespace becomes the event name.
        ''' </summary>
        Private Shared Function NormalizeRefreshReason(ByVal reason As String) As String
            If String.IsNullOrWhiteSpace(reason) Then
                Return "SizeLayoutRefreshRequested"
            End If

            Return reason.Trim()
        End Function

        ''' <summary>
        ''' A fixed profile is normalized on every pass. Otherwise the runtime profile is read
        ''' fresh, so a profile change shows up on the next pass.
        ''' </summary>
        Private Function ResolveSizeProfile() As Privarex.UI.Layout.DRAVOLIOSizeProfile
            If _fixedSizeProfile IsNot Nothing Then
                Return Privarex.UI.Layout.DRAVOLIOSizeProfile.Normalize(_fixedSizeProfile)
            End If

            Return Privarex.UI.Layout.DRAVOLIORuntimeSizeProfileService.Current
        End Function

        Private Function ApplyCore(
        ByVal throwOnError As Boolean,
        ByVal refreshReason As String) As Boolean

            ' These early returns give False even when throwOnError is True, and they record no
            ' failure.
            If _disposed OrElse _isApplying OrElse _rootHost.IsDisposed Then
                Return False
            End If

            _isApplying = True

            Try
                _rootHost.EnsureThemeContextForComposition()

                Dim viewportPx As SkiaSharp.SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
                Dim viewportLogical As SkiaSharp.SKRect = _rootHost.PxToLogical(viewportPx)

                ' A logical viewport of 1 or less in either dimension is treated as not measured
                ' yet. For example, a width of 0.8 skips the pass, and the next SurfaceMeasured
                ' event retries it. Because this return is inside the Try, the Finally still
                ' clears _isApplying.
                If viewportLogical.IsEmpty OrElse
                   viewportLogical.Width <= 1.0F OrElse
                   viewportLogical.Height <= 1.0F Then
                    Return False
                End If

                Dim pageBuilder As New DRAVOLIOApplicationLayoutPageBuilder()

                ' Brackets the build action so the controls object knows it is being populated by
                ' a layout build. The Finally closes the bracket even when the build action
                ' throws.
                _controls.BeginRetainedLayoutBuildAdmissionInternal()

                Try
                    _buildAction.Invoke(pageBuilder)
                Finally
                    _controls.EndRetainedLayoutBuildAdmissionInternal()
                End Try

                Dim hostedControls As New List(Of Privarex.UI.Controls.DRAVOLIOControlBase)()
                ' The hosted-control list is gathered from the same builder that produces the
                ' node, so reconciliation sees exactly the controls that were arranged.
                pageBuilder.CollectControls(hostedControls)

                Dim diagnostics As New Privarex.UI.Layout.DRAVOLIOSizeLayoutDiagnosticBag()
                Dim themeContext As Privarex.UI.Theming.DRAVOLIOThemeContext = _rootHost.ThemeHostCore.TryGetContext()

                ' The same profile goes into both the integration context and BuildNode, so the
                ' builder's spacing scale matches the engine's.
                Dim sizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile = ResolveSizeProfile()
                Dim integrationContext As Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationContext =
                    Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationGateway.Create(
                        themeContext,
                        sizeProfile,
                        _rootHost.GetDpi(),
                        Nothing)

                Dim layoutContext As New Privarex.UI.Layout.DRAVOLIOLayoutContext(
                    viewportLogical,
                    integrationContext,
                    diagnostics)

                Dim plan As Privarex.UI.Layout.DRAVOLIOLayoutPlan =
                    _engine.Arrange(
                        pageBuilder.BuildNode(sizeProfile),
                        layoutContext)

                ' Arrange errors stop the pass before anything touches the controls and are
                ' recorded under the "Arrange" stage.
                If diagnostics.HasErrors Then
                    _controls.RecordLayoutRefreshDiagnosticsFailureInternal(
                        "LayoutPage",
                        refreshReason,
                        "Arrange",
                        diagnostics)
                    Return False
                End If

                Dim layoutChanged As Boolean =
                    _controls.TryApplySizeLayoutPlanInternal(plan, diagnostics, Nothing)

                ' The bag is checked again because TryApplySizeLayoutPlanInternal writes its own
                ' errors into the same diagnostics bag.
                If diagnostics.HasErrors Then
                    _controls.RecordLayoutRefreshDiagnosticsFailureInternal(
                        "LayoutPage",
                        refreshReason,
                        "Apply",
                        diagnostics)
                    Return False
                End If

                Dim viewportChanged As Boolean =
                    _controls.ReconcileLayoutHostedControlsInternal(hostedControls)

                ' The host is only invalidated when the plan or the hosted-control set actually
                ' changed, which avoids a repaint loop on identical resizes.
                If layoutChanged OrElse viewportChanged Then
                    _rootHost.RequestInvalidate()
                End If

                ' A successful pass clears any earlier failure recorded under the "LayoutPage"
                ' key.
                _controls.ClearLayoutRefreshFailureInternal("LayoutPage")
                Return True

            Catch ex As Exception
                _controls.RecordLayoutRefreshExceptionFailureInternal(
                    "LayoutPage",
                    refreshReason,
                    "BuildOrApply",
                    ex)

                ' Only ApplyNow passes True, so callers of the initial apply see the error. Host
                ' events fall through to the silencer.
                If throwOnError Then
                    Throw New InvalidOperationException(
                        "DRAVOLIOApplicationWindow.Controls.LayoutPage failed while building or applying the official DRAVOLIOLayout plan.",
                        ex)
                End If

                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "Application.Controls.LayoutPage.ResizeApply",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ApplyCore")
                Return False

            Finally
                ' Runs on every exit from the Try, including the early returns, so a failed or
                ' skipped pass never leaves later passes blocked.
                _isApplying = False
            End Try
        End Function

    End Class
End Namespace
