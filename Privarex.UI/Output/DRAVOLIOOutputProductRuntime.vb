' Serves as a stateless export facade: it describes which output artifacts can be produced and
' produces them. The artifacts are capability catalogs, a readiness manifest, and chart and report
' manifests in JSON or plain text, plus a PNG visual capture and an evidence bundle that writes
' several of these together. Export validates a request first. It then sends text artifacts
' through BuildContent and WriteTextArtifact, the PNG through ExportVisualCapture and
' WriteBinaryArtifact, and the bundle through ExportProductEvidenceBundle, which calls Export
' again for each supporting artifact. Failures are returned as result values with a reason rather
' than thrown, and JSON is assembled by hand through AppendJsonProperty and EscapeJson. Catalogs
' and snapshots are rebuilt on every call, and one stem-plus-extension naming scheme is shared by
' the catalog and the file writers.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Privarex.UI.Reporting
Imports Privarex.UI.Verification
Imports Privarex.UI.Visualization

Namespace Output

    ''' <summary>
    ''' Has only Shared members and a private constructor, so callers use it as a static facade and
    ''' no instance state exists between calls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputProductRuntime

        ''' <summary>
        ''' Used when the options carry no VisualScenarioId, and echoed in the PNG success details.
        ''' If the catalog lacks even this id, ResolveVisualScenario falls back to the first
        ''' scenario it finds.
        ''' </summary>
        Private Const DefaultVisualCaptureScenarioId As String = "showcase-real-buttons-light-1x"

        ''' <summary>
        ''' Private so the class cannot be constructed; every entry point is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the product catalog's list under an empty route name, so the evidence-bundle
        ''' entry is included.
        ''' </summary>
        Friend Shared Function GetCapabilities() As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Return GetCapabilityCatalog(String.Empty).Capabilities
        End Function

        ''' <summary>
        ''' Product-facing catalog that includes the evidence-bundle entry: twelve entries, ten
        ''' Supported and two NotAvailable.
        ''' </summary>
        Friend Shared Function GetCapabilityCatalog(routeName As String) As DRAVOLIOOutputCapabilityCatalog
            Return CreateCapabilityCatalog(routeName, includeProductEvidenceBundle:=True)
        End Function

        ''' <summary>
        ''' SDK-facing catalog, identical to the product one except that the evidence-bundle entry
        ''' is left out, giving eleven entries. Export never consults either catalog, so a bundle
        ''' request still goes through Export whichever catalog the caller read.
        ''' </summary>
        Friend Shared Function GetSdkCapabilityCatalog(routeName As String) As DRAVOLIOOutputCapabilityCatalog
            Return CreateCapabilityCatalog(routeName, includeProductEvidenceBundle:=False)
        End Function

        ''' <summary>
        ''' Builds a fresh list on each call, and this order is the order in which the catalog JSON
        ''' and text list their entries. The four text manifests come as Json/PlainText pairs,
        ''' followed by the PNG capture.
        ''' </summary>
        Private Shared Function CreateCapabilityCatalog(routeName As String, includeProductEvidenceBundle As Boolean) As DRAVOLIOOutputCapabilityCatalog
            Dim capabilities As New List(Of DRAVOLIOOutputCapability)() From {
                CreateCapability("output-capability-catalog-json", "Output capability catalog", DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported, "Exports the public Output capability catalog as JSON for SDK consumers and dashboards.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("output-capability-catalog-text", "Output capability catalog", DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputCapabilityStatus.Supported, "Exports the public Output capability catalog as plain text.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("platform-readiness-json", "Platform readiness manifest", DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported, "Exports public Output readiness facts as JSON.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("platform-readiness-text", "Platform readiness manifest", DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputCapabilityStatus.Supported, "Exports public Output readiness facts as plain text.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("chart-foundation-json", "Chart foundation manifest", DRAVOLIOOutputArtifactKind.ChartFoundationManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported, "Exports chart/visualization foundation facts without exposing internal chart builders.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("chart-foundation-text", "Chart foundation manifest", DRAVOLIOOutputArtifactKind.ChartFoundationManifest, DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputCapabilityStatus.Supported, "Exports chart/visualization foundation facts as plain text.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("report-preview-json", "Report preview manifest", DRAVOLIOOutputArtifactKind.ReportPreviewManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported, "Exports report/print preview facts without invoking OS printing.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("report-preview-text", "Report preview manifest", DRAVOLIOOutputArtifactKind.ReportPreviewManifest, DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputCapabilityStatus.Supported, "Exports report/print preview facts as plain text.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True),
                CreateCapability("visual-capture-png", "Visual capture image", DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png, DRAVOLIOOutputCapabilityStatus.Supported, "Exports an official Render Verification visual-capture scenario as PNG through the governed capture host.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True)
            }

            ' The bundle entry goes after the PNG capture and before the two NotAvailable entries,
            ' so both variants end with the unavailable entries.
            If includeProductEvidenceBundle Then
                capabilities.Add(CreateCapability("output-evidence-bundle-json", "Output evidence bundle", DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported, "Internal release-evidence route that materializes the supported Output evidence artifacts together.", supportsMemoryTarget:=True, supportsFileTarget:=True, supportsDirectoryTarget:=True))
            End If

            ' NotAvailable entries declare no target kinds, and CreateCapability gives them an
            ' empty default file name because their status is not Supported. When requested,
            ' ResolveUnsupportedReason reports these two kinds as UnsupportedArtifact.
            capabilities.Add(CreateCapability("pdf-document", "PDF document", DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputCapabilityStatus.NotAvailable, "Not claimed until a real PDF encoder is connected.", supportsMemoryTarget:=False, supportsFileTarget:=False, supportsDirectoryTarget:=False))
            capabilities.Add(CreateCapability("printer-job", "Printer job", DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer, DRAVOLIOOutputCapabilityStatus.NotAvailable, "Not claimed until a deliberate OS printing route is connected.", supportsMemoryTarget:=False, supportsFileTarget:=False, supportsDirectoryTarget:=False))
            ' A Nothing route name is stored as an empty string, so the serialized route is never
            ' null.
            Return New DRAVOLIOOutputCapabilityCatalog(If(routeName, String.Empty), capabilities)
        End Function

        ''' <summary>
        ''' Derives the default file name from kind and format. The optional target flags default to
        ''' True, though every call in this class passes all three explicitly.
        ''' </summary>
        Private Shared Function CreateCapability(capabilityId As String, name As String, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, status As DRAVOLIOOutputCapabilityStatus, description As String, Optional supportsMemoryTarget As Boolean = True, Optional supportsFileTarget As Boolean = True, Optional supportsDirectoryTarget As Boolean = True) As DRAVOLIOOutputCapability
            ' Only supported non-printer entries get a file name, for example
            ' "dravolio-chart-foundation.json".
            Dim defaultFileName As String = If(status = DRAVOLIOOutputCapabilityStatus.Supported AndAlso format <> DRAVOLIOOutputFormat.Printer, CreateDefaultArtifactFileName(artifactKind, format), String.Empty)
            Return New DRAVOLIOOutputCapability(capabilityId, name, artifactKind, format, status, description, defaultFileName, supportsMemoryTarget, supportsFileTarget, supportsDirectoryTarget)
        End Function

        ''' <summary>
        ''' Product readiness, whose capability list includes the evidence bundle; both
        ''' BuildReadinessContent and the bundle manifest use this variant.
        ''' </summary>
        Friend Shared Function CreateReadinessSnapshot(routeName As String) As DRAVOLIOOutputReadinessSnapshot
            Return CreateReadinessSnapshotCore(routeName, includeProductEvidenceBundle:=True)
        End Function

        ''' <summary>
        ''' SDK readiness: the same facts, but the capability list omits the evidence bundle.
        ''' </summary>
        Friend Shared Function CreateSdkReadinessSnapshot(routeName As String) As DRAVOLIOOutputReadinessSnapshot
            Return CreateReadinessSnapshotCore(routeName, includeProductEvidenceBundle:=False)
        End Function

        ''' <summary>
        ''' Rebuilds the sample chart and report snapshots on each call, so readiness reflects
        ''' whatever those builders report at that moment.
        ''' </summary>
        Private Shared Function CreateReadinessSnapshotCore(routeName As String, includeProductEvidenceBundle As Boolean) As DRAVOLIOOutputReadinessSnapshot
            Dim chartSnapshot As DRAVOLIOChartFoundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            Dim reportSnapshot As DRAVOLIOReportPreviewSnapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            ' The public-facade flag is the constant True. The chart and report flags are False
            ' when a builder returns Nothing or reports not ready. The raw route name is passed to
            ' CreateCapabilityCatalog, which applies its own Nothing check.
            Return New DRAVOLIOOutputReadinessSnapshot(If(routeName, String.Empty), True, chartSnapshot IsNot Nothing AndAlso chartSnapshot.ReadyForDashboardVisualizationFoundation, reportSnapshot IsNot Nothing AndAlso reportSnapshot.ReadyForSimplePrintableReports, CreateCapabilityCatalog(routeName, includeProductEvidenceBundle).Capabilities)
        End Function

        ''' <summary>
        ''' Single entry point for every export, with checks in a fixed order: Nothing request,
        ''' invalid target, unsupported kind/format pair, then routing by kind. Only the four text
        ''' manifests fall through to the Try block below; the bundle and PNG routes do their own
        ''' exception mapping.
        ''' </summary>
        Friend Shared Function Export(request As DRAVOLIOOutputRequest, routeName As String) As DRAVOLIOOutputResult
            If request Is Nothing Then
                ' With no request to read from, the failure reports PlatformReadinessManifest/Json
                ' as placeholder kind and format, with a Nothing target.
                Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, DRAVOLIOOutputFormat.Json, Nothing, DRAVOLIOOutputFailureReason.InvalidRequest, "Output request was Nothing.", Nothing)
            End If
            ' Validity is decided by the request type itself; any invalid request is reported as
            ' MissingTarget, whatever the cause.
            If Not request.IsValid Then
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.MissingTarget, "Output request target is missing or invalid.", Nothing)
            End If
            ' Unsupported pairs return Unsupported rather than Failed, with the requested kind and
            ' format listed in the details. For example, PdfDocument/Pdf gives UnsupportedArtifact
            ' and VisualCapture/Json gives UnsupportedFormat.
            If Not IsSupported(request.ArtifactKind, request.Format) Then
                Return DRAVOLIOOutputResult.Unsupported(request.ArtifactKind, request.Format, request.Target, ResolveUnsupportedReason(request.ArtifactKind, request.Format), "The requested Output artifact/format is not supported by the current product facade.", New String() {"Requested artifact: " & request.ArtifactKind.ToString(), "Requested format: " & request.Format.ToString()})
            End If
            ' The bundle route calls back into Export for its supporting artifacts. None of those
            ' are bundles, so the recursion goes only one level deep.
            If request.ArtifactKind = DRAVOLIOOutputArtifactKind.ProductEvidenceBundle Then
                Return ExportProductEvidenceBundle(request, routeName)
            End If
            ' The capture produces binary PNG bytes, so it cannot use the string-based
            ' BuildContent path.
            If request.ArtifactKind = DRAVOLIOOutputArtifactKind.VisualCapture Then
                Return ExportVisualCapture(request)
            End If

            Try
                ' Nothing options fall back to DefaultOptions here and again for the write, so
                ' both steps work from default settings.
                Dim content As String = BuildContent(request.ArtifactKind, request.Format, routeName, If(request.Options, DRAVOLIOOutputOptions.DefaultOptions()))
                ' Empty content means the chart or report snapshot was missing or not ready, so it
                ' is reported as FoundationNotReady instead of writing an empty file.
                If content.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.FoundationNotReady, "The selected Output foundation produced no artifact content.", Nothing)
                End If

                Dim artifactPath As String = String.Empty
                ' Memory targets are never written: the result carries the content with an empty
                ' path. File and Directory targets get the absolute path that WriteTextArtifact
                ' returns.
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    artifactPath = WriteTextArtifact(request.Target, request.ArtifactKind, request.Format, content, If(request.Options, DRAVOLIOOutputOptions.DefaultOptions()))
                End If

                Return DRAVOLIOOutputResult.Success(request.ArtifactKind, request.Format, request.Target.Kind, artifactPath, content, "Output artifact exported successfully.", New String() {"Artifact: " & request.ArtifactKind.ToString(), "Format: " & request.Format.ToString(), "Target: " & request.Target.Kind.ToString()})
            Catch ex As IOException
                ' This also catches the writers' own guard exceptions, such as an empty path or an
                ' existing file with overwriting off, and reports them all as
                ' DestinationWriteFailed.
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output destination write failed.", New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                ' UnauthorizedAccessException does not derive from IOException, so it needs its
                ' own catch before the general one.
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output destination was not writable.", New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                ' Anything else, including exceptions from the chart or report builders, becomes
                ' InternalError with the exception message as the only detail.
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.InternalError, "Output export failed before completion.", New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Produces PNG bytes, writes them unless the target is Memory, and returns a binary
        ''' success. Exceptions are mapped to reasons: an unresolvable scenario to ScenarioNotFound,
        ''' write problems to DestinationWriteFailed, and anything else to InternalError.
        ''' </summary>
        Private Shared Function ExportVisualCapture(request As DRAVOLIOOutputRequest) As DRAVOLIOOutputResult
            Try
                Dim options As DRAVOLIOOutputOptions = If(request.Options, DRAVOLIOOutputOptions.DefaultOptions())
                Dim contentBytes As Byte() = BuildVisualCapturePng(options)
                ' An empty array comes from BuildVisualCapturePng when the bitmap has no pixels or
                ' encoding yields nothing. That is reported as an encoding failure, not a scenario
                ' failure.
                If contentBytes Is Nothing OrElse contentBytes.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.OutputEncodingFailed, "The visual-capture route produced no PNG bytes.", Nothing)
                End If

                Dim artifactPath As String = String.Empty
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    artifactPath = WriteBinaryArtifact(request.Target, request.ArtifactKind, request.Format, contentBytes, options)
                End If

                ' The details name the requested or default scenario id. This can differ from the
                ' scenario actually captured when ResolveVisualScenario fell back to the first
                ' catalog entry.
                Return DRAVOLIOOutputResult.SuccessBinary(request.ArtifactKind, request.Format, request.Target.Kind, artifactPath, contentBytes, "Visual capture PNG exported successfully.", New String() {"Artifact: " & request.ArtifactKind.ToString(), "Format: " & request.Format.ToString(), "Scenario: " & ResolveVisualScenarioId(options), "Bytes: " & contentBytes.Length.ToString(CultureInfo.InvariantCulture)})
            Catch ex As InvalidDataException
                ' InvalidDataException is what this class throws when no scenario can be resolved,
                ' so it maps to ScenarioNotFound. It is caught before the IOException handler.
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.ScenarioNotFound, "Visual-capture scenario could not be resolved.", New String() {If(ex.Message, String.Empty)})
            Catch ex As IOException
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output destination write failed.", New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output destination was not writable.", New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                ' Unexpected failures from capture or encoding end here as InternalError, carrying
                ' only the exception message.
                Return DRAVOLIOOutputResult.Failed(request.ArtifactKind, request.Format, request.Target, DRAVOLIOOutputFailureReason.InternalError, "Visual capture export failed before completion.", New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' For a Directory target this first exports five supporting artifacts into that directory
        ''' and requires each one to succeed with a file path. It then writes a JSON manifest that
        ''' lists them with their sizes. For File and Memory targets nothing else is exported, so
        ''' the manifest lists no supporting artifacts.
        ''' </summary>
        Private Shared Function ExportProductEvidenceBundle(request As DRAVOLIOOutputRequest, routeName As String) As DRAVOLIOOutputResult
            Try
                Dim options As DRAVOLIOOutputOptions = If(request.Options, DRAVOLIOOutputOptions.DefaultOptions())
                Dim supportingResults As New List(Of DRAVOLIOOutputResult)()
                Dim resolvedBundleRootPath As String = ResolveBundleRootPath(request.Target)
                If request.Target.Kind = DRAVOLIOOutputTargetKind.Directory Then
                    ' Created up front so the supporting exports, and later the manifest, all
                    ' write into an existing folder.
                    Directory.CreateDirectory(resolvedBundleRootPath)
                    ' The supporting set, in order, is capability catalog JSON, readiness JSON,
                    ' chart JSON, report preview plain text, and the visual PNG. The same options
                    ' flow into each one, so with OverwriteExisting off a repeat bundle into the
                    ' same directory fails because the supporting files already exist.
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.CapabilityCatalogManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(resolvedBundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ReadinessManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(resolvedBundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ChartFoundationManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(resolvedBundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputTarget.Directory(resolvedBundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.VisualCapturePng(DRAVOLIOOutputTarget.Directory(resolvedBundleRootPath), options), routeName))

                    ' Checked only after all five exports have run. Files written by earlier
                    ' successes therefore remain on disk when a later export fails, and the
                    ' failure details list every result, successful or not.
                    For Each supportingResult As DRAVOLIOOutputResult In supportingResults
                        If supportingResult Is Nothing OrElse Not supportingResult.Succeeded OrElse supportingResult.ArtifactPath.Length = 0 Then
                            Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target, DRAVOLIOOutputFailureReason.FoundationNotReady, "The Output evidence bundle could not materialize all supporting artifacts.", CreateBundleFailureDetails(supportingResults))
                        End If
                    Next
                End If

                ' Built only after the supporting files exist, so ResolveArtifactByteCount can
                ' read their sizes from disk.
                Dim manifestContent As String = BuildProductEvidenceBundleManifest(routeName, request.Target, supportingResults, options)
                If manifestContent.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target, DRAVOLIOOutputFailureReason.OutputEncodingFailed, "The Output evidence bundle manifest was empty.", Nothing)
                End If

                Dim artifactPath As String = String.Empty
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    ' For a Directory target the manifest lands beside its supporting files as
                    ' "dravolio-output-product-bundle.json".
                    artifactPath = WriteTextArtifact(request.Target, DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, manifestContent, options)
                End If

                ' The success details start with the target kind and add one path per supporting
                ' artifact.
                Return DRAVOLIOOutputResult.Success(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target.Kind, artifactPath, manifestContent, "Output evidence bundle manifest exported successfully.", CreateBundleSuccessDetails(request.Target, supportingResults))
            Catch ex As IOException
                ' At this level, exceptions mainly come from creating the directory, writing the
                ' manifest or reading file sizes; each supporting export maps its own exceptions
                ' into its result.
                Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output evidence bundle destination write failed.", New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target, DRAVOLIOOutputFailureReason.DestinationWriteFailed, "Output evidence bundle destination was not writable.", New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                Return DRAVOLIOOutputResult.Failed(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, request.Target, DRAVOLIOOutputFailureReason.InternalError, "Output evidence bundle export failed before completion.", New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Dispatches the four text manifest kinds. Export routes bundles and captures elsewhere
        ''' and rejects unsupported pairs before calling this, so Case Else is reached only by kinds
        ''' that IsSupported already turns away. Only the report builder uses the options.
        ''' </summary>
        Private Shared Function BuildContent(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, routeName As String, options As DRAVOLIOOutputOptions) As String
            Select Case artifactKind
                Case DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog
                    Return BuildCapabilityCatalogContent(format, routeName)
                Case DRAVOLIOOutputArtifactKind.PlatformReadinessManifest
                    Return BuildReadinessContent(format, routeName)
                Case DRAVOLIOOutputArtifactKind.ChartFoundationManifest
                    Return BuildChartContent(format)
                Case DRAVOLIOOutputArtifactKind.ReportPreviewManifest
                    Return BuildReportContent(format, options)
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Always serializes the product catalog through GetCapabilityCatalog, so the bundle entry
        ''' appears even for SDK callers. The JSON has top-level scalars followed by a capabilities
        ''' array of objects.
        ''' </summary>
        Private Shared Function BuildCapabilityCatalogContent(format As DRAVOLIOOutputFormat, routeName As String) As String
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = GetCapabilityCatalog(routeName)
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "output-capability-catalog", True, 1)
                AppendJsonProperty(json, "route", catalog.RouteName, True, 1)
                AppendJsonProperty(json, "capabilityCount", catalog.CapabilityCount, True, 1)
                AppendJsonProperty(json, "supportedCapabilityCount", catalog.SupportedCapabilityCount, True, 1)
                AppendJsonProperty(json, "declaredCapabilityCount", catalog.DeclaredCapabilityCount, True, 1)
                AppendJsonProperty(json, "notAvailableCapabilityCount", catalog.NotAvailableCapabilityCount, True, 1)
                ' The last scalar still passes True for its comma flag, because the capabilities
                ' array follows it.
                AppendJsonProperty(json, "productCatalogClosed", catalog.IsProductCatalogClosed, True, 1)
                ' Array brackets are indented two spaces and item braces four, which lines up with
                ' AppendJsonProperty's indent level times two: level 1 is two spaces and level 3
                ' is six.
                json.Append(New String(" "c, 2)).AppendLine("""capabilities"": [")
                For i As Integer = 0 To catalog.Capabilities.Count - 1
                    Dim capability As DRAVOLIOOutputCapability = catalog.Capabilities(i)
                    json.Append(New String(" "c, 4)).AppendLine("{")
                    AppendJsonProperty(json, "id", capability.CapabilityId, True, 3)
                    AppendJsonProperty(json, "name", capability.Name, True, 3)
                    AppendJsonProperty(json, "artifactKind", capability.ArtifactKind.ToString(), True, 3)
                    AppendJsonProperty(json, "format", capability.Format.ToString(), True, 3)
                    AppendJsonProperty(json, "status", capability.Status.ToString(), True, 3)
                    AppendJsonProperty(json, "defaultFileName", capability.DefaultFileName, True, 3)
                    AppendJsonProperty(json, "targets", capability.TargetSummary, True, 3)
                    AppendJsonProperty(json, "description", capability.Description, False, 3)
                    json.Append(New String(" "c, 4)).Append("}")
                    ' With twelve entries, indices 0 to 10 get a trailing comma and index 11 does
                    ' not, keeping the array valid JSON.
                    If i < catalog.Capabilities.Count - 1 Then json.Append(",")
                    json.AppendLine()
                Next
                json.Append(New String(" "c, 2)).AppendLine("]")
                json.AppendLine("}")
                Return json.ToString()
            End If

            ' Any format other than Json falls through to plain text; Export only lets PlainText
            ' reach this point.
            Dim text As New StringBuilder()
            text.AppendLine("Privarex UI Output capability catalog")
            text.AppendLine("Route: " & catalog.RouteName)
            text.AppendLine(catalog.Summary)
            For Each capability As DRAVOLIOOutputCapability In catalog.Capabilities
                If capability IsNot Nothing Then
                    ' Writes one line per non-null capability: id, status, kind/format, target
                    ' summary and default file name. NotAvailable entries end with nothing after
                    ' the last bar, because their file name is empty.
                    text.AppendLine("- " & capability.CapabilityId & " | " & capability.Status.ToString() & " | " & capability.ArtifactKind.ToString() & "/" & capability.Format.ToString() & " | " & capability.TargetSummary & " | " & capability.DefaultFileName)
                End If
            Next
            Return text.ToString()
        End Function

        ''' <summary>
        ''' Uses the product readiness snapshot, so its counts include the bundle entry.
        ''' </summary>
        Private Shared Function BuildReadinessContent(format As DRAVOLIOOutputFormat, routeName As String) As String
            Dim snapshot As DRAVOLIOOutputReadinessSnapshot = CreateReadinessSnapshot(routeName)
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "platform-readiness", True, 1)
                AppendJsonProperty(json, "route", snapshot.RouteName, True, 1)
                AppendJsonProperty(json, "publicFacadeAvailable", snapshot.PublicFacadeAvailable, True, 1)
                AppendJsonProperty(json, "chartFoundationAvailable", snapshot.ChartFoundationAvailable, True, 1)
                AppendJsonProperty(json, "reportFoundationAvailable", snapshot.ReportFoundationAvailable, True, 1)
                AppendJsonProperty(json, "supportedCapabilityCount", snapshot.SupportedCapabilityCount, True, 1)
                AppendJsonProperty(json, "declaredCapabilityCount", snapshot.DeclaredCapabilityCount, True, 1)
                ' This is the last property, so it gets no trailing comma before the closing
                ' brace.
                AppendJsonProperty(json, "notAvailableCapabilityCount", snapshot.NotAvailableCapabilityCount, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            ' Boolean.ToString with a culture still yields "True" or "False", capitalized, unlike
            ' the lowercase JSON literals.
            Return "Privarex UI Output readiness" & Environment.NewLine &
                "Route: " & snapshot.RouteName & Environment.NewLine &
                "Public facade: " & snapshot.PublicFacadeAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Chart foundation: " & snapshot.ChartFoundationAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Report foundation: " & snapshot.ReportFoundationAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                snapshot.Summary & Environment.NewLine
        End Function

        ''' <summary>
        ''' Returns empty when the sample chart foundation is missing or not ready, which Export
        ''' reports as FoundationNotReady.
        ''' </summary>
        Private Shared Function BuildChartContent(format As DRAVOLIOOutputFormat) As String
            Dim snapshot As DRAVOLIOChartFoundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            If snapshot Is Nothing OrElse Not snapshot.ReadyForDashboardVisualizationFoundation Then
                Return String.Empty
            End If
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "chart-foundation", True, 1)
                AppendJsonProperty(json, "sourceName", snapshot.SourceName, True, 1)
                AppendJsonProperty(json, "planCount", snapshot.PlanCount, True, 1)
                AppendJsonProperty(json, "readyPlanCount", snapshot.ReadyPlanCount, True, 1)
                AppendJsonProperty(json, "primitiveCount", snapshot.PrimitiveCount, True, 1)
                AppendJsonProperty(json, "lineChartCount", snapshot.LineChartCount, True, 1)
                AppendJsonProperty(json, "barChartCount", snapshot.BarChartCount, True, 1)
                AppendJsonProperty(json, "pieChartCount", snapshot.PieChartCount, True, 1)
                AppendJsonProperty(json, "donutChartCount", snapshot.DonutChartCount, True, 1)
                AppendJsonProperty(json, "kpiChartCount", snapshot.KpiChartCount, True, 1)
                AppendJsonProperty(json, "sparklineChartCount", snapshot.SparklineChartCount, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            ' The Plans line shows ready over total, so 5 ready plans out of 6 prints "Plans:
            ' 5/6". Counts use the invariant culture, so the output does not vary with the
            ' machine's locale.
            Return "Privarex UI Chart foundation manifest" & Environment.NewLine &
                "Source: " & snapshot.SourceName & Environment.NewLine &
                "Plans: " & snapshot.ReadyPlanCount.ToString(CultureInfo.InvariantCulture) & "/" & snapshot.PlanCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Primitives: " & snapshot.PrimitiveCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Coverage: line=" & snapshot.LineChartCount.ToString(CultureInfo.InvariantCulture) &
                ", bar=" & snapshot.BarChartCount.ToString(CultureInfo.InvariantCulture) &
                ", pie=" & snapshot.PieChartCount.ToString(CultureInfo.InvariantCulture) &
                ", donut=" & snapshot.DonutChartCount.ToString(CultureInfo.InvariantCulture) &
                ", kpi=" & snapshot.KpiChartCount.ToString(CultureInfo.InvariantCulture) &
                ", sparkline=" & snapshot.SparklineChartCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
        End Function

        ''' <summary>
        ''' Applies the same readiness gate as the chart manifest. Options matter only for plain
        ''' text: the JSON always carries the three coverage flags, while the text adds them only
        ''' when IncludeDiagnosticDetails is set.
        ''' </summary>
        Private Shared Function BuildReportContent(format As DRAVOLIOOutputFormat, options As DRAVOLIOOutputOptions) As String
            Dim snapshot As DRAVOLIOReportPreviewSnapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            If snapshot Is Nothing OrElse Not snapshot.ReadyForSimplePrintableReports Then
                Return String.Empty
            End If
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "report-preview", True, 1)
                AppendJsonProperty(json, "documentTitle", snapshot.DocumentTitle, True, 1)
                AppendJsonProperty(json, "pageCount", snapshot.PageCount, True, 1)
                AppendJsonProperty(json, "elementCount", snapshot.ElementCount, True, 1)
                AppendJsonProperty(json, "tableReportCount", snapshot.TableReportCount, True, 1)
                AppendJsonProperty(json, "hasHeaderFooterCoverage", snapshot.HasHeaderFooterCoverage, True, 1)
                AppendJsonProperty(json, "hasTableReportCoverage", snapshot.HasTableReportCoverage, True, 1)
                AppendJsonProperty(json, "hasPrintPreviewFacts", snapshot.HasPrintPreviewFacts, True, 1)
                AppendJsonProperty(json, "pdfExportDeferred", snapshot.PdfExportDeferred, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            Dim text As String = "Privarex UI Report preview manifest" & Environment.NewLine &
                "Document: " & snapshot.DocumentTitle & Environment.NewLine &
                "Pages: " & snapshot.PageCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Elements: " & snapshot.ElementCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Tables: " & snapshot.TableReportCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "PDF export deferred: " & snapshot.PdfExportDeferred.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
            ' Nothing options skip the diagnostic lines, although Export passes defaults rather
            ' than Nothing.
            If options IsNot Nothing AndAlso options.IncludeDiagnosticDetails Then
                text &= "Header/footer coverage: " & snapshot.HasHeaderFooterCoverage.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                    "Table coverage: " & snapshot.HasTableReportCoverage.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                    "Print-preview facts: " & snapshot.HasPrintPreviewFacts.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
            End If
            Return text
        End Function

        ''' <summary>
        ''' Resolves a scenario, applies an optional theme override, captures it to a SkiaSharp
        ''' bitmap and encodes it as PNG. An empty bitmap or a failed encode returns an empty array.
        ''' A missing scenario throws InvalidDataException instead, so the two cases map to
        ''' different failure reasons.
        ''' </summary>
        Private Shared Function BuildVisualCapturePng(options As DRAVOLIOOutputOptions) As Byte()
            Dim scenario As DRAVOLIORenderVerificationScenario = ResolveVisualScenario(options)
            If scenario Is Nothing Then
                Throw New InvalidDataException("No visual-capture scenario was available in the official Render Verification target catalog.")
            End If

            ' The Using blocks dispose the bitmap, the encoded data and both streams, including on
            ' the early returns inside them.
            Using bitmap As SkiaSharp.SKBitmap = DRAVOLIORenderVerificationShowcaseCapture.Capture(ApplyThemeOverride(scenario, options))
                If bitmap Is Nothing OrElse bitmap.Width <= 0 OrElse bitmap.Height <= 0 Then
                    Return Array.Empty(Of Byte)()
                End If

                ' Quality is clamped to the range 0 to 100 before it reaches the encoder.
                Using encoded As SkiaSharp.SKData = bitmap.Encode(SkiaSharp.SKEncodedImageFormat.Png, NormalizeImageQuality(options))
                    If encoded Is Nothing Then
                        Return Array.Empty(Of Byte)()
                    End If

                    ' The bytes are copied into a managed array before the SKData is disposed, so
                    ' the returned array stays valid afterwards.
                    Using pngStream As Stream = encoded.AsStream()
                        Using memory As New MemoryStream()
                            pngStream.CopyTo(memory)
                            Return memory.ToArray()
                        End Using
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Makes two passes over the showcase catalog. The first returns the first scenario, in
        ''' catalog order, whose id matches the requested or default id. If nothing matches and the
        ''' caller named an id, that is an error; if only the default id was missing, the first
        ''' non-null scenario is used. Returns Nothing when the catalog is Nothing or holds no
        ''' scenarios.
        ''' </summary>
        Private Shared Function ResolveVisualScenario(options As DRAVOLIOOutputOptions) As DRAVOLIORenderVerificationScenario
            Dim requestedScenarioId As String = ResolveVisualScenarioId(options)
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets()
            If targets Is Nothing Then
                Return Nothing
            End If

            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    ' The comparison ignores case, so an id that differs only in letter case still
                    ' matches the same scenario.
                    If scenario IsNot Nothing AndAlso String.Equals(scenario.Id, requestedScenarioId, StringComparison.OrdinalIgnoreCase) Then
                        Return scenario
                    End If
                Next
            Next

            ' An explicitly requested id that is not found throws, rather than silently capturing
            ' a different scenario.
            If options IsNot Nothing AndAlso options.VisualScenarioId.Length > 0 Then
                Throw New InvalidDataException("Visual-capture scenario id was not found in the official catalog: " & options.VisualScenarioId)
            End If

            ' This fallback pass runs only for the default id and takes the first usable scenario
            ' in catalog order.
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario IsNot Nothing Then
                        Return scenario
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' An empty VisualScenarioId counts as unset and yields the default constant.
        ''' </summary>
        Private Shared Function ResolveVisualScenarioId(options As DRAVOLIOOutputOptions) As String
            If options IsNot Nothing AndAlso options.VisualScenarioId.Length > 0 Then
                Return options.VisualScenarioId
            End If
            Return DefaultVisualCaptureScenarioId
        End Function

        ''' <summary>
        ''' Returns the same instance when no theme is requested. Otherwise it builds a new scenario
        ''' that copies every field but swaps in options.ThemeId, leaving the catalog's instance
        ''' unmodified.
        ''' </summary>
        Private Shared Function ApplyThemeOverride(scenario As DRAVOLIORenderVerificationScenario, options As DRAVOLIOOutputOptions) As DRAVOLIORenderVerificationScenario
            If scenario Is Nothing Then
                Return Nothing
            End If

            If options Is Nothing OrElse options.ThemeId.Length = 0 Then
                Return scenario
            End If

            Return New DRAVOLIORenderVerificationScenario(scenario.Id, scenario.ComponentKey, scenario.DisplayName, scenario.StateKey, options.ThemeId, scenario.DpiScale, scenario.WidthPx, scenario.HeightPx, scenario.Tags)
        End Function

        ''' <summary>
        ''' Clamps the quality into the range 0 to 100: 150 becomes 100 and -5 becomes 0. Nothing
        ''' options give 100.
        ''' </summary>
        Private Shared Function NormalizeImageQuality(options As DRAVOLIOOutputOptions) As Integer
            If options Is Nothing Then
                Return 100
            End If
            Return Math.Max(0, Math.Min(100, options.ImageQuality))
        End Function

        ''' <summary>
        ''' Accepts exactly the kind/format pairs that the catalog marks Supported, the bundle
        ''' included. Export consults this, not the catalog, so a change to one has to be mirrored
        ''' in the other.
        ''' </summary>
        Private Shared Function IsSupported(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As Boolean
            Return (artifactKind = DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText)) OrElse
                (artifactKind = DRAVOLIOOutputArtifactKind.PlatformReadinessManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText)) OrElse
                (artifactKind = DRAVOLIOOutputArtifactKind.ChartFoundationManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText)) OrElse
                (artifactKind = DRAVOLIOOutputArtifactKind.ReportPreviewManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText)) OrElse
                (artifactKind = DRAVOLIOOutputArtifactKind.VisualCapture AndAlso format = DRAVOLIOOutputFormat.Png) OrElse
                (artifactKind = DRAVOLIOOutputArtifactKind.ProductEvidenceBundle AndAlso format = DRAVOLIOOutputFormat.Json)
        End Function

        ''' <summary>
        ''' Called only for pairs that IsSupported rejected. Kinds with no route at all get
        ''' UnsupportedArtifact; a routed kind in the wrong format, such as ChartFoundationManifest
        ''' as Png, gets UnsupportedFormat.
        ''' </summary>
        Private Shared Function ResolveUnsupportedReason(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As DRAVOLIOOutputFailureReason
            If artifactKind = DRAVOLIOOutputArtifactKind.PdfDocument OrElse artifactKind = DRAVOLIOOutputArtifactKind.PrintJob Then
                Return DRAVOLIOOutputFailureReason.UnsupportedArtifact
            End If
            Return DRAVOLIOOutputFailureReason.UnsupportedFormat
        End Function

        ''' <summary>
        ''' A Directory target gives its trimmed folder. A File target gives the parent of its
        ''' trimmed path, so out\bundle.json gives out and a bare file name gives empty. Any other
        ''' kind gives empty.
        ''' </summary>
        Private Shared Function ResolveBundleRootPath(target As DRAVOLIOOutputTarget) As String
            If target Is Nothing Then
                Return String.Empty
            End If
            If target.Kind = DRAVOLIOOutputTargetKind.Directory Then
                Return (If(target.DirectoryPath, String.Empty)).Trim()
            End If
            If target.Kind = DRAVOLIOOutputTargetKind.File Then
                Return (If(Path.GetDirectoryName((If(target.FilePath, String.Empty)).Trim()), String.Empty)).Trim()
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Emits the bundle manifest JSON. Nothing entries are dropped before counting, so
        ''' supportingArtifactCount matches the array length. Capability counts come from the
        ''' product readiness snapshot and the closed flag from the product catalog, so both include
        ''' the bundle entry.
        ''' </summary>
        Private Shared Function BuildProductEvidenceBundleManifest(routeName As String, target As DRAVOLIOOutputTarget, supportingResults As IEnumerable(Of DRAVOLIOOutputResult), options As DRAVOLIOOutputOptions) As String
            Dim supportingItems As New List(Of DRAVOLIOOutputResult)()
            If supportingResults IsNot Nothing Then
                For Each supportingResult As DRAVOLIOOutputResult In supportingResults
                    If supportingResult IsNot Nothing Then supportingItems.Add(supportingResult)
                Next
            End If

            Dim snapshot As DRAVOLIOOutputReadinessSnapshot = CreateReadinessSnapshot(routeName)
            Dim json As New StringBuilder()
            json.AppendLine("{")
            AppendJsonProperty(json, "artifact", "output-evidence-bundle", True, 1)
            AppendJsonProperty(json, "route", If(routeName, String.Empty), True, 1)
            ' A Nothing target is reported as Memory, matching CreateBundleSuccessDetails.
            AppendJsonProperty(json, "targetKind", If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory.ToString(), target.Kind.ToString()), True, 1)
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = GetCapabilityCatalog(routeName)
            AppendJsonProperty(json, "supportedCapabilityCount", snapshot.SupportedCapabilityCount, True, 1)
            AppendJsonProperty(json, "notAvailableCapabilityCount", snapshot.NotAvailableCapabilityCount, True, 1)
            AppendJsonProperty(json, "capabilityCatalogClosed", catalog IsNot Nothing AndAlso catalog.IsProductCatalogClosed, True, 1)
            AppendJsonProperty(json, "supportingArtifactCount", supportingItems.Count, True, 1)
            ' Reports True when options are Nothing. This matches EnsureWritableArtifactPath,
            ' which refuses to overwrite only when options are present and OverwriteExisting is
            ' off.
            AppendJsonProperty(json, "overwriteExisting", options Is Nothing OrElse options.OverwriteExisting, True, 1)
            json.Append(New String(" "c, 2)).AppendLine("""supportingArtifacts"": [")
            For i As Integer = 0 To supportingItems.Count - 1
                Dim artifact As DRAVOLIOOutputResult = supportingItems(i)
                json.Append(New String(" "c, 4)).AppendLine("{")
                AppendJsonProperty(json, "artifactKind", artifact.ArtifactKind.ToString(), True, 3)
                AppendJsonProperty(json, "format", artifact.Format.ToString(), True, 3)
                AppendJsonProperty(json, "status", artifact.Status.ToString(), True, 3)
                AppendJsonProperty(json, "path", artifact.ArtifactPath, True, 3)
                ' byteCount is the last property of each item, so its comma flag is False.
                AppendJsonProperty(json, "byteCount", ResolveArtifactByteCount(artifact), False, 3)
                json.Append(New String(" "c, 4)).Append("}")
                If i < supportingItems.Count - 1 Then json.Append(",")
                json.AppendLine()
            Next
            json.Append(New String(" "c, 2)).AppendLine("]")
            json.AppendLine("}")
            Return json.ToString()
        End Function

        ''' <summary>
        ''' Picks a size for the manifest in this order: the on-disk length when the result's path
        ''' exists, then the result's binary byte count, then the UTF-8 byte count of its text
        ''' content. A Nothing result counts as zero.
        ''' </summary>
        Private Shared Function ResolveArtifactByteCount(result As DRAVOLIOOutputResult) As Integer
            If result Is Nothing Then
                Return 0
            End If
            If result.ArtifactPath.Length > 0 AndAlso File.Exists(result.ArtifactPath) Then
                Dim fileLength As Long = New FileInfo(result.ArtifactPath).Length
                ' Files larger than Integer.MaxValue bytes are reported as Integer.MaxValue, so
                ' CInt cannot overflow.
                If fileLength > Integer.MaxValue Then
                    Return Integer.MaxValue
                End If
                Return CInt(Math.Max(0L, fileLength))
            End If
            If result.ContentByteCount > 0 Then
                Return result.ContentByteCount
            End If
            ' File.WriteAllText with Encoding.UTF8 writes a three-byte preamble, so for the same
            ' text the on-disk length used above is three bytes larger than this count.
            Return Encoding.UTF8.GetByteCount(If(result.Content, String.Empty))
        End Function

        ''' <summary>
        ''' Adds one line per result, in export order, formatted as "kind: status / reason /
        ''' summary". A Nothing result gets a fixed line, so the line count still matches the number
        ''' of exports.
        ''' </summary>
        Private Shared Function CreateBundleFailureDetails(results As IEnumerable(Of DRAVOLIOOutputResult)) As IEnumerable(Of String)
            Dim details As New List(Of String)()
            If results Is Nothing Then
                Return details
            End If
            For Each result As DRAVOLIOOutputResult In results
                If result Is Nothing Then
                    details.Add("Supporting artifact result was Nothing.")
                Else
                    details.Add(result.ArtifactKind.ToString() & ": " & result.Status.ToString() & " / " & result.FailureReason.ToString() & " / " & result.Summary)
                End If
            Next
            Return details
        End Function

        ''' <summary>
        ''' The first line names the target kind, Memory for Nothing. Each non-null result then adds
        ''' "kind -&gt; path", or "kind -&gt; status" when it has no path, so File and Memory
        ''' bundles carry only the first line.
        ''' </summary>
        Private Shared Function CreateBundleSuccessDetails(target As DRAVOLIOOutputTarget, results As IEnumerable(Of DRAVOLIOOutputResult)) As IEnumerable(Of String)
            Dim details As New List(Of String)() From {
                "Bundle target: " & If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory.ToString(), target.Kind.ToString())
            }
            If results Is Nothing Then
                Return details
            End If
            For Each result As DRAVOLIOOutputResult In results
                If result IsNot Nothing Then
                    details.Add(result.ArtifactKind.ToString() & " -> " & If(result.ArtifactPath.Length = 0, result.Status.ToString(), result.ArtifactPath))
                End If
            Next
            Return details
        End Function

        ''' <summary>
        ''' Resolves the destination, creates its folder and applies the overwrite rule, then writes
        ''' the text as UTF-8. The returned path is absolute, resolved against the current directory
        ''' when the target path was relative.
        ''' </summary>
        Private Shared Function WriteTextArtifact(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, content As String, options As DRAVOLIOOutputOptions) As String
            Dim artifactPath As String = ResolveArtifactFilePath(target, artifactKind, format)
            EnsureWritableArtifactPath(artifactPath, options)
            File.WriteAllText(artifactPath, content, Encoding.UTF8)
            Return Path.GetFullPath(artifactPath)
        End Function

        ''' <summary>
        ''' Follows the same steps as WriteTextArtifact but for bytes. An empty payload throws
        ''' IOException, which callers report as DestinationWriteFailed.
        ''' </summary>
        Private Shared Function WriteBinaryArtifact(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, contentBytes As Byte(), options As DRAVOLIOOutputOptions) As String
            If contentBytes Is Nothing OrElse contentBytes.Length = 0 Then
                Throw New IOException("Output binary payload is empty.")
            End If

            Dim artifactPath As String = ResolveArtifactFilePath(target, artifactKind, format)
            EnsureWritableArtifactPath(artifactPath, options)
            File.WriteAllBytes(artifactPath, contentBytes)
            Return Path.GetFullPath(artifactPath)
        End Function

        ''' <summary>
        ''' A File target uses its path as given, trimmed. A Directory target gets the kind's
        ''' default name, so "out" becomes "out\dravolio-visual-capture.png". Memory targets throw, which
        ''' is why callers skip this call for them.
        ''' </summary>
        Private Shared Function ResolveArtifactFilePath(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            If target Is Nothing Then
                Throw New IOException("Output target is missing.")
            End If

            Select Case target.Kind
                Case DRAVOLIOOutputTargetKind.File
                    Dim filePath As String = (If(target.FilePath, String.Empty)).Trim()
                    If filePath.Length = 0 Then
                        Throw New IOException("Output file path is empty.")
                    End If
                    Return filePath
                Case DRAVOLIOOutputTargetKind.Directory
                    Dim directoryPath As String = (If(target.DirectoryPath, String.Empty)).Trim()
                    If directoryPath.Length = 0 Then
                        Throw New IOException("Output directory path is empty.")
                    End If
                    Directory.CreateDirectory(directoryPath)
                    Return Path.Combine(directoryPath, CreateDefaultArtifactFileName(artifactKind, format))
                Case Else
                    Throw New IOException("Output target is not a file-backed target: " & target.Kind.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Rejects a blank path and creates the parent folder when the path has one. An existing
        ''' file is refused only when options are given and OverwriteExisting is False; with Nothing
        ''' options, existing files are overwritten.
        ''' </summary>
        Private Shared Sub EnsureWritableArtifactPath(artifactPath As String, options As DRAVOLIOOutputOptions)
            Dim resolvedPath As String = (If(artifactPath, String.Empty)).Trim()
            If resolvedPath.Length = 0 Then
                Throw New IOException("Output artifact path is empty.")
            End If

            ' A bare file name has no directory part, so no folder is created here and the write
            ' goes to the current directory.
            Dim directoryPath As String = Path.GetDirectoryName(resolvedPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            If File.Exists(resolvedPath) AndAlso options IsNot Nothing AndAlso Not options.OverwriteExisting Then
                Throw New IOException("Output file already exists and overwriteExisting is disabled: " & resolvedPath)
            End If
        End Sub

        ''' <summary>
        ''' Shared by the catalog's defaultFileName and by Directory-target writes, so catalog names
        ''' match the files actually produced. For example, ReportPreviewManifest with PlainText
        ''' gives dravolio-report-preview.txt.
        ''' </summary>
        Private Shared Function CreateDefaultArtifactFileName(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            Return CreateArtifactFileStem(artifactKind) & GetFormatExtension(format)
        End Function

        ''' <summary>
        ''' Each kind has its own stem, so one directory can hold all of a bundle's supporting files
        ''' plus the bundle manifest without name collisions. The JSON and text forms of one kind
        ''' differ only by extension.
        ''' </summary>
        Private Shared Function CreateArtifactFileStem(artifactKind As DRAVOLIOOutputArtifactKind) As String
            Select Case artifactKind
                Case DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog
                    Return "dravolio-output-capabilities"
                Case DRAVOLIOOutputArtifactKind.PlatformReadinessManifest
                    Return "dravolio-output-readiness"
                Case DRAVOLIOOutputArtifactKind.ChartFoundationManifest
                    Return "dravolio-chart-foundation"
                Case DRAVOLIOOutputArtifactKind.ReportPreviewManifest
                    Return "dravolio-report-preview"
                Case DRAVOLIOOutputArtifactKind.VisualCapture
                    Return "dravolio-visual-capture"
                Case DRAVOLIOOutputArtifactKind.ProductEvidenceBundle
                    Return "dravolio-output-product-bundle"
                Case DRAVOLIOOutputArtifactKind.PdfDocument
                    Return "dravolio-document"
                Case DRAVOLIOOutputArtifactKind.PrintJob
                    Return "dravolio-print-job"
                Case Else
                    Return "dravolio-output-artifact"
            End Select
        End Function

        ''' <summary>
        ''' Printer maps to .print, although the catalog gives the printer entry no file name
        ''' because that entry is not Supported.
        ''' </summary>
        Private Shared Function GetFormatExtension(format As DRAVOLIOOutputFormat) As String
            Select Case format
                Case DRAVOLIOOutputFormat.Json
                    Return ".json"
                Case DRAVOLIOOutputFormat.PlainText
                    Return ".txt"
                Case DRAVOLIOOutputFormat.Png
                    Return ".png"
                Case DRAVOLIOOutputFormat.Pdf
                    Return ".pdf"
                Case DRAVOLIOOutputFormat.Printer
                    Return ".print"
                Case Else
                    Return ".artifact"
            End Select
        End Function

        ''' <summary>
        ''' String overload: both name and value are escaped and quoted, and a Nothing value becomes
        ''' an empty string. Callers pass False for the comma flag only on the last member of an
        ''' object.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As String, comma As Boolean, indentLevel As Integer)
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c).Append(EscapeJson(name)).Append(""""c)
            builder.Append(": ")
            builder.Append(""""c).Append(EscapeJson(value)).Append(""""c)
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Integer overload: writes the number unquoted using the invariant culture, so 1234 never
        ''' gains a group separator.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As Integer, comma As Boolean, indentLevel As Integer)
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c).Append(EscapeJson(name)).Append(""""c)
            builder.Append(": ")
            builder.Append(value.ToString(CultureInfo.InvariantCulture))
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Boolean overload: writes JSON's lowercase literals, because Boolean.ToString would give
        ''' "True" or "False", which JSON does not accept.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As Boolean, comma As Boolean, indentLevel As Integer)
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c).Append(EscapeJson(name)).Append(""""c)
            builder.Append(": ")
            builder.Append(If(value, "true", "false"))
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Escapes double quote, backslash, CR, LF and tab as backslash sequences and copies every
        ''' other character unchanged, non-ASCII text included. For example, out\a.json becomes
        ''' out\\a.json. Nothing is treated as an empty string.
        ''' </summary>
        Private Shared Function EscapeJson(value As String) As String
            Dim source As String = If(value, String.Empty)
            Dim builder As New StringBuilder(source.Length + 8)
            For Each ch As Char In source
                Select Case ch
                    Case """"c
                        builder.Append("\""")
                    Case "\"c
                        builder.Append("\\")
                    Case ControlChars.Cr
                        builder.Append("\r")
                    Case ControlChars.Lf
                        builder.Append("\n")
                    Case ControlChars.Tab
                        builder.Append("\t")
                    Case Else
                        builder.Append(ch)
                End Select
            Next
            Return builder.ToString()
        End Function

    End Class

End Namespace
