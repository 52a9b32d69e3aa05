' Manages the single top bar attached to the root form. It wires the bar to the form's window, the
' float runtime, the theme and motion-clock providers and the input coordinator, and forwards the
' bar's own invalidate requests to the host. Attach records the attach time, which render turns
' into an entrance age in seconds passed to the bar each frame. Detach clears every link Attach
' made, each in its own guarded step, so a failing step leaves the rest done. Dispose sets a flag
' that makes Attach and render no-ops, then detaches.
Imports System
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports SkiaSharp
Imports System.Windows.Forms
Imports Privarex.UI.Timing


Namespace Host
    Friend NotInheritable Class DRAVOLIOSkiaHostTopBarCoordinator
        Implements IDisposable

        Private ReadOnly _form As Form
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _getThemeContext As Func(Of Theming.DRAVOLIOThemeContext)
        Private ReadOnly _getFloatRuntime As Func(Of FloatRuntime.DRAVOLIOFloatRuntime)
        Private ReadOnly _getMotionFrameClock As Func(Of Motion.DRAVOLIOMotionFrameClock)
        Private ReadOnly _invalidate As Action

        Private _attachedTopBar As DRAVOLIOTopBarComponent
        Private _getTopBarLogicalRect As Func(Of SKRect)
        ''' <summary>
        ''' Set at construction as well, so the entrance age is defined before any attach; Attach
        ''' overwrites it.
        ''' </summary>
        Private _attachedUtc As DateTime = Privarex.UI.Timing.DRAVOLIOTimeProvider.UtcNow()
        Private _disposed As Boolean

        Friend Sub New(form As Form,
                       input As DRAVOLIOSkiaRootInputCoordinator,
                       getThemeContext As Func(Of Privarex.UI.Theming.DRAVOLIOThemeContext),
                       getFloatRuntime As Func(Of Privarex.UI.FloatRuntime.DRAVOLIOFloatRuntime),
                       getMotionFrameClock As Func(Of Privarex.UI.Motion.DRAVOLIOMotionFrameClock),
                       invalidate As Action)
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))

            _form = form
            _input = input
            ' Missing providers become functions returning Nothing, so the lambdas handed to the
            ' bar in Attach can always be invoked.
            _getThemeContext = If(getThemeContext, Function() Nothing)
            _getFloatRuntime = If(getFloatRuntime, Function() Nothing)
            _getMotionFrameClock = If(getMotionFrameClock, Function() Nothing)
            _invalidate = If(invalidate, Sub() Return)
        End Sub

        Friend ReadOnly Property Current As DRAVOLIOTopBarComponent
            Get
                Return _attachedTopBar
            End Get
        End Property

        Friend Sub Attach(topBar As DRAVOLIOTopBarComponent,
                          getTopBarLogicalRect As Func(Of SKRect),
                          Optional attachWindow As Boolean = True)
            If _disposed Then Return
            If topBar Is Nothing Then Throw New ArgumentNullException(NameOf(topBar))
            If getTopBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getTopBarLogicalRect))

            ' Re-attaching the same bar removes its invalidate handler first, because the
            ' AddHandler below would otherwise subscribe it a second time and each request would
            ' invalidate twice.
            If _attachedTopBar IsNot Nothing AndAlso Not ReferenceEquals(_attachedTopBar, topBar) Then
                Detach()
            ElseIf _attachedTopBar IsNot Nothing Then
                Try
                    RemoveHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            _attachedTopBar = topBar
            _getTopBarLogicalRect = getTopBarLogicalRect
            ' Resetting the time on every attach, including a re-attach of the same bar, restarts
            ' its entrance age from zero.
            _attachedUtc = Privarex.UI.Timing.DRAVOLIOTimeProvider.UtcNow()

            ' The float runtime is read once here, while the theme context and motion clock are
            ' wrapped in lambdas, so the bar fetches the current values on each use.
            _attachedTopBar.FloatRuntime = _getFloatRuntime.Invoke()
            _attachedTopBar.SetThemeContextProvider(Function() _getThemeContext.Invoke())
            _attachedTopBar.SetMotionFrameClockProvider(Function() _getMotionFrameClock.Invoke())

            ' With attachWindow False the bar is not hooked to the form, yet Detach still calls
            ' DetachWindow on it.
            If attachWindow Then
                Try
                    _attachedTopBar.AttachWindow(_form)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            Try
                AddHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            _input.AttachTopBar(_attachedTopBar, getTopBarLogicalRect)
            RequestInvalidate()
        End Sub

        Friend Sub Detach()
            If _attachedTopBar Is Nothing Then Return

            Dim old = _attachedTopBar

            ' Teardown order: stop invalidate forwarding, unhook input, clear the providers and
            ' float runtime, then release the window.
            Try
                RemoveHandler old.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                _input.DetachTopBar(old)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                old.SetThemeContextProvider(Nothing)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                old.SetMotionFrameClockProvider(Nothing)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                old.FloatRuntime = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                old.DetachWindow()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            _attachedTopBar = Nothing
            _getTopBarLogicalRect = Nothing
            RequestInvalidate()
        End Sub

        Friend Sub RenderAttachedTopBar(canvas As SKCanvas,
                                        ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                        logicalToPx As Func(Of SKRect, SKRect))
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse _attachedTopBar Is Nothing OrElse _getTopBarLogicalRect Is Nothing OrElse logicalToPx Is Nothing Then Return

            Try
                Dim logical = _getTopBarLogicalRect.Invoke()
                If logical.IsEmpty OrElse logical.Width <= 0F OrElse logical.Height <= 0F Then Return

                Dim px = logicalToPx.Invoke(logical)
                If px.IsEmpty OrElse px.Width <= 0F OrElse px.Height <= 0F Then Return

                ' Example: attached 2.5 s ago gives 2.5; a clock that moved backwards gives a
                ' negative age and leaves 0; anything past one day is clamped to 86400.
                Dim entranceAgeSeconds As Single = 0F
                Dim entranceAge = Privarex.UI.Timing.DRAVOLIOTimeProvider.UtcNow().Subtract(_attachedUtc)
                If entranceAge.TotalSeconds > 0.0 Then
                    entranceAgeSeconds = CSng(Math.Min(86400.0, entranceAge.TotalSeconds))
                End If

                _attachedTopBar.Render(canvas, ctx, px, entranceAgeSeconds)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "RootHost.AttachedTopBar.Render")
            End Try
        End Sub

        ''' <summary>
        ''' Forwards the bar's event through the guarded wrapper, so an exception in the host
        ''' callback does not propagate back into the bar.
        ''' </summary>
        Private Sub AttachedTopBar_RequestInvalidate(sender As Object, e As EventArgs)
            RequestInvalidate()
        End Sub

        Private Sub RequestInvalidate()
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub
    End Class
End Namespace
