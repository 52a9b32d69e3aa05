Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Remembers the last environment stamp of one consumer and clears the controller's measured
    ''' extents when a new stamp differs. The first stamp after creation or Reset is the baseline
    ''' and invalidates nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationAutoInvalidationCoordinator

        Private _lastStamp As DRAVOLIOVirtualizationEnvironmentStamp

        Friend Sub Reset()
            _lastStamp = Nothing
        End Sub

        ''' <summary>
        ''' A missing stamp changes nothing. Otherwise the stamp becomes the new baseline, and a
        ''' change against the previous one invalidates the controller's measurements with the
        ''' first changed field as the reason.
        ''' </summary>
        Friend Function Evaluate(stamp As DRAVOLIOVirtualizationEnvironmentStamp, controller As DRAVOLIOVirtualizedItemsController) As DRAVOLIOVirtualizationInvalidationDecision
            If stamp Is Nothing Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(False, DRAVOLIOVirtualizationInvalidationReason.None, _lastStamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty)
            End If

            Dim previous As DRAVOLIOVirtualizationEnvironmentStamp = _lastStamp
            _lastStamp = stamp
            Dim reason As DRAVOLIOVirtualizationInvalidationReason = stamp.ResolveChangeReason(previous)
            If reason = DRAVOLIOVirtualizationInvalidationReason.None Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(False, reason, previous, stamp)
            End If

            If controller IsNot Nothing Then
                controller.InvalidateMeasurements(reason)
            End If
            Return New DRAVOLIOVirtualizationInvalidationDecision(True, reason, previous, stamp)
        End Function

    End Class

End Namespace
