' Audits the performance and diagnostics pieces by building synthetic snapshots, dashboards and a
' release manifest, checking each result against an expected contract, and packing the failures
' into an immutable report. VerifyCurrent is the single entry point: it runs five probe groups in
' order, each taking the shared findings list and a ByRef probe counter, then passes both to the
' report constructor. The report copies the findings without nulls and works out its severity
' counts, verified flag, summary and detail lines afresh on every read. Ten probes run in total;
' each failed check adds an Error finding, and the only Info finding is added when nothing failed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports Privarex.UI.DiagnosticsDashboard
Imports Privarex.UI.Virtualization

Namespace Performance

    ''' <summary>
    ''' Immutable verdict over one audit run. Severity counts are not stored: each count property
    ''' rescans the findings, so every read takes time in line with the finding count.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsOrchestrationReport

#Region "Fields"
        ' ═══════════════════════════════════════════════════════════════════════
        ' [S] STATE
        ' ═══════════════════════════════════════════════════════════════════════
        ' Contains the immutable facts produced by PerformanceDiagnostics Quality verification.
        ' State only: it exposes normalized cross-file facts and does not run probes or allocate.

        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)
        ''' <summary>
        ''' Set only in the constructor, where negative values are clamped to zero.
        ''' </summary>
        Private _ProbeCount As Integer

#End Region

#Region "Properties"
        ' ═══════════════════════════════════════════════════════════════════════
        ' [P] PROPERTIES
        ' ═══════════════════════════════════════════════════════════════════════
        ' Exposes read-only orchestration verdict data for tests, DebugConsole, and release certification.

        Friend ReadOnly Property ProbeCount As Integer
            Get
                Return _ProbeCount
            End Get
        End Property

        ''' <summary>
        ''' Returns the read-only wrapper built in the constructor, so callers cannot add or remove
        ''' findings.
        ''' </summary>
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property InfoCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info)
            End Get
        End Property

        Friend ReadOnly Property IsVerified As Boolean
            Get
                ' Needs at least one probe and no errors; warnings and info findings do not block
                ' it. A report built with zero probes is never verified, even with no findings.
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Dim result As String
                ' Example: 10 probes, 0 errors and 2 warnings give "10 Performance/Diagnostics
                ' orchestration probe(s) passed with 2 monitored warning(s)."; 3 errors give the
                ' blocking sentence with 3 and 10. Numbers are formatted with the invariant
                ' culture, so the text does not change with the thread's locale.
                If IsVerified Then
                    If WarningCount > 0 Then
                        result = ProbeCount.ToString(CultureInfo.InvariantCulture) & " Performance/Diagnostics orchestration probe(s) passed with " & WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s)."
                    Else
                        result = ProbeCount.ToString(CultureInfo.InvariantCulture) & " Performance/Diagnostics orchestration probe(s) passed across budgets, snapshots, dashboard availability, consumer refresh counters, virtualization bridge, and release-certification chain."
                    End If
                Else
                    result = ErrorCount.ToString(CultureInfo.InvariantCulture) & " blocking Performance/Diagnostics orchestration error(s) were found across " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
                End If
                Return result
            End Get
        End Property
#End Region

