' Builds one quality report by calling a fixed sequence of in-process audit gates and collecting
' each verdict as a DRAVOLIOQualityGateResult. Run creates the result list, adds a constant
' self-registration entry, then adds one entry per gate. It finally hands the accumulated list to
' the certification orchestration closure gate, so that gate has to stay last. Each gate method
' turns its audit report into Passed, PassedWithWarnings or Failed (or Skipped, for the two
' file-system gates), and turns any exception thrown inside its Try into a Failed entry so later
' gates still run. The asset-presence and dead-path gates share ResolveProjectRoot and
' WalkForProjectRoot to find the folder holding Privarex.UI.vbproj.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Privarex.UI.Application
Imports Privarex.UI.Architecture
Imports Privarex.UI.Certification
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Output
Imports Privarex.UI.Timing
Imports Privarex.UI.Verification

Namespace Certification

    ''' <summary>
    ''' Lightweight Quality Orchestrator that aggregates existing DRAVOLIO certification
    ''' evidence into one deterministic report.
    ''' 
    ''' The orchestrator does not run external processes, recompile the project,
    ''' capture screenshots, or duplicate tools/quality. Instead it calls the
    ''' blocking in-process certification gates that can run safely from the normal
    ''' product UI process.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityOrchestrator
        ''' <summary>
        ''' Fixed identifier passed into every report this class builds. The run id therefore does
        ''' not tell one invocation from another; only the timestamp taken at the end of Run and the
        ''' gate results do.
        ''' </summary>
        Private Const RunId As String =
            "DRAVOLIO-QUALITY-ORCHESTRATOR-2026-07-01"

        ''' <summary>
        ''' Private constructor. Every member is Shared, so the class is used only through Run and
        ''' cannot be instantiated from outside.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the standard in-process Quality Orchestrator gate sequence.
        ''' </summary>
        ''' <returns>
        ''' Aggregated quality report.
        ''' </returns>
        Friend Shared Function Run() As DRAVOLIOQualityReport
            ' Passing Nothing skips the explicit-root check in ResolveProjectRoot. The project
            ' root is then searched for upward from the current directory, and after that from the
            ' application base directory.
            Return Run(Nothing)
        End Function

        ''' <summary>
        ''' Runs the standard in-process Quality Orchestrator gate sequence rooted
        ''' at the supplied project folder.
        ''' </summary>
        ''' <param name="projectRoot">
        ''' Project root path.
        ''' </param>
        ''' <returns>
        ''' Aggregated quality report.
        ''' </returns>
        Friend Shared Function Run(
            projectRoot As String) As DRAVOLIOQualityReport

            ' Results are collected in call order, and the report receives them in exactly this
            ' order. The same list is also the input to the closure gate, so any gate whose result
            ' that gate should see must be added before it is called.
            Dim gateResults As List(Of DRAVOLIOQualityGateResult) =
                New List(Of DRAVOLIOQualityGateResult)()

            ' The registration entry is a constant Passed result and is always first. It does not
            ' depend on any audit outcome, so even a run where every other gate fails starts with
            ' one passed entry.
            gateResults.Add(
                CreateSelfRegistrationResult())

            ' Asset presence needs the file system. When no project root can be resolved it yields
            ' Skipped rather than Failed, so a product process running outside the source tree
            ' does not fail this gate.
            gateResults.Add(
                RunAssetPresenceGate(
                    projectRoot))

            ' None of the gate calls from here to the closure gate receives an earlier gate's
            ' result as an argument. Their order therefore decides report order; it is not a data
            ' dependency visible in this method.
            gateResults.Add(
                RunArchitectureValidationGate())

            gateResults.Add(RunApplicationOwnershipClosureGate())

            gateResults.Add(RunSizeLayoutElementClosureGate())

            gateResults.Add(RunRenderHitBoundsClosureGate())

            gateResults.Add(RunLocalizationRuntimeOwnershipGate())

            gateResults.Add(RunOutputApplicationRouteGate())

            gateResults.Add(RunComponentCoverageGate())

            gateResults.Add(RunRenderVerificationCoverageGate())

            gateResults.Add(RunRenderVerificationElementCoverageClosureGate())

            ' Dead-path closure resolves the project root again instead of reusing the asset
            ' gate's resolution. Both searches repeat the same file-system walk, so they find the
            ' same folder unless the working directory or the tree changes between the two calls.
            gateResults.Add(
                RunDeadPathClosureGate(
                    projectRoot))

            gateResults.Add(
                RunSizeLayoutRuntimeVerificationGate())

            gateResults.Add(
                RunPerformanceDiagnosticsOrchestrationGate())

            gateResults.Add(
                RunRenderVerificationReadinessGate())

            gateResults.Add(
                RunSurfaceMaterialProofGate())

            ' The argument is evaluated before Add runs, so the closure audit receives the list
            ' reference holding the sixteen earlier results but not its own. Its result is then
            ' appended as the seventeenth and final entry.
            gateResults.Add(
                RunCertificationOrchestrationClosureGate(
                    gateResults))

            ' The timestamp is read after every gate has returned, so it marks when the run
            ' finished, not when it started.
            Return New DRAVOLIOQualityReport(
                RunId,
                DRAVOLIOTimeProvider.UtcNow(),
                gateResults)
        End Function

        ''' <summary>
        ''' Returns a fixed Passed entry whose detail text names the aggregated gate families. The
        ''' text is a literal and is not derived from the calls in Run, so adding or removing a gate
        ''' there leaves this entry unchanged until the string itself is edited.
        ''' </summary>
        Private Shared Function CreateSelfRegistrationResult() _
            As DRAVOLIOQualityGateResult

            Return DRAVOLIOQualityGateResult.Passed(
                "quality-orchestrator",
                "Quality Orchestrator Registration",
                "CertificationSystem",
                "quality-orchestrator",
                "The Quality Orchestrator is registered as the central lightweight evidence aggregator for certification gates.",
                New String() {
                    "Aggregates asset presence, architecture validation, Application ownership closure, Size/Layout element closure, render/hit-bounds closure, Localization / RTL runtime ownership, Output product route closure, component coverage, render-verification coverage, Render Verification element coverage closure, dead-path closure, Size/Layout runtime verification, render-verification readiness, and surface-material proof gates."
                })
        End Function

        ''' <summary>
        ''' Checks required assets under the resolved project root. Outcomes are: Skipped when no
        ''' root is found; Failed with one error per missing asset; Failed with a single error if
        ''' evaluation throws; and otherwise Passed with the root path as the only detail line.
        ''' </summary>
        Private Shared Function RunAssetPresenceGate(
            projectRoot As String) As DRAVOLIOQualityGateResult

            Dim resolvedProjectRoot As String =
                ResolveProjectRoot(projectRoot)

            ' ResolveProjectRoot returns an empty string when neither the explicit root nor the
            ' upward search finds Privarex.UI.vbproj. That empty value is the only signal for the
            ' skip branch.
            If String.IsNullOrWhiteSpace(
                resolvedProjectRoot) Then

                ' The detail line points to the external quality script for the file-system proof,
                ' because this in-process run could not reach the repository tree.
                Return DRAVOLIOQualityGateResult.Skipped(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    "The repository root was not available in the current runtime context, so asset presence remains delegated to tools/quality.",
                    New String() {
                        "Run tools/quality/Run-PrivarexUIQuality.ps1 from the repository root for a blocking file-system proof."
                    })
            End If

            Try

                Dim assetReport As DRAVOLIOQualityAssetPresenceReport =
                    DRAVOLIOQualityAssetPresenceGate.Evaluate(
                        resolvedProjectRoot)

                ' The missing-asset branch is tested before the pass branch, so any missing asset
                ' prevents a Passed result regardless of how many assets are present.
                If assetReport.HasMissingAssets Then

                    ' The missing-asset count is used both as the error count and in the message,
                    ' and warnings are always zero here. Example: three missing assets give error
                    ' count 3, the summary "3 required asset(s) are missing from the product
                    ' tree.", and the list from CreateMissingAssetList as details.
                    Return DRAVOLIOQualityGateResult.Failed(
                        "quality-asset-presence",
                        "Quality Asset Presence Gate",
                        "CertificationSystem",
                        "quality-asset-presence",
                        assetReport.MissingAssetCount,
                        0,
                        assetReport.MissingAssetCount.ToString(
                            CultureInfo.InvariantCulture) &
                        " required asset(s) are missing from the product tree.",
                        assetReport.CreateMissingAssetList())
                End If

                ' InvariantCulture keeps the number free of locale-specific formatting, so the
                ' summary text is identical on every machine. The same convention is used for
                ' every count written into summaries in this class.
                Return DRAVOLIOQualityGateResult.Passed(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    assetReport.RequiredAssetCount.ToString(
                        CultureInfo.InvariantCulture) &
                    " required project and quality assets are present.",
                    New String() {
                        "Project root: " & resolvedProjectRoot
                    })

            Catch ex As Exception

                ' An exception during evaluation becomes a Failed entry with one error, zero
                ' warnings and the exception message as its only detail. Run therefore continues
                ' to the next gate.
                Return DRAVOLIOQualityGateResult.Failed(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    1,
                    0,
                    "Asset presence evaluation failed before certification evidence could be trusted.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Tallies architecture issues by severity and maps them to an outcome: any error gives
        ''' Failed; otherwise any warning gives PassedWithWarnings; otherwise Passed. Unlike the
        ''' audit-report gates, the counting is done here rather than by the report.
        ''' </summary>
        Private Shared Function RunArchitectureValidationGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim validationResult As DRAVOLIOArchitectureValidationResult =
                    DRAVOLIOArchitectureValidator.Validate()

                ' Both counters cover every issue enumerated. The detail list is bounded
                ' separately inside the loop, so counts stay exact even when details are
                ' truncated.
                Dim errorCount As Integer = 0
                Dim warningCount As Integer = 0
                Dim details As New List(Of String)()

                If validationResult IsNot Nothing AndAlso
                    validationResult.Issues IsNot Nothing Then

                    For Each issue As DRAVOLIOArchitectureValidationIssue In
                        validationResult.Issues

                        ' Nothing entries are skipped entirely. They are neither counted nor
                        ' listed, so they cannot push a real issue out of the 24-entry detail cap.
                        If issue Is Nothing Then
                            Continue For
                        End If

                        ' Error and Warning are checked independently. An issue with any other
                        ' severity increments neither counter but can still be added to the
                        ' details.
                        If issue.Severity =
                            DRAVOLIOArchitectureValidationSeverity.Error Then

                            errorCount += 1
                        End If

                        If issue.Severity =
                            DRAVOLIOArchitectureValidationSeverity.Warning Then

                            warningCount += 1
                        End If

                        ' Details stop at 24 entries while counting continues. Example: with 30
                        ' issues, errorCount and warningCount reflect all 30, but only the first
                        ' 24 strings in enumeration order are reported.
                        If details.Count < 24 Then

                            details.Add(
                                issue.ToString())
                        End If
                    Next
                End If

                ' Errors take precedence. Warnings found alongside errors travel in the Failed
                ' entry's warning count rather than producing a separate PassedWithWarnings
                ' result.
                If errorCount > 0 Then

                    Return DRAVOLIOQualityGateResult.Failed(
                        "architecture-validation",
                        "Architecture Registry Validation",
                        "ArchitectureSystem",
                        "final-architecture-closure",
                        errorCount,
                        warningCount,
                        errorCount.ToString(
                            CultureInfo.InvariantCulture) &
                        " architecture error(s) were found in the registered component catalog.",
                        details)
                End If

                If warningCount > 0 Then

                    ' Only warnings remain here, so the gate passes. It carries the warning count
                    ' and the same capped issue strings collected above.
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "architecture-validation",
                        "Architecture Registry Validation",
                        "ArchitectureSystem",
                        "final-architecture-closure",
                        warningCount,
                        warningCount.ToString(
                            CultureInfo.InvariantCulture) &
                        " architecture warning(s) remain under monitoring.",
                        details)
                End If

                ' The Passed branch replaces the collected details with one fixed line. Issues of
                ' other severities gathered above are not reported in this outcome.
                Return DRAVOLIOQualityGateResult.Passed(
                    "architecture-validation",
                    "Architecture Registry Validation",
                    "ArchitectureSystem",
                    "final-architecture-closure",
                    "The registered component architecture catalog has no blocking validation issues.",
                    New String() {
                        "DRAVOLIOArchitectureValidator.Validate completed without errors or warnings."
                    })

            Catch ex As Exception

                ' Turns a throw from Validate into a single-error Failed entry so the remaining
                ' gates still run.
                Return DRAVOLIOQualityGateResult.Failed(
                    "architecture-validation",
                    "Architecture Registry Validation",
                    "ArchitectureSystem",
                    "final-architecture-closure",
                    1,
                    0,
                    "Architecture validation threw before completing the catalog proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function


        ''' <summary>
        ''' Uses the closure-audit mapping that most gates below repeat. A missing or unclosed
        ''' report gives Failed, a closed report with warnings gives PassedWithWarnings, and a
        ''' closed report without warnings gives Passed. The gate id string is repeated at every
        ''' return site, so renaming it means changing all four.
        ''' </summary>
        Private Shared Function RunApplicationOwnershipClosureGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim ownershipReport As _
                    DRAVOLIOApplicationOwnershipClosureReport =
                    DRAVOLIOApplicationOwnershipClosureAudit.VerifyCurrent()

                ' OrElse short-circuits, so IsClosed is read only when a report exists.
                If ownershipReport Is Nothing OrElse
                    Not ownershipReport.IsClosed Then

                    ' Math.Max keeps the error count at 1 or more whenever the gate fails, even
                    ' for an unclosed report that records zero errors. ErrorCount 4 stays 4,
                    ' ErrorCount 0 becomes 1, and a Nothing report also yields 1.
                    Dim ownershipErrorCount As Integer =
                        If(ownershipReport Is Nothing, 1,
                           Math.Max(
                               1,
                               ownershipReport.ErrorCount))

                    ' This placeholder detail is used only when the audit returns Nothing.
                    ' Otherwise it is replaced by the report's finding details, requested with a
                    ' cap of 32.
                    Dim ownershipFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Application ownership closure audit returned no report."
                        }

                    If ownershipReport IsNot Nothing Then

                        ownershipFindings =
                            ownershipReport.CreateFindingDetails(32)
                    End If

                    ' Warnings from an unclosed report are still carried on the Failed entry; with
                    ' no report the warning count is 0.
                    Return DRAVOLIOQualityGateResult.Failed(
                        "application-ownership-closure",
                        "Application Ownership Closure Gate",
                        "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                        "application-ownership-closure",
                        ownershipErrorCount,
                        If(ownershipReport Is Nothing,
                           0,
                           ownershipReport.WarningCount),
                        "Application control admission, retained layout ownership, or raw geometry mutation routes are not fully closed.",
                        ownershipFindings)
                End If

                ' Reaching here means the report is non-null and closed, which is why the
                ' remaining branches read its members without null checks.
                If ownershipReport.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "application-ownership-closure",
                        "Application Ownership Closure Gate",
                        "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                        "application-ownership-closure",
                        ownershipReport.WarningCount,
                        ownershipReport.Summary,
                        ownershipReport.CreateSummaryDetails())
                End If

                ' The pass branches use Summary and CreateSummaryDetails. The failure branch uses
                ' CreateFindingDetails instead, so a passing report never exposes its findings
                ' list through this gate.
                Return DRAVOLIOQualityGateResult.Passed(
                    "application-ownership-closure",
                    "Application Ownership Closure Gate",
                    "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                    "application-ownership-closure",
                    ownershipReport.Summary,
                    ownershipReport.CreateSummaryDetails())

            Catch ownershipEx As Exception

                ' A throw from VerifyCurrent yields one error and the exception message. It does
                ' not prevent the localization, output and later gates from running.
                Return DRAVOLIOQualityGateResult.Failed(
                    "application-ownership-closure",
                    "Application Ownership Closure Gate",
                    "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                    "application-ownership-closure",
                    1,
                    0,
                    "Application ownership closure audit threw before completing the ownership proof.",
                    New String() {
                        ownershipEx.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Applies the same outcome mapping as the ownership gate to the localization and RTL
        ''' runtime ownership audit. Its id, title, system and key strings must match across all
        ''' four return sites.
        ''' </summary>
        Private Shared Function RunLocalizationRuntimeOwnershipGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim localizationReport As _
                    DRAVOLIOLocalizationRuntimeOwnershipReport =
                    DRAVOLIOLocalizationRuntimeOwnershipAudit.VerifyCurrent()

                If localizationReport Is Nothing OrElse
                    Not localizationReport.IsClosed Then

                    ' A Nothing report counts as one error; a real but unclosed report counts its
                    ' own errors, floored at 1 so the failure is never recorded with zero errors.
                    Dim localizationErrorCount As Integer =
                        If(localizationReport Is Nothing, 1,
                           Math.Max(
                               1,
                               localizationReport.ErrorCount))

                    Dim localizationFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Localization / RTL runtime ownership audit returned no report."
                        }

                    If localizationReport IsNot Nothing Then

                        ' Finding details are capped at 32 entries, the same limit used by the
                        ' other closure-audit gates except dead-path.
                        localizationFindings =
                            localizationReport.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "localization-runtime-ownership",
                        "Localization / RTL Runtime Ownership Gate",
                        "LocalizationSystem / CertificationSystem",
                        "localization-runtime-ownership",
                        localizationErrorCount,
                        If(localizationReport Is Nothing,
                           0,
                           localizationReport.WarningCount),
                        "Localization / RTL is not fully closed against runtime text ownership, RTL culture facts, or public host-route boundary rules.",
                        localizationFindings)
                End If

                ' Only closed reports reach this warning check. A report that is both unclosed and
                ' carrying warnings has already returned Failed above.
                If localizationReport.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "localization-runtime-ownership",
                        "Localization / RTL Runtime Ownership Gate",
                        "LocalizationSystem / CertificationSystem",
                        "localization-runtime-ownership",
                        localizationReport.WarningCount,
                        localizationReport.Summary,
                        localizationReport.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "localization-runtime-ownership",
                    "Localization / RTL Runtime Ownership Gate",
                    "LocalizationSystem / CertificationSystem",
                    "localization-runtime-ownership",
                    localizationReport.Summary,
                    localizationReport.CreateSummaryDetails())

            Catch localizationEx As Exception

                ' An exception here is reported as one error with the exception message as the
                ' only detail.
                Return DRAVOLIOQualityGateResult.Failed(
                    "localization-runtime-ownership",
                    "Localization / RTL Runtime Ownership Gate",
                    "LocalizationSystem / CertificationSystem",
                    "localization-runtime-ownership",
                    1,
                    0,
                    "Localization / RTL runtime ownership audit threw before completing the runtime text and RTL boundary proof.",
                    New String() {
                        localizationEx.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Maps the output application route audit with the standard closure pattern: Failed when
        ''' missing or unclosed, PassedWithWarnings when closed with warnings, otherwise Passed.
        ''' </summary>
        Private Shared Function RunOutputApplicationRouteGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim outputRouteReport As _
                    DRAVOLIOOutputApplicationRouteReport =
                    DRAVOLIOOutputApplicationRouteAudit.VerifyCurrent()

                If outputRouteReport Is Nothing OrElse
                    Not outputRouteReport.IsClosed Then

                    ' The error count is floored at 1 for an unclosed report, and fixed at 1 when
                    ' VerifyCurrent returns Nothing.
                    Dim outputErrorCount As Integer =
                        If(outputRouteReport Is Nothing, 1,
                           Math.Max(
                               1,
                               outputRouteReport.ErrorCount))

                    Dim outputFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Output product route audit returned no report."
                        }

                    If outputRouteReport IsNot Nothing Then

                        ' Up to 32 finding strings from the report replace the placeholder detail.
                        outputFindings =
                            outputRouteReport.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "output-application-route",
                        "Output Product Route Gate",
                        "ApplicationSystem / OutputSystem / CertificationSystem",
                        "output-application-route",
                        outputErrorCount,
                        If(outputRouteReport Is Nothing,
                           0,
                           outputRouteReport.WarningCount),
                        "Output is not fully productized against the public Application-owned facade, formal capability catalog, internally governed Chart/Report/Render Verification foundations, and product evidence bundle route.",
                        outputFindings)
                End If

                ' Warnings never block this gate once the report is closed; they only change
                ' Passed to PassedWithWarnings.
                If outputRouteReport.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "output-application-route",
                        "Output Product Route Gate",
                        "ApplicationSystem / OutputSystem / CertificationSystem",
                        "output-application-route",
                        outputRouteReport.WarningCount,
                        outputRouteReport.Summary,
                        outputRouteReport.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "output-application-route",
                    "Output Product Route Gate",
                    "ApplicationSystem / OutputSystem / CertificationSystem",
                    "output-application-route",
                    outputRouteReport.Summary,
                    outputRouteReport.CreateSummaryDetails())

            Catch outputEx As Exception

                ' Exception path: a single error, zero warnings, and the exception message as the
                ' detail.
                Return DRAVOLIOQualityGateResult.Failed(
                    "output-application-route",
                    "Output Product Route Gate",
                    "ApplicationSystem / OutputSystem / CertificationSystem",
                    "output-application-route",
                    1,
                    0,
                    "Output product route audit threw before completing the public facade, capability catalog proof, Chart/Report/Render Verification foundation proof, and product evidence bundle proof.",
                    New String() {
                        outputEx.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Has no warnings outcome. The coverage map either has blocking gaps (or is Nothing) and
        ''' fails, or passes with a capped sample of details.
        ''' </summary>
        Private Shared Function RunComponentCoverageGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim coverage As DRAVOLIOQualityComponentCoverageReport =
                    DRAVOLIOQualityComponentCoverageMap.BuildCurrent()

                If coverage Is Nothing OrElse
                    coverage.HasBlockingCoverageGaps Then

                    ' Starts at 1 so a Nothing map still fails with a nonzero count. For a real
                    ' map the value is replaced by BlockingGapCount, floored at 1.
                    Dim blockingGapCount As Integer = 1
                    Dim blockingDetails As _
                        IReadOnlyList(Of String) =
                        New String() {
                            "Component coverage map returned no report."
                        }

                    If coverage IsNot Nothing Then

                        blockingGapCount =
                            Math.Max(
                                1,
                                coverage.BlockingGapCount)

                        ' Failure details come from the blocking gaps, capped at 32.
                        blockingDetails =
                            coverage.CreateBlockingGapDetails(
                                32)
                    End If

                    ' The warning count is fixed at 0 because this coverage map is only read for
                    ' blocking gaps.
                    Return DRAVOLIOQualityGateResult.Failed(
                        "component-coverage-map",
                        "Component Registry Coverage Map",
                        "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                        "component-coverage-map",
                        blockingGapCount,
                        0,
                        "One or more registered component descriptors have no trusted Quality coverage classification.",
                        blockingDetails)
                End If

                ' CreateSampleDetails(24) caps the pass-path details at 24, smaller than the 32
                ' used for failure details.
                Return DRAVOLIOQualityGateResult.Passed(
                    "component-coverage-map",
                    "Component Registry Coverage Map",
                    "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                    "component-coverage-map",
                    coverage.Summary,
                    coverage.CreateSampleDetails(
                        24))

            Catch ex As Exception

                ' A throw while building the map counts as one blocking gap and records the
                ' exception message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "component-coverage-map",
                    "Component Registry Coverage Map",
                    "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                    "component-coverage-map",
                    1,
                    0,
                    "Component coverage map evaluation threw before every descriptor could be classified.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Passes only when the report is complete. There is no warning outcome, and failures
        ''' report FindingCount rather than an error count.
        ''' </summary>
        Private Shared Function RunRenderVerificationCoverageGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim coverageReport As _
                    DRAVOLIORenderVerificationCoverageReport =
                    DRAVOLIORenderVerificationCoverageAudit.BuildCurrent()

                If coverageReport Is Nothing OrElse
                    Not coverageReport.IsComplete Then

                    ' Initialized to 1 for the Nothing case, then overwritten with the report's
                    ' FindingCount, floored at 1, when a report exists.
                    Dim findingCount As Integer =
                        1

                    Dim findingDetails As _
                        IReadOnlyList(Of String) =
                        New String() {
                            "Render-verification coverage audit returned no report."
                        }

                    If coverageReport IsNot Nothing Then

                        findingCount =
                            Math.Max(
                                1,
                                coverageReport.FindingCount)

                        ' Failure details are the report's findings, capped at 32; the pass branch
                        ' uses summary details instead.
                        findingDetails =
                            coverageReport.CreateFindingDetails(
                                32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-coverage",
                        "Render Verification Coverage Graph",
                        "RenderVerificationSystem / CertificationSystem",
                        "render-verification-coverage",
                        findingCount,
                        0,
                        "Render Verification catalog, capture scenes, and component coverage map are not fully aligned.",
                        findingDetails)
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-coverage",
                    "Render Verification Coverage Graph",
                    "RenderVerificationSystem / CertificationSystem",
                    "render-verification-coverage",
                    coverageReport.Summary,
                    coverageReport.CreateSummaryDetails())

            Catch ex As Exception

                ' Exception path: one finding and the exception message as the only detail.
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-coverage",
                    "Render Verification Coverage Graph",
                    "RenderVerificationSystem / CertificationSystem",
                    "render-verification-coverage",
                    1,
                    0,
                    "Render Verification coverage graph audit threw before completing the exact catalog comparison.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Applies the standard closure mapping to the render verification element coverage audit.
        ''' Unlike the coverage graph gate above, this one has a PassedWithWarnings outcome.
        ''' </summary>
        Private Shared Function RunRenderVerificationElementCoverageClosureGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim elementCoverageClosure As _
                    DRAVOLIORenderVerificationElementCoverageClosureReport =
                    DRAVOLIORenderVerificationElementCoverageClosureAudit.VerifyCurrent()

                If elementCoverageClosure Is Nothing OrElse
                    Not elementCoverageClosure.IsClosed Then

                    ' A Nothing report gives 1 error; otherwise ErrorCount is floored at 1 so an
                    ' unclosed report always fails with at least one error.
                    Dim elementErrorCount As Integer =
                        If(elementCoverageClosure Is Nothing, 1,
                           Math.Max(
                               1,
                               elementCoverageClosure.ErrorCount))

                    Dim elementFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Render Verification element coverage closure audit returned no report."
                        }

                    If elementCoverageClosure IsNot Nothing Then

                        ' Up to 32 finding strings replace the placeholder when the audit produced
                        ' a report.
                        elementFindings =
                            elementCoverageClosure.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-element-coverage-closure",
                        "Render Verification Element Coverage Closure Gate",
                        "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                        "render-verification-element-coverage-closure",
                        elementErrorCount,
                        If(elementCoverageClosure Is Nothing,
                           0,
                           elementCoverageClosure.WarningCount),
                        "Render Verification dashboard element coverage is not fully aligned with the component registry, coverage map, target catalog, and capture-scene registry.",
                        elementFindings)
                End If

                ' Reached only for a closed report; its warnings turn the result into
                ' PassedWithWarnings instead of failing it.
                If elementCoverageClosure.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "render-verification-element-coverage-closure",
                        "Render Verification Element Coverage Closure Gate",
                        "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                        "render-verification-element-coverage-closure",
                        elementCoverageClosure.WarningCount,
                        elementCoverageClosure.Summary,
                        elementCoverageClosure.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-element-coverage-closure",
                    "Render Verification Element Coverage Closure Gate",
                    "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                    "render-verification-element-coverage-closure",
                    elementCoverageClosure.Summary,
                    elementCoverageClosure.CreateSummaryDetails())

            Catch elementEx As Exception

                ' A throw from VerifyCurrent is captured as one error so the gates after it still
                ' run.
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-element-coverage-closure",
                    "Render Verification Element Coverage Closure Gate",
                    "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                    "render-verification-element-coverage-closure",
                    1,
                    0,
                    "Render Verification element coverage closure threw before completing the dashboard/read-model proof.",
                    New String() {
                        elementEx.Message &
                        ""
                    })
            End Try
        End Function


        ''' <summary>
        ''' Size/Layout element closure with the standard mapping. Its place in the report comes
        ''' from the order of calls in Run, where it follows application ownership, not from where
        ''' this method is declared.
        ''' </summary>
        Private Shared Function RunSizeLayoutElementClosureGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim sizeLayoutClosure As _
                    DRAVOLIOSizeLayoutElementClosureReport =
                    DRAVOLIOSizeLayoutElementClosureAudit.VerifyCurrent()

                If sizeLayoutClosure Is Nothing OrElse
                    Not sizeLayoutClosure.IsClosed Then

                    ' Error count: 1 for a Nothing report; otherwise the report's ErrorCount,
                    ' raised to 1 if the report is unclosed but lists no errors.
                    Dim sizeLayoutErrorCount As Integer =
                        If(sizeLayoutClosure Is Nothing, 1,
                           Math.Max(
                               1,
                               sizeLayoutClosure.ErrorCount))

                    Dim sizeLayoutFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Size/Layout element closure audit returned no report."
                        }

                    If sizeLayoutClosure IsNot Nothing Then

                        ' Finding details from the report, capped at 32.
                        sizeLayoutFindings =
                            sizeLayoutClosure.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "size-layout-element-closure",
                        "Size/Layout Element Closure Gate",
                        "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                        "size-layout-element-closure",
                        sizeLayoutErrorCount,
                        If(sizeLayoutClosure Is Nothing,
                           0,
                           sizeLayoutClosure.WarningCount),
                        "Registered elements are not fully closed against intrinsic size, layout participant, and responsive-consumption ownership.",
                        sizeLayoutFindings)
                End If

                ' Warnings only soften a closed result to PassedWithWarnings; they never cause
                ' failure on their own.
                If sizeLayoutClosure.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "size-layout-element-closure",
                        "Size/Layout Element Closure Gate",
                        "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                        "size-layout-element-closure",
                        sizeLayoutClosure.WarningCount,
                        sizeLayoutClosure.Summary,
                        sizeLayoutClosure.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "size-layout-element-closure",
                    "Size/Layout Element Closure Gate",
                    "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                    "size-layout-element-closure",
                    sizeLayoutClosure.Summary,
                    sizeLayoutClosure.CreateSummaryDetails())

            Catch sizeLayoutEx As Exception

                ' An exception becomes a single-error Failed entry carrying the exception message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "size-layout-element-closure",
                    "Size/Layout Element Closure Gate",
                    "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                    "size-layout-element-closure",
                    1,
                    0,
                    "Size/Layout element closure threw before completing the registry/intrinsic/responsive proof.",
                    New String() {
                        sizeLayoutEx.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Render and hit-bounds closure with the standard mapping: Failed when missing or
        ''' unclosed, PassedWithWarnings when closed with warnings, Passed otherwise.
        ''' </summary>
        Private Shared Function RunRenderHitBoundsClosureGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim renderHitBoundsClosure As _
                    DRAVOLIORenderHitBoundsClosureReport =
                    DRAVOLIORenderHitBoundsClosureAudit.VerifyCurrent()

                If renderHitBoundsClosure Is Nothing OrElse
                    Not renderHitBoundsClosure.IsClosed Then

                    ' A Nothing report is one error; an unclosed report reports its ErrorCount
                    ' with a floor of 1.
                    Dim renderHitErrorCount As Integer =
                        If(renderHitBoundsClosure Is Nothing, 1,
                           Math.Max(
                               1,
                               renderHitBoundsClosure.ErrorCount))

                    Dim renderHitFindings As IReadOnlyList(Of String) =
                        New String() {
                            "Render/hit-bounds closure audit returned no report."
                        }

                    If renderHitBoundsClosure IsNot Nothing Then

                        ' Failure details are capped at 32 findings.
                        renderHitFindings =
                            renderHitBoundsClosure.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-hit-bounds-closure",
                        "Render / Hit Bounds Closure Gate",
                        "SizeLayoutSystem / CoreControls / CertificationSystem",
                        "render-hit-bounds-closure",
                        renderHitErrorCount,
                        If(renderHitBoundsClosure Is Nothing,
                           0,
                           renderHitBoundsClosure.WarningCount),
                        "Render-time bounds, slot semantic rectangles, clip routing, or hit-test bounds are not fully closed against DRAVOLIOLayoutSlot ownership.",
                        renderHitFindings)
                End If

                ' Closed reports with warnings pass with a warning count instead of failing.
                If renderHitBoundsClosure.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "render-hit-bounds-closure",
                        "Render / Hit Bounds Closure Gate",
                        "SizeLayoutSystem / CoreControls / CertificationSystem",
                        "render-hit-bounds-closure",
                        renderHitBoundsClosure.WarningCount,
                        renderHitBoundsClosure.Summary,
                        renderHitBoundsClosure.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "render-hit-bounds-closure",
                    "Render / Hit Bounds Closure Gate",
                    "SizeLayoutSystem / CoreControls / CertificationSystem",
                    "render-hit-bounds-closure",
                    renderHitBoundsClosure.Summary,
                    renderHitBoundsClosure.CreateSummaryDetails())

            Catch renderHitEx As Exception

                ' Exception path yields one error and the exception message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-hit-bounds-closure",
                    "Render / Hit Bounds Closure Gate",
                    "SizeLayoutSystem / CoreControls / CertificationSystem",
                    "render-hit-bounds-closure",
                    1,
                    0,
                    "Render/hit-bounds closure threw before completing the slot/render/hit proof.",
                    New String() {
                        renderHitEx.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Like the asset gate, this gate is Skipped when no project root is found. Otherwise it
        ''' evaluates the source tree under that root with the standard closure mapping, but with a
        ''' larger cap of 40 finding details on failure.
        ''' </summary>
        Private Shared Function RunDeadPathClosureGate(
            projectRoot As String) As DRAVOLIOQualityGateResult

            Dim resolvedProjectRoot As String =
                ResolveProjectRoot(projectRoot)

            If String.IsNullOrWhiteSpace(
                resolvedProjectRoot) Then

                ' The skip detail points to the static-only mode of the external quality script
                ' for the source-tree proof.
                Return DRAVOLIOQualityGateResult.Skipped(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    "The repository root was not available in the current runtime context, so final dead-path closure remains delegated to tools/quality.",
                    New String() {
                        "Run tools/quality/Run-PrivarexUIQuality.ps1 -StaticOnly from the repository root for a blocking source-tree proof."
                    })
            End If

            Try

                Dim deadPathReport As _
                    DRAVOLIODeadPathClosureReport =
                    DRAVOLIODeadPathClosureAudit.Evaluate(resolvedProjectRoot)

                If deadPathReport Is Nothing OrElse
                    Not deadPathReport.IsClosed Then

                    ' Both counts are computed before the details. A Nothing report gives 1 error
                    ' and 0 warnings; an unclosed report gives its ErrorCount floored at 1 and its
                    ' own WarningCount.
                    Dim deadPathErrorCount As Integer =
                        If(deadPathReport Is Nothing, 1,
                           Math.Max(1, deadPathReport.ErrorCount))

                    Dim deadPathWarningCount As Integer =
                        If(deadPathReport Is Nothing, 0,
                           deadPathReport.WarningCount)

                    Dim deadPathDetails As IReadOnlyList(Of String) =
                        New String() {
                            "Dead-path closure audit returned no report."
                        }

                    If deadPathReport IsNot Nothing Then

                        ' Forty findings are requested here instead of the 32 used by the
                        ' in-process audits.
                        deadPathDetails =
                            deadPathReport.CreateFindingDetails(40)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "dead-path-closure",
                        "Dead Path / Parallel Path Closure Gate",
                        "CertificationSystem / SourceTree",
                        "dead-path-closure",
                        deadPathErrorCount,
                        deadPathWarningCount,
                        "The source tree still contains missing declared assets, duplicate Includes, unowned active source, or root-level generated-output paths.",
                        deadPathDetails)
                End If

                ' Reached only for a closed report; warnings produce PassedWithWarnings.
                If deadPathReport.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "dead-path-closure",
                        "Dead Path / Parallel Path Closure Gate",
                        "CertificationSystem / SourceTree",
                        "dead-path-closure",
                        deadPathReport.WarningCount,
                        deadPathReport.Summary,
                        deadPathReport.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    deadPathReport.Summary,
                    deadPathReport.CreateSummaryDetails())

            Catch ex As Exception

                ' A throw during the source-tree scan becomes one error with the exception message
                ' as the detail.
                Return DRAVOLIOQualityGateResult.Failed(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    1,
                    0,
                    "Dead-path closure audit threw before completing the source-tree proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Uses IsVerified instead of IsClosed as the pass condition, but otherwise follows the
        ''' standard mapping with a 32-finding cap on failure.
        ''' </summary>
        Private Shared Function RunSizeLayoutRuntimeVerificationGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim runtimeVerification As _
                    DRAVOLIOSizeLayoutRuntimeVerificationReport =
                    DRAVOLIOSizeLayoutRuntimeVerificationAudit.VerifyCurrent()

                If runtimeVerification Is Nothing OrElse
                    Not runtimeVerification.IsVerified Then

                    ' A Nothing report is one error; an unverified report uses ErrorCount floored
                    ' at 1.
                    Dim runtimeErrorCount As Integer =
                        If(runtimeVerification Is Nothing, 1,
                           Math.Max(1, runtimeVerification.ErrorCount))

                    Dim runtimeDetails As IReadOnlyList(Of String) =
                        New String() {
                            "Size/Layout runtime verification audit returned no report."
                        }

                    If runtimeVerification IsNot Nothing Then

                        runtimeDetails =
                            runtimeVerification.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "size-layout-runtime-verification",
                        "Size/Layout Runtime Verification Gate",
                        "SizeLayoutSystem / CertificationSystem",
                        "size-layout-runtime-verification",
                        runtimeErrorCount,
                        If(runtimeVerification Is Nothing,
                           0,
                           runtimeVerification.WarningCount),
                        "Size/Layout runtime resolver, profile, DPI, tiny-bounds, hit/visual overflow, or governance probes are not fully verified.",
                        runtimeDetails)
                End If

                ' Only verified reports reach this warning check, and their warnings yield
                ' PassedWithWarnings.
                If runtimeVerification.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "size-layout-runtime-verification",
                        "Size/Layout Runtime Verification Gate",
                        "SizeLayoutSystem / CertificationSystem",
                        "size-layout-runtime-verification",
                        runtimeVerification.WarningCount,
                        runtimeVerification.Summary,
                        runtimeVerification.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "size-layout-runtime-verification",
                    "Size/Layout Runtime Verification Gate",
                    "SizeLayoutSystem / CertificationSystem",
                    "size-layout-runtime-verification",
                    runtimeVerification.Summary,
                    runtimeVerification.CreateSummaryDetails())

            Catch ex As Exception

                ' A throw from VerifyCurrent is reported as one error with its message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "size-layout-runtime-verification",
                    "Size/Layout Runtime Verification Gate",
                    "SizeLayoutSystem / CertificationSystem",
                    "size-layout-runtime-verification",
                    1,
                    0,
                    "Size/Layout runtime verification threw before completing the resolver/profile/bounds proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Performance and diagnostics orchestration, gated on IsVerified with the standard
        ''' mapping. The report and audit types are qualified with Performance because that
        ''' namespace is not among the Imports at the top of the file.
        ''' </summary>
        Private Shared Function RunPerformanceDiagnosticsOrchestrationGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim performanceDiagnostics As _
                    Performance.DRAVOLIOPerformanceDiagnosticsOrchestrationReport =
                    Performance.DRAVOLIOPerformanceDiagnosticsOrchestrationAudit.VerifyCurrent()

                If performanceDiagnostics Is Nothing OrElse
                    Not performanceDiagnostics.IsVerified Then

                    ' The error count is floored at 1 for an unverified report, and fixed at 1
                    ' when the audit returns Nothing.
                    Dim performanceErrorCount As Integer =
                        If(performanceDiagnostics Is Nothing, 1,
                           Math.Max(
                               1,
                               performanceDiagnostics.ErrorCount))

                    Dim performanceDetails As IReadOnlyList(Of String) =
                        New String() {
                            "Performance/Diagnostics orchestration audit returned no report."
                        }

                    If performanceDiagnostics IsNot Nothing Then

                        ' Failure details come from the report's findings, capped at 32.
                        performanceDetails =
                            performanceDiagnostics.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "performance-diagnostics-orchestration",
                        "Performance/Diagnostics Orchestration Gate",
                        "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                        "performance-diagnostics-orchestration",
                        performanceErrorCount,
                        If(performanceDiagnostics Is Nothing,
                           0,
                           performanceDiagnostics.WarningCount),
                        "PerformanceSystem counters, Diagnostics Dashboard availability facts, virtualization bridge, or release-certification chain are not fully verified.",
                        performanceDetails)
                End If

                ' Verified reports with warnings pass with a warning count.
                If performanceDiagnostics.WarningCount > 0 Then

                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "performance-diagnostics-orchestration",
                        "Performance/Diagnostics Orchestration Gate",
                        "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                        "performance-diagnostics-orchestration",
                        performanceDiagnostics.WarningCount,
                        performanceDiagnostics.Summary,
                        performanceDiagnostics.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "performance-diagnostics-orchestration",
                    "Performance/Diagnostics Orchestration Gate",
                    "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                    "performance-diagnostics-orchestration",
                    performanceDiagnostics.Summary,
                    performanceDiagnostics.CreateSummaryDetails())

            Catch ex As Exception

                ' Exception path: a single error and the exception message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "performance-diagnostics-orchestration",
                    "Performance/Diagnostics Orchestration Gate",
                    "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                    "performance-diagnostics-orchestration",
                    1,
                    0,
                    "Performance/Diagnostics orchestration threw before completing the snapshot/dashboard/certification proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Evaluates the full target catalog against a baseline store under the temporary folder.
        ''' It collects up to 24 finding strings before deciding the outcome, and has no warnings
        ''' outcome.
        ''' </summary>
        Private Shared Function RunRenderVerificationReadinessGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) =
                    DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()

                ' The store path is Path.GetTempPath() plus three fixed folder names. Every run
                ' under the same account and temp location therefore uses the same store folder.
                Dim store As New DRAVOLIORenderBaselineStore(
                    Path.Combine(
                        Path.GetTempPath(),
                        "Privarex UI",
                        "QualityOrchestrator",
                        "RenderVerification"))

                Dim report As DRAVOLIORenderVerificationReport =
                    DRAVOLIORenderVerificationGate.Evaluate(
                        targets,
                        store)

                Dim errorDetails As New List(Of String)()

                ' Findings are gathered whether or not the report is ready, but only the Failed
                ' branch uses them.
                If report IsNot Nothing AndAlso
                    report.Findings IsNot Nothing Then

                    For Each finding As DRAVOLIORenderVerificationFinding In
                        report.Findings

                        ' Nothing findings are skipped and do not take a slot in the 24-entry cap.
                        ' The loop still enumerates every finding after the cap is reached, but
                        ' adds no more.
                        If finding IsNot Nothing AndAlso
                            errorDetails.Count < 24 Then

                            errorDetails.Add(
                                finding.ToString())
                        End If
                    Next
                End If

                If report Is Nothing OrElse
                    Not report.IsReady Then

                    ' A Nothing report is one error; a report that is not ready uses its
                    ' ErrorCount floored at 1.
                    Dim errorCount As Integer =
                        If(report Is Nothing, 1,
                           Math.Max(
                               1,
                               report.ErrorCount))

                    ' Warnings are reported as 0. The fourth argument here is
                    ' "render-verification", which differs from this gate's id string.
                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-readiness",
                        "Render Verification Readiness Gate",
                        "RenderVerificationSystem",
                        "render-verification",
                        errorCount,
                        0,
                        "Render Verification target catalog is not ready for deterministic capture.",
                        errorDetails)
                End If

                ' Example: a report with 12 targets and 40 scenarios yields the summary "12
                ' target(s) and 40 scenario(s) passed readiness validation." Passed details are a
                ' single fixed line rather than the collected findings.
                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-readiness",
                    "Render Verification Readiness Gate",
                    "RenderVerificationSystem",
                    "render-verification",
                    report.TargetCount.ToString(
                        CultureInfo.InvariantCulture) &
                    " target(s) and " &
                    report.ScenarioCount.ToString(
                        CultureInfo.InvariantCulture) &
                    " scenario(s) passed readiness validation.",
                    New String() {
                        "No render-verification readiness errors were found."
                    })

            Catch ex As Exception

                ' A throw from catalog creation, store construction or evaluation is captured here
                ' as one error.
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-readiness",
                    "Render Verification Readiness Gate",
                    "RenderVerificationSystem",
                    "render-verification",
                    1,
                    0,
                    "Render Verification readiness evaluation threw before completing the catalog proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Passes only when the surface material proof is complete. Its failure details are built
        ''' from the report's counts rather than from a findings list.
        ''' </summary>
        Private Shared Function RunSurfaceMaterialProofGate() _
            As DRAVOLIOQualityGateResult

            Try

                Dim surfaceProof As DRAVOLIORenderVerificationSurfaceMaterialProofReport =
                    DRAVOLIORenderVerificationSurfaceMaterialProofAudit.BuildCurrent()

                If surfaceProof Is Nothing OrElse
                    Not surfaceProof.IsComplete Then

                    ' With a Nothing report this list receives no entries, because every Add is
                    ' inside the null check.
                    Dim details As New List(Of String)()

                    If surfaceProof IsNot Nothing Then
                        details.Add("Status: " & surfaceProof.Status.ToString())
                        ' Each ratio is written as complete over expected. Example: 5 complete of
                        ' 7 expected gives "Runtime consumer proof count: 5 / 7".
                        details.Add("Runtime consumer proof count: " &
                                    surfaceProof.CompleteProofCount.ToString(CultureInfo.InvariantCulture) &
                                    " / " &
                                    surfaceProof.ExpectedRuntimeSurfaceVisualConsumerCount.ToString(CultureInfo.InvariantCulture))
                        details.Add("Public gateway proof count: " &
                                    surfaceProof.ProofedPublicGatewayMemberCount.ToString(CultureInfo.InvariantCulture) &
                                    " / " &
                                    surfaceProof.ExpectedPublicGatewayMemberCount.ToString(CultureInfo.InvariantCulture))

                        ' Missing counts are added only when positive. A report that is incomplete
                        ' for another reason shows just the status and the two ratios.
                        If surfaceProof.MissingRuntimeConsumerProofCount > 0 Then
                            details.Add("Missing runtime consumer proof count: " &
                                        surfaceProof.MissingRuntimeConsumerProofCount.ToString(CultureInfo.InvariantCulture))
                        End If

                        If surfaceProof.MissingPublicGatewayProofCount > 0 Then
                            details.Add("Missing public gateway proof count: " &
                                        surfaceProof.MissingPublicGatewayProofCount.ToString(CultureInfo.InvariantCulture))
                        End If

                    End If

                    ' The error count is fixed at 1, regardless of how many runtime or gateway
                    ' proofs are missing.
                    Return DRAVOLIOQualityGateResult.Failed(
                        "surface-material-proof",
                        "Surface Material Render Proof Gate",
                        "RenderVerificationSystem",
                        "showcase-surface-materials",
                        1,
                        0,
                        "Surface material runtime/public gateway proof is incomplete.",
                        details)
                End If

                ' The summary uses EntryCount, and the only pass detail is the report's Notes
                ' text.
                Return DRAVOLIOQualityGateResult.Passed(
                    "surface-material-proof",
                    "Surface Material Render Proof Gate",
                    "RenderVerificationSystem",
                    "showcase-surface-materials",
                    surfaceProof.EntryCount.ToString(CultureInfo.InvariantCulture) &
                    " runtime surface material consumer(s) have catalog scenarios, registered capture scenes, and public gateway route proof.",
                    New String() {
                        surfaceProof.Notes
                    })

            Catch ex As Exception

                ' A throw from BuildCurrent becomes one error with the exception message.
                Return DRAVOLIOQualityGateResult.Failed(
                    "surface-material-proof",
                    "Surface Material Render Proof Gate",
                    "RenderVerificationSystem",
                    "showcase-surface-materials",
                    1,
                    0,
                    "Surface material proof audit threw before completing the route proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Checks the certification manifest against the results produced so far, which Run passes
        ''' in. Failures report FindingCount floored at 1, and there is no warnings outcome.
        ''' </summary>
        Private Shared Function RunCertificationOrchestrationClosureGate(
            results As IEnumerable(Of DRAVOLIOQualityGateResult)) _
            As DRAVOLIOQualityGateResult

            Try

                ' Verify receives the same list Run is still building. A gate added to Run after
                ' this call is not part of what it checks.
                Dim closureReport As DRAVOLIOCertificationOrchestrationClosureReport =
                    DRAVOLIOCertificationOrchestrationClosureAudit.Verify(results)

                If closureReport Is Nothing OrElse
                    Not closureReport.IsClosed Then

                    ' A Nothing report counts as one finding; otherwise FindingCount is used,
                    ' raised to 1 if the report is unclosed without findings.
                    Dim findingCount As Integer =
                        If(closureReport Is Nothing, 1,
                           Math.Max(
                               1,
                               closureReport.FindingCount))

                    Dim details As IReadOnlyList(Of String) =
                        New String() {
                            "Certification orchestration closure audit returned no report."
                        }

                    If closureReport IsNot Nothing Then

                        ' Failure details are capped at 32 findings.
                        details =
                            closureReport.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "certification-orchestration-closure",
                        "Certification Orchestration Closure Gate",
                        "CertificationSystem / QualityOrchestrator",
                        "certification-orchestration-closure",
                        findingCount,
                        0,
                        "Certification Manifest is not fully closed against the Quality Orchestrator gate graph.",
                        details)
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "certification-orchestration-closure",
                    "Certification Orchestration Closure Gate",
                    "CertificationSystem / QualityOrchestrator",
                    "certification-orchestration-closure",
                    closureReport.Summary,
                    closureReport.CreateSummaryDetails())

            Catch ex As Exception

                ' A throw during the closure check still yields a result, so the report always
                ' ends with this gate's entry.
                Return DRAVOLIOQualityGateResult.Failed(
                    "certification-orchestration-closure",
                    "Certification Orchestration Closure Gate",
                    "CertificationSystem / QualityOrchestrator",
                    "certification-orchestration-closure",
                    1,
                    0,
                    "Certification orchestration closure threw before completing the manifest/gate ownership proof.",
                    New String() {
                        ex.Message &
                        ""
                    })
            End Try
        End Function

        ''' <summary>
        ''' Returns the full path of the folder holding Privarex.UI.vbproj, or an empty string that
        ''' both file-system gates treat as a reason to skip. Candidates are tried in order:
        ''' explicit root, current directory, application base directory; the first match wins.
        ''' </summary>
        Private Shared Function ResolveProjectRoot(
            projectRoot As String) As String

            ' An explicit root is accepted only if it exists and holds Privarex.UI.vbproj directly;
            ' it is not walked upward. A root that fails this check is dropped silently, and the
            ' search falls back to the process directories.
            If Not String.IsNullOrWhiteSpace(
                projectRoot) Then

                ' Whitespace is trimmed before Path.GetFullPath, which resolves a relative
                ' argument against the current directory. " ..\src " and "..\src" therefore name
                ' the same folder.
                Dim explicitRoot As String =
                    Path.GetFullPath(
                        projectRoot.Trim())

                If Directory.Exists(
                    explicitRoot) AndAlso
                    File.Exists(
                        Path.Combine(
                            explicitRoot,
                            "Privarex.UI.vbproj")) Then

                    Return explicitRoot
                End If
            End If

            ' Candidates are tried in insertion order, so the working directory wins over the base
            ' directory when both lie under a project root.
            Dim candidates As New List(Of String)()

            Try

                ' Reading each location is wrapped on its own. A failure drops only that
                ' candidate, and the exception goes to the diagnostic-only silencer instead of
                ' ending resolution.
                candidates.Add(
                    Environment.CurrentDirectory)

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    "DRAVOLIOQualityOrchestrator.ResolveProjectRoot.CurrentDirectory")
            End Try

            Try

                candidates.Add(
                    AppDomain.CurrentDomain.BaseDirectory)

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    "DRAVOLIOQualityOrchestrator.ResolveProjectRoot.BaseDirectory")
            End Try

            ' A candidate whose walk returns empty falls through to the next one; if none matches,
            ' the method returns String.Empty.
            For Each candidate As String In candidates

                Dim resolved As String =
                    WalkForProjectRoot(candidate)

                If Not String.IsNullOrWhiteSpace(
                    resolved) Then

                    Return resolved
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Walks from the start directory toward its root and returns the first directory that
        ''' directly contains Privarex.UI.vbproj, or an empty string if none is found.
        ''' </summary>
        Private Shared Function WalkForProjectRoot(
            startDirectory As String) As String

            If String.IsNullOrWhiteSpace(
                startDirectory) Then

                Return String.Empty
            End If

            Dim current As DirectoryInfo = Nothing

            Try

                ' Path normalization can throw for malformed input. That case is silenced and
                ' reported as no root found.
                current = New DirectoryInfo(
                    Path.GetFullPath(
                        startDirectory.Trim()))

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    "DRAVOLIOQualityOrchestrator.WalkForProjectRoot.StartDirectory")
                Return String.Empty
            End Try

            ' Counts directories examined: the start directory plus at most nine ancestors, ten in
            ' total. Example: starting at C:\w\proj\bin\Debug checks Debug, bin, proj, w and C:\,
            ' then Parent is Nothing and the loop ends before the limit.
            Dim maxDepth As Integer = 0

            While current IsNot Nothing AndAlso
                maxDepth < 10

                If File.Exists(
                    Path.Combine(
                        current.FullName,
                        "Privarex.UI.vbproj")) Then

                    Return current.FullName
                End If

                ' DirectoryInfo.Parent is Nothing at a root directory, which ends the loop early.
                current = current.Parent
                maxDepth += 1
            End While

            Return String.Empty
        End Function

    End Class

End Namespace
