' Collects benchmark records into a read-only list, counts how many are measured, ready or failed,
' and decides whether the set as a whole qualifies as commercial evidence. The counts are computed
' once in the constructor and stay accurate because the list cannot change afterwards. The
' coverage, duplicate and profile checks are evaluated on each property read.
' ReadyForCommercialEvidence is the combined gate, and FindByKind provides the per-kind lookup
' that the coverage check reuses.
Imports System.Collections.ObjectModel

Namespace Performance
''' <summary>
''' Performance: Aggregates measured product-control runtime benchmark results.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlRuntimeBenchmarkReport
    ''' <summary>
    ''' Coverage requires exactly this many records, so the value must match the number of kinds
    ''' listed in HasExpectedCoverage.
    ''' </summary>
    Private Const ExpectedProductControlBenchmarkCount As Integer = 8
    Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOProductControlRuntimeBenchmarkRecord)

    Friend Sub New(ByVal records As IEnumerable(Of DRAVOLIOProductControlRuntimeBenchmarkRecord),
                   ByVal benchmarkId As String,
                   ByVal compatibilityProfile As String)
        ' Nothing entries and a Nothing sequence are skipped, so null input gives an empty report,
        ' which can never be ready because coverage needs eight records.
        Dim items As New List(Of DRAVOLIOProductControlRuntimeBenchmarkRecord)()
        If records IsNot Nothing Then
            For Each record As DRAVOLIOProductControlRuntimeBenchmarkRecord In records
                If record IsNot Nothing Then items.Add(record)
            Next
        End If

        _records = New ReadOnlyCollection(Of DRAVOLIOProductControlRuntimeBenchmarkRecord)(items)
        _BenchmarkId = If(benchmarkId, String.Empty).Trim()
        _CompatibilityProfile = If(compatibilityProfile, String.Empty).Trim()

        Dim measuredTotal As Integer = 0
        Dim passingTotal As Integer = 0
        Dim failedTotal As Integer = 0

        ' The counts overlap unevenly: a record that passed but is structurally invalid counts in
        ' neither PassingCount nor FailedCount, which is why readiness checks both PassingCount =
        ' Count and FailedCount = 0.
        For Each record As DRAVOLIOProductControlRuntimeBenchmarkRecord In _records
            If record.HasMeasuredNumericValues Then measuredTotal += 1
            If record.ReadyForCommercialEvidence Then passingTotal += 1
            If Not record.Passed Then failedTotal += 1
        Next

        _MeasuredCount = measuredTotal
        _PassingCount = passingTotal
        _FailedCount = failedTotal
    End Sub

    Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOProductControlRuntimeBenchmarkRecord)
        Get
            Return _records
        End Get
    End Property

    Friend ReadOnly Property BenchmarkId As String

    Friend ReadOnly Property CompatibilityProfile As String

    Friend ReadOnly Property MeasuredCount As Integer

    Friend ReadOnly Property PassingCount As Integer

    Friend ReadOnly Property FailedCount As Integer

    Friend ReadOnly Property ExpectedBenchmarkCount As Integer
        Get
            Return ExpectedProductControlBenchmarkCount
        End Get
    End Property

    Friend ReadOnly Property Count As Integer
        Get
            Return _records.Count
        End Get
    End Property

    ''' <summary>
    ''' Exactly eight records must be present and each of the eight listed kinds must be found among
    ''' them, which together also rule out duplicates; a ninth record of any kind fails the count.
    ''' </summary>
    Friend ReadOnly Property HasExpectedCoverage As Boolean
        Get
            Return Count = ExpectedProductControlBenchmarkCount AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.TreeGridLargeDataWindow) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.PivotTableMatrixWindow) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.KanbanBoardLargeBoardWindow) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.AgendaViewSourceRangeWindow) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.DashboardGridLargeLayoutWindow) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.MasterDetailViewSourcePersistence) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.AppLayoutPersistence) AndAlso
                   ContainsKind(DRAVOLIOProductControlRuntimeBenchmarkKind.SplitViewPersistence)
        End Get
    End Property

    ''' <summary>
    ''' Returns False on the first kind seen twice; an empty report counts as having no duplicates.
    ''' </summary>
    Friend ReadOnly Property HasNoDuplicateBenchmarkKinds As Boolean
        Get
            Dim seen As New HashSet(Of DRAVOLIOProductControlRuntimeBenchmarkKind)()
            For Each record As DRAVOLIOProductControlRuntimeBenchmarkRecord In _records
                If seen.Contains(record.Kind) Then Return False
                seen.Add(record.Kind)
            Next
            Return True
        End Get
    End Property

    Friend ReadOnly Property HasMeasuredRuntimeValues As Boolean
        Get
            Return Count > 0 AndAlso MeasuredCount = Count
        End Get
    End Property

    ''' <summary>
    ''' Looks for three fragments anywhere in the profile, ignoring case, so extra text such as the
    ''' DPI proof set in the runner's profile string is allowed.
    ''' </summary>
    Friend ReadOnly Property HasStableCompatibilityProfile As Boolean
        Get
            Return CompatibilityProfile.IndexOf("Windows desktop / WinForms", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   CompatibilityProfile.IndexOf(".NET Framework 4.8", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   CompatibilityProfile.IndexOf("Release|x64", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>
    ''' Every condition must hold, so a blank BenchmarkId alone makes an otherwise complete report
    ''' not ready.
    ''' </summary>
    Friend ReadOnly Property ReadyForCommercialEvidence As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(BenchmarkId) AndAlso
                   HasExpectedCoverage AndAlso
                   HasNoDuplicateBenchmarkKinds AndAlso
                   HasMeasuredRuntimeValues AndAlso
                   HasStableCompatibilityProfile AndAlso
                   PassingCount = Count AndAlso
                   FailedCount = 0
        End Get
    End Property

    ''' <summary>
    ''' A linear search that returns the first record of the given kind in list order, or Nothing
    ''' when none matches.
    ''' </summary>
    Friend Function FindByKind(ByVal kind As DRAVOLIOProductControlRuntimeBenchmarkKind) As DRAVOLIOProductControlRuntimeBenchmarkRecord
        For Each record As DRAVOLIOProductControlRuntimeBenchmarkRecord In _records
            If record IsNot Nothing AndAlso record.Kind = kind Then Return record
        Next
        Return Nothing
    End Function

    Private Function ContainsKind(ByVal kind As DRAVOLIOProductControlRuntimeBenchmarkKind) As Boolean
        Return FindByKind(kind) IsNot Nothing
    End Function
End Class
End Namespace
