' Owns the scroll objects for one theme context: metrics derived from the context's DPI, plus a
' layout and a painter built on those metrics. The property getters throw once the context is
' disposed, while UpdateDpi after disposal is silently ignored.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture

Namespace Scroll
Friend NotInheritable Class DRAVOLIOScrollContext
    Implements IDisposable

    Private ReadOnly _ctx As DRAVOLIOThemeContext
    Private ReadOnly _metrics As ScrollMetrics
    Private ReadOnly _layout As ScrollbarLayout
    Private ReadOnly _painterSkia As ScrollbarPainter

    Private _disposed As Boolean

    Friend Sub New(context As DRAVOLIOThemeContext)
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        _ctx = context

        Dim dpi As Single = context.Dpi
        ' Zero, negative, NaN or infinite DPI falls back to 1 before the metrics are created.
        If dpi <= 0.0! OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0!
        End If

        ' 10 and 36 are the track thickness and the minimum thumb length in device-independent
        ' units.
        _metrics = New ScrollMetrics(dpi, 10.0!, 36.0!)
        _layout = New ScrollbarLayout(_metrics)

        ' The painter also receives the scrollbar contract resolved from
        ' DRAVOLIOArchitectureRuntime.
        _painterSkia = New ScrollbarPainter(
            _metrics,
            _ctx,
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))
        )
    End Sub

    Friend Sub UpdateDpi(dpi As Single)
        If _disposed Then Return
        ' Only the metrics are updated here, and ScrollMetrics applies its own guard against bad
        ' values.
        _metrics.UpdateDpi(dpi)
    End Sub

    Friend ReadOnly Property Metrics As ScrollMetrics
        Get
            ThrowIfDisposed()
            Return _metrics
        End Get
    End Property

    Friend ReadOnly Property Layout As ScrollbarLayout
        Get
            ThrowIfDisposed()
            Return _layout
        End Get
    End Property

    Friend ReadOnly Property PainterSkia As ScrollbarPainter
        Get
            ThrowIfDisposed()
            Return _painterSkia
        End Get
    End Property

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOScrollContext))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before the painter is disposed, so repeated Dispose calls do nothing,
        ' and a painter failure is handed to the silencer instead of escaping.
        _disposed = True

        Try
            _painterSkia.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex,
                Nothing,
                NameOf(Dispose)
            )
        End Try
    End Sub
End Class
End Namespace
