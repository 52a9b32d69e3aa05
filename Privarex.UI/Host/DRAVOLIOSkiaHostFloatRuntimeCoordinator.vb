Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Motion

Namespace Host

    ''' <summary>
    ''' Builds the host's float runtime with the default floats registered, hands it to the root
    ''' input so floats receive input, and repaints the host whenever the runtime asks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostFloatRuntimeCoordinator
        Implements IDisposable

        ''' <summary>
        ''' The runtime is created and owned here and is disposed together with this coordinator.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        Private ReadOnly _invalidate As Action
        Private _disposed As Boolean

        Friend Sub New(rootInput As DRAVOLIOSkiaRootInputCoordinator,
                       invalidate As Action,
                       motionFrameClock As DRAVOLIOMotionFrameClock,
                       postToUiThread As Func(Of Action, Boolean))
            If rootInput Is Nothing Then Throw New ArgumentNullException(NameOf(rootInput))
            ' A missing callback becomes a no-op, so OnRuntimeInvalidated can invoke it without a
            ' null check.
            _invalidate = If(invalidate, Sub() Return)
            _runtime = New DRAVOLIOFloatRuntime(motionFrameClock, postToUiThread)
            ' The default floats are registered and the Invalidated handler is attached before the
            ' runtime is handed to the root input. The runtime is therefore complete before input
            ' can reach it.
            _runtime.RegisterDefaultFloats()
            AddHandler _runtime.Invalidated, AddressOf OnRuntimeInvalidated
            rootInput.AttachFloatRuntime(_runtime)
        End Sub

        Friend ReadOnly Property Runtime As DRAVOLIOFloatRuntime
            Get
                Return _runtime
            End Get
        End Property

        ''' <summary>
        ''' Bounds are in surface pixels. After Dispose the call is ignored and does not reach the
        ''' disposed runtime.
        ''' </summary>
        Friend Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
            If _disposed Then Return
            _runtime.SetAvailableBoundsPx(availableBoundsPx)
        End Sub

        ''' <summary>
        ''' Any exception from the host's repaint callback is swallowed as a diagnostic, so it never
        ''' travels back into the runtime that raised Invalidated.
        ''' </summary>
        Private Sub OnRuntimeInvalidated(sender As Object, e As EventArgs)
            If _disposed Then Return
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOSkiaHostFloatRuntimeCoordinator.Invalidate")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' The handler is removed before the runtime is disposed, so nothing the runtime raises
            ' while shutting down reaches this coordinator. The _disposed check in the handler
            ' covers the same case.
            RemoveHandler _runtime.Invalidated, AddressOf OnRuntimeInvalidated
            _runtime.Dispose()
        End Sub

    End Class

End Namespace
