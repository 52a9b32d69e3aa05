' Records whether pagination has its navigation, boundary and right-to-left policies in place and
' has no data pager adapter or virtualization owner. CreateCurrent is the only way to build one.
' It hard-codes Ready and the three policy flags, and it takes the two absence flags from the
' navigation policy.
Namespace Components
Friend NotInheritable Class DRAVOLIOPaginationReadinessManifest
    Private Sub New(status As DRAVOLIOPaginationReadinessStatus, hasNavigationPolicy As Boolean, hasBoundaryPolicy As Boolean, hasRtlPolicy As Boolean, dataPagerAdapterAbsent As Boolean, virtualizationOwnerAbsent As Boolean)
        Me.Status = status
        Me.HasNavigationPolicy = hasNavigationPolicy
        Me.HasBoundaryPolicy = hasBoundaryPolicy
        Me.HasRtlPolicy = hasRtlPolicy
        Me.DataPagerAdapterAbsent = dataPagerAdapterAbsent
        Me.VirtualizationOwnerAbsent = virtualizationOwnerAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPaginationReadinessStatus
    Friend ReadOnly Property HasNavigationPolicy As Boolean
    Friend ReadOnly Property HasBoundaryPolicy As Boolean
    Friend ReadOnly Property HasRtlPolicy As Boolean
    Friend ReadOnly Property DataPagerAdapterAbsent As Boolean
    Friend ReadOnly Property VirtualizationOwnerAbsent As Boolean

    ''' <summary>
    ''' True only when the status is Ready and all five flags are true; with the values
    ''' CreateCurrent passes, this is true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOPaginationReadinessStatus.Ready AndAlso HasNavigationPolicy AndAlso HasBoundaryPolicy AndAlso HasRtlPolicy AndAlso DataPagerAdapterAbsent AndAlso VirtualizationOwnerAbsent
        End Get
    End Property

    Friend Shared Function CreateCurrent() As DRAVOLIOPaginationReadinessManifest
        ' Named arguments tie each Boolean to its parameter, since five Boolean parameters in a
        ' row are easy to swap by position.
        Return New DRAVOLIOPaginationReadinessManifest(
            DRAVOLIOPaginationReadinessStatus.Ready,
            hasNavigationPolicy:=True,
            hasBoundaryPolicy:=True,
            hasRtlPolicy:=True,
            dataPagerAdapterAbsent:=DRAVOLIOPaginationNavigationPolicy.HasNoDataPagerAdapter,
            virtualizationOwnerAbsent:=DRAVOLIOPaginationNavigationPolicy.HasNoVirtualizationOwner)
    End Function
End Class
End Namespace
