Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' Process-wide performance counters. Consumers record frames, render stages, motion clock
    ''' advances, cache and async-load outcomes, virtualization facts and consumer events; the
    ''' budgets say when a measured duration is slow. CreateSnapshot copies every counter under one
    ''' lock, so a snapshot is consistent.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceSystem

        ''' <summary>
        ''' One lock object guards every Shared counter and the three sets. Each Record method and
        ''' CreateSnapshot enter it, so increments from different threads are not lost and a
        ''' snapshot never sees a record half applied. Helpers whose names end in Locked take no
        ''' lock themselves and must be called with it held.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object()

        ''' <summary>
        ''' Slow counting uses only the warning value, through IsSlow. A frame of 33.3 ms or more
        ''' adds to the slow-frame count, while 20 ms does not, even though it is above the 16.7 ms
        ''' target.
        ''' </summary>
        Private Shared ReadOnly _frameBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.Frame, "Frame", 16.7R, 33.3R)
        ''' <summary>
        ''' Motion clock advances count as slow from 8 ms.
        ''' </summary>
        Private Shared ReadOnly _motionClockBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.MotionClock, "Motion clock advance", 4.0R, 8.0R)
        ''' <summary>
        ''' Render stages also count as slow from 8 ms, the same limits as the motion clock.
        ''' </summary>
        Private Shared ReadOnly _renderStageBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.RenderStage, "Render stage", 4.0R, 8.0R)
        ''' <summary>
        ''' Under IsSlow, a scheduler pulse is slow from 4 ms.
        ''' </summary>
        Private Shared ReadOnly _schedulerBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.Scheduler, "Scheduler pulse", 2.0R, 4.0R)
        ''' <summary>
        ''' The 100 and 250 ms limits equal the interaction limits in the scenario harness.
        ''' </summary>
        Private Shared ReadOnly _asyncLoadBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.AsyncLoad, "Async load", 100.0R, 250.0R)
        ''' <summary>
        ''' This is the tightest budget: under IsSlow it is slow from 2 ms.
        ''' </summary>
        Private Shared ReadOnly _consumerPressureBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.ConsumerPressure, "Consumer pressure", 1.0R, 2.0R)

        ''' <summary>
        ''' Counter fields start at zero and, in this class, change only inside SyncLock _gate.
        ''' Nothing here resets them, so they grow for the life of the process.
        ''' </summary>
        Private Shared _FrameStarts As Long
        Private Shared _FrameCompletions As Long
        Private Shared _SlowFrames As Long
        Private Shared _LastFrameElapsedMs As Double
        Private Shared _LastFrameWidth As Integer
        Private Shared _LastFrameHeight As Integer
        Private Shared _MotionClockAdvances As Long
        Private Shared _MotionConsumerAdvances As Long
        Private Shared _SlowMotionClockAdvances As Long
        Private Shared _MotionTimelineRunnerStarts As Long
        Private Shared _MotionTimelineRunnerCompletions As Long
        Private Shared _LastMotionClockElapsedMs As Double
        Private Shared _SlowRenderStages As Long
        Private Shared _LastMotionActiveConsumerCount As Integer
        Private Shared _ScrollRepeatTicks As Long
        Private Shared _TotalRenderStageElapsedMs As Double
        Private Shared _RenderStageSamples As Long
        Private Shared _RenderStageNameChanges As Long
        ''' <summary>
        ''' Starts empty rather than Nothing, so a snapshot taken before any render stage carries an
        ''' empty name.
        ''' </summary>
        Private Shared _LastRenderStageName As String = String.Empty
        Private Shared _LastRenderStageElapsedMs As Double
        Private Shared _CacheHits As Long
        Private Shared _CacheMisses As Long
        Private Shared _CacheInvalidations As Long
        Private Shared _AsyncLoadStarts As Long
        Private Shared _AsyncLoadCompletions As Long
        Private Shared _AsyncLoadCancellations As Long
        Private Shared _AsyncLoadFailures As Long
        Private Shared _VirtualizationMeasurementWrites As Long
        Private Shared _LastVirtualizationMeasurementRevision As Integer
        Private Shared _VirtualizationMeasurementInvalidations As Long
        Private Shared _VirtualizationPrefixRebuilds As Long
        Private Shared _VirtualizationMeasurementCacheHits As Long
        Private Shared _VirtualizationMeasurementCacheMisses As Long
        Private Shared _VirtualizationPlanUpdates As Long
        Private Shared _LastVirtualizationCreatedLeaseCount As Integer
        Private Shared _EmptyVirtualizationPlans As Long
        Private Shared _LastVirtualizationReusedLeaseCount As Integer
        Private Shared _LastVirtualizationItemCount As Integer
        Private Shared _LastVirtualizationRealizedCount As Integer
        Private Shared _LastVirtualizationMeasurementCount As Integer
        Private Shared _LastVirtualizationMeasuredExtentCount As Integer
        Private Shared _LastVirtualizationRevision As Integer
        Private Shared _MaxVirtualizationRealizedCount As Integer
        Private Shared _ConsumerInputs As Long
        Private Shared _ConsumerEvents As Long
        Private Shared _ConsumerPressureEvents As Long
        ''' <summary>
        ''' Holds the highest number of loads in flight, derived from the totals at each start.
        ''' </summary>
        Private Shared _AsyncLoadsPeakPending As Long
        Private Shared _InvalidateRequests As Long
        Private Shared _FrameDimensionChanges As Long
        Private Shared _RenderStageNames As Integer
        Private Shared _ControlConsumerEvents As Long
        Private Shared _ScrollConsumerEvents As Long
        Private Shared _ConsumerRefreshes As Long
        Private Shared _MenuConsumerEvents As Long
        Private Shared _ItemsConsumerEvents As Long
        Private Shared _TextInputConsumerEvents As Long
        Private Shared _ConsumerLayoutRefreshes As Long
        Private Shared _ConsumerRenderRefreshes As Long
        Private Shared _FloatConsumerEvents As Long
        Private Shared _FileSystemConsumerEvents As Long
        Private Shared _MotionConsumerEvents As Long
        Private Shared _ThemeConsumerEvents As Long
        Private Shared _LayoutRefreshConsumerKinds As Integer
        Private Shared _DataConsumerEvents As Long
        Private Shared _TopBarConsumerEvents As Long
        Private Shared _IconConsumerEvents As Long
        Private Shared _VirtualizationConsumerEvents As Long
        Private Shared _RenderRefreshConsumerKinds As Integer
        Private Shared _VirtualizationItemCountChanges As Integer
        ''' <summary>
        ''' Reads Generic until the first consumer event arrives.
        ''' </summary>
        Private Shared _LastConsumerKind As DRAVOLIOPerformanceConsumerKind = DRAVOLIOPerformanceConsumerKind.Generic
        Private Shared _LastConsumerOperation As String = String.Empty

        ''' <summary>
        ''' Ordinal comparison makes "Layout" and "layout" two distinct names. Names are only added,
        ''' never removed, so the distinct-name count can only grow. A Nothing or blank stage name
        ''' adds the empty string once.
        ''' </summary>
        Private Shared ReadOnly _renderStageNameSet As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Holds the distinct consumer kinds that ever had a state refresh. Like the render-refresh
        ''' set, it only grows, and its Count is copied into an Integer counter after each add.
        ''' </summary>
        Private Shared ReadOnly _layoutRefreshKinds As New HashSet(Of DRAVOLIOPerformanceConsumerKind)()
        Private Shared ReadOnly _renderRefreshKinds As New HashSet(Of DRAVOLIOPerformanceConsumerKind)()

        ''' <summary>
        ''' Only Shared members exist, and the private constructor keeps instances from being made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every call returns the same shared instance. Its properties are read-only, so callers
        ''' cannot change the limits that the record methods compare against.
        ''' </summary>
        Friend Shared ReadOnly Property FrameBudget As DRAVOLIOPerformanceBudget
            Get
                Return _frameBudget
            End Get
        End Property

        Friend Shared ReadOnly Property MotionClockBudget As DRAVOLIOPerformanceBudget
            Get
                Return _motionClockBudget
            End Get
        End Property

        Friend Shared ReadOnly Property RenderStageBudget As DRAVOLIOPerformanceBudget
            Get
                Return _renderStageBudget
            End Get
        End Property

        Friend Shared ReadOnly Property SchedulerBudget As DRAVOLIOPerformanceBudget
            Get
                Return _schedulerBudget
            End Get
        End Property

        Friend Shared ReadOnly Property AsyncLoadBudget As DRAVOLIOPerformanceBudget
            Get
                Return _asyncLoadBudget
            End Get
        End Property

        Friend Shared ReadOnly Property ConsumerPressureBudget As DRAVOLIOPerformanceBudget
            Get
                Return _consumerPressureBudget
            End Get
        End Property

#Region "Frames and render stages"

        ''' <summary>
        ''' Counts the start only; frame sizes are compared when a frame completes.
        ''' </summary>
        Friend Shared Sub RecordFrameStarted(width As Integer, height As Integer)
            SyncLock _gate
                _FrameStarts += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' NormalizeMs touches no shared state, so it runs before the lock is taken and keeps the
        ''' locked section short.
        ''' </summary>
        Friend Shared Sub RecordFrameCompleted(width As Integer, height As Integer, elapsedMs As Double)
            Dim duration As Double = NormalizeMs(elapsedMs)
            SyncLock _gate
                ' The first completion only sets the baseline. The comparison runs before the new
                ' size is stored, so completions at 1080x720, 1080x720 and 1280x720 give one
                ' dimension change.
                If _FrameCompletions > 0 AndAlso (width <> _LastFrameWidth OrElse height <> _LastFrameHeight) Then
                    _FrameDimensionChanges += 1
                End If
                _FrameCompletions += 1
                _LastFrameElapsedMs = duration
                _LastFrameWidth = Math.Max(0, width)
                _LastFrameHeight = Math.Max(0, height)
                ' A frame reported as NaN or infinite has already become 0 ms, so it is never
                ' slow.
                If _frameBudget.IsSlow(duration) Then _SlowFrames += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordRenderStage(stageName As String, elapsedMs As Double)
            ' Trimming makes " Layout" and "Layout" the same stage.
            Dim name As String = If(stageName, String.Empty).Trim()
            Dim duration As Double = NormalizeMs(elapsedMs)
            SyncLock _gate
                ' Counts changes between consecutive samples, with the first sample as the
                ' baseline. Stage names A, A, B, A give two changes.
                If _RenderStageSamples > 0 AndAlso Not String.Equals(name, _LastRenderStageName, StringComparison.Ordinal) Then
                    _RenderStageNameChanges += 1
                End If
                _RenderStageSamples += 1
                ' Keeps a running total of normalized durations; divided by the sample count it
                ' gives the mean. For example, three stages totalling 12 ms average 4 ms.
                _TotalRenderStageElapsedMs += duration
                _LastRenderStageName = name
                _LastRenderStageElapsedMs = duration
                ' HashSet.Add ignores a name already present, so re-reading Count after every
                ' sample keeps the stored figure equal to the number of distinct names.
                _renderStageNameSet.Add(name)
                _RenderStageNames = _renderStageNameSet.Count
                ' Compared with the 8 ms warning limit of the render-stage budget.
                If _renderStageBudget.IsSlow(duration) Then _SlowRenderStages += 1
            End SyncLock
        End Sub

