' Runs each of eight product-control proof gates as a timed operation and packages the results as
' a report. Run normalizes the iteration counts, calls Measure once per kind in a fixed order, and
' passes the records with a fixed compatibility profile to the report constructor. Measure runs
' warmup iterations untimed, then times each measured iteration and samples managed memory around
' it, stopping at the first failing or throwing iteration. The class is used only through its
' shared members, since its constructor is private.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Performance
''' <summary>
''' Performance: Runs the real runtime proof for each product-control scenario and measures execution cost.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlRuntimeBenchmarkRunner
    Friend Const OfficialBenchmarkId As String = "product-controls-measured-runtime-proof-v1"
    Friend Const DefaultWarmupIterations As Integer = 1
    Friend Const DefaultMeasuredIterations As Integer = 1

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One warmup and one measured iteration means each gate is invoked twice per kind when both
    ''' pass.
    ''' </summary>
    Friend Shared Function RunDefault() As DRAVOLIOProductControlRuntimeBenchmarkReport
        Return Run(DefaultWarmupIterations, DefaultMeasuredIterations, OfficialBenchmarkId)
    End Function

    Friend Shared Function Run(ByVal warmupIterations As Integer,
                               ByVal measuredIterations As Integer,
                               ByVal benchmarkId As String) As DRAVOLIOProductControlRuntimeBenchmarkReport
        ' Warmup may be zero, but at least one measured iteration is forced; for example, Run(-2,
        ' 0, Nothing) runs no warmup, one measured iteration, and uses OfficialBenchmarkId.
        Dim safeWarmup As Integer = Math.Max(0, warmupIterations)
        Dim safeMeasured As Integer = Math.Max(1, measuredIterations)
        Dim records As New List(Of DRAVOLIOProductControlRuntimeBenchmarkRecord)()

        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.TreeGridLargeDataWindow, "treegrid", "TreeGrid", "DRAVOLIOTreeGridLargeDataWindowingGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOTreeGridLargeDataWindowingGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.PivotTableMatrixWindow, "pivottable", "PivotTable", "DRAVOLIOPivotTableMatrixWindowingGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOPivotTableMatrixWindowingGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.KanbanBoardLargeBoardWindow, "kanban", "KanbanBoard", "DRAVOLIOKanbanBoardLargeBoardWindowingGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOKanbanBoardLargeBoardWindowingGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.AgendaViewSourceRangeWindow, "agenda", "AgendaView", "DRAVOLIOAgendaViewSourceRangeWindowingGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOAgendaViewSourceRangeWindowingGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.DashboardGridLargeLayoutWindow, "dashboardgrid", "DashboardGrid", "DRAVOLIODashboardGridLargeLayoutWindowingGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIODashboardGridLargeLayoutWindowingGate.Passes()))
        ' With AndAlso, the persistence gate runs only when the source projection gate passes, and
        ' the timing covers both calls.
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.MasterDetailViewSourcePersistence, "masterdetail", "MasterDetailView", "DRAVOLIOMasterDetailView source + persistence gates", safeWarmup, safeMeasured, Function() DRAVOLIOMasterDetailViewSourceProjectionGate.Passes() AndAlso DRAVOLIOMasterDetailViewPersistenceGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.AppLayoutPersistence, "applayout", "AppLayout", "DRAVOLIOAppLayoutPersistenceGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOAppLayoutPersistenceGate.Passes()))
        records.Add(Measure(DRAVOLIOProductControlRuntimeBenchmarkKind.SplitViewPersistence, "splitview", "SplitView", "DRAVOLIOSplitViewPersistenceGate.Passes", safeWarmup, safeMeasured, Function() DRAVOLIOSplitViewPersistenceGate.Passes()))

        ' Only Nothing falls back to the official id; a blank id is kept and later makes the
        ' report not ready. The profile string contains all three fragments that
        ' HasStableCompatibilityProfile checks for.
        Return New DRAVOLIOProductControlRuntimeBenchmarkReport(records, If(benchmarkId, OfficialBenchmarkId), "Windows desktop / WinForms; .NET Framework 4.8; Release|x64; Compatibility Matrix DPI proof set")
    End Function

    Private Shared Function Measure(ByVal kind As DRAVOLIOProductControlRuntimeBenchmarkKind,
                                    ByVal componentId As String,
                                    ByVal displayName As String,
                                    ByVal operationName As String,
                                    ByVal warmupIterations As Integer,
                                    ByVal measuredIterations As Integer,
                                    ByVal operation As Func(Of Boolean)) As DRAVOLIOProductControlRuntimeBenchmarkRecord
        If operation Is Nothing Then
            ' A missing operation produces a failed record with zero timings instead of throwing.
            Return New DRAVOLIOProductControlRuntimeBenchmarkRecord(kind, componentId, displayName, operationName, warmupIterations, measuredIterations, 0R, 0R, 0R, 0L, False, "Benchmark operation is missing.")
        End If

        Dim allPassed As Boolean = True
        Dim message As String = "Measured runtime proof path completed."
        Dim totalElapsed As Double = 0R
        ' Starting at Double.MaxValue makes the first timed iteration the minimum; it is reset to
        ' 0 below if no iteration was timed.
        Dim minimumElapsed As Double = Double.MaxValue
        Dim maximumElapsed As Double = 0R
        Dim totalMemoryDelta As Long = 0L

        Try
            ' Warmup runs are neither timed nor counted in memory, and a warmup returning False
            ' skips the measured loop.
            For index As Integer = 0 To warmupIterations - 1
                If Not operation.Invoke() Then
                    allPassed = False
                    message = "Warmup proof path failed."
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' An exception anywhere in warmup returns at once with zero timings, tagged with a
            ' context key built from the component id.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOProductControlRuntimeBenchmarkRunner.Warmup." & componentId)
            Return New DRAVOLIOProductControlRuntimeBenchmarkRecord(kind, componentId, displayName, operationName, warmupIterations, measuredIterations, 0R, 0R, 0R, 0L, False, "Warmup proof path threw an exception.")
        End Try

        If allPassed Then
            For index As Integer = 0 To measuredIterations - 1
                Try
                    ' GetTotalMemory(False) reads the heap size without forcing a collection, so
                    ' the delta includes the operation's allocations and turns negative if a
                    ' collection runs in between.
                    Dim beforeMemory As Long = GC.GetTotalMemory(False)
                    ' The stopwatch starts after the first memory read and stops before the
                    ' second, keeping memory sampling outside the timed span.
                    Dim watch As Stopwatch = Stopwatch.StartNew()
                    Dim passed As Boolean = operation.Invoke()
                    watch.Stop()
                    Dim afterMemory As Long = GC.GetTotalMemory(False)
                    Dim elapsed As Double = watch.Elapsed.TotalMilliseconds

                    ' Figures from a failing iteration are still added before the loop exits. For
                    ' example, runs of 2.0 ms and 3.5 ms give a total of 5.5, a minimum of 2.0 and
                    ' a maximum of 3.5.
                    totalElapsed += elapsed
                    If elapsed < minimumElapsed Then minimumElapsed = elapsed
                    If elapsed > maximumElapsed Then maximumElapsed = elapsed
                    totalMemoryDelta += afterMemory - beforeMemory

                    If Not passed Then
                        allPassed = False
                        message = "Measured proof path failed."
                        Exit For
                    End If
                Catch ex As Exception
                    ' An iteration that throws adds nothing to the totals, because the exception
                    ' occurs before accumulation.
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOProductControlRuntimeBenchmarkRunner.Measure." & componentId)
                    allPassed = False
                    message = "Measured proof path threw an exception."
                    Exit For
                End Try
            Next
        End If

        ' This applies when warmup failed or the first measured iteration threw, leaving no timed
        ' sample.
        If minimumElapsed = Double.MaxValue Then minimumElapsed = 0R

        ' The requested iteration counts are stored rather than the number completed, so the
        ' record's average divides by the requested count.
        Return New DRAVOLIOProductControlRuntimeBenchmarkRecord(kind,
                                                           componentId,
                                                           displayName,
                                                           operationName,
                                                           warmupIterations,
                                                           measuredIterations,
                                                           totalElapsed,
                                                           minimumElapsed,
                                                           maximumElapsed,
                                                           totalMemoryDelta,
                                                           allPassed,
                                                           message)
    End Function
End Class

End Namespace
