' Wraps a host tooltip target in a handle whose Remove and Dispose share one path that removes the
' target at most once. Any exception from that removal goes to the exception silencer instead of
' reaching the caller.
Imports Privarex.UI.Diagnostics

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationTooltipTarget
    Implements IDisposable

    Private ReadOnly _target As Host.DRAVOLIOTooltipTarget
    Private _disposed As Boolean

    Friend Sub New(target As Host.DRAVOLIOTooltipTarget)
        _target = target
    End Sub

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return Not _disposed AndAlso _target IsNot Nothing
        End Get
    End Property

    Public Sub Remove()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is set before removal is attempted, so a removal that throws is never retried,
        ' and IsRegistered reports False either way.
        If _disposed Then Return
        _disposed = True

        Try
            If _target IsNot Nothing Then _target.Remove()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOApplicationTooltipTarget.Dispose.Remove",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub
End Class
End Namespace
