' Handle for one tooltip registration. Disposing it asks the owning service to remove the
' coordinator target, at most once per handle. A handle made without a target never counts as
' registered, and disposing it only marks it disposed.
Imports MainInternal = Privarex.UI.Diagnostics

Namespace Host
''' <summary>
''' Disposable handle returned by <see cref="DRAVOLIOTooltips"/>.
''' </summary>
Friend NotInheritable Class DRAVOLIOTooltipTarget
    Implements IDisposable

    Private ReadOnly _owner As DRAVOLIOTooltips
    Private ReadOnly _target As Controls.DRAVOLIOTooltipCoordinator.TooltipTarget
    Private _disposed As Boolean

    Friend Sub New(owner As DRAVOLIOTooltips,
                   target As Controls.DRAVOLIOTooltipCoordinator.TooltipTarget)
        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
        _owner = owner
        _target = target
    End Sub

    Friend ReadOnly Property IsRegistered As Boolean
        Get
            Return Not _disposed AndAlso _target IsNot Nothing
        End Get
    End Property

    Friend Sub Remove()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before removal, so a removal that throws is not retried by a later
        ' Dispose or Remove.
        _disposed = True
        Try
            If _target IsNot Nothing Then _owner.RemoveTargetCore(_target)
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                "DRAVOLIOTooltipTarget.Dispose.Remove",
                NameOf(Dispose))
        End Try
    End Sub
End Class
End Namespace
