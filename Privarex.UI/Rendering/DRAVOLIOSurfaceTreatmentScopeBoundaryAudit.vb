Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Locks the surface treatment to surfaces: every consumer must exclude interactive controls
    ''' and no consumer may own a parallel material or frame path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentScopeBoundaryAudit

        Private Sub New()
        End Sub

        Friend Shared Function BuildSurfaceOnlyScopeBoundary() As DRAVOLIOSurfaceTreatmentScopeBoundaryReport
            ' All four stage builders run on every call; the audit reads only their counts,
            ' interactive-control flags and inventory statuses.
            Dim inventory = DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder.BuildCurrentSurfaceTreatmentInventory()
            Dim capture = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder.BuildLowRiskCurrentVisualCapture()
            Dim alignment = DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()
            Dim frameProof = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder.BuildFrameRuntimeProofPlanning()

            ' Checks the current ownership consumers, a different catalog list from the runtime
            ' surface visual consumers.
            Dim consumersExcluded As Boolean =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers().All(Function(k) DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(k))
            ' Only the capture, alignment and frame-proof stages report an interactive-control
            ' flag here; the inventory is checked for parallel paths instead.
            Dim pathsExcluded As Boolean = capture.ExcludesInteractiveControls AndAlso alignment.ExcludesInteractiveControls AndAlso frameProof.ExcludesInteractiveControls
            ' keepsControlsOut includes consumersExcluded, but the first branch below catches that
            ' case. So BlockedByInteractiveControlSurfaceTreatmentPath means the consumers passed
            ' while the catalog-wide flag or a stage path failed.
            Dim keepsControlsOut As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope AndAlso consumersExcluded AndAlso pathsExcluded
            ' Any inventory entry blocked by a parallel path fails this check; an empty inventory
            ' passes it.
            Dim noParallelPath As Boolean = inventory.Entries.All(Function(e) e.Status <> DRAVOLIOSurfaceTreatmentOwnershipStatus.BlockedByParallelPath)

            Dim status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus
            ' The checks are ordered, so a report carries only the first blocking reason even when
            ' several apply.
            If Not consumersExcluded Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByInteractiveControlConsumer
            ElseIf Not keepsControlsOut Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByInteractiveControlSurfaceTreatmentPath
            ElseIf Not noParallelPath Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByParallelMaterialOrFramePath
            Else
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.SurfaceOnlyScopeLocked
            End If

            ' The report records each stage's size as context. keepsControlsOut is stored instead
            ' of consumersExcluded, so the stored flag already folds in the consumer check.
            Return New DRAVOLIOSurfaceTreatmentScopeBoundaryReport(
                status,
                inventory.EntryCount,
                capture.LowRiskCapturedCount,
                alignment.LowRiskAlignedCount,
                frameProof.EntryCount,
                keepsControlsOut,
                noParallelPath)
        End Function

    End Class

End Namespace
