' Holds the committed threshold policy for product-control runtime benchmarks as an immutable list
' of threshold records keyed by benchmark kind. The constructor is private, so CreateDefault is
' the only way to build one, and it adds eight records with fixed time and memory limits. The
' readiness checks require exactly eight records, one for each named kind, no repeated kind, and
' every record structurally valid. FindByKind pairs a kind with its threshold, both for these
' checks and for the evaluation code that compares benchmark results with thresholds.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Performance
''' <summary>
''' Declares the committed threshold policy for every product control runtime benchmark.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlBenchmarkThresholdManifest
    ''' <summary>
    ''' Must stay equal to the number of kinds listed in HasExpectedCoverage and to the number of
    ''' records added in CreateDefault, or coverage can never hold.
    ''' </summary>
    Private Const ExpectedProductControlBenchmarkCount As Integer = 8
    ''' <summary>
    ''' 1,048,576 bytes, declared Long so that products such as 512 * MiB are computed in Long
    ''' arithmetic. 512 * MiB is 536,870,912 bytes and 256 * MiB is 268,435,456 bytes.
    ''' </summary>
    Private Const MiB As Long = 1024 * 1024

    Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOProductControlBenchmarkThresholdRecord)

    Private Sub New(records As IEnumerable(Of DRAVOLIOProductControlBenchmarkThresholdRecord))
        ' A null input yields an empty manifest and null entries are skipped, so later loops never
        ' meet a null record. The array copy keeps the stored list independent of the caller's
        ' collection.
        Dim normalized As New List(Of DRAVOLIOProductControlBenchmarkThresholdRecord)()
        If records IsNot Nothing Then
            For Each record In records
                If record IsNot Nothing Then normalized.Add(record)
            Next
        End If
        _records = New ReadOnlyCollection(Of DRAVOLIOProductControlBenchmarkThresholdRecord)(normalized.ToArray())
    End Sub

    Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOProductControlBenchmarkThresholdRecord)
        Get
            Return _records
        End Get
    End Property

    Friend ReadOnly Property Count As Integer
        Get
            Return _records.Count
        End Get
    End Property

    Friend ReadOnly Property HasExpectedCoverage As Boolean
        Get
            ' With the count fixed at eight and all eight kinds found, each kind appears exactly
            ' once. A ninth record of any kind, or a missing kind, fails this check.
            Return Count = ExpectedProductControlBenchmarkCount AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.TreeGridLargeDataWindow) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.PivotTableMatrixWindow) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.KanbanBoardLargeBoardWindow) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.AgendaViewSourceRangeWindow) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.DashboardGridLargeLayoutWindow) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.MasterDetailViewSourcePersistence) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.AppLayoutPersistence) IsNot Nothing AndAlso
                FindByKind(DRAVOLIOProductControlRuntimeBenchmarkKind.SplitViewPersistence) IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property HasNoDuplicateThresholdKinds As Boolean
        Get
            Dim seen As New HashSet(Of DRAVOLIOProductControlRuntimeBenchmarkKind)()
            For Each record In _records
                If record Is Nothing Then Continue For
                ' Duplicates are judged by Kind alone, so two records with the same kind but
                ' different limits still count as a duplicate.
                If seen.Contains(record.Kind) Then Return False
                seen.Add(record.Kind)
            Next
            Return True
        End Get
    End Property

    Friend ReadOnly Property AllThresholdsStructurallyValid As Boolean
        Get
            ' An empty manifest is reported as invalid rather than passing because there is
            ' nothing to check.
            If Count = 0 Then Return False
            For Each record In _records
                If record Is Nothing OrElse Not record.IsStructurallyValid Then Return False
            Next
            Return True
        End Get
    End Property

    Friend ReadOnly Property ReadyForCommercialEvidence As Boolean
        Get
            Return HasExpectedCoverage AndAlso
                HasNoDuplicateThresholdKinds AndAlso
                AllThresholdsStructurallyValid
        End Get
    End Property

    Friend Function FindByKind(kind As DRAVOLIOProductControlRuntimeBenchmarkKind) As DRAVOLIOProductControlBenchmarkThresholdRecord
        For Each record In _records
            ' Returns the first record of that kind, or Nothing when there is none, so callers
            ' must check for Nothing.
            If record IsNot Nothing AndAlso record.Kind = kind Then Return record
        Next
        Return Nothing
    End Function

    Friend Shared Function CreateDefault() As DRAVOLIOProductControlBenchmarkThresholdManifest
        Dim records As New List(Of DRAVOLIOProductControlBenchmarkThresholdRecord)()
        ' The first six kinds share one limit set: at least one measured iteration, a 30,000 ms
        ' average, 60,000 ms for any single run, and 512 MiB of absolute managed memory change.
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.TreeGridLargeDataWindow, "treegrid", "TreeGrid", 1, 30000.0R, 60000.0R, 512 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.PivotTableMatrixWindow, "pivottable", "PivotTable", 1, 30000.0R, 60000.0R, 512 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.KanbanBoardLargeBoardWindow, "kanban", "KanbanBoard", 1, 30000.0R, 60000.0R, 512 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.AgendaViewSourceRangeWindow, "agenda", "AgendaView", 1, 30000.0R, 60000.0R, 512 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.DashboardGridLargeLayoutWindow, "dashboardgrid", "DashboardGrid", 1, 30000.0R, 60000.0R, 512 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.MasterDetailViewSourcePersistence, "masterdetail", "MasterDetailView", 1, 30000.0R, 60000.0R, 512 * MiB))
        ' The last two kinds get half of each time and memory limit: a 15,000 ms average, 30,000
        ' ms for a single run, and 256 MiB.
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.AppLayoutPersistence, "applayout", "AppLayout", 1, 15000.0R, 30000.0R, 256 * MiB))
        records.Add(CreateThreshold(DRAVOLIOProductControlRuntimeBenchmarkKind.SplitViewPersistence, "splitview", "SplitView", 1, 15000.0R, 30000.0R, 256 * MiB))
        Return New DRAVOLIOProductControlBenchmarkThresholdManifest(records)
    End Function

    Private Shared Function CreateThreshold(kind As DRAVOLIOProductControlRuntimeBenchmarkKind,
                                            componentId As String,
                                            displayName As String,
                                            minimumMeasuredIterations As Integer,
                                            maximumAverageElapsedMilliseconds As Double,
                                            maximumSingleElapsedMilliseconds As Double,
                                            maximumAbsoluteManagedMemoryDeltaBytes As Long) As DRAVOLIOProductControlBenchmarkThresholdRecord
        ' Every record gets the same fixed baseline label, which names the release x64 desktop
        ' configuration the limits apply to.
        Return New DRAVOLIOProductControlBenchmarkThresholdRecord(
            kind,
            componentId,
            displayName,
            minimumMeasuredIterations,
            maximumAverageElapsedMilliseconds,
            maximumSingleElapsedMilliseconds,
            maximumAbsoluteManagedMemoryDeltaBytes,
            "Release|x64 Windows desktop CompactPreview baseline guardrail")
    End Function
End Class
End Namespace
