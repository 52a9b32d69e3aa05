' Routes application output requests to the product output runtime and packages chart and report
' foundation readiness into a snapshot. The public DRAVOLIOApplicationOutput facade forwards each
' call to one DRAVOLIOApplicationOutputGateway, which tags every runtime call with
' OfficialRouteName. The convenience Export methods build an OutputRequest, default a missing
' target to memory and then go through the same Export path. Export answers product evidence
' bundles with an Unsupported result, so that artifact kind reaches the runtime only through the
' Friend ExportReleaseEvidenceBundle route. DRAVOLIOApplicationOutputSnapshot is filled by
' CreateFoundationReadinessSnapshot from the chart and report foundation builders, not from the
' runtime.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports OutputCapability = Privarex.UI.Output.DRAVOLIOOutputCapability
Imports OutputCapabilityCatalog = Privarex.UI.Output.DRAVOLIOOutputCapabilityCatalog
Imports OutputReadinessSnapshot = Privarex.UI.Output.DRAVOLIOOutputReadinessSnapshot
Imports OutputRequest = Privarex.UI.Output.DRAVOLIOOutputRequest
Imports OutputResult = Privarex.UI.Output.DRAVOLIOOutputResult
Imports OutputProductRuntime = Privarex.UI.Output.DRAVOLIOOutputProductRuntime
Imports OutputOptions = Privarex.UI.Output.DRAVOLIOOutputOptions
Imports OutputTarget = Privarex.UI.Output.DRAVOLIOOutputTarget
Imports ChartFoundationBuilder = Privarex.UI.Visualization.DRAVOLIOChartFoundationBuilder
Imports ChartFoundationSnapshot = Privarex.UI.Visualization.DRAVOLIOChartFoundationSnapshot
Imports ReportPreviewSnapshot = Privarex.UI.Reporting.DRAVOLIOReportPreviewSnapshot
Imports ReportPrintPlanBuilder = Privarex.UI.Reporting.DRAVOLIOReportPrintPlanBuilder

