Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Captures each capture consumer's current visual: the default key must resolve through the
    ''' runtime surface visual for the consumer's capture frame strength.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder

        ''' <summary>
        ''' The private constructor keeps this type from being instantiated; it only holds the
        ''' shared builder.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a new report on each call. It reads the catalog and, through the resolver, the
        ''' runtime switch state at call time, so two calls can differ if that state changes between
        ''' them.
        ''' </summary>
        Friend Shared Function BuildLowRiskCurrentVisualCapture() As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport
            Dim statuses As New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus)()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumers()
                Dim strength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceTreatmentConsumerCatalog.DefaultCurrentVisualCaptureFrameStrength(consumerKind)
                ' Asks how the default key "auto" resolves for this consumer at its capture frame
                ' strength. A blocked or unknown resolution makes it incompatible.
                Dim resolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(consumerKind, "auto", strength)

                Dim status As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus
                ' The checks run in order and the first match decides. An incompatible resolution
                ' outranks a consumer that is not low-risk aligned, and both outrank the
                ' frame-strength test.
                If resolution Is Nothing OrElse Not resolution.IsCompatibleForCurrentRuntime Then
                    status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.BlockedByIncompleteResolution
                ElseIf Not DRAVOLIOSurfaceTreatmentConsumerCatalog.IsLowRiskRuntimeAlignedConsumer(consumerKind) Then
                    status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.BlockedLegacyPainterRequiresCapture
                ElseIf [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), strength) Then
                    ' A strength that is a defined member of the enum gets the coverage variant. A
                    ' cast integer with no matching member falls through to the plain default
                    ' status. The report counts both as captured.
                    status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage
                Else
                    status = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefault
                End If

                ' Indexer assignment rather than Add, so a consumer listed twice by the catalog
                ' keeps its last status instead of throwing.
                statuses(consumerKind) = status
            Next

            ' The report copies this dictionary, so the report does not depend on this local map
            ' afterwards.
            Return New DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport(statuses)
        End Function

    End Class

End Namespace
