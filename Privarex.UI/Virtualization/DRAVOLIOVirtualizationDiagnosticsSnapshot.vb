Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Immutable copy of one virtualized items controller's state: options, the realized range,
    ''' extents, measurement cache, recycle pool and the last scroll request.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationDiagnosticsSnapshot

        Friend Sub New(itemCount As Integer,
                       estimatedItemExtentPx As Single,
                       overscanItemCount As Integer,
                       axis As DRAVOLIOVirtualizationAxis,
                       extentStrategy As DRAVOLIOVirtualizationExtentStrategy,
                       range As DRAVOLIOVirtualizationRange,
                       realizedCount As Integer,
                       totalExtentPx As Single,
                       viewportOffsetPx As Single,
                       viewportExtentPx As Single,
                       measurementCount As Integer,
                       measurementRevision As Integer,
                       createdLeaseCount As Integer,
                       reusedLeaseCount As Integer,
                       availableLeaseCount As Integer,
                       lastScrollIndex As Integer?,
                       lastScrollTargetOffsetPx As Single?,
                       lastScrollAlignment As DRAVOLIOVirtualizationAlignment?,
                       lastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason)
            Me.ItemCount = itemCount
            Me.Axis = axis
            Me.Range = range
            Me.RealizedCount = realizedCount
            Me.MeasurementCount = measurementCount
            Me.MeasurementRevision = measurementRevision
            Me.CreatedLeaseCount = createdLeaseCount
            Me.ReusedLeaseCount = reusedLeaseCount
            Me.LastInvalidationReason = lastInvalidationReason
        End Sub

        Friend ReadOnly Property ItemCount As Integer
        Friend ReadOnly Property Axis As DRAVOLIOVirtualizationAxis
        Friend ReadOnly Property Range As DRAVOLIOVirtualizationRange
        Friend ReadOnly Property RealizedCount As Integer
        Friend ReadOnly Property MeasurementCount As Integer
        Friend ReadOnly Property MeasurementRevision As Integer
        Friend ReadOnly Property CreatedLeaseCount As Integer
        Friend ReadOnly Property ReusedLeaseCount As Integer
        Friend ReadOnly Property LastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason

    End Class

End Namespace
