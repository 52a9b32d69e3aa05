' Two release gates that each reduce a set of checks to one pass/fail answer. The virtualization
' gate runs seven Boolean probes in a fixed order through RunProbe, which turns any exception into
' a failed probe; Passes is true only if every probe that runs returns True. The runtime-fault
' gate collects readiness findings from a synthetic developer-panel snapshot and from a
' strict-mode scope check, and passes only when the list stays empty. The strict-mode check
' changes shared switches on DRAVOLIOExceptionSilencer, so it saves them first, compares them
' afterwards and restores them itself when they differ.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing
Imports Privarex.UI.Virtualization

Namespace Quality
    ''' <summary>
    ''' DRAVOLIO v6.4.9.6 derlemesini kapatan sanal listeleme artıklarını doğrular.
    ''' Probe'lar Release öncesi ölçülebilir regression kanıtı üretir.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationResidualReviewGate
        ''' <summary>
        ''' 1,000,000 items at 10000.25 px each total 10,000,250,000 px. That is far beyond 2^24,
        ''' the limit up to which Single holds every whole number exactly, so the Single and Double
        ''' totals must differ.
        ''' </summary>
        Private Const HugeItemCount As Integer = 1000000
        Private Const HugeEstimatedExtentPx As Single = 10000.25!
        ''' <summary>
        ''' The summary probe builds exactly this many rows. The performance message must also
        ''' contain this number, written in invariant culture as "100000".
        ''' </summary>
        Private Const RequiredSummaryRowCount As Integer = 100000
        ''' <summary>
        ''' For the fast-scroll probe, each of the 128 updates moves 7 items × 36 px = 252 px. The
        ''' 360 px viewport covers 10 items, and 100,000 items give a 3,600,000 px list.
        ''' </summary>
        Private Const FastScrollUpdates As Integer = 128
        Private Const FastScrollItemCount As Integer = 100000
        Private Const FastScrollExtentPx As Single = 36!
        Private Const FastScrollViewportExtentPx As Single = 360!

        ''' <summary>
        ''' Only shared members are used, so no instance is ever made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' AndAlso short-circuits, so the first failing probe stops the rest. A later probe
        ''' therefore runs only when every earlier one passed.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return RunProbe(AddressOf ProbeDoublePrecisionLargeExtents) AndAlso
                   RunProbe(AddressOf ProbeIncrementalMeasurementPrefixRebuild) AndAlso
                   RunProbe(AddressOf ProbeFractionalControlSizeRevision) AndAlso
                   RunProbe(AddressOf ProbeDataGridSummaryAlways100kPolicy) AndAlso
                   RunProbe(AddressOf ProbeFastScrollAllocationBudget) AndAlso
                   RunProbe(AddressOf ProbeTileGridHitTestFallbackDiagnostic) AndAlso
                   RunProbe(AddressOf ProbeOffscreenAccessibilityBridgeWithRealizedOnlyRendering)
        End Function

        ''' <summary>
        ''' A throwing probe counts as a failure instead of aborting the gate. The exception goes to
        ''' SwallowDiagnosticOnly, which the strict-mode gate below expects to throw when strict
        ''' switches are on; in that case the exception leaves Passes.
        ''' </summary>
        Private Shared Function RunProbe(probe As Func(Of Boolean)) As Boolean
            Try
                Return probe()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOVirtualizationResidualReviewGate), NameOf(RunProbe))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks that the controller keeps Double totals and offsets for huge lists. It also
        ''' checks that the Single compatibility values really lose precision, which proves the
        ''' Double path carries its own value.
        ''' </summary>
        Private Shared Function ProbeDoublePrecisionLargeExtents() As Boolean
            Dim controller = New DRAVOLIOVirtualizedItemsController(
                New DRAVOLIOVirtualizationOptions(
                    HugeItemCount,
                    HugeEstimatedExtentPx,
                    1,
                    DRAVOLIOVirtualizationAxis.Vertical,
                    DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides))
            ' 1,000,000 × 10000.25 = 10,000,250,000, compared within 0.0001.
            Const expectedTotal As Double = 10000250000.0R
            Dim totalDouble As Double = controller.TotalExtentPxDouble()
            Dim totalCompatibility As Single = controller.TotalExtentPx()
            If Math.Abs(totalDouble - expectedTotal) > 0.0001R Then
                Return False
            End If

            ' A zero difference would mean the Double total is no more precise than the Single
            ' one, so equality fails the probe.
            If Math.Abs(totalDouble - CDbl(totalCompatibility)) <= 0.0R Then
                Return False
            End If

            ' The last index starts at 999,999 × 10000.25 = 10,000,239,999.75 px. The .75 fraction
            ' cannot survive in Single at that size, which the request check below relies on.
            Const targetIndex As Integer = 999999
            Dim expectedTargetOffset As Double = CDbl(targetIndex) * CDbl(HugeEstimatedExtentPx)
            If Math.Abs(controller.ResolveOffsetForIndexDouble(targetIndex) - expectedTargetOffset) > 0.0001R Then
                Return False
            End If

            ' The viewport starts at 0 with an 800 px extent, and Start alignment asks for the
            ' target item at the top. The request must report a Single offset that differs from
            ' its Double offset and must carry the controller's exact Double total.
            Dim request As DRAVOLIOVirtualizationScrollRequest =
                controller.CreateScrollToIndexRequest(
                    targetIndex,
                    New DRAVOLIOVirtualizationViewport(0R, 800R),
                    DRAVOLIOVirtualizationAlignment.Start)
            Return request IsNot Nothing AndAlso
                Math.Abs(request.TargetOffsetPxDouble - CDbl(request.TargetOffsetPx)) > 0.0R AndAlso
                request.TotalExtentPxDouble = totalDouble
        End Function

        ''' <summary>
        ''' Checks that the measurement cache rebuilds its prefix sums only from the first changed
        ''' index onward. The ForTests counters record the start and length of the last rebuild.
        ''' </summary>
        Private Shared Function ProbeIncrementalMeasurementPrefixRebuild() As Boolean
            Dim cache = New DRAVOLIOVirtualizationMeasurementCache()
            ' Measured extents cycle through 20–24 px for indexes 0–999, so the first resolve must
            ' rebuild all 1000 entries starting at 0.
            For i As Integer = 0 To 999
                cache.SetMeasuredExtent(i, 20! + CSng(i Mod 5))
            Next

            Dim initialTotal As Double = cache.ResolveTotalExtentDouble(1000, 20!)
            If initialTotal <= 0.0R Then
                Return False
            End If

            If cache.LastPrefixRebuildStartIndexForTests <> 0 Then
                Return False
            End If

            If cache.LastPrefixRebuildCountForTests <> 1000 Then
                Return False
            End If

            ' 62 px is larger than any earlier extent, so the total must grow. Only entries
            ' 900–999 should be rebuilt, which is at most 100.
            cache.SetMeasuredExtent(900, 62!)
            Dim updatedTotal As Double = cache.ResolveTotalExtentDouble(1000, 20!)
            If updatedTotal <= initialTotal Then
                Return False
            End If

            If cache.LastPrefixRebuildStartIndexForTests < 900 Then
                Return False
            End If

            If cache.LastPrefixRebuildCountForTests > 100 Then
                Return False
            End If

            ' Index 1000 is appended and the count rises to 1001. At most that one new entry may
            ' be rebuilt, starting at index 1000 or later.
            cache.SetMeasuredExtent(1000, 84!)
            Dim appendedTotal As Double = cache.ResolveTotalExtentDouble(1001, 20!)
            Return appendedTotal > updatedTotal AndAlso
                cache.LastPrefixRebuildStartIndexForTests >= 1000 AndAlso
                cache.LastPrefixRebuildCountForTests <= 1
        End Function

        ''' <summary>
        ''' Widths 320.125 and 320.375 differ by a quarter pixel and must give different revisions.
        ''' Repeating 320.125 must give the first value again, so the revision depends only on the
        ''' sizes.
        ''' </summary>
        Private Shared Function ProbeFractionalControlSizeRevision() As Boolean
            Dim firstRevision As Integer = DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(320.125!, 480!)
            Dim secondRevision As Integer = DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(320.375!, 480!)
            Dim sameRevision As Integer = DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(320.125!, 480!)
            Return firstRevision <> secondRevision AndAlso firstRevision = sameRevision
        End Function

        ''' <summary>
        ''' Checks that the Always footer mode prepares a summary over 100,000 rows with the reason
        ''' "ExplicitAlways". It also checks for a performance message naming the large-data
        ''' pressure, and that the prepared snapshot counts every row.
        ''' </summary>
        Private Shared Function ProbeDataGridSummaryAlways100kPolicy() As Boolean
            Dim view = New DRAVOLIODataView()
            view.AddColumn("Id", "Id").ValueTypeCode = TypeCode.Int32
            view.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Decimal
            ' Each row is an Int32 id and a Decimal amount, matching the type codes set on the two
            ' columns.
            view.ReplaceRows(CreateSummaryRows())

            ' The third argument is 0. The Always mode must still decide to prepare, with the
            ' reason code compared ordinally.
            Dim decision = DRAVOLIODataGridSummaryPreparationPolicy.Evaluate(
                view,
                DRAVOLIODataGridSummaryFooterMode.Always,
                0)
            If decision Is Nothing OrElse Not decision.ShouldPrepare Then
                Return False
            End If

            If Not String.Equals(decision.ReasonCode, "ExplicitAlways", StringComparison.Ordinal) Then
                Return False
            End If

            Dim performanceMessage As String = DRAVOLIODataGridSummaryPreparationPolicy.CreateExplicitAlwaysLargeDataPerformanceMessage(view)
            If String.IsNullOrWhiteSpace(performanceMessage) Then
                Return False
            End If

            If Not performanceMessage.Contains("ExplicitAlwaysLargeDataPressure") Then
                Return False
            End If

            ' The row count is formatted with invariant culture, so no group separators can break
            ' the Contains match.
            If Not performanceMessage.Contains(RequiredSummaryRowCount.ToString(System.Globalization.CultureInfo.InvariantCulture)) Then
                Return False
            End If

            ' The snapshot must be ready, have a row, count exactly 100,000 visible rows and
            ' report content.
            Dim snapshot As DRAVOLIODataGridSummarySnapshot = view.PrepareVisibleSummarySnapshot()
            Return snapshot IsNot Nothing AndAlso snapshot.IsReady AndAlso snapshot.Row IsNot Nothing AndAlso
                snapshot.Row.VisibleRowCount = RequiredSummaryRowCount AndAlso snapshot.Row.HasContent
        End Function

        ''' <summary>
        ''' Drives 128 viewport updates down a 100,000-item list, then asks the controller whether
        ''' its plan allocations stayed within budget.
        ''' </summary>
        Private Shared Function ProbeFastScrollAllocationBudget() As Boolean
            Dim controller = New DRAVOLIOVirtualizedItemsController(
                New DRAVOLIOVirtualizationOptions(
                    FastScrollItemCount,
                    FastScrollExtentPx,
                    2,
                    DRAVOLIOVirtualizationAxis.Vertical,
                    DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides))

            For i As Integer = 0 To FastScrollUpdates - 1
                ' i * 7 stays an Integer (at most 889) before conversion. The last update starts
                ' at 889 × 36 = 32,004 px.
                Dim offset As Double = CDbl(i * 7) * CDbl(FastScrollExtentPx)
                controller.Update(New DRAVOLIOVirtualizationViewport(offset, FastScrollViewportExtentPx))
            Next

            ' IsWithinBudget receives the update count, 64 and the update count again.
            Dim snapshot As DRAVOLIOVirtualizationPlanAllocationBudgetSnapshot = controller.CreatePlanAllocationBudgetSnapshot()
            Return snapshot IsNot Nothing AndAlso
                snapshot.IsWithinBudget(FastScrollUpdates, 64, FastScrollUpdates)
        End Function

        ''' <summary>
        ''' Hit-tests the point (24, 24) inside a 320 × 240 grid area, using fractional sizes 47.5
        ''' and 15.25. The probe expects a valid index together with a visible fallback diagnostic
        ''' that flags a variable-extent mismatch risk.
        ''' </summary>
        Private Shared Function ProbeTileGridHitTestFallbackDiagnostic() As Boolean
            Dim coordinator = New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
            Dim resolvedIndex As Integer = coordinator.ResolveGridHitIndex(
                New SkiaSharp.SKPoint(24!, 24!),
                New SkiaSharp.SKRect(0!, 0!, 320!, 240!),
                0!,
                0!,
                80!,
                47.5!,
                15.25!,
                4,
                1000)
            ' The coordinator keeps the diagnostic from the last hit test, so it has to be read
            ' right after ResolveGridHitIndex.
            Dim diagnostic As DRAVOLIOVirtualizationHitTestFallbackDiagnostic = coordinator.LastHitTestFallbackDiagnostic
            ' The diagnostic code must match the full dotted string exactly under ordinal
            ' comparison.
            Return resolvedIndex >= 0 AndAlso
                diagnostic IsNot Nothing AndAlso
                diagnostic.FallbackUsed AndAlso
                diagnostic.IsVisibleDiagnostic AndAlso
                diagnostic.HasVariableExtentMismatchRisk AndAlso
                String.Equals(diagnostic.DiagnosticCode, "DRAVOLIOVirtualization.TileGridHitTest.VariableExtentMismatchRisk", StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Requires a ready accessibility range report first. It then checks that an item outside
        ''' the realized window becomes realized after scrolling to it, while the realized count
        ''' stays below the whole list.
        ''' </summary>
        Private Shared Function ProbeOffscreenAccessibilityBridgeWithRealizedOnlyRendering() As Boolean
            Dim bridgeReport As DRAVOLIOVirtualizationAccessibleRangeReport =
                DRAVOLIOVirtualizationAccessibleRangeGate.EvaluateCurrentConsumers(Nothing)
            If bridgeReport Is Nothing OrElse Not bridgeReport.IsReady Then
                Return False
            End If

            ' Uses the same list shape as the fast-scroll probe: 100,000 items of 36 px with a 360
            ' px viewport.
            Dim coordinator = New DRAVOLIOLinearVirtualizationConsumerCoordinator()
            coordinator.Configure(
                FastScrollItemCount,
                FastScrollExtentPx,
                2,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            Dim initialPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.UpdateViewport(
                0!,
                FastScrollViewportExtentPx)
            ' The last index, 99,999, starts at 99,999 × 36 = 3,599,964 px, far beyond the first
            ' 360 px.
            Dim remoteResultIndex As Integer = FastScrollItemCount - 1
            If initialPlan Is Nothing OrElse initialPlan.Range Is Nothing Then
                Return False
            End If

            ' If the first plan already realized the remote item, the scroll step would prove
            ' nothing, so that case fails the probe.
            If initialPlan.Range.Contains(remoteResultIndex) Then
                Return False
            End If

            Dim request As DRAVOLIOVirtualizationScrollRequest = coordinator.CreateScrollToIndexRequest(
                remoteResultIndex,
                0!,
                FastScrollViewportExtentPx,
                DRAVOLIOVirtualizationAlignment.Start)
            If request Is Nothing OrElse request.Index <> remoteResultIndex Then
                Return False
            End If

            ' The viewport moves to the Single target offset from the request. Exact at this size,
            ' since 3,599,964 is below 2^24.
            Dim afterScrollPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.UpdateViewport(
                request.TargetOffsetPx,
                FastScrollViewportExtentPx)
            ' RealizedCount below the item count shows that only a window was realized, not the
            ' whole list.
            Return afterScrollPlan IsNot Nothing AndAlso
                afterScrollPlan.Range IsNot Nothing AndAlso
                afterScrollPlan.Range.Contains(remoteResultIndex) AndAlso
                afterScrollPlan.RealizedCount < FastScrollItemCount
        End Function

        ''' <summary>
        ''' Yields the rows lazily; ids run from 0 to 99,999 and amounts cycle through 0–999 as
        ''' Decimal.
        ''' </summary>
        Private Shared Iterator Function CreateSummaryRows() As IEnumerable(Of Object())
            Dim i As Integer
            For i = 0 To RequiredSummaryRowCount - 1
                Yield New Object() {i, CDec(i Mod 1000)}
            Next
        End Function
    End Class

    ''' <summary>
    ''' DRAVOLIO v6.4.9.6 derlemesinde runtime fault yüzeylerinin strict-mode kapılarını ve
    ''' developer panel paketlerini doğrular.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeFaultStrictModeGate
        ''' <summary>
        ''' Only shared members are used, so no instance is ever made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes only when neither validation added a finding.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        ''' <summary>
        ''' The panel snapshot check runs before the strict-scope check. Both append to the same
        ''' list, which is returned through its read-only interface.
        ''' </summary>
        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateDeveloperPanelSnapshot(findings)
            ValidateStrictModeScope(findings)
            Return findings
        End Function

        ''' <summary>
        ''' Builds three synthetic faults, one for each severity and category pair, at 0, 1 and 2 ms
        ''' after the same base time. A null snapshot returns early because every later check reads
        ''' it. The other checks each add their own finding and keep going.
        ''' </summary>
        Private Shared Sub ValidateDeveloperPanelSnapshot(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Dim faults As New List(Of DRAVOLIORuntimeFaultRecord)()
            Dim baseTime As DateTimeOffset = DRAVOLIOTimeProvider.UtcNowOffset()
            faults.Add(New DRAVOLIORuntimeFaultRecord(
                       baseTime,
                       DRAVOLIOExceptionSeverity.Recoverable,
                       DRAVOLIOExceptionHandlingCategory.RenderFallback,
                       "RuntimeFaultGate.RenderFallback",
                       "DRAVOLIORuntimeFaultStrictModeGate.vb",
                       1,
                       GetType(InvalidOperationException).FullName,
                       "Synthetic render fallback probe.",
                       1,
                       True))
            faults.Add(New DRAVOLIORuntimeFaultRecord(
                       baseTime.AddMilliseconds(1R),
                       DRAVOLIOExceptionSeverity.BoundaryFailure,
                       DRAVOLIOExceptionHandlingCategory.InputBoundary,
                       "RuntimeFaultGate.InputBoundary",
                       "DRAVOLIORuntimeFaultStrictModeGate.vb",
                       2,
                       GetType(ArgumentException).FullName,
                       "Synthetic input boundary probe.",
                       2,
                       False))
            faults.Add(New DRAVOLIORuntimeFaultRecord(
                       baseTime.AddMilliseconds(2R),
                       DRAVOLIOExceptionSeverity.CriticalStateTransition,
                       DRAVOLIOExceptionHandlingCategory.LifecycleBreaking,
                       "RuntimeFaultGate.Lifecycle",
                       "DRAVOLIORuntimeFaultStrictModeGate.vb",
                       3,
                       GetType(ApplicationException).FullName,
                       "Synthetic lifecycle probe.",
                       1,
                       True))

            ' The current strictness switches are captured alongside the faults.
            Dim snapshot As DRAVOLIORuntimeFaultDeveloperPanelSnapshot =
                DRAVOLIORuntimeFaultDeveloperPanelBuilder.CreateSnapshot(
                    faults,
                    DRAVOLIORuntimeFaultStrictnessSnapshot.FromCurrent())
            If snapshot Is Nothing Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "DeveloperPanel",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel snapshot could not be created."))
                Return
            End If

            If Not snapshot.ReadyForDeveloperDisplay Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "DeveloperPanel",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel snapshot is not ready for internal developer display."))
            End If

            ' All three synthetic faults must be counted.
            If snapshot.TotalFaultCount <> 3 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "FaultCount",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel did not preserve the expected fault count."))
            End If

            ' Each severity appears exactly once among the three faults, so any count other than 1
            ' means a wrong summary.
            If snapshot.RecoverableCount <> 1 OrElse
                snapshot.BoundaryFailureCount <> 1 OrElse
                snapshot.CriticalStateTransitionCount <> 1 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "SeveritySummary",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel did not summarize severities correctly."))
            End If

            If snapshot.RenderFallbackCount <> 1 OrElse
                snapshot.InputBoundaryCount <> 1 OrElse
                snapshot.LifecycleBreakingCount <> 1 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "CategorySummary",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel did not summarize categories correctly."))
            End If

            ' Needs at least one recent line and a non-blank most recent line.
            If snapshot.RecentDiagnosticLines Is Nothing OrElse
                snapshot.RecentDiagnosticLines.Count = 0 OrElse
                String.IsNullOrWhiteSpace(snapshot.MostRecentDiagnosticLine) Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "DiagnosticLines",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault developer panel did not expose diagnostic lines for internal tooling."))
            End If
        End Sub

        ''' <summary>
        ''' The three switches are saved before the scope changes them. They are used both to check
        ''' the restore and to repair it.
        ''' </summary>
        Private Shared Sub ValidateStrictModeScope(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Dim originalThrow As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
            Dim originalLifecycleThrow As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
            Dim originalTrace As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions
            Dim throwOnAttempt As Boolean = False

            Try
                ' The scope is built with True, False, True. Only the first and third switches are
                ' checked while the scope is active.
                Using scope As New DRAVOLIORuntimeFaultStrictModeScope(True, False, True)
                    If scope Is Nothing OrElse Not scope.IsActive Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                                     "runtime-faults",
                                     "StrictScope",
                                     DRAVOLIOCommercialReadinessFindingSeverity.Error,
                                     "Runtime fault strict mode scope did not activate."))
                    End If

                    If Not DRAVOLIOExceptionSilencer.ThrowOnSwallowedException OrElse
                        Not DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                                     "runtime-faults",
                                     "StrictSwitches",
                                     DRAVOLIOCommercialReadinessFindingSeverity.Error,
                                     "Runtime fault strict mode switches were not applied."))
                    End If

                    ' Under strict mode, SwallowDiagnosticOnly is expected to throw an
                    ' InvalidOperationException wrapping the original one as its InnerException.
                    ' Only that shape sets throwOnAttempt; any other exception type reaches the
                    ' outer Catch.
                    Try
                        DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                            New InvalidOperationException("Strict mode probe."),
                            "DRAVOLIORuntimeFaultStrictModeGate.StrictProbe",
                            "ValidateStrictModeScope",
                            "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIORuntimeFaultStrictModeGate.vb",
                            120)
                    Catch strictException As InvalidOperationException
                        throwOnAttempt = strictException.InnerException IsNot Nothing AndAlso
                            TypeOf strictException.InnerException Is InvalidOperationException
                    End Try
                End Using
            Catch ex As Exception
                ' Restores the saved switches before recording the failure, so an error inside the
                ' scope cannot leave strict mode on.
                DRAVOLIOExceptionSilencer.ConfigureStrictness(originalThrow, originalLifecycleThrow, originalTrace)
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "StrictScope",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault strict mode scope failed during validation: " & ex.GetType().FullName))
            End Try

            ' Also fires after the outer Catch, because throwOnAttempt then stays False.
            If Not throwOnAttempt Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "StrictThrow",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault strict mode did not throw when a swallowed exception was attempted."))
            End If

            ' Once Using has disposed the scope, all three switches must match their saved values.
            ' Otherwise they are reset here and the failed restore is reported.
            If DRAVOLIOExceptionSilencer.ThrowOnSwallowedException <> originalThrow OrElse
                DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException <> originalLifecycleThrow OrElse
                DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions <> originalTrace Then
                DRAVOLIOExceptionSilencer.ConfigureStrictness(originalThrow, originalLifecycleThrow, originalTrace)
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                             "runtime-faults",
                             "StrictRestore",
                             DRAVOLIOCommercialReadinessFindingSeverity.Error,
                             "Runtime fault strict mode scope did not restore the previous diagnostic switches."))
            End If
        End Sub
    End Class
End Namespace
