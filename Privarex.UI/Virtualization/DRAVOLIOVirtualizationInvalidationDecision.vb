Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Whether an environment change invalidated a consumer's measured extents, why, and the
    ''' stamps compared (previous is Nothing for a first stamp).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationInvalidationDecision

        Friend Sub New(invalidated As Boolean, reason As DRAVOLIOVirtualizationInvalidationReason, previousStamp As DRAVOLIOVirtualizationEnvironmentStamp, currentStamp As DRAVOLIOVirtualizationEnvironmentStamp)
            Me.Invalidated = invalidated
            Me.Reason = reason
        End Sub

        Friend ReadOnly Property Invalidated As Boolean
        Friend ReadOnly Property Reason As DRAVOLIOVirtualizationInvalidationReason

    End Class

End Namespace
