' Immutable set of flags that a routed input participant reports about itself: whether it takes
' wheel input, holds pointer capture, blocks lower-priority participants, wants hover sync, or
' takes the wheel only as a fallback. Every flag defaults to False, so callers name only the flags
' they set.
Option Explicit On
Option Strict On
Option Infer On

Namespace Host
    Friend NotInheritable Class DRAVOLIOInputParticipantCapabilities
        Friend Sub New(Optional acceptsWheel As Boolean = False,
                       Optional hasCapture As Boolean = False,
                       Optional blocksLowerPriority As Boolean = False,
                       Optional wantsHoverSync As Boolean = False,
                       Optional wheelFallbackOnly As Boolean = False)
            Me.AcceptsWheel = acceptsWheel
            Me.HasCapture = hasCapture
            Me.BlocksLowerPriority = blocksLowerPriority
            Me.WantsHoverSync = wantsHoverSync
            Me.WheelFallbackOnly = wheelFallbackOnly
        End Sub

        Friend ReadOnly Property AcceptsWheel As Boolean
        Friend ReadOnly Property HasCapture As Boolean
        Friend ReadOnly Property BlocksLowerPriority As Boolean
        Friend ReadOnly Property WantsHoverSync As Boolean

        Friend ReadOnly Property WheelFallbackOnly As Boolean

        ''' <summary>
        ''' Builds a fresh all-False instance on each call rather than returning a shared one.
        ''' </summary>
        Friend Shared Function None() As DRAVOLIOInputParticipantCapabilities
            Return New DRAVOLIOInputParticipantCapabilities()
        End Function
    End Class
End Namespace
