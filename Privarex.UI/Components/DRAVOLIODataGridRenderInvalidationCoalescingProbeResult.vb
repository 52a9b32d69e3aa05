' Holds a fixed snapshot of counters from a grid render-invalidation probe, clamping every count
' to zero or more when built and exposing each value through a read-only property.
Namespace Components
Friend NotInheritable Class DRAVOLIODataGridRenderInvalidationCoalescingProbeResult

    ''' <summary>
    ''' These fields are set only in the constructor, so a result never changes after it is created.
    ''' </summary>
    Private _ResizePassCount As Integer
    Private _ScrollPassCount As Integer
    Private _TotalRenderPassCount As Integer
    Private _CoalescedRenderInvalidateRequests As Integer
    Private _MaxCoalescedRequestsPerPass As Integer
    Private _HasActiveRenderScopeAfterProbe As Boolean

    ''' <summary>
    ''' Negative counts are stored as 0: a resizePassCount of -3 gives ResizePassCount 0, while 5
    ''' stays 5. The counts are not checked against each other, so TotalRenderPassCount need not
    ''' equal ResizePassCount plus ScrollPassCount.
    ''' </summary>
    Friend Sub New(
        resizePassCount As Integer,
        scrollPassCount As Integer,
        totalRenderPassCount As Integer,
        coalescedRenderInvalidateRequests As Integer,
        maxCoalescedRequestsPerPass As Integer,
        hasActiveRenderScopeAfterProbe As Boolean)
        _ResizePassCount = Math.Max(0, resizePassCount)
        _ScrollPassCount = Math.Max(0, scrollPassCount)
        _TotalRenderPassCount = Math.Max(0, totalRenderPassCount)
        _CoalescedRenderInvalidateRequests = Math.Max(0, coalescedRenderInvalidateRequests)
        _MaxCoalescedRequestsPerPass = Math.Max(0, maxCoalescedRequestsPerPass)
        ' The flag is kept exactly as passed, with no clamping.
        _HasActiveRenderScopeAfterProbe = hasActiveRenderScopeAfterProbe
    End Sub

    Friend ReadOnly Property ResizePassCount As Integer
        Get
            Return _ResizePassCount
        End Get
    End Property

    Friend ReadOnly Property ScrollPassCount As Integer
        Get
            Return _ScrollPassCount
        End Get
    End Property

    Friend ReadOnly Property TotalRenderPassCount As Integer
        Get
            Return _TotalRenderPassCount
        End Get
    End Property

    Friend ReadOnly Property CoalescedRenderInvalidateRequests As Integer
        Get
            Return _CoalescedRenderInvalidateRequests
        End Get
    End Property

    Friend ReadOnly Property MaxCoalescedRequestsPerPass As Integer
        Get
            Return _MaxCoalescedRequestsPerPass
        End Get
    End Property

    Friend ReadOnly Property HasActiveRenderScopeAfterProbe As Boolean
        Get
            Return _HasActiveRenderScopeAfterProbe
        End Get
    End Property

End Class
End Namespace