#Region "Methods"
        ' ═══════════════════════════════════════════════════════════════════════
        ' [M] METHODS
        ' ═══════════════════════════════════════════════════════════════════════
        ' Provides constructor and read-only detail builders for the orchestration report.
        ' Methods only: finding interpretation stays inside the nested report model.

        Friend Sub New(probeCount As Integer, findings As IEnumerable(Of DRAVOLIOPerformanceDiagnosticsFinding))
            ' Purpose: creates a deterministic immutable orchestration result.
            ' Data flow: raw child verification facts -> normalized snapshots.
            ' Dependencies: none; runtime verification is owned by DRAVOLIOPerformanceDiagnosticsOrchestrationAudit.

            _ProbeCount = Math.Max(0, probeCount)
            ' Findings are copied into a private list with nulls skipped, so later changes to the
            ' caller's collection do not reach the report and the severity scans never meet
            ' Nothing. A null sequence gives an empty report.
            Dim list As New List(Of DRAVOLIOPerformanceDiagnosticsFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In findings
                    If finding IsNot Nothing Then
                        list.Add(finding)
                    End If
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)(list)
        End Sub

        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            ' A negative maxItems counts as zero and returns an empty list.
            Dim limit As Integer = Math.Max(0, maxItems)
            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                ' Checked before each add, so at most limit entries are returned, in finding
                ' order.
                If details.Count >= limit Then
                    Exit For
                End If
                details.Add(finding.ToString())
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Five fixed header lines come first, then non-Info findings in order until the list holds
        ''' 16 lines, so at most 11 findings are listed; Info findings show only in the count line.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            details.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
            details.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
            details.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
            details.Add("Info findings: " & InfoCount.ToString(CultureInfo.InvariantCulture))
            details.Add("Runtime proof: PerformanceSystem budgets, immutable snapshots, diagnostics dashboard availability truth, consumer layout/render refresh counters, virtualization snapshot bridge, and release-certification chain were evaluated without UI allocation or telemetry exposure.")

            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                ' The loop keeps scanning after the cap is reached; only the count check stops
                ' further adds.
                If finding.Severity <> DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info AndAlso details.Count < 16 Then
                    details.Add(finding.ToString())
                End If
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ' ═══════════════════════════════════════════════════════════════════════
        ' [M] PRIVATE CALCULATIONS
        ' ═══════════════════════════════════════════════════════════════════════
        ' Maps finding severity to counts without duplicating decision logic.
        ' Private calculations only: no IO, no retained collections, no snapshot mutations.

        Private Function CountBySeverity(severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity) As Integer
            ' Called afresh by each count property, so one Summary read scans the findings more
            ' than once.
            Dim count As Integer = 0
            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                If finding.Severity = severity Then
                    count += 1
                End If
            Next
            Return count
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Static-only auditor: the private constructor prevents instances, and every probe is a Shared
    ''' method.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsOrchestrationAudit

#Region "Methods"
        ' ═══════════════════════════════════════════════════════════════════════
        ' [M] METHODS
        ' ═══════════════════════════════════════════════════════════════════════
        ' Runs bounded integration probes across PerformanceSystem, Diagnostics Dashboard, Consumer refresh counters, Virtualization bridge, and Release Certification.
        ' Methods only: probes are temporary, synthetic, and never allocate UI as a fact.

        Private Sub New()
            ' Purpose: static-only orchestration audit; no instances.
            ' Dependencies: none.
        End Sub

        ''' <summary>
        ''' Each probe raises probeCount itself through ByRef, so the total comes from the probes
        ''' actually run: six budget probes plus four single probes give 10. Probes append to one
        ''' shared list and a failure does not stop the run, so one report can hold errors from
        ''' every group.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOPerformanceDiagnosticsOrchestrationReport
            ' Purpose: verifies the cold contracts that connect PerformanceSystem, DebugConsole, and Release Certification.
            ' Data flow: temporary synthetic immutable snapshots/manifests -> normalized orchestration findings.
            ' Dependencies: PerformanceSystem, DiagnosticsDashboard, and ReleaseCertification are exercised without retaining an InteractionConsumer.

            Dim findings As New List(Of DRAVOLIOPerformanceDiagnosticsFinding)()
            Dim probeCount As Integer = 0

            VerifyBudgetContracts(findings, probeCount)
            VerifySnapshotSanity(findings, probeCount)
            VerifyDashboardAvailabilityTruth(findings, probeCount)
            VerifyDashboardOwnerProvidedFacts(findings, probeCount)
            VerifyReleaseCertificationChain(findings, probeCount)

            ' Runs only when no probe failed, so a verified report from this audit still holds
            ' exactly one finding; Info severity does not affect IsVerified. No warnings are
            ' raised here, so WarningCount from this path is zero.
            If findings.Count = 0 Then
                AddInfo(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.NoFindings", "All Performance/Diagnostics orchestration probes completed without warning or error findings.")
            End If

            Return New DRAVOLIOPerformanceDiagnosticsOrchestrationReport(probeCount, findings)
        End Function

        ' ═══════════════════════════════════════════════════════════════════════
        ' [M] PRIVATE VERIFICATION
        ' ═══════════════════════════════════════════════════════════════════════
        ' Builds focused integration probes and converts failures into immutable findings.
        ' Private verification only: no app wiring is changed and no UI allocation occurs.

        Private Shared Sub VerifyBudgetContracts(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            ' One probe per budget exposed by DRAVOLIOPerformanceSystem, each paired with the kind
            ' that budget must report.
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.FrameBudget, DRAVOLIOPerformanceBudgetKind.Frame)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.MotionClockBudget, DRAVOLIOPerformanceBudgetKind.MotionClock)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.RenderStageBudget, DRAVOLIOPerformanceBudgetKind.RenderStage)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.SchedulerBudget, DRAVOLIOPerformanceBudgetKind.Scheduler)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.AsyncLoadBudget, DRAVOLIOPerformanceBudgetKind.AsyncLoad)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.ConsumerPressureBudget, DRAVOLIOPerformanceBudgetKind.ConsumerPressure)
        End Sub

        Private Shared Sub VerifyBudget(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer, budget As DRAVOLIOPerformanceBudget, expectedKind As DRAVOLIOPerformanceBudgetKind)
            ' The probe is counted before the null check, so a missing budget still adds to the
            ' total.
            probeCount += 1

            ' A null budget adds one error and returns, skipping the checks below that would read
            ' from it.
            If budget Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.Null", expectedKind.ToString() & " budget is missing.")
                Return
            End If

            ' The kind, name and range checks do not return early, so one budget can add up to
            ' three errors.
            If budget.Kind <> expectedKind Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.KindMismatch", expectedKind.ToString() & " budget returned kind " & budget.Kind.ToString() & ".")
            End If

            If String.IsNullOrWhiteSpace(budget.Name) Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.NameMissing", expectedKind.ToString() & " budget has no display name.")
            End If

            ' A valid range has a target above zero and a warning at or above the target. Example:
            ' target 16 with warning 12 fails, target 16 with warning 16 passes, and target 0
            ' fails whatever the warning.
            If budget.TargetMs <= 0R OrElse budget.WarningMs < budget.TargetMs Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.RangeInvalid", expectedKind.ToString() & " budget target/warning range is invalid.")
            End If
        End Sub

        Private Shared Sub VerifySnapshotSanity(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1

            ' Distinct layout and render counts (3 and 4) make a swapped or dropped counter show
            ' up as a mismatch; 999 is passed as the consumer kind value, which the snapshot is
            ' expected to read back as Generic.
            Dim snapshot As DRAVOLIOPerformanceSnapshot = CreateSyntheticSnapshot(3L, 4L, 1L, 120, 18, 64, 999)
            If snapshot Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.Null", "Synthetic immutable performance snapshot could not be created.")
                Return
            End If

            If snapshot.ConsumerLayoutRefreshes <> 3L OrElse snapshot.ConsumerRenderRefreshes <> 4L Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ConsumerRefreshCounters, "DRAVOLIOPerformanceDiagnostics.Snapshot.RefreshMismatch", "Consumer layout/render refresh counters were not preserved by DRAVOLIOPerformanceSnapshot.")
            End If

            If snapshot.LastConsumerKind <> DRAVOLIOPerformanceConsumerKind.Generic Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.ConsumerKindNormalization", "Invalid consumer kind values must normalize to Generic in DRAVOLIOPerformanceSnapshot.")
            End If

            ' Both identities are checked on values read back from the snapshot, so they pass only
            ' if its totals agree with the parts it was built from.
            If snapshot.CacheRequests <> snapshot.CacheHits + snapshot.CacheMisses Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.CacheRequests", "CacheRequests must equal CacheHits + CacheMisses.")
            End If

            If snapshot.AsyncLoadFinishes <> snapshot.AsyncLoadCompletions + snapshot.AsyncLoadCancellations + snapshot.AsyncLoadFailures Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.AsyncFinishes", "AsyncLoadFinishes must equal completions + cancellations + failures.")
            End If
        End Sub

        Private Shared Sub VerifyDashboardAvailabilityTruth(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1

            ' All-zero inputs send every conditional argument in CreateSyntheticSnapshot to its
            ' zero or empty branch; with an empty layout snapshot and no virtualization or
            ' baseline report, the dashboard must not be ready and every listed metric must be
            ' unavailable.
            Dim snapshot As DRAVOLIOPerformanceSnapshot = CreateSyntheticSnapshot(0L, 0L, 0L, 0, 0, 0, 0)
            Dim dashboard As DRAVOLIODiagnosticsDashboardSnapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateSnapshot(snapshot, DRAVOLIODiagnosticsDashboardLayoutSnapshot.Empty, CType(Nothing, DRAVOLIOVirtualizationDiagnosticsSnapshot), CType(Nothing, DRAVOLIOPerformanceBaselineBenchmarkReport))
            If dashboard Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.Null", "Diagnostics dashboard snapshot could not be created for cold performance facts.")
                Return
            End If

            If dashboard.ReadyForReadOnlyDisplay Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.FalseReady", "Diagnostics dashboard must not report ready display when render/layout/element/virtualization owner facts are unavailable.")
            End If

            ' These checks run even after a false-ready error, so each cold metric can add its own
            ' missing or mismatch error.
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderTime, False, "cold render metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime, False, "cold render-stage metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses, False, "cold layout metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.ElementCount, False, "cold element metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount, False, "cold virtualization metric")
        End Sub

        Private Shared Sub VerifyDashboardOwnerProvidedFacts(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1

            ' Non-zero layout, render and virtualization inputs switch on the guarded arguments,
            ' and the layout snapshot is named QualityProbe.LayoutOwner, so the dashboard is
            ' expected to be ready with all seven listed metrics available.
            Dim snapshot As DRAVOLIOPerformanceSnapshot = CreateSyntheticSnapshot(5L, 6L, 2L, 500, 24, 140, 22)
            Dim layout As DRAVOLIODiagnosticsDashboardLayoutSnapshot = DRAVOLIODiagnosticsDashboardLayoutSnapshot.FromCounts(7L, 42, "QualityProbe.LayoutOwner")
            Dim dashboard As DRAVOLIODiagnosticsDashboardSnapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateSnapshot(snapshot, layout, CType(Nothing, DRAVOLIOVirtualizationDiagnosticsSnapshot), CType(Nothing, DRAVOLIOPerformanceBaselineBenchmarkReport))
            If dashboard Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.OwnerFacts.Null", "Diagnostics dashboard snapshot could not be created for owner-provided facts.")
                Return
            End If

            If Not dashboard.ReadyForReadOnlyDisplay Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.OwnerFacts.NotReady", "Diagnostics dashboard should be ready when render, layout, element, and virtualization facts are all available.")
            End If

            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderTime, True, "owner render metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime, True, "owner render-stage metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses, True, "owner layout metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.ElementCount, True, "owner element metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount, True, "owner virtualization metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount, True, "owner virtualization realized metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio, True, "owner virtualization ratio metric")

            ' A missing layout metric is skipped here because the availability check above has
            ' already recorded it; the source test is a case-sensitive Contains on the owner name
            ' given to FromCounts.
            Dim layoutMetric As DRAVOLIODiagnosticsDashboardMetric = dashboard.GetMetric(DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses)
            If layoutMetric IsNot Nothing AndAlso Not layoutMetric.SourceName.Contains("QualityProbe.LayoutOwner") Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.LayoutOwnerSource", "Layout metric must prefer the owning layout snapshot source over PerformanceSystem fallback pressure.")
            End If
        End Sub

        Private Shared Sub VerifyReleaseCertificationChain(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1

            ' The decision is built inline with status Ready, so a certified manifest is the only
            ' passing outcome for this probe.
            Dim manifest As DRAVOLIOPerformanceReleaseCertificationManifest = DRAVOLIOPerformanceReleaseCertificationManifest.CreateFromDecision(New DRAVOLIOPerformanceCommercialReadinessDecision(DRAVOLIOPerformanceCommercialReadinessStatus.Ready, 7, 7, 0, 0, 0, 0, True, True, "Synthetic readiness decision for Performance/Diagnostics Quality audit."), "Privarex UI Performance Release Certification")
            ' A null or uncertified manifest adds one error and returns, so the gate and evidence
            ' counts are checked only on a certified manifest.
            If manifest Is Nothing OrElse Not manifest.IsCertified Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ReleaseCertificationChain, "DRAVOLIOPerformanceDiagnostics.Release.NotCertified", "A complete ready performance decision must produce a certified release manifest.")
                Return
            End If

            ' No gate name, or fewer than seven report names, is an error. Longer lists pass.
            If manifest.RequiredGateNames.Count < 1 OrElse manifest.EvidenceReportNames.Count < 7 Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ReleaseCertificationChain, "DRAVOLIOPerformanceDiagnostics.Release.ChainIncomplete", "Performance release certification must keep a required gate name and at least seven evidence report names.")
            End If
        End Sub

        ''' <summary>
        ''' Every error here is tagged DashboardAvailabilityTruth, also when called from the
        ''' owner-facts probe; the label goes into the message, as in "cold render metric
        ''' availability was True but expected False."
        ''' </summary>
        Private Shared Sub AssertMetricAvailability(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), dashboard As DRAVOLIODiagnosticsDashboardSnapshot, kind As DRAVOLIODiagnosticsDashboardMetricKind, expectedAvailability As Boolean, label As String)
            Dim metric As DRAVOLIODiagnosticsDashboardMetric = dashboard.GetMetric(kind)
            ' Returns early so IsAvailable is never read from Nothing.
            If metric Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.MetricMissing", label & " is missing from the diagnostics dashboard snapshot.")
                Return
            End If

            If metric.IsAvailable <> expectedAvailability Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.AvailabilityMismatch", label & " availability was " & metric.IsAvailable.ToString() & " but expected " & expectedAvailability.ToString() & ".")
            End If
        End Sub

        Private Shared Function CreateSyntheticSnapshot(layoutRefreshes As Long, renderRefreshes As Long, virtualizationUpdates As Long, itemCount As Integer, realizedCount As Integer, measurementCount As Integer, invalidConsumerKindValue As Integer) As DRAVOLIOPerformanceSnapshot
            ' Arguments guarded by renderRefreshes > 0, virtualizationUpdates > 0 or
            ' layoutRefreshes > 0 take non-zero values only when that input is positive; all other
            ' arguments are fixed. layoutRefreshes and renderRefreshes are passed both separately
            ' and as their sum, and the item, realized and measurement counts and the consumer
            ' kind value pass through unchanged.
            Return New DRAVOLIOPerformanceSnapshot(1L, If(renderRefreshes > 0L, 1, 0), 0L, If(renderRefreshes > 0L, 8.0R, 0.0R), If(renderRefreshes > 0L, 1280, 0), If(renderRefreshes > 0L, 720, 0), 2L, 1L, 1L, 1L, 1L, 0L, 0L, If(renderRefreshes > 0L, 1, 0), 0L, 0L, If(renderRefreshes > 0L, 1, 0), 0L, If(renderRefreshes > 0L, "QualityProbe.RenderStage", String.Empty), If(renderRefreshes > 0L, 0.75R, 0.0R), 5L, 2L, 1L, 1L, 0L, 1L, 1L, If(virtualizationUpdates > 0L, 2L, 0L), If(virtualizationUpdates > 0L, 1, 0), 1L, 0L, 1L, 0L, virtualizationUpdates, If(virtualizationUpdates > 0L, 1, 0), 0L, If(virtualizationUpdates > 0L, 1, 0), itemCount, realizedCount, measurementCount, If(virtualizationUpdates > 0L, 3, 0), If(virtualizationUpdates > 0L, 4, 0), If(virtualizationUpdates > 0L, 20, 0), 2L, 1L, 1L, 0L, 1L, 0L, If(renderRefreshes > 0L, 1, 0), 1L, 1L, layoutRefreshes + renderRefreshes, 1L, 1L, 1L, layoutRefreshes, renderRefreshes, 0L, 0L, 0L, 0L, If(layoutRefreshes > 0L, 1, 0), 0L, 0L, 0L, 0L, If(renderRefreshes > 0L, 1, 0), If(virtualizationUpdates > 0L, 1, 0), invalidConsumerKindValue, "QualityProbe")
        End Function

        ''' <summary>
        ''' Every failed check adds its finding through this method, so all failures carry Error
        ''' severity.
        ''' </summary>
        Private Shared Sub AddError(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), kind As DRAVOLIOPerformanceDiagnosticsFindingKind, code As String, message As String)
            findings.Add(New DRAVOLIOPerformanceDiagnosticsFinding(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Error, kind, code, message))
        End Sub

        ''' <summary>
        ''' Used only for the no-findings note in VerifyCurrent.
        ''' </summary>
        Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), kind As DRAVOLIOPerformanceDiagnosticsFindingKind, code As String, message As String)
            findings.Add(New DRAVOLIOPerformanceDiagnosticsFinding(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info, kind, code, message))
        End Sub
#End Region

    End Class

End Namespace