#End Region

#Region "Motion"

        ''' <summary>
        ''' A negative consumer count is read as 0, both for the running sum and for the last value.
        ''' </summary>
        Friend Shared Sub RecordMotionFrameClockAdvance(activeConsumerCount As Integer, elapsedMs As Double)
            Dim duration As Double = NormalizeMs(elapsedMs)
            SyncLock _gate
                _MotionClockAdvances += 1
                ' Sums the active consumers over all advances. For example, three advances with 4,
                ' 4 and 2 consumers add 10; divided by the advance count, that gives the mean per
                ' tick.
                _MotionConsumerAdvances += Math.Max(0, activeConsumerCount)
                _LastMotionActiveConsumerCount = Math.Max(0, activeConsumerCount)
                _LastMotionClockElapsedMs = duration
                If _motionClockBudget.IsSlow(duration) Then _SlowMotionClockAdvances += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Starts and completions of timeline runners are counted separately and not paired. Their
        ''' difference equals the running runners only if every start reports exactly one
        ''' completion.
        ''' </summary>
        Friend Shared Sub RecordMotionTimelineRunnerStarted()
            SyncLock _gate
                _MotionTimelineRunnerStarts += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordMotionTimelineRunnerCompleted()
            SyncLock _gate
                _MotionTimelineRunnerCompletions += 1
            End SyncLock
        End Sub

