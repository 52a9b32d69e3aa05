Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Plans a frame runtime proof for every proof consumer and registered material profile. A
    ''' plan is low risk when the consumer is aligned with the runtime route and the material has a
    ''' recommended frame.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the runtime alignment report again on every call. It then pairs every proof
        ''' consumer with every registered profile, so 4 consumers and 5 non-Nothing profiles give
        ''' 20 plans.
        ''' </summary>
        Friend Shared Function BuildFrameRuntimeProofPlanning() As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport
            Dim alignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport = DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()
            ' A Nothing catalog result is treated as no profiles. That yields no plans and so a
            ' report that is not ready.
            Dim profiles As DRAVOLIOSurfaceTreatmentMaterialProfile() = If(DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles(), Array.Empty(Of DRAVOLIOSurfaceTreatmentMaterialProfile)())
            Dim plans As New List(Of DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport.Plan)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumers()
                ' A consumer missing from the alignment report counts as not aligned, as do
                ' PlannedFramePairingOnly and BlockedByIncompleteResolver. Only the aligned route
                ' status passes.
                Dim aligned As Boolean = alignment.StatusFor(consumerKind) = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.AlignedLowRiskRuntimeSurfaceVisualRoute

                For Each profile As DRAVOLIOSurfaceTreatmentMaterialProfile In profiles
                    ' Nothing profiles add no plan, so they count toward neither EntryCount nor
                    ' material coverage.
                    If profile Is Nothing Then Continue For

                    Dim status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus
                    ' Alignment is checked before the frame key, so an unaligned consumer is
                    ' blocked on alignment even when the profile has a recommended frame.
                    If Not aligned Then
                        status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByRuntimeAlignmentEvidence
                    ElseIf String.IsNullOrWhiteSpace(profile.RecommendedFrameKey) Then
                        status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.BlockedByFramePairingEvidence
                    Else
                        status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof
                    End If

                    plans.Add(New DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport.Plan(consumerKind, profile.MaterialKey, status))
                Next
            Next

            Return New DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport(plans)
        End Function

    End Class

End Namespace
