' Records a loading skeleton readiness status together with six boolean policy flags, all set once
' by the constructor and read-only afterward. CreateCurrent is the one factory shown, and it
' reports Ready with every flag True.
Namespace Controls
    Friend NotInheritable Class DRAVOLIOLoadingSkeletonReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOLoadingSkeletonReadinessStatus
        Friend ReadOnly Property HasVisualPolicy As Boolean
        Friend ReadOnly Property HasVariantGeometryPolicy As Boolean
        Friend ReadOnly Property HasDeterministicLineWidthPolicy As Boolean
        Friend ReadOnly Property HasReducedMotionStableRenderPolicy As Boolean
        ''' <summary>
        ''' The two Absent flags are phrased as absence, so True means the clock or motion route and
        ''' the parallel loading route are not present, the opposite sense of the Has flags.
        ''' </summary>
        Friend ReadOnly Property ClockOrMotionRouteAbsent As Boolean
        Friend ReadOnly Property ParallelLoadingRouteAbsent As Boolean

        ''' <summary>
        ''' The constructor does no validation, so any mix of status and flags can be stored,
        ''' including Ready alongside False flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOLoadingSkeletonReadinessStatus,
                       hasVisualPolicy As Boolean,
                       hasVariantGeometryPolicy As Boolean,
                       hasDeterministicLineWidthPolicy As Boolean,
                       hasReducedMotionStableRenderPolicy As Boolean,
                       clockOrMotionRouteAbsent As Boolean,
                       parallelLoadingRouteAbsent As Boolean)
            Me.Status = status
            Me.HasVisualPolicy = hasVisualPolicy
            Me.HasVariantGeometryPolicy = hasVariantGeometryPolicy
            Me.HasDeterministicLineWidthPolicy = hasDeterministicLineWidthPolicy
            Me.HasReducedMotionStableRenderPolicy = hasReducedMotionStableRenderPolicy
            Me.ClockOrMotionRouteAbsent = clockOrMotionRouteAbsent
            Me.ParallelLoadingRouteAbsent = parallelLoadingRouteAbsent
        End Sub

        ''' <summary>
        ''' Each call builds a new instance from fixed values and does not inspect any runtime
        ''' state.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOLoadingSkeletonReadinessManifest
            Return New DRAVOLIOLoadingSkeletonReadinessManifest(
                DRAVOLIOLoadingSkeletonReadinessStatus.Ready,
                hasVisualPolicy:=True,
                hasVariantGeometryPolicy:=True,
                hasDeterministicLineWidthPolicy:=True,
                hasReducedMotionStableRenderPolicy:=True,
                clockOrMotionRouteAbsent:=True,
                parallelLoadingRouteAbsent:=True)
        End Function
    End Class
End Namespace
