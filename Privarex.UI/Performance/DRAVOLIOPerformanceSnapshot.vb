Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' Immutable copy of the PerformanceSystem counters at one moment. Counts are clamped at zero,
    ''' durations at zero, text is never Nothing, and an undefined consumer kind reads Generic.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceSnapshot

        ''' <summary>
        ''' Every argument is positional and many share the Long type, so this order must match the
        ''' call in CreateSnapshot exactly; swapping two counters still compiles. The numbers arrive
        ''' by value and the text as an immutable string, so the snapshot stays fixed while the
        ''' system keeps counting.
        ''' </summary>
        Friend Sub New(frameStarts As Long,
                       frameCompletions As Long,
                       slowFrames As Long,
                       lastFrameElapsedMs As Double,
                       lastFrameWidth As Integer,
                       lastFrameHeight As Integer,
                       motionClockAdvances As Long,
                       motionConsumerAdvances As Long,
                       slowMotionClockAdvances As Long,
                       motionTimelineRunnerStarts As Long,
                       motionTimelineRunnerCompletions As Long,
                       lastMotionClockElapsedMs As Double,
                       slowRenderStages As Long,
                       lastMotionActiveConsumerCount As Integer,
                       scrollRepeatTicks As Long,
                       totalRenderStageElapsedMs As Double,
                       renderStageSamples As Long,
                       renderStageNameChanges As Long,
                       lastRenderStageName As String,
                       lastRenderStageElapsedMs As Double,
                       cacheHits As Long,
                       cacheMisses As Long,
                       cacheInvalidations As Long,
                       asyncLoadStarts As Long,
                       asyncLoadCompletions As Long,
                       asyncLoadCancellations As Long,
                       asyncLoadFailures As Long,
                       virtualizationMeasurementWrites As Long,
                       lastVirtualizationMeasurementRevision As Integer,
                       virtualizationMeasurementInvalidations As Long,
                       virtualizationPrefixRebuilds As Long,
                       virtualizationMeasurementCacheHits As Long,
                       virtualizationMeasurementCacheMisses As Long,
                       virtualizationPlanUpdates As Long,
                       lastVirtualizationCreatedLeaseCount As Integer,
                       emptyVirtualizationPlans As Long,
                       lastVirtualizationReusedLeaseCount As Integer,
                       lastVirtualizationItemCount As Integer,
                       lastVirtualizationRealizedCount As Integer,
                       lastVirtualizationMeasurementCount As Integer,
                       lastVirtualizationMeasuredExtentCount As Integer,
                       lastVirtualizationRevision As Integer,
                       maxVirtualizationRealizedCount As Integer,
                       consumerInputs As Long,
                       consumerEvents As Long,
                       consumerPressureEvents As Long,
                       asyncLoadsPeakPending As Long,
                       invalidateRequests As Long,
                       frameDimensionChanges As Long,
                       renderStageNames As Integer,
                       controlConsumerEvents As Long,
                       scrollConsumerEvents As Long,
                       consumerRefreshes As Long,
                       menuConsumerEvents As Long,
                       itemsConsumerEvents As Long,
                       textInputConsumerEvents As Long,
                       consumerLayoutRefreshes As Long,
                       consumerRenderRefreshes As Long,
                       floatConsumerEvents As Long,
                       fileSystemConsumerEvents As Long,
                       motionConsumerEvents As Long,
                       themeConsumerEvents As Long,
                       layoutRefreshConsumerKinds As Integer,
                       dataConsumerEvents As Long,
                       topBarConsumerEvents As Long,
                       iconConsumerEvents As Long,
                       virtualizationConsumerEvents As Long,
                       renderRefreshConsumerKinds As Integer,
                       virtualizationItemCountChanges As Integer,
                       lastConsumerKind As Integer,
                       lastConsumerOperation As String)
            ' Math.Max keeps zero and positive counts and lifts negatives: Math.Max(0L, -4) is 0
            ' and Math.Max(0L, 12) is 12.
            Me.FrameCompletions = Math.Max(0L, frameCompletions)
            Me.SlowFrames = Math.Max(0L, slowFrames)
            ' NaN fails every comparison, so it needs its own IsNaN test; without it, NaN < 0 is
            ' False and NaN would be kept. Positive infinity passes both tests and is kept, but
            ' durations coming from the system have already gone through NormalizeMs.
            Me.LastFrameElapsedMs = If(Double.IsNaN(lastFrameElapsedMs) OrElse lastFrameElapsedMs < 0.0R, 0.0R, lastFrameElapsedMs)
            Me.RenderStageSamples = Math.Max(0L, renderStageSamples)
            ' The system stores names already trimmed, so this trim matters for callers other than
            ' CreateSnapshot.
            Me.LastRenderStageName = If(lastRenderStageName, String.Empty).Trim()
            ' Follows the same NaN and negative rule as the frame duration, so -0.5 ms reads 0.
            Me.LastRenderStageElapsedMs = If(Double.IsNaN(lastRenderStageElapsedMs) OrElse lastRenderStageElapsedMs < 0.0R, 0.0R, lastRenderStageElapsedMs)
            ' Hits and misses are clamped separately before CacheRequests adds them. For example,
            ' 5 hits with -2 misses gives 5 requests, not 3.
            Me.CacheHits = Math.Max(0L, cacheHits)
            Me.CacheMisses = Math.Max(0L, cacheMisses)
            ' The three ways a load can end are clamped one by one and then summed by
            ' AsyncLoadFinishes.
            Me.AsyncLoadCompletions = Math.Max(0L, asyncLoadCompletions)
            Me.AsyncLoadCancellations = Math.Max(0L, asyncLoadCancellations)
            Me.AsyncLoadFailures = Math.Max(0L, asyncLoadFailures)
            ' In the system, each virtualization measurement hit or miss is also counted in
            ' CacheHits or CacheMisses, so these two are parts of the totals above.
            Me.VirtualizationMeasurementCacheHits = Math.Max(0L, virtualizationMeasurementCacheHits)
            Me.VirtualizationMeasurementCacheMisses = Math.Max(0L, virtualizationMeasurementCacheMisses)
            ' The system raises this once per RecordVirtualizationSnapshot call, whether or not
            ' any item was realized.
            Me.VirtualizationPlanUpdates = Math.Max(0L, virtualizationPlanUpdates)
            ' These three last values describe only the most recent virtualization snapshot;
            ' earlier plans are not kept.
            Me.LastVirtualizationItemCount = Math.Max(0, lastVirtualizationItemCount)
            Me.LastVirtualizationRealizedCount = Math.Max(0, lastVirtualizationRealizedCount)
            Me.LastVirtualizationMeasurementCount = Math.Max(0, lastVirtualizationMeasurementCount)
            ' Counts both plain invalidate requests and consumer invalidations, which the system
            ' adds to the same counter.
            Me.InvalidateRequests = Math.Max(0L, invalidateRequests)
            ' Layout and render refreshes are kept as separate counters, one per refresh method in
            ' the system.
            Me.ConsumerLayoutRefreshes = Math.Max(0L, consumerLayoutRefreshes)
            Me.ConsumerRenderRefreshes = Math.Max(0L, consumerRenderRefreshes)
            ' Enum.IsDefined checks the raw integer against the declared members of
            ' DRAVOLIOPerformanceConsumerKind. An integer with no matching member, such as one
            ' cast from a number, maps to Generic instead of surviving as an unnamed enum value.
            Me.LastConsumerKind = If([Enum].IsDefined(GetType(DRAVOLIOPerformanceConsumerKind), lastConsumerKind), CType(lastConsumerKind, DRAVOLIOPerformanceConsumerKind), DRAVOLIOPerformanceConsumerKind.Generic)
        End Sub

        ''' <summary>Frames completed.</summary>
        Friend ReadOnly Property FrameCompletions As Long
        ''' <summary>Completed frames at or above the frame warning budget.</summary>
        Friend ReadOnly Property SlowFrames As Long
        ''' <summary>Duration of the last completed frame.</summary>
        Friend ReadOnly Property LastFrameElapsedMs As Double
        ''' <summary>Render stages measured.</summary>
        Friend ReadOnly Property RenderStageSamples As Long
        ''' <summary>Name of the last measured render stage.</summary>
        Friend ReadOnly Property LastRenderStageName As String
        ''' <summary>Duration of the last measured render stage.</summary>
        Friend ReadOnly Property LastRenderStageElapsedMs As Double
        ''' <summary>Cache hits of every cache kind.</summary>
        Friend ReadOnly Property CacheHits As Long
        ''' <summary>Cache misses of every cache kind.</summary>
        Friend ReadOnly Property CacheMisses As Long
        ''' <summary>Asynchronous loads completed.</summary>
        Friend ReadOnly Property AsyncLoadCompletions As Long
        ''' <summary>Asynchronous loads cancelled.</summary>
        Friend ReadOnly Property AsyncLoadCancellations As Long
        ''' <summary>Asynchronous loads failed.</summary>
        Friend ReadOnly Property AsyncLoadFailures As Long
        ''' <summary>Virtualization measurement cache hits.</summary>
        Friend ReadOnly Property VirtualizationMeasurementCacheHits As Long
        ''' <summary>Virtualization measurement cache misses.</summary>
        Friend ReadOnly Property VirtualizationMeasurementCacheMisses As Long
        ''' <summary>Virtualization snapshots recorded after a plan update.</summary>
        Friend ReadOnly Property VirtualizationPlanUpdates As Long
        ''' <summary>Item count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationItemCount As Integer
        ''' <summary>Realized item count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationRealizedCount As Integer
        ''' <summary>Measurement count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationMeasurementCount As Integer
        ''' <summary>Consumer invalidation requests.</summary>
        Friend ReadOnly Property InvalidateRequests As Long
        ''' <summary>Consumer state refreshes, each of which lays the consumer out again.</summary>
        Friend ReadOnly Property ConsumerLayoutRefreshes As Long
        ''' <summary>Consumer render refreshes.</summary>
        Friend ReadOnly Property ConsumerRenderRefreshes As Long
        ''' <summary>Consumer kind of the last consumer event; an undefined value reads Generic.</summary>
        Friend ReadOnly Property LastConsumerKind As DRAVOLIOPerformanceConsumerKind

        ''' <summary>Cache hits plus misses.</summary>
        Friend ReadOnly Property CacheRequests As Long
            Get
                ' Computed on every read from the two clamped counts, so it cannot drift from
                ' them. For example, 30 hits and 10 misses give 40 requests, a hit rate of 75 %.
                Return CacheHits + CacheMisses
            End Get
        End Property

        ''' <summary>Asynchronous loads that ended: completed, cancelled or failed.</summary>
        Friend ReadOnly Property AsyncLoadFinishes As Long
            Get
                ' Starts are not part of this sum. For example, 7 completed, 2 cancelled and 1
                ' failed give 10 finishes.
                Return AsyncLoadCompletions + AsyncLoadCancellations + AsyncLoadFailures
            End Get
        End Property

    End Class

End Namespace
