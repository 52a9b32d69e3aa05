' Holds an immutable set of readiness flags for the popover, set once through the constructor. The
' popover obtains it only through CreateCurrent, which always produces the same Ready snapshot.
Option Strict On

Namespace Controls

Friend NotInheritable Class DRAVOLIOPopoverReadinessManifest

    ''' <summary>
    ''' All six flags are positional Booleans, so swapping two arguments compiles without error. The
    ''' parameter order must match the property order.
    ''' </summary>
    Friend Sub New(status As DRAVOLIOPopoverReadinessStatus,
                   hasPlacementPolicy As Boolean,
                   hasCollisionPolicy As Boolean,
                   hasKeyboardDismissBoundary As Boolean,
                   hasFocusScopeBoundary As Boolean,
                   parallelOverlayServiceAbsent As Boolean,
                   publicFloatRuntimeLeakAbsent As Boolean)
        Me.Status = status
        Me.HasPlacementPolicy = hasPlacementPolicy
        Me.HasCollisionPolicy = hasCollisionPolicy
        Me.HasKeyboardDismissBoundary = hasKeyboardDismissBoundary
        Me.HasFocusScopeBoundary = hasFocusScopeBoundary
        Me.ParallelOverlayServiceAbsent = parallelOverlayServiceAbsent
        Me.PublicFloatRuntimeLeakAbsent = publicFloatRuntimeLeakAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPopoverReadinessStatus
    Friend ReadOnly Property HasPlacementPolicy As Boolean
    Friend ReadOnly Property HasCollisionPolicy As Boolean
    Friend ReadOnly Property HasKeyboardDismissBoundary As Boolean
    Friend ReadOnly Property HasFocusScopeBoundary As Boolean
    Friend ReadOnly Property ParallelOverlayServiceAbsent As Boolean
    Friend ReadOnly Property PublicFloatRuntimeLeakAbsent As Boolean

    ''' <summary>
    ''' The method takes no input, so every call returns an equal snapshot: status Ready and all six
    ''' flags True.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOPopoverReadinessManifest
        Return New DRAVOLIOPopoverReadinessManifest(DRAVOLIOPopoverReadinessStatus.Ready,
                                               True,
                                               True,
                                               True,
                                               True,
                                               True,
                                               True)
    End Function

End Class

End Namespace
