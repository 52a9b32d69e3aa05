Imports SkiaSharp

Namespace FloatRuntime

''' <summary>
''' What a float's content may do with its own float: complete it, close it, move it, set its
''' shield. Every call does nothing once the session is detached.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatSession
    Implements IMASFloatSession

    Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
    Private ReadOnly _handle As DRAVOLIOFloatHandle
    ''' <summary>
    ''' Once set, this flag is never cleared. After Detach, commands do nothing, AvailableBoundsPx
    ''' returns an empty rectangle, and the Try and Post calls return False.
    ''' </summary>
    Private _detached As Boolean

    ''' <summary>
    ''' Both arguments are required. The handle is fixed for the session's life, so content can
    ''' reach only its own float through the coordinator.
    ''' </summary>
    Friend Sub New(coordinator As DRAVOLIOFloatCoordinator, handle As DRAVOLIOFloatHandle)
        If coordinator Is Nothing Then Throw New ArgumentNullException(NameOf(coordinator))
        If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
        _coordinator = coordinator
        _handle = handle
    End Sub

    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle Implements IMASFloatSession.Handle
        Get
            Return _handle
        End Get
    End Property

    Friend Sub Detach()
        _detached = True
    End Sub

    ''' <summary>
    ''' Accept, Cancel and Fail all go through Complete. The detached check and the coordinator call
    ''' therefore live in one place.
    ''' </summary>
    Friend Sub Accept(result As Object) Implements IMASFloatSession.Accept
        Complete(DRAVOLIOFloatResult.Accepted(result), DRAVOLIOFloatCloseReason.Accepted)
    End Sub

    ''' <summary>
    ''' Passes both the result and a close reason. The coordinator uses the handle to find which
    ''' float to complete.
    ''' </summary>
    Friend Sub Complete(result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason) Implements IMASFloatSession.Complete
        If _detached Then Return
        _coordinator.CompleteFromSession(_handle, result, closeReason)
    End Sub

    Friend Sub Cancel() Implements IMASFloatSession.Cancel
        Complete(DRAVOLIOFloatResult.Cancelled(), DRAVOLIOFloatCloseReason.Cancelled)
    End Sub

    Friend Sub Fail(errorMessage As String) Implements IMASFloatSession.Fail
        Complete(DRAVOLIOFloatResult.Failed(errorMessage), DRAVOLIOFloatCloseReason.Failed)
    End Sub

    ''' <summary>
    ''' Close passes only a reason; no result is built here. The coordinator call gets True as its
    ''' third argument.
    ''' </summary>
    Friend Sub Close(reason As DRAVOLIOFloatCloseReason) Implements IMASFloatSession.Close
        If _detached Then Return
        _coordinator.Close(_handle, reason, True)
    End Sub

    ''' <summary>
    ''' Releasing is the same as setting the shared None options, whose mode is None, so the shield
    ''' no longer restricts anything.
    ''' </summary>
    Friend Sub ReleaseShield() Implements IMASFloatSession.ReleaseShield
        SetShield(DRAVOLIOFloatShieldOptions.None)
    End Sub

    Friend Sub SetShield(options As DRAVOLIOFloatShieldOptions) Implements IMASFloatSession.SetShield
        If _detached Then Return
        _coordinator.SetShieldFromSession(_handle, options)
    End Sub

    Friend ReadOnly Property AvailableBoundsPx As SKRect Implements IMASFloatSession.AvailableBoundsPx
        Get
            ' A detached session reports an empty rectangle instead of asking the coordinator
            ' about a float it no longer owns.
            If _detached Then Return SKRect.Empty
            Return _coordinator.GetAvailableBoundsPxFromSession(_handle)
        End Get
    End Property

    Friend Function TryGetBoundsPx(ByRef boundsPx As SKRect) As Boolean Implements IMASFloatSession.TryGetBoundsPx
        ' The output is reset first, so it holds a defined value on every path, including the
        ' detached return.
        boundsPx = SKRect.Empty
        If _detached Then Return False
        Return _coordinator.TryGetBoundsPxFromSession(_handle, boundsPx)
    End Function

    ''' <summary>
    ''' Returns False without a call when detached. Otherwise the coordinator's answer says whether
    ''' the bounds were applied.
    ''' </summary>
    Friend Function TrySetBoundsPx(boundsPx As SKRect) As Boolean Implements IMASFloatSession.TrySetBoundsPx
        If _detached Then Return False
        Return _coordinator.TrySetBoundsPxFromSession(_handle, boundsPx)
    End Function

    Friend Sub RequestInvalidate() Implements IMASFloatSession.RequestInvalidate
        If _detached Then Return
        _coordinator.RequestInvalidateFromSession(_handle)
    End Sub

    ''' <summary>
    ''' When detached, the action is not posted and False comes back. A caller that must run the
    ''' action should check the result.
    ''' </summary>
    Friend Function PostToUiThread(action As Action, Optional diagnosticName As String = Nothing) As Boolean Implements IMASFloatSession.PostToUiThread
        If _detached Then Return False
        Return _coordinator.PostToUiThreadFromSession(_handle, action, diagnosticName)
    End Function

End Class

End Namespace