Namespace Application
    ''' <summary>
    ''' Internal output gateway. DRAVOLIOApplicationOutput exposes the public operational facade;
    ''' this gateway stays thin and routes export, capability, and readiness requests to the
    ''' complete product runtime owner. It does not turn application convenience methods into
    ''' output capabilities and does not invent PDF, print, printer, or file-write behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOutputGateway
        ''' <summary>
        ''' Passed as the route label on every runtime call; the release-evidence route appends "
        ''' -&gt; ReleaseEvidenceBundle". Being a non-empty constant, it also satisfies the
        ''' route-name part of DRAVOLIOApplicationOutputSnapshot.IsReady.
        ''' </summary>
        Friend Const OfficialRouteName As String =
            "DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations"

        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the foundation snapshot built from the chart and report builders. This is a
        ''' different type from the runtime readiness snapshot that CreateProductReadinessSnapshot
        ''' returns.
        ''' </summary>
        Friend Function CreateReadinessSnapshot() As DRAVOLIOApplicationOutputSnapshot
            Return CreateFoundationReadinessSnapshot()
        End Function

        Friend Function CreateProductReadinessSnapshot() As OutputReadinessSnapshot
            Return OutputProductRuntime.CreateSdkReadinessSnapshot(OfficialRouteName)
        End Function

        ''' <summary>
        ''' Fetches the catalog from the runtime on each call and keeps only its Capabilities list.
        ''' CreateProductCapabilityCatalog returns the whole catalog, which CanExport and the
        ''' default file name lookup need.
        ''' </summary>
        Friend Function GetProductCapabilities() As IReadOnlyList(Of OutputCapability)
            Return OutputProductRuntime.GetSdkCapabilityCatalog(OfficialRouteName).Capabilities
        End Function

        Friend Function CreateProductCapabilityCatalog() As OutputCapabilityCatalog
            Return OutputProductRuntime.GetSdkCapabilityCatalog(OfficialRouteName)
        End Function

        Friend Function Export(
            ByVal request As OutputRequest
        ) As OutputResult
            ' Checked before the runtime call, so a product evidence bundle request on the general
            ' route always ends in an Unsupported result with JSON format and the caller's target.
            ' A null request skips this check and is handed to the runtime as is.
            If request IsNot Nothing AndAlso request.ArtifactKind = Privarex.UI.Output.DRAVOLIOOutputArtifactKind.ProductEvidenceBundle Then
                Return OutputResult.Unsupported(
                    Privarex.UI.Output.DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                    Privarex.UI.Output.DRAVOLIOOutputFormat.Json,
                    request.Target,
                    Privarex.UI.Output.DRAVOLIOOutputFailureReason.UnsupportedArtifact,
                    "Product evidence bundles are release-evidence artifacts and are not exported through DRAVOLIOApplication.Output.",
                    New String() {"Use the Privarex UI release-evidence pipeline; core SDK output remains capability/readiness/chart/report/visual-capture only."})
            End If

            Return OutputProductRuntime.Export(request, OfficialRouteName)
        End Function

        Friend Function ExportReleaseEvidenceBundle(
            ByVal target As OutputTarget,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            ' Builds the evidence request itself and calls the runtime directly, so the rejection
            ' in Export does not apply. A null target falls back to an in-memory target, and the
            ' route label carries the extra release-evidence suffix.
            Return OutputProductRuntime.Export(
                OutputRequest.ProductEvidenceBundle(If(target, OutputTarget.Memory()), options),
                OfficialRouteName & " -> ReleaseEvidenceBundle")
        End Function

        ''' <summary>
        ''' Shared, so it needs no gateway instance. Either builder result may be Nothing: a missing
        ''' chart snapshot yields an empty source name, zero counts and ChartReady False, and a
        ''' missing report snapshot does the same for the report fields, so IsReady then reads
        ''' False.
        ''' </summary>
        Friend Shared Function CreateFoundationReadinessSnapshot() As DRAVOLIOApplicationOutputSnapshot
            Dim chartSnapshot As ChartFoundationSnapshot = ChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            Dim reportSnapshot As ReportPreviewSnapshot = ReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            Return New DRAVOLIOApplicationOutputSnapshot(
                OfficialRouteName,
                If(chartSnapshot Is Nothing, String.Empty, chartSnapshot.SourceName),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.PlanCount),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.ReadyPlanCount),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.PrimitiveCount),
                chartSnapshot IsNot Nothing AndAlso chartSnapshot.ReadyForDashboardVisualizationFoundation,
                If(reportSnapshot Is Nothing, String.Empty, reportSnapshot.DocumentTitle),
                If(reportSnapshot Is Nothing, 0, reportSnapshot.PageCount),
                If(reportSnapshot Is Nothing, 0, reportSnapshot.ElementCount),
                reportSnapshot IsNot Nothing AndAlso reportSnapshot.ReadyForSimplePrintableReports)
        End Function
    End Class

    ''' <summary>
    ''' Immutable record of one foundation readiness check. Fields are set only in the constructor
    ''' and exposed through read-only properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOutputSnapshot
        Private _RouteName As String
        Private _ChartSourceName As String
        Private _ChartPlanCount As Integer
        Private _ChartReadyPlanCount As Integer
        Private _ChartPrimitiveCount As Integer
        Private _ChartReady As Boolean
        Private _ReportDocumentTitle As String
        Private _ReportPageCount As Integer
        Private _ReportElementCount As Integer
        Private _ReportReady As Boolean

        Friend Sub New(
            ByVal routeName As String,
            ByVal chartSourceName As String,
            ByVal chartPlanCount As Integer,
            ByVal chartReadyPlanCount As Integer,
            ByVal chartPrimitiveCount As Integer,
            ByVal chartReady As Boolean,
            ByVal reportDocumentTitle As String,
            ByVal reportPageCount As Integer,
            ByVal reportElementCount As Integer,
            ByVal reportReady As Boolean
        )
            ' Text is trimmed, with Nothing becoming an empty string, and negative counts become
            ' 0, so no property returns Nothing or a negative count. For example, a route name of
            ' "  x  " is stored as "x" and a plan count of -3 as 0.
            _RouteName = NormalizeText(routeName)
            _ChartSourceName = NormalizeText(chartSourceName)
            _ChartPlanCount = Math.Max(0, chartPlanCount)
            _ChartReadyPlanCount = Math.Max(0, chartReadyPlanCount)
            _ChartPrimitiveCount = Math.Max(0, chartPrimitiveCount)
            _ChartReady = chartReady
            _ReportDocumentTitle = NormalizeText(reportDocumentTitle)
            _ReportPageCount = Math.Max(0, reportPageCount)
            _ReportElementCount = Math.Max(0, reportElementCount)
            _ReportReady = reportReady
        End Sub

        Friend ReadOnly Property RouteName() As String
            Get
                Return _RouteName
            End Get
        End Property

        Friend ReadOnly Property ChartSourceName() As String
            Get
                Return _ChartSourceName
            End Get
        End Property

        Friend ReadOnly Property ChartPlanCount() As Integer
            Get
                Return _ChartPlanCount
            End Get
        End Property

        Friend ReadOnly Property ChartReadyPlanCount() As Integer
            Get
                Return _ChartReadyPlanCount
            End Get
        End Property

        Friend ReadOnly Property ChartPrimitiveCount() As Integer
            Get
                Return _ChartPrimitiveCount
            End Get
        End Property

        Friend ReadOnly Property ChartReady() As Boolean
            Get
                Return _ChartReady
            End Get
        End Property

        Friend ReadOnly Property ReportDocumentTitle() As String
            Get
                Return _ReportDocumentTitle
            End Get
        End Property

        Friend ReadOnly Property ReportPageCount() As Integer
            Get
                Return _ReportPageCount
            End Get
        End Property

        Friend ReadOnly Property ReportElementCount() As Integer
            Get
                Return _ReportElementCount
            End Get
        End Property

        Friend ReadOnly Property ReportReady() As Boolean
            Get
                Return _ReportReady
            End Get
        End Property

        ''' <summary>
        ''' Plan counts are not consulted here. ChartReady and ReportReady come straight from the
        ''' builder flags, so a snapshot with 0 plans is still ready when both flags are True.
        ''' </summary>
        Friend ReadOnly Property IsReady() As Boolean
            Get
                Return RouteName.Length > 0 AndAlso ChartReady AndAlso ReportReady
            End Get
        End Property

        Friend ReadOnly Property Summary() As String
            Get
                ' Counts use the invariant culture, so the text does not vary with the thread
                ' culture. With 3 of 4 plans ready, 12 primitives, 2 pages and 9 elements it reads
                ' "Application Output route: 3/4 chart plan(s) ready, 12 chart primitive(s), 2
                ' report page(s), 9 report element(s)."
                Return "Application Output route: " & ChartReadyPlanCount.ToString(CultureInfo.InvariantCulture) &
                    "/" & ChartPlanCount.ToString(CultureInfo.InvariantCulture) &
                    " chart plan(s) ready, " & ChartPrimitiveCount.ToString(CultureInfo.InvariantCulture) &
                    " chart primitive(s), " & ReportPageCount.ToString(CultureInfo.InvariantCulture) &
                    " report page(s), " & ReportElementCount.ToString(CultureInfo.InvariantCulture) &
                    " report element(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns five lines in a fixed order: Summary, the route, the chart source name, the
        ''' report title and a boundary note. The list is wrapped read-only, so callers cannot
        ''' change it.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)() From {
                Summary,
                "Route: " & RouteName,
                "Chart foundation: " & ChartSourceName,
                "Report foundation: " & ReportDocumentTitle,
                "SDK boundary: chart/report foundation builders and render capture hosts remain Friend; public Output operations flow through DRAVOLIOApplication.Output and return DRAVOLIOOutputResult with explicit unsupported statuses for PDF and print routes."
            })
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Public Application Output facade. It exposes product-facing capability, readiness, chart/report foundation,
    ''' and visual-capture PNG export routes while leaving render capture hosts and foundation builders Friend.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationOutput
        ''' <summary>
        ''' Set once in the constructor; every member of the facade reaches the runtime through it.
        ''' </summary>
        Private ReadOnly _gateway As DRAVOLIOApplicationOutputGateway

        Friend Sub New(
            ByVal gateway As DRAVOLIOApplicationOutputGateway
        )
            ' Rejecting Nothing here lets every member call _gateway without its own null check.
            If gateway Is Nothing Then
                Throw New ArgumentNullException(NameOf(gateway))
            End If

            _gateway = gateway
        End Sub

        Public Function GetReadinessSnapshot() As OutputReadinessSnapshot
            Return _gateway.CreateProductReadinessSnapshot()
        End Function

        Public Function GetCapabilities() As IReadOnlyList(Of OutputCapability)
            Return _gateway.GetProductCapabilities()
        End Function

        Public Function GetCapabilityCatalog() As OutputCapabilityCatalog
            Return _gateway.CreateProductCapabilityCatalog()
        End Function

        Public Function CanExport(
            ByVal artifactKind As Privarex.UI.Output.DRAVOLIOOutputArtifactKind,
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat
        ) As Boolean
            ' Fetches a fresh catalog from the runtime on each call. A null catalog counts as not
            ' exportable rather than throwing.
            Dim catalog As OutputCapabilityCatalog = GetCapabilityCatalog()
            Return catalog IsNot Nothing AndAlso catalog.CanExport(artifactKind, format)
        End Function

        Public Function GetDefaultArtifactFileName(
            ByVal artifactKind As Privarex.UI.Output.DRAVOLIOOutputArtifactKind,
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat
        ) As String
            Dim catalog As OutputCapabilityCatalog = GetCapabilityCatalog()
            ' With no catalog there is nothing to look up, so the result is an empty string.
            If catalog Is Nothing Then
                Return String.Empty
            End If

            Return catalog.GetDefaultFileName(artifactKind, format)
        End Function

        Public Function Export(
            ByVal request As OutputRequest
        ) As OutputResult
            ' Goes through the gateway check, so a product evidence bundle request from a public
            ' caller comes back Unsupported.
            Return _gateway.Export(request)
        End Function

        Public Function ExportCapabilityCatalogManifest(
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat,
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            ' The manifest helpers differ only in the OutputRequest factory they call. Each
            ' defaults a missing target to OutputTarget.Memory() and passes options through, even
            ' when options is Nothing.
            Return Export(OutputRequest.CapabilityCatalogManifest(format, If(target, OutputTarget.Memory()), options))
        End Function

        Public Function ExportReadinessManifest(
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat,
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            Return Export(OutputRequest.ReadinessManifest(format, If(target, OutputTarget.Memory()), options))
        End Function

        Public Function ExportChartFoundationManifest(
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat,
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            Return Export(OutputRequest.ChartFoundationManifest(format, If(target, OutputTarget.Memory()), options))
        End Function

        Public Function ExportReportPreviewManifest(
            ByVal format As Privarex.UI.Output.DRAVOLIOOutputFormat,
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            Return Export(OutputRequest.ReportPreviewManifest(format, If(target, OutputTarget.Memory()), options))
        End Function

        Public Function ExportVisualCapturePng(
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            ' The factory fixes the PNG format, so this helper takes no format argument.
            Return Export(OutputRequest.VisualCapturePng(If(target, OutputTarget.Memory()), options))
        End Function

        Friend Function ExportProductEvidenceBundle(
            ByVal directoryPath As String,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            ' Friend route that writes the evidence bundle to a directory. The path string is
            ' handed to OutputTarget.Directory without any check here.
            Return _gateway.ExportReleaseEvidenceBundle(OutputTarget.Directory(directoryPath), options)
        End Function

        Friend Function ExportProductEvidenceBundleManifest(
            Optional ByVal target As OutputTarget = Nothing,
            Optional ByVal options As OutputOptions = Nothing
        ) As OutputResult
            ' Same release-evidence route as above, but with an in-memory target when none is
            ' given.
            Return _gateway.ExportReleaseEvidenceBundle(If(target, OutputTarget.Memory()), options)
        End Function
    End Class
End Namespace
