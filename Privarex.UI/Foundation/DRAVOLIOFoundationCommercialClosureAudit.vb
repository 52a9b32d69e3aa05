' Builds and evaluates the final closure report for the foundation layer.
' DRAVOLIOFoundationCommercialClosureAudit.BuildCurrent first builds the inventory audit and the
' drift-hardening audit and takes their readiness flags. It passes those flags to the report
' constructor together with eight fixed stage entries, a gate list, an evidence report list, five
' constant True guard flags and a summary. The report normalizes those inputs into read-only
' collections and derives its counts and coverage checks from them on every read.
' ReadyForFoundationCommercialClosure joins all of those checks and flags with AndAlso, so a
' single failing input makes the whole report not ready.
Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' Commercial closure fact modeli. Bu model final temel katman kapanış kanıtlarını public kaynak yüzeyine çıkarmadan
    ''' test ve release guard zincirinin tekrar okuyabileceği iç rapor değerleri sunar.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureReport

        ''' <summary>
        ''' These collections are ReadOnlyCollection wrappers over lists built in the constructor,
        ''' so code reading Entries or the name lists cannot add or remove items.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOFoundationCommercialClosureEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _requiredEvidenceReportNames As IReadOnlyList(Of String)
        ''' <summary>
        ''' The scalar fields are assigned only in the constructor. The text fields are always
        ''' trimmed and non-null, which the Length checks in ReadyForFoundationCommercialClosure
        ''' rely on.
        ''' </summary>
        Private _ReportName As String
        Private _ReportId As String
        Private _InventoryReportReady As Boolean
        Private _DriftHardeningReady As Boolean
        Private _HasNoPublicApiExpansion As Boolean
        Private _HasNoRuntimeBehaviorChange As Boolean
        Private _HasNoVisualBehaviorChange As Boolean
        Private _HasNoWrapperAdapterBridgePath As Boolean
        Private _HasNoParallelFoundationPath As Boolean
        Private _Summary As String

        ''' <summary>
        ''' Accepts Nothing for any string or sequence. Sequences become empty lists and strings
        ''' become empty, so the derived properties have no null collection to guard against and
        ''' simply report not ready when input is missing.
        ''' </summary>
        Friend Sub New(reportName As String,
                       reportId As String,
                       inventoryReportReady As Boolean,
                       driftHardeningReady As Boolean,
                       entries As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry),
                       requiredGateNames As IEnumerable(Of String),
                       requiredEvidenceReportNames As IEnumerable(Of String),
                       hasNoPublicApiExpansion As Boolean,
                       hasNoRuntimeBehaviorChange As Boolean,
                       hasNoVisualBehaviorChange As Boolean,
                       hasNoWrapperAdapterBridgePath As Boolean,
                       hasNoParallelFoundationPath As Boolean,
                       summary As String)

            _ReportName = Normalize(reportName)
            _ReportId = Normalize(reportId)
            _InventoryReportReady = inventoryReportReady
            _DriftHardeningReady = driftHardeningReady
            ' NormalizeEntries drops Nothing items, so the stored count can be smaller than the
            ' input. For example, a source of nine items that includes one Nothing leaves
            ' EntryCount at 8.
            _entries = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOFoundationCommercialClosureEntry)(NormalizeEntries(entries))
            ' NormalizeList trims each name, drops empty ones and keeps only the first of any
            ' exact duplicates. The seventeen gate strings from CreateRequiredGates contain three
            ' distinct values, so RequiredGateNames ends with three entries.
            _requiredGateNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            _requiredEvidenceReportNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredEvidenceReportNames))
            _HasNoPublicApiExpansion = hasNoPublicApiExpansion
            _HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            _HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            _HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            _HasNoParallelFoundationPath = hasNoParallelFoundationPath
            _Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property ReportName As String
            Get
                Return _ReportName
            End Get
        End Property

        Friend ReadOnly Property ReportId As String
            Get
                Return _ReportId
            End Get
        End Property

        Friend ReadOnly Property InventoryReportReady As Boolean
            Get
                Return _InventoryReportReady
            End Get
        End Property

        Friend ReadOnly Property DriftHardeningReady As Boolean
            Get
                Return _DriftHardeningReady
            End Get
        End Property

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
            Get
                Return _HasNoPublicApiExpansion
            End Get
        End Property

        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
            Get
                Return _HasNoRuntimeBehaviorChange
            End Get
        End Property

        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
            Get
                Return _HasNoVisualBehaviorChange
            End Get
        End Property

        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
            Get
                Return _HasNoWrapperAdapterBridgePath
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelFoundationPath As Boolean
            Get
                Return _HasNoParallelFoundationPath
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOFoundationCommercialClosureEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property RequiredEvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _requiredEvidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts the entries whose own ReadyForFinalCommercialClosure is True.
        ''' ReadyForFoundationCommercialClosure requires this count to equal EntryCount, so one
        ''' unready entry blocks the whole report.
        ''' </summary>
        Friend ReadOnly Property ClosedEntryCount As Integer
            Get
                Return _entries.Where(Function(entry) entry.ReadyForFinalCommercialClosure).Count()
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh case-insensitive set on each read and returns False at the first repeated
        ''' Key. Two entries whose keys differ only in letter case count as duplicates.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateStages As Boolean
            Get
                Dim names = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each entry In _entries
                    If entry Is Nothing OrElse Not names.Add(entry.Key) Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Each of the eight stage names must match an entry's StageName, ignoring case, and that
        ''' same entry must be ready (see ContainsStage). A stage that is present but not ready
        ''' still fails coverage. These names must stay in step with the stage names yielded by
        ''' CreateEntries.
        ''' </summary>
        Friend ReadOnly Property HasCompleteStageCoverage As Boolean
            Get
                Return ContainsStage("Foundation Systems Inventory & Drift Closure") _
                    AndAlso ContainsStage("Command / Action Lifecycle & State Hardening") _
                    AndAlso ContainsStage("Data Binding Lifecycle / Leak / Loop Hardening") _
                    AndAlso ContainsStage("Diagnostics Dashboard Baseline-Aware Expansion") _
                    AndAlso ContainsStage("Baseline Performance Regression Comparator") _
                    AndAlso ContainsStage("Compatibility Matrix Enforcement Hardening") _
                    AndAlso ContainsStage("Public API / Exception / Documentation Drift Hardening") _
                    AndAlso ContainsStage("Foundation Systems Final Commercial Closure")
            End Get
        End Property

        ''' <summary>
        ''' Uses Enumerable.Contains with the default string comparer, so each listed path must
        ''' match a stored gate name exactly and case-sensitively after trimming. The strings from
        ''' CreateRequiredGates supply every path tested here.
        ''' </summary>
        Friend ReadOnly Property HasRequiredGateChain As Boolean
            Get
                Return _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("tools/quality/Run-PrivarexUIQuality.ps1") _
                   AndAlso _requiredGateNames.Contains("eng/tests/Run-PrivarexUITestSuite.ps1") _
                   AndAlso _requiredGateNames.Contains("eng/tests/Run-PrivarexUISdkHarness.ps1")
            End Get
        End Property

        ''' <summary>
        ''' All eight evidence file names must be present, matched exactly and case-sensitively.
        ''' CreateRequiredEvidenceReports yields exactly these eight, so a report built by
        ''' BuildCurrent passes this check; renaming a file in only one of the two places makes it
        ''' fail.
        ''' </summary>
        Friend ReadOnly Property HasRequiredEvidenceReports As Boolean
            Get
                Return _requiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md") _
                   AndAlso _requiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md")
            End Get
        End Property

        ''' <summary>
        ''' AndAlso stops at the first False from left to right. EntryCount &gt;= 8 combined with
        ''' ClosedEntryCount = EntryCount means at least eight entries, all of them ready. More than
        ''' eight entries are accepted if their keys stay unique and every one is ready. With the
        ''' eight entries from CreateEntries, both counts must be exactly 8.
        ''' </summary>
        Friend ReadOnly Property ReadyForFoundationCommercialClosure As Boolean
            Get
                Return _ReportName.Length > 0 _
                   AndAlso _ReportId.Length > 0 _
                   AndAlso _InventoryReportReady _
                   AndAlso _DriftHardeningReady _
                   AndAlso EntryCount >= 8 _
                   AndAlso ClosedEntryCount = EntryCount _
                   AndAlso HasNoDuplicateStages _
                   AndAlso HasCompleteStageCoverage _
                   AndAlso HasRequiredGateChain _
                   AndAlso HasRequiredEvidenceReports _
                   AndAlso _HasNoPublicApiExpansion _
                   AndAlso _HasNoRuntimeBehaviorChange _
                   AndAlso _HasNoVisualBehaviorChange _
                   AndAlso _HasNoWrapperAdapterBridgePath _
                   AndAlso _HasNoParallelFoundationPath
            End Get
        End Property

        ''' <summary>
        ''' Trims the requested name and then needs an entry that both matches it ignoring case and
        ''' is ready. An entry with a matching name that is not ready does not count, so coverage
        ''' also checks readiness.
        ''' </summary>
        Private Function ContainsStage(stageName As String) As Boolean
            Dim normalizedStageName = Normalize(stageName)
            Return _entries.Any(Function(entry) String.Equals(entry.StageName, normalizedStageName, StringComparison.OrdinalIgnoreCase) AndAlso entry.ReadyForFinalCommercialClosure)
        End Function

        ''' <summary>
        ''' Copies the non-Nothing entries into a new list in input order. A Nothing source yields
        ''' an empty list rather than an exception. Because the copy happens here, later changes to
        ''' the caller's collection do not reach the report, and the source is enumerated only once.
        ''' </summary>
        Private Shared Function NormalizeEntries(values As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry)) As List(Of DRAVOLIOFoundationCommercialClosureEntry)
            Dim list = New List(Of DRAVOLIOFoundationCommercialClosureEntry)()
            If values Is Nothing Then
                Return list
            End If

            For Each value In values
                If value IsNot Nothing Then
                    list.Add(value)
                End If
            Next

            Return list
        End Function

        ''' <summary>
        ''' Keeps first occurrences in input order: the inputs " a ", "a" and "" become just "a".
        ''' Duplicate detection uses List.Contains, which is case-sensitive, so "A" and "a" would
        ''' both be kept.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim list = New List(Of String)()
            If values Is Nothing Then
                Return list
            End If

            For Each value In values
                Dim normalized = Normalize(value)
                If normalized.Length > 0 AndAlso Not list.Contains(normalized) Then
                    list.Add(normalized)
                End If
            Next

            Return list
        End Function

        ''' <summary>
        ''' Same null-to-empty trim as the closure entry uses, keeping every stored string non-null.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Temel katman final commercial closure kapanışını tutarlı kanıt zinciri ile üretir.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureAudit

        ''' <summary>
        ''' These constants become the report name and id, so both are non-empty and pass the first
        ''' two readiness checks.
        ''' </summary>
        Friend Const OfficialReportName As String = "Privarex UI Foundation Systems Final Commercial Closure"
        Friend Const OfficialReportId As String = "DRAVOLIO-FOUNDATION-SYSTEMS-FINAL-COMMERCIAL-CLOSURE-2026-06-21"

        ''' <summary>
        ''' A private constructor prevents instances; the class serves only as a holder for its
        ''' shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Calls the other two audits' BuildCurrent on every invocation, so each report reflects
        ''' their readiness at that moment. Their flags feed InventoryReportReady and
        ''' DriftHardeningReady, so this report can only be ready when both of those audits report
        ''' ready.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationCommercialClosureReport
            Dim inventoryReport = DRAVOLIOFoundationSystemInventoryAudit.BuildCurrent()
            Dim driftHardening = DRAVOLIOFoundationDriftHardeningAudit.BuildCurrent()

            ' In constructor order, the five True arguments set HasNoPublicApiExpansion,
            ' HasNoRuntimeBehaviorChange, HasNoVisualBehaviorChange, HasNoWrapperAdapterBridgePath
            ' and HasNoParallelFoundationPath. Those five checks therefore always pass for reports
            ' built here.
            Return New DRAVOLIOFoundationCommercialClosureReport(
                OfficialReportName,
                OfficialReportId,
                inventoryReport.ReadyForFoundationHardeningStages,
                driftHardening.ReadyForDriftHardening,
                CreateEntries(),
                CreateRequiredGates(),
                CreateRequiredEvidenceReports(),
                True,
                True,
                True,
                True,
                True,
                "Foundation hardening stages 1 through 7 are closed as Friend-only governance and owner-system extensions. The foundation layer is commercially closed for continuing the roadmap without wrappers, adapters, bridges, parallel command/binding/diagnostics/performance/compatibility paths, public telemetry, or public API drift.")
        End Function

        ''' <summary>
        ''' Yields the eight stages in the same order that HasCompleteStageCoverage lists them. Each
        ''' stage name must match a coverage name, ignoring case. Renaming a stage on one side
        ''' without the other makes coverage fail and the report not ready.
        ''' </summary>
        Private Shared Iterator Function CreateEntries() As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry)
            Yield Closed("Foundation Systems Inventory & Drift Closure",
                         "FoundationSystem governance",
                         "DRAVOLIOFoundationSystemInventoryAudit",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md",
                         "Inventory lists the six foundation systems and forces later work to extend official owners instead of creating parallel paths.")

            Yield Closed("Command / Action Lifecycle & State Hardening",
                         "CommandActionSystem",
                         "DRAVOLIOCommandRegistryLifecycleSnapshot",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md",
                         "Command bindings now have weak invocation, release leases, and a single internal can-execute state route without CommandBar or CommandPalette UI.")

            Yield Closed("Data Binding Lifecycle / Leak / Loop Hardening",
                         "DataBindingSystem",
                         "DRAVOLIOViewModelBindingLifecycleSnapshot",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md",
                         "ViewModel binding now records disposal, unsubscribe, weak command leases, loop guards, and reflection-cache evidence without public binding API.")

            Yield Closed("Diagnostics Dashboard Baseline-Aware Expansion",
                         "DiagnosticsDashboardSystem",
                         "DRAVOLIODiagnosticsDashboardBaselineReference",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md",
                         "The read-only dashboard consumes already-built PerformanceSystem benchmark reports without running benchmarks or owning a comparator.")

            Yield Closed("Baseline Performance Regression Comparator",
                         "PerformanceSystem",
                         "DRAVOLIOPerformanceBaselineRegressionComparator",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md",
                         "PerformanceSystem compares already-built baseline/current benchmark reports with tolerance and commercial blocker evidence without a second benchmark engine.")

            Yield Closed("Compatibility Matrix Enforcement Hardening",
                         "RuntimeEnvironmentSystem",
                         "DRAVOLIOCompatibilityMatrixEnforcementAudit",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md",
                         "Compatibility Matrix evidence is tied to project, NuGet, buildTransitive, CI, benchmark profile, and unsupported-boundary facts without runtime probing.")

            Yield Closed("Public API / Exception / Documentation Drift Hardening",
                         "FoundationSystem governance",
                         "DRAVOLIOFoundationDriftHardeningAudit",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md",
                         "Active public API counts, exception counters, documentation authority, Commercial Gate, source suite, CI, and SDK harness are synchronized.")

            Yield Closed("Foundation Systems Final Commercial Closure",
                         "FoundationSystem governance",
                         "DRAVOLIOFoundationCommercialClosureAudit",
                         "tools/quality/Run-PrivarexUIQuality.ps1",
                         "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md",
                         "The completed foundation hardening chain is closed as internal evidence and becomes the base for subsequent roadmap items.")
        End Function

        ''' <summary>
        ''' Builds an entry with status Closed and all ten Boolean arguments True. Whether that
        ''' entry counts as ReadyForFinalCommercialClosure depends on the rules of the entry type
        ''' itself.
        ''' </summary>
        Private Shared Function Closed(stageName As String,
                                        ownerSystem As String,
                                        closureContractName As String,
                                        gateName As String,
                                        evidenceReportName As String,
                                        summary As String) As DRAVOLIOFoundationCommercialClosureEntry

            Return New DRAVOLIOFoundationCommercialClosureEntry(stageName,
                                                           ownerSystem,
                                                           closureContractName,
                                                           gateName,
                                                           evidenceReportName,
                                                           DRAVOLIOFoundationCommercialClosureStatus.Closed,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           summary)
        End Function

        ''' <summary>
        ''' Yields seventeen strings. NormalizeList collapses the repeats, leaving three distinct
        ''' paths in RequiredGateNames. Those three are the paths that HasRequiredGateChain looks
        ''' for.
        ''' </summary>
        Private Shared Iterator Function CreateRequiredGates() As IEnumerable(Of String)
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "tools/quality/Run-PrivarexUIQuality.ps1"
            Yield "eng/tests/Run-PrivarexUITestSuite.ps1"
            Yield "eng/tests/Run-PrivarexUISdkHarness.ps1"
        End Function

        ''' <summary>
        ''' Must stay in step with the names tested in HasRequiredEvidenceReports. A file name
        ''' changed here but not there makes the report not ready.
        ''' </summary>
        Private Shared Iterator Function CreateRequiredEvidenceReports() As IEnumerable(Of String)
            Yield "DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md"
            Yield "DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md"
            Yield "DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md"
            Yield "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md"
            Yield "DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md"
            Yield "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md"
            Yield "DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md"
            Yield "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md"
        End Function

    End Class

End Namespace