#End Region

#Region "Caches and async loads"

        ''' <summary>
        ''' Every hit counts in the total. A VirtualizationMeasurement hit is counted again in its
        ''' own counter, so that counter is a part of the total, not an addition to it.
        ''' </summary>
        Friend Shared Sub RecordCacheHit(kind As DRAVOLIOPerformanceCacheKind)
            SyncLock _gate
                _CacheHits += 1
                If kind = DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement Then _VirtualizationMeasurementCacheHits += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Misses follow the same rule as hits.
        ''' </summary>
        Friend Shared Sub RecordCacheMiss(kind As DRAVOLIOPerformanceCacheKind)
            SyncLock _gate
                _CacheMisses += 1
                If kind = DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement Then _VirtualizationMeasurementCacheMisses += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Invalidations of every cache kind share one counter; the kind is not told apart here.
        ''' </summary>
        Friend Shared Sub RecordCacheInvalidated(kind As DRAVOLIOPerformanceCacheKind)
            SyncLock _gate
                _CacheInvalidations += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordAsyncLoadStarted()
            SyncLock _gate
                _AsyncLoadStarts += 1
                ' Pending loads are derived from the totals, this start included, instead of being
                ' kept in their own counter. Only a start can raise the pending number, so the
                ' peak needs checking only here. The sequence start, start (peak 2), complete,
                ' start (pending 2), start gives a peak of 3.
                Dim pending As Long = _AsyncLoadStarts - _AsyncLoadCompletions - _AsyncLoadCancellations - _AsyncLoadFailures
                _AsyncLoadsPeakPending = Math.Max(_AsyncLoadsPeakPending, pending)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Each completion, cancellation or failure lowers the pending number derived at the next
        ''' start by one. None of them is matched to a particular start.
        ''' </summary>
        Friend Shared Sub RecordAsyncLoadCompleted()
            SyncLock _gate
                _AsyncLoadCompletions += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordAsyncLoadCancelled()
            SyncLock _gate
                _AsyncLoadCancellations += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordAsyncLoadFailed()
            SyncLock _gate
                _AsyncLoadFailures += 1
            End SyncLock
        End Sub

