Option Strict On
Option Explicit On

Imports Privarex.UI.CommandActions
Imports Privarex.UI.DataBinding
Imports Privarex.UI.DiagnosticsDashboard
Imports Privarex.UI.Performance
Imports Privarex.UI.RuntimeEnvironment

Namespace Foundation

    ''' <summary>
    ''' One foundation system in the inventory: its owner type, the gate that protects it and its
    ''' evidence report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryEntry

        ''' <summary>
        ''' Null text becomes empty and all text is trimmed, so the audits can call Length and
        ''' EndsWith without null checks. ownerType is stored as given and may be Nothing.
        ''' </summary>
        Friend Sub New(systemName As String, ownerType As Type, gateName As String, evidenceReportName As String)
            Me.SystemName = If(systemName, String.Empty).Trim()
            Me.OwnerType = ownerType
            Me.GateName = If(gateName, String.Empty).Trim()
            Me.EvidenceReportName = If(evidenceReportName, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property SystemName As String
        Friend ReadOnly Property OwnerType As Type
        Friend ReadOnly Property GateName As String
        Friend ReadOnly Property EvidenceReportName As String

    End Class

    ''' <summary>
    ''' The inventory of the six foundation systems and the gates that protect them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryReport

        ''' <summary>
        ''' Status requires at least this many distinct system names. Fewer names give Incomplete,
        ''' and extra entries are accepted.
        ''' </summary>
        Friend Const RequiredSystemCount As Integer = 6

        Friend Sub New(entries As IEnumerable(Of DRAVOLIOFoundationSystemInventoryEntry), requiredGateNames As IEnumerable(Of String))
            ' Null entries are dropped here, so Status and the drift audit never meet a Nothing
            ' entry. Duplicate entries are kept.
            Me.Entries = If(entries, Enumerable.Empty(Of DRAVOLIOFoundationSystemInventoryEntry)()).Where(Function(e) e IsNot Nothing).ToList().AsReadOnly()
            ' Gate names are trimmed, blank names are dropped and exact duplicates are removed.
            ' Distinct compares with case sensitivity, so {" a ", "a", Nothing, "A"} gives {"a",
            ' "A"}.
            Me.RequiredGateNames = If(requiredGateNames, Enumerable.Empty(Of String)()).Select(Function(n) If(n, String.Empty).Trim()).Where(Function(n) n.Length > 0).Distinct().ToList().AsReadOnly()
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOFoundationSystemInventoryEntry)
        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)

        ''' <summary>
        ''' The first failing check wins: every system needs a gate, an evidence report and an
        ''' internal (non-public) owner type; the gate chain needs the SDK harness; and all six
        ''' distinct systems must be listed.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFoundationSystemInventoryStatus
            Get
                ' An entry fails if its gate is blank or is not in RequiredGateNames. The lookup
                ' is case-sensitive against the trimmed list.
                If Entries.Any(Function(e) e.GateName.Length = 0 OrElse Not RequiredGateNames.Contains(e.GateName)) Then
                    Return DRAVOLIOFoundationSystemInventoryStatus.MissingFoundationGate
                End If
                ' Only emptiness is tested here; the Markdown suffix is checked by the drift
                ' audit.
                If Entries.Any(Function(e) e.EvidenceReportName.Length = 0) Then
                    Return DRAVOLIOFoundationSystemInventoryStatus.MissingEvidenceReport
                End If
                ' Same owner rule as the drift audit, but it is reached only after every entry has
                ' a listed gate and a report name.
                If Entries.Any(Function(e) e.OwnerType Is Nothing OrElse e.OwnerType.IsPublic) Then
                    Return DRAVOLIOFoundationSystemInventoryStatus.MissingCommercialProtection
                End If
                ' An entry's own gate need not be the harness, so the harness path is checked
                ' directly on the gate list.
                If Not RequiredGateNames.Contains("eng/tests/Run-PrivarexUISdkHarness.ps1") Then
                    Return DRAVOLIOFoundationSystemInventoryStatus.MissingHarnessProtection
                End If
                ' Blank names are ignored and names are counted without regard to case, so
                ' "PerformanceSystem" and "performancesystem" count once. An empty Entries passes
                ' every Any check above and ends here as Incomplete.
                If Entries.Select(Function(e) e.SystemName).Where(Function(n) n.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase).Count() < RequiredSystemCount Then
                    Return DRAVOLIOFoundationSystemInventoryStatus.Incomplete
                End If
                Return DRAVOLIOFoundationSystemInventoryStatus.Complete
            End Get
        End Property

        Friend ReadOnly Property ReadyForFoundationHardeningStages As Boolean
            Get
                ' Only Complete counts as ready; any failing check gives False.
                Return Status = DRAVOLIOFoundationSystemInventoryStatus.Complete
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Builds the foundation system inventory from the owner types in this assembly.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryAudit

        ''' <summary>
        ''' Every entry uses this gate, and it is also the first required gate name, so each entry
        ''' passes the gate lookup in Status.
        ''' </summary>
        Private Const QualityGate As String = "tools/quality/Run-PrivarexUIQuality.ps1"

        Private Sub New()
        End Sub

        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationSystemInventoryReport
            ' Builds a fixed inventory of six entries with distinct names, each guarded by the
            ' quality gate and each naming a .md report. Status and the drift audit therefore
            ' depend mainly on the owner types and on the three gate names below.
            Return New DRAVOLIOFoundationSystemInventoryReport(
                New DRAVOLIOFoundationSystemInventoryEntry() {
                    New DRAVOLIOFoundationSystemInventoryEntry("CommandActionSystem", GetType(DRAVOLIOCommandRegistry), QualityGate, "DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md"),
                    New DRAVOLIOFoundationSystemInventoryEntry("DataBindingSystem", GetType(DRAVOLIOViewModelBinder), QualityGate, "DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md"),
                    New DRAVOLIOFoundationSystemInventoryEntry("DiagnosticsDashboardSystem", GetType(DRAVOLIODiagnosticsDashboardBaselineReference), QualityGate, "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md"),
                    New DRAVOLIOFoundationSystemInventoryEntry("PerformanceSystem", GetType(DRAVOLIOPerformanceBaselineBenchmarkReport), QualityGate, "DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md"),
                    New DRAVOLIOFoundationSystemInventoryEntry("RuntimeEnvironmentSystem", GetType(DRAVOLIORuntimeEnvironmentStamp), QualityGate, "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md"),
                    New DRAVOLIOFoundationSystemInventoryEntry("FoundationSystem governance", GetType(DRAVOLIOFoundationCommercialClosureAudit), QualityGate, "DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md")
                },
                New String() {QualityGate, "eng/tests/Run-PrivarexUITestSuite.ps1", "eng/tests/Run-PrivarexUISdkHarness.ps1"})
        End Function

    End Class

End Namespace
