Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Checks each runtime surface visual consumer: "auto" must keep the current visual, and the
    ''' example material must resolve to a registered material through the runtime resolver.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationBuilder

        Private Const ExampleMaterialKey As String = "surface.material.crystal-ice"

        ''' <summary>
        ''' The private constructor leaves the shared builder below as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function BuildRuntimeSurfaceVisualApplicationReadiness() As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry)()

            ' Builds one entry per consumer that the catalog lists, in the catalog's order. An
            ' empty list gives a report with no entries, which the report treats as not ready.
            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
                ' Both resolutions use the same default low-risk frame strength, so the two checks
                ' differ only in the requested material key.
                Dim strength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultLowRiskRuntimeFrameStrength(consumerKind)
                Dim autoResolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, "auto", strength)
                Dim exampleResolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, ExampleMaterialKey, strength)

                ' A missing resolution counts as not preserving the default instead of throwing;
                ' only the exact ResolvedDefaultPreservesCurrentVisual status passes.
                Dim preservesDefault As Boolean = autoResolution IsNot Nothing AndAlso
                    autoResolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedDefaultPreservesCurrentVisual
                Dim usesResolver As Boolean = exampleResolution IsNot Nothing AndAlso exampleResolution.IsCompatibleForCurrentRuntime
                ' A missing example resolution yields an empty key, so the length test on the next
                ' line sets usesRegistry to False without consulting the registry.
                Dim resolvedKey As String = If(exampleResolution Is Nothing, String.Empty, exampleResolution.ResolvedMaterialKey)
                ' The resolved key, not ExampleMaterialKey, must be registered. A compatible
                ' resolution whose key is absent from the registry still fails this check.
                Dim usesRegistry As Boolean = resolvedKey.Length > 0 AndAlso DRAVOLIOSurfaceMaterialRegistry.Contains(resolvedKey)
                Dim excludesInteractive As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(consumerKind)

                Dim status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
                ' The first failing check decides the status: unsupported consumer, then
                ' interactive-control scope, then an incomplete resolver. Only when all three pass
                ' is the consumer ready. The loop already iterates the runtime surface visual
                ' consumers, so this first branch fires only if that list and
                ' IsRuntimeSurfaceVisualConsumer disagree.
                If Not DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind) Then
                    status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByUnsupportedConsumer
                ElseIf Not excludesInteractive Then
                    status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByInteractiveControlScope
                ElseIf Not (preservesDefault AndAlso usesResolver AndAlso usesRegistry) Then
                    ' All three resolver flags must hold. For example, preservesDefault and
                    ' usesResolver both True with usesRegistry False lands here.
                    status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.BlockedByIncompleteResolver
                Else
                    status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.ReadyForSurfaceVisualMaterialSelection
                End If

                ' The entry keeps the requested keys, the resolved key and every flag beside the
                ' status, so a reader can see which condition blocked a consumer. The last
                ' argument is passed empty.
                entries.Add(New DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry(
                    consumerKind,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                    status,
                    "auto",
                    ExampleMaterialKey,
                    resolvedKey,
                    preservesDefault,
                    usesResolver,
                    usesRegistry,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(consumerKind),
                    excludesInteractive,
                    String.Empty))
            Next

            ' The report drops any null entries and counts readiness from the entries themselves.
            Return New DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport(entries)
        End Function

    End Class

End Namespace
