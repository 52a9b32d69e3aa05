Namespace FloatRuntime

''' <summary>
''' The runtime's record of one shown float: its handle, resolved request, lifecycle state, result
''' and the transition visual the presenter draws it with.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatLifecycleRecord

    ''' <summary>
    ''' Handle is never Nothing because the constructor throws. ResolvedRequest may be Nothing, and
    ''' the host, focus manager and policy engine each check for that.
    ''' </summary>
    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
    Friend ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest
    ''' <summary>
    ''' CloseReason stays Programmatic until SetResult gives a reason.
    ''' </summary>
    Friend Property CloseReason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic

    Private _state As DRAVOLIOFloatLifecycleState
    Private _result As DRAVOLIOFloatResult = DRAVOLIOFloatResult.None

    ''' <summary>
    ''' The defaults equal what ClearTransitionVisual sets: opacity and scale 1, offsets 0, origin
    ''' NaN, not active.
    ''' </summary>
    Friend ReadOnly Property TransitionOpacity As Single = 1.0F
    Friend ReadOnly Property TransitionScale As Single = 1.0F
    Friend ReadOnly Property TransitionOffsetXPx As Single
    Friend ReadOnly Property TransitionOffsetYPx As Single
    Friend ReadOnly Property TransitionOriginXPx As Single = Single.NaN
    Friend ReadOnly Property TransitionOriginYPx As Single = Single.NaN
    Friend ReadOnly Property HasActiveTransitionVisual As Boolean

    Friend Sub New(handle As DRAVOLIOFloatHandle, resolvedRequest As DRAVOLIOFloatResolvedRequest)
        If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
        Me.Handle = handle
        Me.ResolvedRequest = resolvedRequest
        ' The record starts from the handle's state, so the two agree before the first SetState.
        _state = handle.LifecycleStateCore
    End Sub

    Friend ReadOnly Property State As DRAVOLIOFloatLifecycleState
        Get
            Return _state
        End Get
    End Property

    Friend ReadOnly Property Result As DRAVOLIOFloatResult
        Get
            Return _result
        End Get
    End Property

    ''' <summary>
    ''' Keeps the handle's state in step, so holders of the handle see the same lifecycle.
    ''' </summary>
    Friend Sub SetState(state As DRAVOLIOFloatLifecycleState)
        _state = state
        Handle.SetState(state)
    End Sub

    Friend Sub SetResult(result As DRAVOLIOFloatResult, reason As DRAVOLIOFloatCloseReason)
        ' A Nothing result is stored as None, so Result never returns Nothing after this call.
        _result = If(result, DRAVOLIOFloatResult.None)
        CloseReason = reason
    End Sub

    Friend Sub SetTransitionVisual(opacity As Single,
                                   scale As Single,
                                   offsetXPx As Single,
                                   offsetYPx As Single,
                                   isActive As Boolean,
                                   originXPx As Single,
                                   originYPx As Single)
        ' These assignments write the backing fields of the ReadOnly auto-properties. This method
        ' and ClearTransitionVisual are the only ways to change them after construction.
        _TransitionOpacity = opacity
        _TransitionScale = scale
        _TransitionOffsetXPx = offsetXPx
        _TransitionOffsetYPx = offsetYPx
        _TransitionOriginXPx = originXPx
        _TransitionOriginYPx = originYPx
        _HasActiveTransitionVisual = isActive
    End Sub

    ''' <summary>
    ''' Returns the float to its rest visual: opaque, unscaled, not offset.
    ''' </summary>
    Friend Sub ClearTransitionVisual()
        SetTransitionVisual(1.0F, 1.0F, 0.0F, 0.0F, False, Single.NaN, Single.NaN)
    End Sub

End Class

End Namespace
