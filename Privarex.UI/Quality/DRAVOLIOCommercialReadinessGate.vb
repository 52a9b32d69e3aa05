' Computes a commercial-readiness report for the product controls. It builds a readiness matrix,
' checks its records, runs a fixed list of evidence probes and cross-checks each record's declared
' stage against its production evaluation. Evaluate drives the flow: a matrix build failure
' becomes an Error finding plus an empty matrix, so ValidateMatrix, EvaluateEvidence and
' ValidatePreviewMarketingBoundary still run in that order and append to one shared findings list.
' EvaluateEvidence also fills the required and passing probe counts through ByRef arguments. No
' state is kept between calls, and each Boolean shortcut reruns the full evaluation to read one
' flag from a fresh report.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Components

Namespace Quality
    ''' <summary>
    ''' Static-only gate: the private constructor below blocks instances and every member is Shared,
    ''' so callers use Evaluate or the two Boolean shortcuts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommercialReadinessGate

        ''' <summary>
        ''' Private and empty so the class cannot be instantiated; all work goes through the Shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a fresh matrix and findings list on each call and hands both counts and every
        ''' finding to the report constructor. Nothing is cached, so repeated calls repeat all
        ''' matrix building and probe work. Findings appear in check order: the build failure first,
        ''' then structural findings, then evidence findings, then marketing-boundary findings.
        ''' </summary>
        Friend Shared Function Evaluate() As DRAVOLIOCommercialReadinessReport
            ' Passed by reference to all three checks; each appends to it, and the report is built
            ' from the final list.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)
            ' Starts as Nothing. After the Try it holds either the built matrix or an empty
            ' replacement, and it stays Nothing only if the builder itself returns Nothing, a case
            ' that ValidateMatrix and the later steps guard against.
            Dim matrix As DRAVOLIOCommercialReadinessMatrix = Nothing
            ' Both counters are assigned by EvaluateEvidence through ByRef; their zero initial
            ' values are never read before that call sets them.
            Dim requiredEvidenceCount = 0
            Dim passingEvidenceCount = 0

            Try
                ' Any exception from the builder is caught here rather than propagated, so
                ' Evaluate still returns a report when the matrix cannot be built.
                matrix = DRAVOLIOCommercialReadinessMatrixBuilder.BuildProductControlsMatrix()
            Catch ex As Exception
                ' The exception goes to the diagnostics silencer tagged with the location
                ' "DRAVOLIOCommercialReadinessGate.BuildMatrix" and the calling method name
                ' Evaluate. Callers see the failure only through the Error finding added next.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOCommercialReadinessGate) & ".BuildMatrix", NameOf(Evaluate))
                findings.Add(New DRAVOLIOCommercialReadinessFinding("matrix", "Build", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Commercial readiness matrix could not be built."))
                ' An empty matrix replaces the failed one so the later checks work on a non-null
                ' value. Its zero records make ValidateMatrix add a Count error (0 is not 8). Each
                ' component probe whose FindById lookup finds no record adds a "no matching
                ' record" error, while the 57 matrix-scoped probes still run.
                matrix = New DRAVOLIOCommercialReadinessMatrix(Array.Empty(Of DRAVOLIOCommercialReadinessRecord)())
            End Try

            ' The three checks only append to findings and never remove entries, so their call
            ' order fixes the order of findings in the report.
            ValidateMatrix(matrix, findings)
            ' The counts come back through the ByRef arguments. For example, with all 83 probes
            ' passing, both counts are 83.
            EvaluateEvidence(matrix, requiredEvidenceCount, passingEvidenceCount, findings)
            ' Runs last and only adds stage-versus-evaluation conflicts. Structural and evidence
            ' problems are already recorded by this point, so a record can carry findings from all
            ' three checks.
            ValidatePreviewMarketingBoundary(matrix, findings)

            ' The report receives the matrix, the raw counts and the findings. The readiness flags
            ' read by the shortcuts below come from this report object.
            Return New DRAVOLIOCommercialReadinessReport(matrix, requiredEvidenceCount, passingEvidenceCount, findings)
        End Function

        ''' <summary>
        ''' Runs a complete Evaluate, building the matrix and invoking every probe, only to read one
        ''' flag. Code that needs several flags can call Evaluate once and read them all from the
        ''' same report.
        ''' </summary>
        Friend Shared Function PassesPreviewGovernance() As Boolean
            Return Evaluate().IsPreviewGovernanceReady
        End Function

        ''' <summary>
        ''' Returns the inverted flag: True means the report is not production-marketing ready. Like
        ''' the method above, it reruns the full evaluation on every call.
        ''' </summary>
        Friend Shared Function BlocksProductionMarketing() As Boolean
            Return Not Evaluate().IsProductionMarketingReady
        End Function

        ''' <summary>
        ''' Checks the matrix size and each record's declared capabilities. Hard violations add
        ''' Error findings. Missing relation, virtualization or performance coverage on
        ''' CompactPreview records adds Warning findings.
        ''' </summary>
        Private Shared Sub ValidateMatrix(matrix As DRAVOLIOCommercialReadinessMatrix,
                                          findings As List(Of DRAVOLIOCommercialReadinessFinding))
            ' Reached only when the builder returned Nothing. One Error is recorded and the record
            ' loop is skipped, since there is nothing to iterate.
            If matrix Is Nothing Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("matrix", "Matrix", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Commercial readiness matrix is missing."))
                Return
            End If

            ' A count mismatch is reported once but does not stop the loop, so records still get
            ' their own findings. ExpectedProductControlCount is 8, matching the eight distinct
            ' non-matrix component ids used by the evidence probes.
            If matrix.Count <> ExpectedProductControlCount Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "matrix",
                    "Count",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Commercial readiness matrix must contain exactly the Phase-1 product control set."))
            End If

            ' Uses an ordinal, case-insensitive set, so ids that differ only in letter case, such
            ' as "TreeGrid" and "treegrid", count as duplicates.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each record In matrix.Records
                ' A Nothing record gets one Error and skips the remaining checks, which would
                ' otherwise dereference it. ValidatePreviewMarketingBoundary passes over such
                ' records silently because this finding already exists.
                If record Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding("matrix", "Record", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Commercial readiness matrix contains a null record."))
                    Continue For
                End If

                ' Structural invalidity does not stop further checks on the same record, so one
                ' record can produce several findings in a single pass.
                If Not record.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "Structure", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Commercial readiness record is structurally invalid."))
                End If

                ' HashSet.Add returns False for an id already present. The first occurrence of an
                ' id passes, and each later occurrence adds its own DuplicateId error.
                If Not seen.Add(record.Id) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "DuplicateId", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Commercial readiness record id is duplicated."))
                End If

                ' The registration and Add* gateway checks apply to every non-null record whatever
                ' its stage.
                If Not record.HasArchitectureRegistration Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "ArchitectureRegistration", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " is not registered in the architecture registry."))
                End If

                If Not record.HasPublicAddGateway Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "AddGateway", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " is missing its declared Add* gateway."))
                End If

                ' Every stage other than ProductionReady must carry a blocker summary. A Nothing,
                ' empty or whitespace-only summary counts as missing.
                If record.Stage <> DRAVOLIOCommercialReadinessStage.ProductionReady AndAlso
                   String.IsNullOrWhiteSpace(record.BlockerSummary) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "BlockerSummary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " is preview/non-production but has no blocker summary."))
                End If

                ' Only CompactPreview records are checked for relation coverage, virtualization
                ' and performance proof. Gaps there are Warnings rather than Errors, and records
                ' at other stages are not checked for these here.
                If record.Stage = DRAVOLIOCommercialReadinessStage.CompactPreview Then
                    If Not record.HasRelationCoverage Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "RelationCoverage", DRAVOLIOCommercialReadinessFindingSeverity.Warning, record.DisplayName & " still lacks declared relation-provider coverage."))
                    End If

                    If Not record.HasVirtualizationContract Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "Virtualization", DRAVOLIOCommercialReadinessFindingSeverity.Warning, record.DisplayName & " still lacks large-data virtualization proof."))
                    End If

                    If Not record.HasPerformanceProof Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "PerformanceProof", DRAVOLIOCommercialReadinessFindingSeverity.Warning, record.DisplayName & " still lacks commercial performance proof."))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs every probe from CreateEvidenceProbes and reports the required and passing counts
        ''' through the ByRef arguments. It adds an Error finding for each probe that has no
        ''' matching record or that does not pass.
        ''' </summary>
        Private Shared Sub EvaluateEvidence(matrix As DRAVOLIOCommercialReadinessMatrix,
                                            ByRef requiredEvidenceCount As Integer,
                                            ByRef passingEvidenceCount As Integer,
                                            findings As List(Of DRAVOLIOCommercialReadinessFinding))
            ' A new probe array is created on each call, so every delegate is invoked afresh on
            ' each evaluation.
            Dim probes = CreateEvidenceProbes()
            ' The required total is the array length, set before any probe runs. A Nothing entry
            ' is skipped below without a finding, so it stays in this total but never adds to the
            ' passing count.
            requiredEvidenceCount = probes.Length
            passingEvidenceCount = 0

            For Each probe In probes
                If probe Is Nothing Then
                    Continue For
                End If

                ' Probe component ids are matched to records through FindById. Probes with the id
                ' "matrix" are treated by the next line as scoped to the whole matrix rather than
                ' to one record.
                Dim record = If(matrix Is Nothing, Nothing, matrix.FindById(probe.ComponentId))
                ' The comparison ignores case, so "Matrix" and "matrix" both mark a probe as
                ' matrix-scoped.
                Dim isMatrixScoped = String.Equals(probe.ComponentId, "matrix", StringComparison.OrdinalIgnoreCase)

                ' A component probe without a record fails immediately without running its
                ' delegate and is not counted as passing. A matrix-scoped probe runs even when no
                ' record matches its id.
                If record Is Nothing AndAlso Not isMatrixScoped Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(probe.ComponentId, probe.EvidenceKey, DRAVOLIOCommercialReadinessFindingSeverity.Error, "Evidence probe has no matching commercial readiness record."))
                    Continue For
                End If

                Dim passed = False

                ' A probe whose Evaluate delegate is Nothing throws NullReferenceException on
                ' Invoke, and the Catch turns that into a failure like any other exception.
                Try
                    passed = probe.Evaluate.Invoke()
                Catch ex As Exception
                    ' The location tag joins the gate name and the evidence key, for example
                    ' "DRAVOLIOCommercialReadinessGate.TreeGrid.Editing", so diagnostics can tell
                    ' which probe threw.
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOCommercialReadinessGate) & "." & probe.EvidenceKey, NameOf(EvaluateEvidence))
                    ' A thrown probe is treated exactly like one that returned False: both reach
                    ' the same failure finding below.
                    passed = False
                End Try

                ' For example, if 82 of the 83 probes return True and one throws,
                ' passingEvidenceCount ends at 82 and exactly one failure finding is added.
                If passed Then
                    passingEvidenceCount += 1
                Else
                    ' record is Nothing here only for matrix-scoped probes, because component
                    ' probes without a record already left the loop above. Those probes use the
                    ' fixed label "Commercial readiness matrix" in the message.
                    Dim displayName = If(record Is Nothing, "Commercial readiness matrix", record.DisplayName)
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(probe.ComponentId, probe.EvidenceKey, DRAVOLIOCommercialReadinessFindingSeverity.Error, displayName & " failed required evidence probe: " & probe.Description))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Cross-checks each record's declared Stage against IsCommercialProductionReady in both
        ''' directions. A CompactPreview record must not evaluate as production-ready, and a
        ''' ProductionReady record must not lack production evidence.
        ''' </summary>
        Private Shared Sub ValidatePreviewMarketingBoundary(matrix As DRAVOLIOCommercialReadinessMatrix,
                                                           findings As List(Of DRAVOLIOCommercialReadinessFinding))
            ' There is nothing to check without a matrix; ValidateMatrix has already recorded the
            ' missing-matrix error.
            If matrix Is Nothing Then
                Return
            End If

            For Each record In matrix.Records
                ' Nothing records are skipped silently because ValidateMatrix already added a
                ' null-record finding for each one.
                If record Is Nothing Then
                    Continue For
                End If

                ' Both directions use the same "MarketingBoundary" evidence key, so the two cases
                ' are told apart only by the message text.
                If record.Stage = DRAVOLIOCommercialReadinessStage.CompactPreview AndAlso record.IsCommercialProductionReady Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "MarketingBoundary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " is marked CompactPreview but evaluates as production-ready."))
                End If

                ' Records at stages other than CompactPreview and ProductionReady are not compared
                ' by either test.
                If record.Stage = DRAVOLIOCommercialReadinessStage.ProductionReady AndAlso
                   Not record.IsCommercialProductionReady Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.Id, "MarketingBoundary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " is marked ProductionReady without all required production evidence."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the fixed probe list of 83 entries. The first 57 are scoped to "matrix", and the
        ''' remaining 26 are tied to eight product-control ids: treegrid, pivottable, kanban,
        ''' agenda, dashboardgrid, masterdetail, applayout and splitview. Each delegate wraps a
        ''' gate's Passes call, so no check runs until EvaluateEvidence invokes it.
        ''' </summary>
        Private Shared Function CreateEvidenceProbes() As DRAVOLIOCommercialReadinessEvidenceProbe()
            ' Component ids here must match record ids as FindById resolves them, or the probe
            ' reports a missing record. Each evidence key is used as the finding key and, for a
            ' thrown probe, as part of the diagnostics tag.
            Return {
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.RelationCoverage", "declared architecture relation coverage for the Phase-1 product controls", Function() DRAVOLIOProductControlRelationCoverageGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.PublicAdapterPolicy", "central Friend-only public adapter exposure policy for product controls", Function() DRAVOLIOPublicAdapterPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.ProductionPromotionRules", "central production-promotion rules block preview controls from ProductionReady marketing", Function() DRAVOLIOProductionPromotionRuleGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.RuntimeFaultStrictMode", "runtime fault developer panel snapshot and strict swallowed-exception mode", Function() DRAVOLIORuntimeFaultStrictModeGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Diagnostics.CatchSiteClassification", "whole-repository catch-site classification plus real render/input/lifecycle runtime fault probes", Function() DRAVOLIORuntimeFaultCatchSiteClassificationGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Diagnostics.LoggingFailureChannel", "diagnostics logging and subscriber failures remain retained through the official runtime fault channel and public snapshot without recursion", Function() DRAVOLIORuntimeDiagnosticsFailureChannelGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Diagnostics.PublicSnapshotGateway", "public read-only diagnostics snapshot facade for packed SDK consumers without leaking internals", Function() DRAVOLIOPublicDiagnosticsSnapshotGatewayGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Diagnostics.QualityResidualReview", "Phase-13 DIAG-R01..DIAG-R04 fault-storm retention counters, strictness scope restoration, disk-log rotation, and certified evidence labels", Function() DRAVOLIODiagnosticsQualityResidualReviewGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.TimeMotionOwnership", "central time provider, visual clock, interaction clock, and approved timer ownership manifest", Function() DRAVOLIOTimeMotionOwnershipGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.DocumentationSamples", "product-control documentation, consumer-safe samples, and evidence-pack boundaries", Function() DRAVOLIODocumentationSampleEvidenceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.MeasuredRuntimeBenchmarks", "measured runtime benchmark coverage for the eight product-control proof paths", Function() DRAVOLIOMeasuredRuntimeBenchmarkGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.BenchmarkBaselineThresholdPolicy", "benchmark baseline capture and internal threshold policy for the eight product-control proof paths", Function() DRAVOLIOBenchmarkBaselineThresholdPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.KeyboardAccessibilityStress", "keyboard/focus contract and accessibility-state stress proof for the eight product controls", Function() DRAVOLIOKeyboardAccessibilityStressGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "RootInput.InputFocusRuntimeHardening", "runtime proof for capture cancel, exception-safe focus rollback, guarded input/focus fault boundaries, and DPI coordinate routing", Function() DRAVOLIOInputFocusRuntimeHardeningGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Motion.MultiWindowIsolation", "host-scoped Motion frame-clock isolation for multi-window consumers and non-control Float transition owners", Function() DRAVOLIOMultiWindowMotionIsolationGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "FrameScheduler.DispatcherBoundary", "FrameScheduler and HostRuntime native surface invalidation/resize access is UI-thread guarded with no unsafe BeginInvoke fallback", Function() DRAVOLIOFrameSchedulerDispatcherBoundaryGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "FloatRuntime.TransitionDispose", "FloatRuntime host dispose cancels active transition runners, unregisters frame-clock consumers, and suppresses post-dispose callbacks", Function() DRAVOLIOFloatTransitionDisposeGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Motion.ConsumerPressure", "1k/10k host-scoped Motion consumer pressure remains isolated per host clock", Function() DRAVOLIOMotionConsumerPressureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Motion.ReducedMotionMutationDuringAnimation", "live reduced-motion policy mutation leaves active immutable runners balanced and makes new plans honor the new policy", Function() DRAVOLIOReducedMotionMutationDuringAnimationGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Motion.ThemeDpiRtlMutationDuringMotion", "Theme/DPI/RTL/Culture mutation during active Motion routes through host environment coordination without corrupting the host clock", Function() DRAVOLIOThemeDpiRtlMutationDuringMotionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "HostRendering.CanvasStateIsolation", "host render-stage SKCanvas state isolation for controls, composition, and overlay rendering", Function() DRAVOLIORenderCanvasStateIsolationGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ControlsLayer.SubtreeClipContract", "ControlsLayer parent clips constrain body, direct children, and child-layer rendering to match hit-test reachability", Function() DRAVOLIOControlsSubtreeClipContractGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "RootHost.RuntimeEnvironmentMutationCoordinator", "host-owned runtime environment mutation coordinator for DPI, Font, RTL, and Localization refresh/invalidation", Function() DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Application.RuntimeStressProofExpansion", "APP-R01 live runtime-environment churn and APP-R02 dispose/async callback plus 100k direct ControlsLayer misuse runtime stress proof", Function() DRAVOLIOApplicationRuntimeStressProofGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DPI.TextInputPaintLifecycle", "DPI-01 TextInput owned SKPaint lifecycle and DPI-02 public typography paint clone isolation", Function() DRAVOLIODpiTextInputPaintLifecycleGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DPI.TextMeasurementRenderParity", "DPI-05 paragraph wrap measurement/render parity and DPI-06 shaped ellipsis measurement gateway proof", Function() DRAVOLIODpiTextMeasurementParityGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DPI.TextShapingFallbackPerformance", "DPI-03 HarfBuzz drawable-run cache and DPI-04 bounded system-font fallback bitmap cache proof", Function() DRAVOLIODpiTextShapingFallbackPerformanceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DPI.TextLargeMultilineCaretPolicy", "DPI-07 large multiline windowing, DPI-08 cluster/grapheme caret, DPI-09 unified DPI policy, and DPI-R01..DPI-R05 text residual proof", Function() DRAVOLIODpiTextLargeMultilineCaretPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "HostRendering.ThemeAwareSurfaceClear", "theme-aware host surface clear color for Skia clear, WinForms background, and GL resize priming", Function() DRAVOLIOHostSurfaceThemeAwareClearGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "HostRendering.RepeatedRenderFaultDiagnostics", "repeated render-stage failures publish every occurrence to the runtime fault channel while trace output stays rate-limited", Function() DRAVOLIORepeatedRenderFaultDiagnosticsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ControlsRuntime.OfficialDispatcherAsyncCompletions", "control-owned async completions and scroll-repeat pulses use the root-owned UI dispatcher, never fallback-post through stale SynchronizationContext, and stop safely on repeat callback faults", Function() DRAVOLIOOfficialDispatcherAsyncCompletionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.LargeDataSummaryPolicy", "DataView projection refresh never performs large-data summary aggregation unless the DataGrid policy explicitly opts in", Function() DRAVOLIODataGridLargeDataSummaryPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.AddRowMisuseDiagnostics", "repeated single AddRow calls outside BeginUpdate/DeferRefresh are readiness-visible while bulk and coalesced loading paths remain notification-bounded", Function() DRAVOLIODataGridAddRowMisuseDiagnosticsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.RuntimeCultureIntegration", "DataGrid/DataView culture and RTL invalidation flows through the official runtime environment stamp; Refresh does not recapture Thread.CurrentCulture behind the host", Function() DRAVOLIODataGridRuntimeCultureIntegrationGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "RuntimeEnvironment.StampRegression", "runtime-environment culture/RTL revision stamps remain overflow-safe and virtualization-safe", Function() DRAVOLIORuntimeEnvironmentStampRegressionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Localization.RuntimeEnvironmentCoordinator", "Localization-owned runtime culture/RTL coordinator announces en-US to ar-SY mutations through the host runtime-environment refresh path without mutating thread culture", Function() DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Localization.SilentRtlFallbackDiagnostics", "unsupported or invalid RTL runtime-culture resolution falls back to LTR only with retained diagnostics and fault-channel visibility", Function() DRAVOLIOLocalizationSilentRtlFallbackDiagnosticsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Localization.AttachPageLifecycleSeparation", "Localization snapshot readiness, render snapshot evidence, and public AttachPage lifecycle proof remain separate; snapshot render scenarios are not tagged RealControl unless they use the public attach route", Function() DRAVOLIOLocalizationAttachPageLifecycleGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Localization.RtlResidualReview", "Phase-14 LOC-R01..LOC-R04 UI direction vs content bidi contract, bounded catalog preview, RTL keyboard/accessibility semantics, and runtime input rebase after RTL mutation", Function() DRAVOLIOLocalizationRtlResidualReviewGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Virtualization.ResidualReview", "Phase-15 VIRT-R01..VIRT-R06 huge-offset precision, fractional-DPI size revisions, DataGrid Summary Always 100k pressure, fast-scroll plan budget, tile hit-test fallback diagnostics, and off-window accessibility bridge", Function() DRAVOLIOVirtualizationResidualReviewGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.CultureInvalidationRegression", "DataGrid/DataView projection, grouping, sorting, summaries, and text formatting invalidate after runtime culture changes", Function() DRAVOLIODataGridCultureInvalidationRegressionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "Render.CultureFaultRegression", "DRAVOLIOLabel and DRAVOLIODataGrid render probes survive live culture/RTL switches without broad render-fault placeholders", Function() DRAVOLIOCultureRenderFaultRegressionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.MalformedValueDiagnostics", "typed DataGrid filter, sort, and summary conversion failures remain fail-closed and visible as readiness diagnostics", Function() DRAVOLIODataGridMalformedValueDiagnosticsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.AccessibilitySemantics", "official DataGrid accessibility semantics snapshot for grid, rows, columns, cells, active cell, and sort state", Function() DRAVOLIODataGridAccessibilitySemanticsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ApplicationSurfaceMaterial.ScopeLifecycle", "surface material scope holds window and registered controls through weak lifecycle references only", Function() DRAVOLIOApplicationSurfaceMaterialScopeLifecycleGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ApplicationSurfaceMaterial.PublicGatewayManifest", "public surface-material gateway manifest count, required entries, duplicate protection, and real reflected public members agree", Function() DRAVOLIOPublicSurfaceMaterialGatewayManifestGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.PublicApiContractReview", "DataGrid/DataView public SDK surface review before long-term API freeze", Function() DRAVOLIODataGridPublicApiReviewGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "DataGrid.DataViewResidualReview", "Phase-12 DG-R01..DG-R04 weak surface scope, non-public runtime reset, event reentrancy guard, and 100k DataView summary/filter/sort proof", Function() DRAVOLIODataGridDataViewResidualReviewGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.ControlSpecificProductionGaps", "explicit control-specific ProductionReady gap ledger and closure evidence policy", Function() DRAVOLIOControlSpecificProductionGapGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.HostingContractClosure", "Friend-only hosted-content lifecycle closure for DashboardGrid, MasterDetailView, AppLayout, and SplitView", Function() DRAVOLIOHostingContractClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.ProviderStateClosure", "DashboardGrid provider-refresh and MasterDetailView empty/error state closure proof", Function() DRAVOLIODashboardProviderMasterDetailStateClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.MasterDetailSplitViewClosure", "MasterDetailView bounded item-window and SplitView keyboard splitter closure proof", Function() DRAVOLIOMasterDetailSplitViewClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.RoutingShellBoundaryClosure", "AppLayout route/page boundary, MasterDetail routing/public-adapter boundary, and SplitView shell boundary closure proof", Function() DRAVOLIORoutingShellBoundaryClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.ProviderHostAdoptionClosure", "DashboardGrid internal provider-adapter policy plus AppLayout/SplitView host-adoption proof", Function() DRAVOLIODashboardProviderHostAdoptionClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.DashboardResizeHostSampleClosure", "DashboardGrid keyboard/a11y resize thresholds plus AppLayout/SplitView real host-adoption samples", Function() DRAVOLIODashboardResizeHostSampleClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.ReleaseFreezeEvidenceLockdown", "release-freeze evidence manifest and CompactPreview / ProductionReady boundary lockdown", Function() DRAVOLIOReleaseFreezeEvidenceLockdownGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("matrix", "ProductControls.FinalCommercialReadinessClosure", "final commercial-readiness closure across policy, gaps, docs, benchmarks, accessibility, targeted closure evidence, and targeted TreeGrid/PivotTable/KanbanBoard/AgendaView/DashboardGrid/MasterDetailView/AppLayout/SplitView promotions", Function() DRAVOLIOFinalCommercialReadinessClosureGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.SourceProjection", "stable-keyed source projection and viewport access", Function() DRAVOLIOTreeGridSourceProjectionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.SortFilter", "level-aware sort/filter projection", Function() DRAVOLIOTreeGridSortFilterGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.Editing", "row label/value editing lifecycle", Function() DRAVOLIOTreeGridEditingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.LargeDataWindowing", "large-source bounded row-window proof", Function() DRAVOLIOTreeGridLargeDataWindowingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.WriteBackAdapters", "Friend-only source write-back adapter proof", Function() DRAVOLIOTreeGridIncrementalSourceUpdateGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("treegrid", "TreeGrid.IncrementalUpdates", "incremental add/remove/replace source update proof", Function() DRAVOLIOTreeGridIncrementalSourceUpdateGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("pivottable", "PivotTable.SourceProjection", "pivot source projection, aggregation, drilldown, and export snapshot", Function() DRAVOLIOPivotTableSourceProjectionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("pivottable", "PivotTable.MatrixWindowing", "large matrix bounded row/column cell-window proof", Function() DRAVOLIOPivotTableMatrixWindowingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("pivottable", "PivotTable.MultiLevelGrouping", "deterministic row/column hierarchy grouping policy proof", Function() DRAVOLIOPivotTableMultiLevelGroupingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("pivottable", "PivotTable.ExportWriters", "in-memory delimited export writer policy proof", Function() DRAVOLIOPivotTableExportWriterPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("kanban", "Kanban.SourceProjection", "Kanban source projection and source update handling", Function() DRAVOLIOKanbanBoardSourceProjectionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("kanban", "Kanban.Persistence", "board snapshot/restore and reorder persistence", Function() DRAVOLIOKanbanBoardPersistenceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("kanban", "Kanban.LargeBoardWindowing", "large-source bounded board-window proof", Function() DRAVOLIOKanbanBoardLargeBoardWindowingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("kanban", "Kanban.WipDropRules", "WIP/drop-rule contract proof", Function() DRAVOLIOKanbanBoardWipDropRulesGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("kanban", "Kanban.WriteBackPolicy", "intentional source-detach write-back policy proof", Function() DRAVOLIOKanbanBoardWriteBackPolicyGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("agenda", "Agenda.OverlapLayout", "timed single-day overlap lane layout", Function() DRAVOLIOAgendaViewOverlapLayoutGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("agenda", "Agenda.RangeViews", "event-day ownership plus week/month range views", Function() DRAVOLIOAgendaViewRangeViewsGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("agenda", "Agenda.SourceRangeWindowing", "large source projection plus bounded visible day/week/month window proof", Function() DRAVOLIOAgendaViewSourceRangeWindowingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("agenda", "Agenda.RecurrenceTimeZone", "recurrence/time-zone visual boundary policy proof", Function() DRAVOLIOAgendaViewRecurrenceTimeZoneGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("agenda", "Agenda.EventMoveResize", "Friend-only event move/resize contract proof", Function() DRAVOLIOAgendaViewEventMoveResizeGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("dashboardgrid", "DashboardGrid.Persistence", "dashboard widget layout snapshot/restore", Function() DRAVOLIODashboardGridLayoutPersistenceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("dashboardgrid", "DashboardGrid.LargeLayoutWindowing", "large-layout bounded widget-window proof", Function() DRAVOLIODashboardGridLargeLayoutWindowingGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("masterdetail", "MasterDetail.SourceProjection", "master/detail source projection", Function() DRAVOLIOMasterDetailViewSourceProjectionGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("masterdetail", "MasterDetail.Persistence", "master/detail view snapshot/restore", Function() DRAVOLIOMasterDetailViewPersistenceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("applayout", "AppLayout.Persistence", "visual slot layout snapshot/restore", Function() DRAVOLIOAppLayoutPersistenceGate.Passes()),
                New DRAVOLIOCommercialReadinessEvidenceProbe("splitview", "SplitView.Persistence", "bounded ratio/collapse snapshot/restore", Function() DRAVOLIOSplitViewPersistenceGate.Passes())
            }
        End Function

        ''' <summary>
        ''' Pairs a component id, an evidence key, a readable description and the check delegate.
        ''' The class is nested and Private, so only this gate creates and reads probes, and its
        ''' properties are read-only after construction.
        ''' </summary>
        Private NotInheritable Class DRAVOLIOCommercialReadinessEvidenceProbe

            ''' <summary>
            ''' The three strings are normalized before storage, so probe matching does not depend
            ''' on how the entries in CreateEvidenceProbes are spaced.
            ''' </summary>
            Friend Sub New(componentId As String,
                           evidenceKey As String,
                           description As String,
                           evaluate As Func(Of Boolean))
                ' Nothing becomes an empty string and surrounding whitespace is removed, so "
                ' treegrid " matches "treegrid" in the record lookup and in the matrix-scope test.
                Me.ComponentId = (If(componentId, String.Empty)).Trim()
                Me.EvidenceKey = (If(evidenceKey, String.Empty)).Trim()
                Me.Description = (If(description, String.Empty)).Trim()
                ' The delegate is stored as given without a null check; a Nothing delegate fails
                ' only when invoked inside EvaluateEvidence's Try.
                Me.Evaluate = evaluate
            End Sub

            Friend ReadOnly Property ComponentId As String
            Friend ReadOnly Property EvidenceKey As String
            Friend ReadOnly Property Description As String
            Friend ReadOnly Property Evaluate As Func(Of Boolean)

        End Class

        ''' <summary>
        ''' Exact record count that ValidateMatrix requires. It equals the number of distinct
        ''' non-matrix component ids in CreateEvidenceProbes, so adding a product control means
        ''' updating both.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8

    End Class

End Namespace
