' Builds a render driver for an SKGLControl and gives it five callbacks of this class, which add
' the host's per-frame work around it. RenderContentCore draws the controls, then scroll
' indicators, then an optional after-controls stage. RenderAfterCore draws an optional
' before-overlay stage, the float runtime, then an optional after-overlay stage. Each stage runs
' inside canvas state isolation under a "Render.Coordinator." label, and most stages are timed
' through frame diagnostics. A surface material scope may wrap each whole paint; failures to open
' or close it are reported and the frame goes on.
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaHostRenderCoordinator

        Private ReadOnly _driver As DRAVOLIOSkiaHostRenderDriver
        Private ReadOnly _services As DRAVOLIOSkiaHostServices
        Private ReadOnly _composition As DRAVOLIOSkiaHostCompositionCoordinator
        Private ReadOnly _floatRuntime As DRAVOLIOSkiaHostFloatRuntimeCoordinator
        ''' <summary>
        ''' Returns SKRect.Empty when the caller passes no viewport source.
        ''' </summary>
        Private ReadOnly _getViewportPx As Func(Of SKRect)
        Private ReadOnly _syncInputBeforeRender As Action
        Private ReadOnly _surfaceMeasured As Action(Of SKSizeI)
        ''' <summary>
        ''' The four optional stage hooks: when one is Nothing, its stage is skipped and no timing
        ''' is recorded for it.
        ''' </summary>
        Private ReadOnly _beforeControls As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _afterControls As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _beforeOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage
        Private ReadOnly _afterOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage
        ''' <summary>
        ''' Optional factory run once per paint; the scope it returns is disposed when the paint
        ''' ends.
        ''' </summary>
        Private ReadOnly _beginSurfaceMaterialScope As Func(Of IDisposable)
        Private ReadOnly _observeRuntimeEnvironment As Action
        ''' <summary>
        ''' The size the driver last reported through OnSurfaceMeasuredCore; SKSizeI.Empty until the
        ''' first report.
        ''' </summary>
        Private _surfaceSizePx As SKSizeI = SKSizeI.Empty

        Friend Sub New(
            sk As SKGLControl,
            host As ThemeHost,
            services As DRAVOLIOSkiaHostServices,
            composition As DRAVOLIOSkiaHostCompositionCoordinator,
            floatRuntime As DRAVOLIOSkiaHostFloatRuntimeCoordinator,
            getViewportPx As Func(Of SKRect),
            Optional syncInputBeforeRender As Action = Nothing,
            Optional surfaceMeasured As Action(Of SKSizeI) = Nothing,
            Optional beforeControls As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional afterControls As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional beforeOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional afterOverlay As DRAVOLIOSkiaHostRenderDriver.RenderStage = Nothing,
            Optional beginSurfaceMaterialScope As Func(Of IDisposable) = Nothing,
            Optional observeRuntimeEnvironment As Action = Nothing)

            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If services Is Nothing Then Throw New ArgumentNullException(NameOf(services))
            If composition Is Nothing Then Throw New ArgumentNullException(NameOf(composition))
            If floatRuntime Is Nothing Then Throw New ArgumentNullException(NameOf(floatRuntime))

            _services = services
            _composition = composition
            _floatRuntime = floatRuntime
            _getViewportPx = If(getViewportPx, Function() SKRect.Empty)
            _syncInputBeforeRender = syncInputBeforeRender
            _surfaceMeasured = surfaceMeasured
            _beforeControls = beforeControls
            _afterControls = afterControls
            _beforeOverlay = beforeOverlay
            _afterOverlay = afterOverlay
            _beginSurfaceMaterialScope = beginSurfaceMaterialScope
            _observeRuntimeEnvironment = observeRuntimeEnvironment
            ' The driver is built last, after every field its callbacks read has been assigned.
            _driver = New DRAVOLIOSkiaHostRenderDriver(
                sk,
                host,
                AddressOf RaiseSyncInputBeforeRender,
                AddressOf OnSurfaceMeasuredCore,
                AddressOf RenderBeforeCore,
                AddressOf RenderContentCore,
                AddressOf RenderAfterCore)
        End Sub

        Friend ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                Return _surfaceSizePx
            End Get
        End Property

        ''' <summary>
        ''' Try/Finally without Catch: the scope is always disposed, but exceptions from the driver
        ''' still reach the caller.
        ''' </summary>
        Friend Sub OnPaintSurface(e As SKPaintGLSurfaceEventArgs)
            Dim materialScope As IDisposable = Nothing
            Try
                materialScope = BeginSurfaceMaterialScopeSafely()
                _driver.OnPaintSurface(e)
            Finally
                DisposeSurfaceMaterialScopeSafely(materialScope)
            End Try
        End Sub

        ''' <summary>
        ''' A factory that throws is reported and yields Nothing, so the frame is drawn without a
        ''' scope.
        ''' </summary>
        Private Function BeginSurfaceMaterialScopeSafely() As IDisposable
            If _beginSurfaceMaterialScope Is Nothing Then Return Nothing
            Try
                Return _beginSurfaceMaterialScope.Invoke()
            Catch ex As Exception
                ReportRenderFailure("Render.SurfaceMaterialScope.Begin", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A Dispose that throws is reported, not rethrown, so it cannot replace an exception
        ''' already leaving OnPaintSurface.
        ''' </summary>
        Private Shared Sub DisposeSurfaceMaterialScopeSafely(materialScope As IDisposable)
            If materialScope Is Nothing Then Return
            Try
                materialScope.Dispose()
            Catch ex As Exception
                ReportRenderFailure("Render.SurfaceMaterialScope.Dispose", ex)
            End Try
        End Sub

        Private Shared Sub ReportRenderFailure(context As String, ex As Exception)
            DRAVOLIOSkiaHostRenderFailureDiagnostics.Report(context, ex)
        End Sub

        ''' <summary>
        ''' Environment observation runs first and its failures are swallowed as diagnostic-only, so
        ''' input sync still runs; exceptions from input sync are not caught here.
        ''' </summary>
        Private Sub RaiseSyncInputBeforeRender()
            If _observeRuntimeEnvironment IsNot Nothing Then
                Try
                    _observeRuntimeEnvironment.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "Render.RuntimeEnvironmentObservation",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "RaiseSyncInputBeforeRender")
                End Try
            End If

            _syncInputBeforeRender?.Invoke()
        End Sub

        ''' <summary>
        ''' Float bounds come from the viewport callback, not from sizePx, so they follow whatever
        ''' region the host reports as its viewport.
        ''' </summary>
        Private Sub OnSurfaceMeasuredCore(sizePx As SKSizeI)
            _surfaceSizePx = sizePx
            _floatRuntime.SetAvailableBoundsPx(_getViewportPx.Invoke())
            _surfaceMeasured?.Invoke(sizePx)
        End Sub

        Private Sub RenderBeforeCore(canvas As SKCanvas, info As SKImageInfo, ctx As DRAVOLIOThemeContext)
            If _beforeControls IsNot Nothing Then
                ' Unlike the other stages, BeforeControls is not timed.
                InvokeCoordinatorStage("BeforeControls", canvas, Sub() _beforeControls.Invoke(canvas, info, ctx))
            End If
        End Sub

        Private Sub RenderContentCore(canvas As SKCanvas, info As SKImageInfo, ctx As DRAVOLIOThemeContext)
            Dim startedAt As Long = DRAVOLIOFrameDiagnostics.Timestamp()
            ' Drawing order decides layering: scroll indicators come after the controls, so they
            ' are painted over them.
            InvokeCoordinatorStage("Controls", canvas, Sub() _services.ControlsWinForms.Render(canvas, ctx))
            DRAVOLIOFrameDiagnostics.RecordRenderStage("Controls", startedAt)

            startedAt = DRAVOLIOFrameDiagnostics.Timestamp()
            InvokeCoordinatorStage("Composition", canvas, Sub() _composition.RenderScrollIndicators(canvas, ctx))
            DRAVOLIOFrameDiagnostics.RecordRenderStage("Composition", startedAt)

            If _afterControls IsNot Nothing Then
                startedAt = DRAVOLIOFrameDiagnostics.Timestamp()
                InvokeCoordinatorStage("AfterControls", canvas, Sub() _afterControls.Invoke(canvas, info, ctx))
                DRAVOLIOFrameDiagnostics.RecordRenderStage("AfterControls", startedAt)
            End If
        End Sub

        Private Sub RenderAfterCore(canvas As SKCanvas, info As SKImageInfo, ctx As DRAVOLIOThemeContext)
            ' One timestamp variable is reused, and each stage resets it just before running.
            Dim startedAt As Long
            If _beforeOverlay IsNot Nothing Then
                startedAt = DRAVOLIOFrameDiagnostics.Timestamp()
                InvokeCoordinatorStage("BeforeOverlay", canvas, Sub() _beforeOverlay.Invoke(canvas, info, ctx))
                DRAVOLIOFrameDiagnostics.RecordRenderStage("BeforeOverlay", startedAt)
            End If

            startedAt = DRAVOLIOFrameDiagnostics.Timestamp()
            InvokeCoordinatorStage("FloatRuntime", canvas, Sub()
                                                              ' The bounds are refreshed again just before the
                                                              ' draw, so floating content uses the viewport as it
                                                              ' stands at render time, not only as it stood at the
                                                              ' last measurement.
                                                              _floatRuntime.SetAvailableBoundsPx(_getViewportPx.Invoke())
                                                              _floatRuntime.Runtime.Render(canvas, ctx)
                                                          End Sub)
            DRAVOLIOFrameDiagnostics.RecordRenderStage("FloatRuntime", startedAt)

            If _afterOverlay IsNot Nothing Then
                startedAt = DRAVOLIOFrameDiagnostics.Timestamp()
                InvokeCoordinatorStage("AfterOverlay", canvas, Sub() _afterOverlay.Invoke(canvas, info, ctx))
                DRAVOLIOFrameDiagnostics.RecordRenderStage("AfterOverlay", startedAt)
            End If
        End Sub

        ''' <summary>
        ''' The stage name is prefixed to form the isolation label, so "Controls" becomes
        ''' "Render.Coordinator.Controls"; a null name leaves just the prefix.
        ''' </summary>
        Private Shared Sub InvokeCoordinatorStage(context As String, canvas As SKCanvas, action As Action)
            DRAVOLIOSkiaCanvasStateIsolation.Invoke($"Render.Coordinator.{If(context, String.Empty)}", canvas, action)
        End Sub

    End Class

End Namespace
