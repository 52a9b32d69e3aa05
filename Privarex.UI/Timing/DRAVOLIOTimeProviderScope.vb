' Applies a time-provider override for the lifetime of an object. The constructor installs the
' override, and Dispose restores the exact state captured at install time. Using blocks should
' therefore be nested and disposed in reverse order.
Option Strict On
Option Explicit On
Option Infer On

Namespace Timing
Friend NotInheritable Class DRAVOLIOTimeProviderScope
    Implements IDisposable

    Private ReadOnly _previous As DRAVOLIOTimeProvider.ProviderState
    Private _disposed As Boolean

    Friend Sub New(ByVal localNow As DateTime,
                   ByVal utcNow As DateTime,
                   ByVal tickCount As Integer,
                   ByVal timestamp As Long)
        ' These readings are frozen, so every call returns the same values and elapsed times read
        ' as 0. A negative timestamp is returned as 0.
        _previous = DRAVOLIOTimeProvider.InstallDiagnosticOverride(
            Function() localNow,
            Function() DateTime.SpecifyKind(utcNow, DateTimeKind.Utc),
            Function() tickCount,
            Function() Math.Max(0L, timestamp))
    End Sub

    Friend Sub New(ByVal localNowProvider As Func(Of DateTime),
                   ByVal utcNowProvider As Func(Of DateTime),
                   ByVal tickCountProvider As Func(Of Integer),
                   ByVal timestampProvider As Func(Of Long))
        _previous = DRAVOLIOTimeProvider.InstallDiagnosticOverride(localNowProvider, utcNowProvider, tickCountProvider, timestampProvider)
    End Sub

    Friend ReadOnly Property IsActive As Boolean
        Get
            ' HasDiagnosticOverride reports whether any override is active, not whether this
            ' scope's override is, so another live scope also makes this True.
            Return Not _disposed AndAlso DRAVOLIOTimeProvider.HasDiagnosticOverride()
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing, so the saved state is restored only once.
        If _disposed Then
            Return
        End If

        _disposed = True
        DRAVOLIOTimeProvider.RestoreProviderState(_previous)
    End Sub
End Class
End Namespace
