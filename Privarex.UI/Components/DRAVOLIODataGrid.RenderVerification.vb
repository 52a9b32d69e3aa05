' Defines the thirteen DRAVOLIODataGrid state keys a commercial build must cover, builds the
' grid's render-verification scenarios, and checks the one against the other.
' HasCommercialLockdownCoverage asks CreateShowcaseScenarios for a fresh list, then looks for a
' scenario for each key whose component and state both match, ignoring case.
' IsCommercialLockdownStateKey checks one key supplied by the caller against the same list, after
' trimming it, and never looks at the scenarios. The only shared state is the read-only key array
' and nothing is cached, so the methods can be called in any order. All members are Shared and the
' constructor is private, so the class is only ever used through its type name.
Imports Privarex.UI.Verification

Namespace Components
''' <summary>
''' Internal verification catalog contribution for DRAVOLIODataGrid render-verification states.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridRenderVerificationCatalogContribution
    ''' <summary>
    ''' The state keys that every commercial build must cover. Each entry needs a scenario in
    ''' CreateShowcaseScenarios whose component key is "DRAVOLIODataGrid" and whose state key matches,
    ''' ignoring case. Otherwise HasCommercialLockdownCoverage returns False.
    ''' </summary>
    Private Shared ReadOnly CommercialLockdownStateKeys() As String = {
        "default-selection",
        "filtered",
        "sorted",
        "column-ux",
        "visual-states",
        "large-virtualized",
        "inline-edit-validation",
        "wide-columns",
        "pinned-columns",
        "summary-footer",
        "premium-product-proof",
        "empty-no-matches",
        "commercial-matrix"
    }

    ''' <summary>
    ''' Private so the class can't be instantiated; every member is Shared and reads only the static
    ''' key array.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reports the length of the key array, thirteen as written; adding a key there raises this
    ''' count and also makes coverage fail until a matching scenario is added.
    ''' </summary>
    Friend Shared ReadOnly Property CommercialLockdownStateCount As Integer
        Get
            Return CommercialLockdownStateKeys.Length
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every lockdown key has at least one matching DRAVOLIODataGrid scenario.
    ''' Extra or duplicate scenarios do not change the result. The scenario list is rebuilt on every
    ''' call, so it always reflects CreateShowcaseScenarios as it stands.
    ''' </summary>
    Friend Shared Function HasCommercialLockdownCoverage() As Boolean
        ' Built once per call, before the outer loop, so all thirteen key checks scan the same
        ' list instead of rebuilding it for each key.
        Dim scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario) = CreateShowcaseScenarios()
        ' Keys are checked in array order, and the first one with no matching scenario ends the
        ' whole check.
        For Each stateKey In CommercialLockdownStateKeys
            ' Reset for each key, so a match found for an earlier key never carries over to a
            ' later one.
            Dim found As Boolean = False
            ' A plain linear scan: with thirteen keys and thirteen scenarios, the worst case is 13
            ' × 13 = 169 pairs checked.
            For Each s In scenarios
                ' Nothing entries are skipped rather than dereferenced. Both the component and the
                ' state must match, so a scenario for another component with the same state key
                ' counts for nothing. Unlike IsCommercialLockdownStateKey, no trimming is done
                ' here, so a state key with surrounding spaces would not match.
                If s IsNot Nothing AndAlso String.Equals(s.ComponentKey, "DRAVOLIODataGrid", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(s.StateKey, stateKey, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    ' Stops at the first match, which is why extra or duplicate scenarios for a
                    ' key can't affect the result.
                    Exit For
                End If
            Next
            ' One uncovered key is enough to fail; any keys after it are not examined.
            If Not found Then Return False
        Next
        ' Reached only when every key found a match. With the scenarios built below, each of the
        ' thirteen keys has exactly one matching scenario, so this is where the method currently
        ' returns.
        Return True
    End Function

    ''' <summary>
    ''' Tests membership in the lockdown list only; it says nothing about whether a scenario exists
    ''' for the key.
    ''' </summary>
    Friend Shared Function IsCommercialLockdownStateKey(stateKey As String) As Boolean
        ' Nothing is replaced with an empty string so Trim can't throw, and surrounding whitespace
        ' is removed, so "  Sorted " is tested as "Sorted".
        Dim normalized As String = If(stateKey, String.Empty).Trim()
        For Each key In CommercialLockdownStateKeys
            ' The comparison is ordinal and ignores case, so "Column-UX" matches "column-ux", but
            ' a different spelling such as "column ux" does not.
            If String.Equals(key, normalized, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        ' Any key not in the list returns False, for example "default", which appears only as a
        ' theme argument below and not as a lockdown key.
        Return False
    End Function

    ''' <summary>
    ''' Each call constructs a new array and new scenario objects, so nothing is shared between
    ''' callers or between successive coverage checks. Every entry uses "DRAVOLIODataGrid" as its
    ''' second argument, and the state key strings match the lockdown list one for one. Renaming
    ''' either side breaks HasCommercialLockdownCoverage unless both sides change together.
    ''' </summary>
    Friend Shared Function CreateShowcaseScenarios() As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)
        ' All scenarios but the last use the "default" theme at scale 1.0. The "commercial-matrix"
        ' scenario is the only one with the "DRAVOLIOSignature" theme at 1.25 scale, tagged "DPI125".
        Return {
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid selection",
                "default-selection",
                "default",
                1.0F,
                920,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "Selection",
                "VirtualRows",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-filtered-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid filtered",
                "filtered",
                "default",
                1.0F,
                920,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "Filtering",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-sorted-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid sorted",
                "sorted",
                "default",
                1.0F,
                920,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "Sorting",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-column-ux-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid column UX",
                "column-ux",
                "default",
                1.0F,
                1040,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "ColumnUX",
                "Filtering",
                "Sorting",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-visual-states-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid cell and row visual states",
                "visual-states",
                "default",
                1.0F,
                1040,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "VisualStates",
                "ModifiedCells",
                "BooleanCells",
                "EmptyCells",
                "ReadOnly",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-large-virtualized-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid large virtualized projection",
                "large-virtualized",
                "default",
                1.0F,
                1120,
                460,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "Virtualization",
                "LargeData",
                "Projection",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-inline-edit-validation-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid inline edit validation",
                "inline-edit-validation",
                "default",
                1.0F,
                1040,
                440,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "InlineEditing",
                "Validation",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-wide-columns-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid wide columns viewport",
                "wide-columns",
                "default",
                1.0F,
                1120,
                440,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "HorizontalViewport",
                "WideColumns",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-pinned-columns-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid pinned leading column viewport",
                "pinned-columns",
                "default",
                1.0F,
                1120,
                440,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "HorizontalViewport",
                "PinnedColumns",
                "WideColumns",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-summary-footer-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid summary footer",
                "summary-footer",
                "default",
                1.0F,
                1120,
                440,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "SummaryFooter",
                "TypedSummaries",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-premium-product-proof-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid premium product proof",
                "premium-product-proof",
                "default",
                1.0F,
                1320,
                560,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "PremiumProductProof",
                "ColumnMenu",
                "PinnedColumns",
                "SummaryFooter",
                "Filtering",
                "Sorting",
                "InlineEditing",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-empty-no-matches-light-1x",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid no matching rows",
                "empty-no-matches",
                "default",
                1.0F,
                920,
                420,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "Filtering",
                "EmptyState",
                "RealControl"}),
            New DRAVOLIORenderVerificationScenario(
                "showcase-real-datagrid-commercial-matrix-signature-125dpi",
                "DRAVOLIODataGrid",
                "Real DRAVOLIODataGrid commercial matrix at DRAVOLIO Signature 125 DPI",
                "commercial-matrix",
                "DRAVOLIOSignature",
                1.25F,
                1325,
                575,
                New String() {
                "Phase1",
                "Phase3",
                "DataGrid",
                "CommercialLockdown",
                "ThemeMatrix",
                "DPI125",
                "RealControl"})}
    End Function
End Class
End Namespace