#End Region

#Region "Virtualization"

        ''' <summary>
        ''' The three measurement methods each raise their own counter and then overwrite the same
        ''' last extent count and revision through one helper. Those two values therefore reflect
        ''' whichever of the three ran last.
        ''' </summary>
        Friend Shared Sub RecordVirtualizationMeasurementWritten(measuredCount As Integer, revision As Integer)
            SyncLock _gate
                _VirtualizationMeasurementWrites += 1
                RecordMeasurementStateLocked(measuredCount, revision)
            End SyncLock
        End Sub

        Friend Shared Sub RecordVirtualizationMeasurementInvalidated(measuredCount As Integer, revision As Integer)
            SyncLock _gate
                _VirtualizationMeasurementInvalidations += 1
                RecordMeasurementStateLocked(measuredCount, revision)
            End SyncLock
        End Sub

        Friend Shared Sub RecordVirtualizationPrefixRebuilt(measuredCount As Integer, revision As Integer)
            SyncLock _gate
                _VirtualizationPrefixRebuilds += 1
                RecordMeasurementStateLocked(measuredCount, revision)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Must be called with _gate held, as all three callers do. Negative counts and revisions
        ''' are stored as 0.
        ''' </summary>
        Private Shared Sub RecordMeasurementStateLocked(measuredCount As Integer, revision As Integer)
            _LastVirtualizationMeasuredExtentCount = Math.Max(0, measuredCount)
            _LastVirtualizationMeasurementRevision = Math.Max(0, revision)
        End Sub

        Friend Shared Sub RecordVirtualizationSnapshot(itemCount As Integer, realizedCount As Integer, measurementCount As Integer, revision As Integer, createdLeaseCount As Integer, reusedLeaseCount As Integer)
            SyncLock _gate
                ' Compared after clamping, with the first update as the baseline. Item counts 100,
                ' 100 and 120 give one change, and -3 after 0 gives none.
                If _VirtualizationPlanUpdates > 0 AndAlso Math.Max(0, itemCount) <> _LastVirtualizationItemCount Then
                    _VirtualizationItemCountChanges += 1
                End If
                _VirtualizationPlanUpdates += 1
                ' Tests the raw value, so a realized count of 0 or below marks the plan as empty.
                If realizedCount <= 0 Then _EmptyVirtualizationPlans += 1
                _LastVirtualizationItemCount = Math.Max(0, itemCount)
                _LastVirtualizationRealizedCount = Math.Max(0, realizedCount)
                _LastVirtualizationMeasurementCount = Math.Max(0, measurementCount)
                _LastVirtualizationRevision = Math.Max(0, revision)
                _LastVirtualizationCreatedLeaseCount = Math.Max(0, createdLeaseCount)
                _LastVirtualizationReusedLeaseCount = Math.Max(0, reusedLeaseCount)
                ' The maximum starts at 0, so a negative realized count never changes it.
                _MaxVirtualizationRealizedCount = Math.Max(_MaxVirtualizationRealizedCount, realizedCount)
            End SyncLock
        End Sub

#End Region

#Region "Consumers"

        Friend Shared Sub RecordConsumerInput(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            SyncLock _gate
                _ConsumerInputs += 1
                ' A ScrollRepeatClock input is counted three times: as an input, as a
                ' scroll-repeat tick and, through the shared helper, as a scroll consumer event.
                If kind = DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock Then _ScrollRepeatTicks += 1
                RecordConsumerEventLocked(kind, operationName)
            End SyncLock
        End Sub

        ''' <summary>A state refresh lays the consumer out again, so it counts as a layout refresh.</summary>
        Friend Shared Sub RecordConsumerStateRefresh(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            SyncLock _gate
                ' A state refresh raises both the layout count and the overall refresh count, so
                ' the overall count equals state refreshes plus render refreshes.
                _ConsumerLayoutRefreshes += 1
                _ConsumerRefreshes += 1
                ' Count is re-read after every add, so the stored figure is the number of distinct
                ' kinds seen, not the number of refreshes.
                _layoutRefreshKinds.Add(kind)
                _LayoutRefreshConsumerKinds = _layoutRefreshKinds.Count
                RecordConsumerEventLocked(kind, operationName)
            End SyncLock
        End Sub

        Friend Shared Sub RecordConsumerRenderRefresh(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            SyncLock _gate
                ' Mirrors the state refresh but feeds the render side. A kind that has had both
                ' refresh types appears in both sets.
                _ConsumerRenderRefreshes += 1
                _ConsumerRefreshes += 1
                _renderRefreshKinds.Add(kind)
                _RenderRefreshConsumerKinds = _renderRefreshKinds.Count
                RecordConsumerEventLocked(kind, operationName)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises the same counter as RecordConsumerInvalidation, but records no consumer event and
        ''' leaves the last consumer kind and operation unchanged.
        ''' </summary>
        Friend Shared Sub RecordInvalidateRequest()
            SyncLock _gate
                _InvalidateRequests += 1
            End SyncLock
        End Sub

        Friend Shared Sub RecordConsumerInvalidation(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            SyncLock _gate
                ' Unlike RecordInvalidateRequest, this also records a consumer event, so the kind
                ' and operation become the last consumer seen.
                _InvalidateRequests += 1
                RecordConsumerEventLocked(kind, operationName)
            End SyncLock
        End Sub

        Friend Shared Sub RecordConsumerPressure(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            SyncLock _gate
                ' Counts the event only; no duration comes with it.
                _ConsumerPressureEvents += 1
                RecordConsumerEventLocked(kind, operationName)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Each consumer-facing record method calls this once under the lock. So _ConsumerEvents
        ''' equals inputs plus state refreshes plus render refreshes plus consumer invalidations
        ''' plus pressure events. Each event also lands in exactly one category counter below, so
        ''' those counters add up to _ConsumerEvents.
        ''' </summary>
        Private Shared Sub RecordConsumerEventLocked(kind As DRAVOLIOPerformanceConsumerKind, operationName As String)
            _ConsumerEvents += 1
            _LastConsumerKind = kind
            ' The operation name is kept untrimmed, unlike stage names.
            _LastConsumerOperation = If(operationName, String.Empty)
            Select Case kind
                Case DRAVOLIOPerformanceConsumerKind.ScrollAdapter, DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock
                    _ScrollConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.ComboBox, DRAVOLIOPerformanceConsumerKind.DropDownMenu, DRAVOLIOPerformanceConsumerKind.DropDownList, DRAVOLIOPerformanceConsumerKind.ContextMenu
                    _MenuConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.ListBox, DRAVOLIOPerformanceConsumerKind.ListView, DRAVOLIOPerformanceConsumerKind.TreeView, DRAVOLIOPerformanceConsumerKind.TileBox
                    _ItemsConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.DataGrid, DRAVOLIOPerformanceConsumerKind.DataView
                    _DataConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.TextInput
                    _TextInputConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.TopBar
                    _TopBarConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.FloatRuntime, DRAVOLIOPerformanceConsumerKind.OverlayContent
                    _FloatConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.FilePicker, DRAVOLIOPerformanceConsumerKind.FileExplorer
                    _FileSystemConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.IconResolver
                    _IconConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.MotionConsumer
                    _MotionConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer
                    _VirtualizationConsumerEvents += 1
                Case DRAVOLIOPerformanceConsumerKind.ThemeSystem
                    _ThemeConsumerEvents += 1
                ' Any kind not named above, Generic included, counts as a control event.
                Case Else
                    _ControlConsumerEvents += 1
            End Select
        End Sub

#End Region

        Friend Shared Function CreateSnapshot() As DRAVOLIOPerformanceSnapshot
            ' The snapshot is built while the lock is still held, so every counter comes from the
            ' same moment. The arguments follow the snapshot constructor's positional order and
            ' must be kept in step with it.
            SyncLock _gate
                Return New DRAVOLIOPerformanceSnapshot(_FrameStarts,
                                                           _FrameCompletions,
                                                           _SlowFrames,
                                                           _LastFrameElapsedMs,
                                                           _LastFrameWidth,
                                                           _LastFrameHeight,
                                                           _MotionClockAdvances,
                                                           _MotionConsumerAdvances,
                                                           _SlowMotionClockAdvances,
                                                           _MotionTimelineRunnerStarts,
                                                           _MotionTimelineRunnerCompletions,
                                                           _LastMotionClockElapsedMs,
                                                           _SlowRenderStages,
                                                           _LastMotionActiveConsumerCount,
                                                           _ScrollRepeatTicks,
                                                           _TotalRenderStageElapsedMs,
                                                           _RenderStageSamples,
                                                           _RenderStageNameChanges,
                                                           _LastRenderStageName,
                                                           _LastRenderStageElapsedMs,
                                                           _CacheHits,
                                                           _CacheMisses,
                                                           _CacheInvalidations,
                                                           _AsyncLoadStarts,
                                                           _AsyncLoadCompletions,
                                                           _AsyncLoadCancellations,
                                                           _AsyncLoadFailures,
                                                           _VirtualizationMeasurementWrites,
                                                           _LastVirtualizationMeasurementRevision,
                                                           _VirtualizationMeasurementInvalidations,
                                                           _VirtualizationPrefixRebuilds,
                                                           _VirtualizationMeasurementCacheHits,
                                                           _VirtualizationMeasurementCacheMisses,
                                                           _VirtualizationPlanUpdates,
                                                           _LastVirtualizationCreatedLeaseCount,
                                                           _EmptyVirtualizationPlans,
                                                           _LastVirtualizationReusedLeaseCount,
                                                           _LastVirtualizationItemCount,
                                                           _LastVirtualizationRealizedCount,
                                                           _LastVirtualizationMeasurementCount,
                                                           _LastVirtualizationMeasuredExtentCount,
                                                           _LastVirtualizationRevision,
                                                           _MaxVirtualizationRealizedCount,
                                                           _ConsumerInputs,
                                                           _ConsumerEvents,
                                                           _ConsumerPressureEvents,
                                                           _AsyncLoadsPeakPending,
                                                           _InvalidateRequests,
                                                           _FrameDimensionChanges,
                                                           _RenderStageNames,
                                                           _ControlConsumerEvents,
                                                           _ScrollConsumerEvents,
                                                           _ConsumerRefreshes,
                                                           _MenuConsumerEvents,
                                                           _ItemsConsumerEvents,
                                                           _TextInputConsumerEvents,
                                                           _ConsumerLayoutRefreshes,
                                                           _ConsumerRenderRefreshes,
                                                           _FloatConsumerEvents,
                                                           _FileSystemConsumerEvents,
                                                           _MotionConsumerEvents,
                                                           _ThemeConsumerEvents,
                                                           _LayoutRefreshConsumerKinds,
                                                           _DataConsumerEvents,
                                                           _TopBarConsumerEvents,
                                                           _IconConsumerEvents,
                                                           _VirtualizationConsumerEvents,
                                                           _RenderRefreshConsumerKinds,
                                                           _VirtualizationItemCountChanges,
                                                           CInt(_LastConsumerKind),
                                                           _LastConsumerOperation)
            End SyncLock
        End Function

        ''' <summary>NaN, infinite and negative durations count as 0 ms.</summary>
        Private Shared Function NormalizeMs(elapsedMs As Double) As Double
            ' Positive infinity would pass a plain negative test, so it is checked on its own. An
            ' infinite frame time is stored as 0 ms and is not counted as slow.
            If Double.IsNaN(elapsedMs) OrElse Double.IsInfinity(elapsedMs) OrElse elapsedMs < 0.0R Then
                Return 0.0R
            End If
            Return elapsedMs
        End Function

    End Class

End Namespace
