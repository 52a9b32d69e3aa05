' Describes the readiness of the operation progress box as one status value, and CreateCurrent
' builds that description for the control as it now stands.
Namespace Controls
    Friend NotInheritable Class DRAVOLIOOperationProgressBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOOperationProgressBoxReadinessStatus

        Friend Sub New(status As DRAVOLIOOperationProgressBoxReadinessStatus,
                       hasCompositionPolicy As Boolean,
                       hasPercentSyncPolicy As Boolean,
                       hasChildLayoutPolicy As Boolean,
                       hasSurfaceBoundary As Boolean)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new manifest each call, with status Ready and all four capability arguments
        ''' passed as True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOOperationProgressBoxReadinessManifest
            Return New DRAVOLIOOperationProgressBoxReadinessManifest(
                DRAVOLIOOperationProgressBoxReadinessStatus.Ready,
                hasCompositionPolicy:=True,
                hasPercentSyncPolicy:=True,
                hasChildLayoutPolicy:=True,
                hasSurfaceBoundary:=True)
        End Function
    End Class
End Namespace
