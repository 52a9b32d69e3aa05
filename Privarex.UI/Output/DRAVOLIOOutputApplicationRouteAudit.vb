Option Strict On
Option Explicit On

Imports Privarex.UI.Application
Imports Privarex.UI.Certification

Namespace Output

    ''' <summary>
    ''' Checks the Output route that DRAVOLIOApplication.Output exposes: the SDK catalog is closed
    ''' and leaves out the evidence bundle, every supported text artifact exports to memory with
    ''' content, and PDF, printing and the evidence bundle answer Unsupported.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteAudit

        ''' <summary>
        ''' Blocks instances, so VerifyCurrent is the only way in.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds its own gateway and findings list, and returns after at most one early
        ''' exit, when the catalog is missing or empty.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOOutputApplicationRouteReport
            Dim findings As New List(Of DRAVOLIODeadPathClosureFinding)()
            Dim gateway As New DRAVOLIOApplicationOutputGateway()
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = gateway.CreateProductCapabilityCatalog()

            ' Stops here with this single finding, because every later check reads the catalog.
            ' OrElse short-circuits, so CapabilityCount is never read on Nothing.
            If catalog Is Nothing OrElse catalog.CapabilityCount = 0 Then
                findings.Add(New DRAVOLIODeadPathClosureFinding("output.catalog", DRAVOLIODeadPathClosureFindingSeverity.Error, "The application Output route returned no capability catalog."))
                Return New DRAVOLIOOutputApplicationRouteReport(findings)
            End If
            ' An open catalog adds an error but does not stop the run.
            If Not catalog.IsProductCatalogClosed Then
                findings.Add(New DRAVOLIODeadPathClosureFinding("output.catalog.closed", DRAVOLIODeadPathClosureFindingSeverity.Error, "The Output capability catalog still holds declared-only capabilities."))
            End If
            ' Asks the catalog; the same pair is tried again below through an actual export.
            If catalog.CanExport(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json) Then
                findings.Add(New DRAVOLIODeadPathClosureFinding("output.catalog.bundle", DRAVOLIODeadPathClosureFindingSeverity.Error, "The SDK catalog offers the release-evidence bundle."))
            End If

            For Each capability As DRAVOLIOOutputCapability In catalog.Capabilities
                ' Exports only Supported capabilities and skips VisualCapture.
                If capability.Status <> DRAVOLIOOutputCapabilityStatus.Supported OrElse capability.ArtifactKind = DRAVOLIOOutputArtifactKind.VisualCapture Then Continue For
                Dim result As DRAVOLIOOutputResult = gateway.Export(New DRAVOLIOOutputRequest(capability.ArtifactKind, capability.Format, DRAVOLIOOutputTarget.Memory(), Nothing))
                ' OrElse short-circuits, so Content is read only on a non-Nothing, succeeded
                ' result. The finding id ends with the capability id.
                If result Is Nothing OrElse Not result.Succeeded OrElse result.Content.Length = 0 Then
                    findings.Add(New DRAVOLIODeadPathClosureFinding("output.export." & capability.CapabilityId, DRAVOLIODeadPathClosureFindingSeverity.Error, "Supported capability did not export to memory: " & If(result Is Nothing, "no result", result.Summary)))
                End If
            Next

            ' These three probes run whatever the loop found.
            ExpectUnsupported(findings, gateway, DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf)
            ExpectUnsupported(findings, gateway, DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer)
            ExpectUnsupported(findings, gateway, DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json)
            Return New DRAVOLIOOutputApplicationRouteReport(findings)
        End Function

        ''' <summary>
        ''' Adds at most one finding per probe, with an id such as "output.unsupported.PdfDocument".
        ''' </summary>
        Private Shared Sub ExpectUnsupported(findings As List(Of DRAVOLIODeadPathClosureFinding), gateway As DRAVOLIOApplicationOutputGateway, kind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat)
            Dim result As DRAVOLIOOutputResult = gateway.Export(New DRAVOLIOOutputRequest(kind, format, DRAVOLIOOutputTarget.Memory(), Nothing))
            ' A Nothing result also counts as not answering Unsupported.
            If result Is Nothing OrElse result.Status <> DRAVOLIOOutputOperationStatus.Unsupported Then
                findings.Add(New DRAVOLIODeadPathClosureFinding("output.unsupported." & kind.ToString(), DRAVOLIODeadPathClosureFindingSeverity.Error, kind.ToString() & "/" & format.ToString() & " must answer Unsupported but answered " & If(result Is Nothing, "nothing", result.Status.ToString()) & "."))
            End If
        End Sub

    End Class

End Namespace
