Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Builds the ownership inventory from the consumer catalog. The low-risk consumers are owned
    ''' by the runtime surface visual; the others keep their documented painters as fallback.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Produces one entry per consumer the catalog lists, in catalog order. None of them is
        ''' Nothing, so the report keeps them all.
        ''' </summary>
        Friend Shared Function BuildCurrentSurfaceTreatmentInventory() As DRAVOLIOSurfaceTreatmentOwnershipReport
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentInventoryEntry)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()
                Dim lowRisk As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.IsLowRiskRuntimeAlignedConsumer(consumerKind)
                Dim runtimeVisual As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind)
                ' Low risk wins over runtime visual. A consumer that is both becomes
                ' SurfaceVisualOwned, runtime visual alone becomes DocumentedLegacyPainterSurface,
                ' and neither becomes CurrentVisualCaptureRequired. Unknown and
                ' BlockedByParallelPath never arise here, so HasCompleteOwnershipInventory depends
                ' only on the list being non-empty.
                Dim status As DRAVOLIOSurfaceTreatmentOwnershipStatus =
                    If(lowRisk, DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                       If(runtimeVisual, DRAVOLIOSurfaceTreatmentOwnershipStatus.DocumentedLegacyPainterSurface,
                          DRAVOLIOSurfaceTreatmentOwnershipStatus.CurrentVisualCaptureRequired))

                ' The arguments are positional. The owner name is the runtime visual type name for
                ' runtime-visual consumers and the literal "Legacy painter" otherwise. The
                ' material key is always "auto", and the low-risk flag fills two slots. The third
                ' argument is the enum member name of the consumer.
                entries.Add(New DRAVOLIOSurfaceTreatmentInventoryEntry(
                    consumerKind,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                    consumerKind.ToString(),
                    If(runtimeVisual, NameOf(DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual), "Legacy painter"),
                    NameOf(DRAVOLIOSurfaceFramePainter),
                    NameOf(DRAVOLIOSurfaceTreatmentConsumerCatalog),
                    "auto",
                    "platform.default",
                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                    status,
                    runtimeVisual,
                    lowRisk,
                    lowRisk,
                    True,
                    If(lowRisk, "Low-risk runtime surface visual route.", "Runtime surface visual with the documented painter as fallback.")))
            Next

            Return New DRAVOLIOSurfaceTreatmentOwnershipReport(entries)
        End Function

    End Class

End Namespace
