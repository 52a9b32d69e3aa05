' Builds one final alignment report for the surface treatment pipeline. It pulls six stage reports
' plus the registered material profiles, then checks each stage's entry counts, ready counts and
' consumer membership against the counts and lists held by
' DRAVOLIOSurfaceTreatmentConsumerCatalog. Each stage yields one readiness flag, and
' DetermineStatus turns those flags into a single status by taking the first failing stage in
' pipeline order. Three further flags (count alignment, interactive control exclusion and no
' parallel path) are computed and stored in the report but never affect the status. A missing
' stage report does not throw; it makes that stage's flag False and its actual count 0.
Option Strict On
Option Explicit On

Namespace Rendering

Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit

    ''' <summary>
    ''' The private empty constructor prevents instances, so every entry point is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call invokes every builder again and keeps nothing between calls.
    ''' </summary>
    Friend Shared Function BuildFinalConsumerProofAlignment() As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport
        Dim inventory As DRAVOLIOSurfaceTreatmentOwnershipReport = DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder.BuildCurrentSurfaceTreatmentInventory()
        Dim captureReport As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder.BuildLowRiskCurrentVisualCapture()
        Dim runtimeAlignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport = DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()
        Dim runtimeSurfaceVisualApplication As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationBuilder.BuildRuntimeSurfaceVisualApplicationReadiness()
        Dim frameRuntimeProof As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder.BuildFrameRuntimeProofPlanning()
        Dim scope As DRAVOLIOSurfaceTreatmentScopeBoundaryReport = DRAVOLIOSurfaceTreatmentScopeBoundaryAudit.BuildSurfaceOnlyScopeBoundary()
        Dim profiles As DRAVOLIOSurfaceTreatmentMaterialProfile() = DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles()

        ' Every expected value comes from the catalog, never from a report, so each report is
        ' judged against the catalog rather than against another report.
        Dim expectedInventoryCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount
        Dim expectedCaptureCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumerCount
        Dim expectedRuntimeCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumerCount
        Dim expectedRuntimeSurfaceVisualCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount
        Dim expectedFrameProofConsumerCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumerCount
        ' A Nothing profile array is tolerated: the count becomes 0, and that 0 feeds into the
        ' expected frame proof plan count below.
        Dim expectedProfileCount As Integer = If(profiles Is Nothing, 0, profiles.Length)
        ' The plan total depends on the profile count, so adding or removing a registered material
        ' profile changes what frameRuntimeProof and scope must report.
        Dim expectedFrameProofPlanCount As Integer = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExpectedFrameRuntimeProofPlanCount(expectedProfileCount)

        ' A stage is ready only when its report exists, its entry count equals the catalog count,
        ' its own ready flag is set and every catalog consumer is present. For example, with a
        ' catalog count of 5 and inventory.EntryCount of 4, inventoryReady is False and the status
        ' becomes BlockedByOwnershipInventoryDrift.
        Dim inventoryReady As Boolean = inventory IsNot Nothing AndAlso
            inventory.EntryCount = expectedInventoryCount AndAlso
            inventory.HasCompleteOwnershipInventory AndAlso
            ContainsAllInventoryConsumers(inventory)
        ' Capture, and runtime below, also require every entry to be low risk, because the
        ' low-risk count must equal the same catalog count as the entry count.
        Dim captureReady As Boolean = captureReport IsNot Nothing AndAlso
            captureReport.EntryCount = expectedCaptureCount AndAlso
            captureReport.LowRiskCapturedCount = expectedCaptureCount AndAlso
            captureReport.ReadyForLowRiskRuntimeAlignmentPlanning AndAlso
            ContainsAllCaptureConsumers(captureReport)
        Dim runtimeReady As Boolean = runtimeAlignment IsNot Nothing AndAlso
            runtimeAlignment.EntryCount = expectedRuntimeCount AndAlso
            runtimeAlignment.LowRiskAlignedCount = expectedRuntimeCount AndAlso
            runtimeAlignment.ReadyForLowRiskFramePairingPlanning AndAlso
            ContainsAllRuntimeAlignmentConsumers(runtimeAlignment)
        Dim runtimeSurfaceVisualReady As Boolean = runtimeSurfaceVisualApplication IsNot Nothing AndAlso
            runtimeSurfaceVisualApplication.EntryCount = expectedRuntimeSurfaceVisualCount AndAlso
            runtimeSurfaceVisualApplication.ReadySurfaceCount = expectedRuntimeSurfaceVisualCount AndAlso
            runtimeSurfaceVisualApplication.ReadyForSurfaceVisualMaterialSelection AndAlso
            ContainsAllRuntimeSurfaceVisualConsumers(runtimeSurfaceVisualApplication)
        ' This stage is measured in plans rather than consumers. It must also cover exactly
        ' expectedProfileCount material profiles.
        Dim frameProofReady As Boolean = frameRuntimeProof IsNot Nothing AndAlso
            frameRuntimeProof.EntryCount = expectedFrameProofPlanCount AndAlso
            frameRuntimeProof.LowRiskFrameRuntimeProofPlanCount = expectedFrameProofPlanCount AndAlso
            frameRuntimeProof.MaterialProfileCoverageCount = expectedProfileCount AndAlso
            frameRuntimeProof.ReadyForFutureFrameRuntimeProofPlanning AndAlso
            ContainsAllFrameProofConsumers(frameRuntimeProof)
        ' Scope is cross-checked against four catalog-derived totals, so it can fail on its own
        ' reported counts even when each stage report matches.
        Dim scopeReady As Boolean = scope IsNot Nothing AndAlso
            scope.IsSurfaceOnlyScopeLocked AndAlso
            scope.InventoryEntryCount = expectedInventoryCount AndAlso
            scope.CapturedLowRiskSurfaceCount = expectedCaptureCount AndAlso
            scope.RuntimeAlignedSurfaceCount = expectedRuntimeCount AndAlso
            scope.FrameRuntimeProofPlanCount = expectedFrameProofPlanCount

        ' inventoryReady is the first term, so inventory drift also clears this flag. Every other
        ' stage report must state that interactive controls are excluded, and the catalog must
        ' agree.
        Dim interactiveControlsExcluded As Boolean = inventoryReady AndAlso
            captureReport IsNot Nothing AndAlso captureReport.ExcludesInteractiveControls AndAlso
            runtimeAlignment IsNot Nothing AndAlso runtimeAlignment.ExcludesInteractiveControls AndAlso
            runtimeSurfaceVisualApplication IsNot Nothing AndAlso runtimeSurfaceVisualApplication.ExcludesInteractiveControls AndAlso
            frameRuntimeProof IsNot Nothing AndAlso frameRuntimeProof.ExcludesInteractiveControls AndAlso
            scope IsNot Nothing AndAlso scope.KeepsInteractiveControlsOutOfSurfaceTreatment AndAlso
            DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope

        ' Checks only the catalog's own consistency. Inventory and capture counts must be
        ' positive, the capture, runtime and frame proof consumer counts must be equal, and the
        ' surface visual count must be at least the inventory count. For example, inventory 6,
        ' capture 4, runtime 4, frame 4 and surface visual 6 passes, while surface visual 5 fails.
        Dim consumerCountsAligned As Boolean = expectedInventoryCount > 0 AndAlso
            expectedCaptureCount > 0 AndAlso
            expectedRuntimeCount = expectedCaptureCount AndAlso
            expectedFrameProofConsumerCount = expectedRuntimeCount AndAlso
            Not (expectedRuntimeSurfaceVisualCount < expectedInventoryCount)

        ' Taken from the scope report alone; a Nothing scope gives False.
        Dim noParallelPath As Boolean = scope IsNot Nothing AndAlso scope.HasNoParallelMaterialOrFramePath

        ' Only the six stage flags decide the status; consumerCountsAligned,
        ' interactiveControlsExcluded and noParallelPath go to the report alone.
        Dim status As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus = DetermineStatus(
            inventoryReady,
            captureReady,
            runtimeReady,
            runtimeSurfaceVisualReady,
            frameProofReady,
            scopeReady)

        ' Argument order must match the report constructor: expected counts first, then actual
        ' entry counts with 0 for a missing report, then the nine flags.
        Return New DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport(
            "Surface Treatment Final Consumer/Proof Alignment",
            status,
            expectedInventoryCount,
            expectedCaptureCount,
            expectedRuntimeCount,
            expectedRuntimeSurfaceVisualCount,
            expectedFrameProofConsumerCount,
            expectedProfileCount,
            expectedFrameProofPlanCount,
            If(inventory Is Nothing, 0, inventory.EntryCount),
            If(captureReport Is Nothing, 0, captureReport.EntryCount),
            If(runtimeAlignment Is Nothing, 0, runtimeAlignment.EntryCount),
            If(runtimeSurfaceVisualApplication Is Nothing, 0, runtimeSurfaceVisualApplication.EntryCount),
            If(frameRuntimeProof Is Nothing, 0, frameRuntimeProof.EntryCount),
            inventoryReady,
            captureReady,
            runtimeReady,
            runtimeSurfaceVisualReady,
            frameProofReady,
            scopeReady,
            consumerCountsAligned,
            interactiveControlsExcluded,
            noParallelPath)
    End Function

    ''' <summary>
    ''' Checks run in pipeline order and the first False wins, so only the earliest drift is
    ''' reported. For example, if capture and scope both fail, the result is
    ''' BlockedByCurrentVisualCaptureDrift, and the scope failure stays hidden until capture
    ''' matches.
    ''' </summary>
    Private Shared Function DetermineStatus(
            ByVal inventoryMatchesCatalog As Boolean,
            ByVal captureMatchesCatalog As Boolean,
            ByVal runtimeMatchesCatalog As Boolean,
            ByVal runtimeApplicationMatchesCatalog As Boolean,
            ByVal frameProofMatchesCatalog As Boolean,
            ByVal surfaceOnlyScopeLocked As Boolean) As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus
        If Not inventoryMatchesCatalog Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByOwnershipInventoryDrift
        If Not captureMatchesCatalog Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByCurrentVisualCaptureDrift
        If Not runtimeMatchesCatalog Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByRuntimeAlignmentDrift
        If Not runtimeApplicationMatchesCatalog Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByRuntimeSurfaceVisualApplicationDrift
        If Not frameProofMatchesCatalog Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByFrameRuntimeProofDrift
        If Not surfaceOnlyScopeLocked Then Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedBySurfaceOnlyScopeDrift
        Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.Aligned
    End Function

    ''' <summary>
    ''' Each membership helper walks its stage's catalog list and stops at the first missing kind. A
    ''' Nothing report gives False and an empty catalog list gives True. Membership alone does not
    ''' detect extra entries; the caller's count comparison covers that.
    ''' </summary>
    Private Shared Function ContainsAllInventoryConsumers(
            ByVal report As DRAVOLIOSurfaceTreatmentOwnershipReport) As Boolean
        If report Is Nothing Then Return False

        For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()
            If Not report.ContainsConsumerKind(consumerKind) Then Return False
        Next

        Return True
    End Function

    Private Shared Function ContainsAllCaptureConsumers(
            ByVal report As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport) As Boolean
        If report Is Nothing Then Return False

        For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumers()
            If Not report.ContainsConsumerKind(consumerKind) Then Return False
        Next

        Return True
    End Function

    Private Shared Function ContainsAllRuntimeAlignmentConsumers(
            ByVal report As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport) As Boolean
        If report Is Nothing Then Return False

        For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumers()
            If Not report.ContainsConsumerKind(consumerKind) Then Return False
        Next

        Return True
    End Function

    Private Shared Function ContainsAllRuntimeSurfaceVisualConsumers(
            ByVal report As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport) As Boolean
        If report Is Nothing Then Return False

        For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
            ' This report type is queried through Contains rather than ContainsConsumerKind.
            If Not report.Contains(consumerKind) Then Return False
        Next

        Return True
    End Function

    Private Shared Function ContainsAllFrameProofConsumers(
            ByVal report As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport) As Boolean
        If report Is Nothing Then Return False

        For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumers()
            ' A kind passes only when the report holds a low-risk plan for it, not merely any
            ' entry.
            If Not report.ContainsLowRiskPlanFor(consumerKind) Then Return False
        Next

        Return True
    End Function

End Class

End Namespace
