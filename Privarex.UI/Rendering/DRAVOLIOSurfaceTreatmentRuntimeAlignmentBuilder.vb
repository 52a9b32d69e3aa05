Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Aligns each low-risk consumer with the runtime surface visual: both the default key and an
    ''' explicit registered material must resolve for the consumer's runtime frame strength.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a new report on each call from the catalog and the runtime switch state. The
        ''' frame proof planner calls it and treats only AlignedLowRiskRuntimeSurfaceVisualRoute as
        ''' aligned.
        ''' </summary>
        Friend Shared Function BuildLowRiskRuntimeAlignment() As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport
            Dim statuses As New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumers()
                Dim strength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultLowRiskRuntimeFrameStrength(consumerKind)
                ' The default key and the explicit crystal-ice key are resolved at the same
                ' strength, so alignment needs both paths to resolve.
                Dim defaultResolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, "auto", strength)
                ' Reduced transparency is left at its False default, so this key falls back only
                ' when unregistered. ResolvedWithMaterialFallback still counts as compatible.
                Dim explicitResolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, "surface.material.crystal-ice", strength)

                Dim status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
                ' The Nothing tests come first and OrElse short-circuits, so the compatibility
                ' properties are never read on Nothing.
                If defaultResolution Is Nothing OrElse explicitResolution Is Nothing OrElse
                   Not defaultResolution.IsCompatibleForCurrentRuntime OrElse Not explicitResolution.IsCompatibleForCurrentRuntime Then
                    status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.BlockedByIncompleteResolver
                ElseIf DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind) Then
                    status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.AlignedLowRiskRuntimeSurfaceVisualRoute
                Else
                    status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.PlannedFramePairingOnly
                End If

                ' Indexer assignment, so a duplicate catalog entry overwrites the earlier status
                ' instead of throwing.
                statuses(consumerKind) = status
            Next

            Return New DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport(statuses)
        End Function

    End Class

End Namespace
