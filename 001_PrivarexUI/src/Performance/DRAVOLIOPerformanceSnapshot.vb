Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' Immutable copy of the PerformanceSystem counters at one moment. Counts are clamped at zero,
    ''' durations at zero, text is never Nothing, and an undefined consumer kind reads Generic.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceSnapshot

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
            Me.FrameStarts = Math.Max(0L, frameStarts)
            Me.FrameCompletions = Math.Max(0L, frameCompletions)
            Me.SlowFrames = Math.Max(0L, slowFrames)
            Me.LastFrameElapsedMs = If(Double.IsNaN(lastFrameElapsedMs) OrElse lastFrameElapsedMs < 0.0R, 0.0R, lastFrameElapsedMs)
            Me.LastFrameWidth = Math.Max(0, lastFrameWidth)
            Me.LastFrameHeight = Math.Max(0, lastFrameHeight)
            Me.MotionClockAdvances = Math.Max(0L, motionClockAdvances)
            Me.MotionConsumerAdvances = Math.Max(0L, motionConsumerAdvances)
            Me.SlowMotionClockAdvances = Math.Max(0L, slowMotionClockAdvances)
            Me.MotionTimelineRunnerStarts = Math.Max(0L, motionTimelineRunnerStarts)
            Me.MotionTimelineRunnerCompletions = Math.Max(0L, motionTimelineRunnerCompletions)
            Me.LastMotionClockElapsedMs = If(Double.IsNaN(lastMotionClockElapsedMs) OrElse lastMotionClockElapsedMs < 0.0R, 0.0R, lastMotionClockElapsedMs)
            Me.SlowRenderStages = Math.Max(0L, slowRenderStages)
            Me.LastMotionActiveConsumerCount = Math.Max(0, lastMotionActiveConsumerCount)
            Me.ScrollRepeatTicks = Math.Max(0L, scrollRepeatTicks)
            Me.TotalRenderStageElapsedMs = If(Double.IsNaN(totalRenderStageElapsedMs) OrElse totalRenderStageElapsedMs < 0.0R, 0.0R, totalRenderStageElapsedMs)
            Me.RenderStageSamples = Math.Max(0L, renderStageSamples)
            Me.RenderStageNameChanges = Math.Max(0L, renderStageNameChanges)
            Me.LastRenderStageName = If(lastRenderStageName, String.Empty).Trim()
            Me.LastRenderStageElapsedMs = If(Double.IsNaN(lastRenderStageElapsedMs) OrElse lastRenderStageElapsedMs < 0.0R, 0.0R, lastRenderStageElapsedMs)
            Me.CacheHits = Math.Max(0L, cacheHits)
            Me.CacheMisses = Math.Max(0L, cacheMisses)
            Me.CacheInvalidations = Math.Max(0L, cacheInvalidations)
            Me.AsyncLoadStarts = Math.Max(0L, asyncLoadStarts)
            Me.AsyncLoadCompletions = Math.Max(0L, asyncLoadCompletions)
            Me.AsyncLoadCancellations = Math.Max(0L, asyncLoadCancellations)
            Me.AsyncLoadFailures = Math.Max(0L, asyncLoadFailures)
            Me.VirtualizationMeasurementWrites = Math.Max(0L, virtualizationMeasurementWrites)
            Me.LastVirtualizationMeasurementRevision = Math.Max(0, lastVirtualizationMeasurementRevision)
            Me.VirtualizationMeasurementInvalidations = Math.Max(0L, virtualizationMeasurementInvalidations)
            Me.VirtualizationPrefixRebuilds = Math.Max(0L, virtualizationPrefixRebuilds)
            Me.VirtualizationMeasurementCacheHits = Math.Max(0L, virtualizationMeasurementCacheHits)
            Me.VirtualizationMeasurementCacheMisses = Math.Max(0L, virtualizationMeasurementCacheMisses)
            Me.VirtualizationPlanUpdates = Math.Max(0L, virtualizationPlanUpdates)
            Me.LastVirtualizationCreatedLeaseCount = Math.Max(0, lastVirtualizationCreatedLeaseCount)
            Me.EmptyVirtualizationPlans = Math.Max(0L, emptyVirtualizationPlans)
            Me.LastVirtualizationReusedLeaseCount = Math.Max(0, lastVirtualizationReusedLeaseCount)
            Me.LastVirtualizationItemCount = Math.Max(0, lastVirtualizationItemCount)
            Me.LastVirtualizationRealizedCount = Math.Max(0, lastVirtualizationRealizedCount)
            Me.LastVirtualizationMeasurementCount = Math.Max(0, lastVirtualizationMeasurementCount)
            Me.LastVirtualizationMeasuredExtentCount = Math.Max(0, lastVirtualizationMeasuredExtentCount)
            Me.LastVirtualizationRevision = Math.Max(0, lastVirtualizationRevision)
            Me.MaxVirtualizationRealizedCount = Math.Max(0, maxVirtualizationRealizedCount)
            Me.ConsumerInputs = Math.Max(0L, consumerInputs)
            Me.ConsumerEvents = Math.Max(0L, consumerEvents)
            Me.ConsumerPressureEvents = Math.Max(0L, consumerPressureEvents)
            Me.AsyncLoadsPeakPending = Math.Max(0L, asyncLoadsPeakPending)
            Me.InvalidateRequests = Math.Max(0L, invalidateRequests)
            Me.FrameDimensionChanges = Math.Max(0L, frameDimensionChanges)
            Me.RenderStageNames = Math.Max(0, renderStageNames)
            Me.ControlConsumerEvents = Math.Max(0L, controlConsumerEvents)
            Me.ScrollConsumerEvents = Math.Max(0L, scrollConsumerEvents)
            Me.ConsumerRefreshes = Math.Max(0L, consumerRefreshes)
            Me.MenuConsumerEvents = Math.Max(0L, menuConsumerEvents)
            Me.ItemsConsumerEvents = Math.Max(0L, itemsConsumerEvents)
            Me.TextInputConsumerEvents = Math.Max(0L, textInputConsumerEvents)
            Me.ConsumerLayoutRefreshes = Math.Max(0L, consumerLayoutRefreshes)
            Me.ConsumerRenderRefreshes = Math.Max(0L, consumerRenderRefreshes)
            Me.FloatConsumerEvents = Math.Max(0L, floatConsumerEvents)
            Me.FileSystemConsumerEvents = Math.Max(0L, fileSystemConsumerEvents)
            Me.MotionConsumerEvents = Math.Max(0L, motionConsumerEvents)
            Me.ThemeConsumerEvents = Math.Max(0L, themeConsumerEvents)
            Me.LayoutRefreshConsumerKinds = Math.Max(0, layoutRefreshConsumerKinds)
            Me.DataConsumerEvents = Math.Max(0L, dataConsumerEvents)
            Me.TopBarConsumerEvents = Math.Max(0L, topBarConsumerEvents)
            Me.IconConsumerEvents = Math.Max(0L, iconConsumerEvents)
            Me.VirtualizationConsumerEvents = Math.Max(0L, virtualizationConsumerEvents)
            Me.RenderRefreshConsumerKinds = Math.Max(0, renderRefreshConsumerKinds)
            Me.VirtualizationItemCountChanges = Math.Max(0, virtualizationItemCountChanges)
            Me.LastConsumerKind = If([Enum].IsDefined(GetType(DRAVOLIOPerformanceConsumerKind), lastConsumerKind), CType(lastConsumerKind, DRAVOLIOPerformanceConsumerKind), DRAVOLIOPerformanceConsumerKind.Generic)
            Me.LastConsumerOperation = If(lastConsumerOperation, String.Empty).Trim()
        End Sub

        ''' <summary>Frames started.</summary>
        Friend ReadOnly Property FrameStarts As Long
        ''' <summary>Frames completed.</summary>
        Friend ReadOnly Property FrameCompletions As Long
        ''' <summary>Completed frames at or above the frame warning budget.</summary>
        Friend ReadOnly Property SlowFrames As Long
        ''' <summary>Duration of the last completed frame.</summary>
        Friend ReadOnly Property LastFrameElapsedMs As Double
        ''' <summary>Pixel width of the last completed frame.</summary>
        Friend ReadOnly Property LastFrameWidth As Integer
        ''' <summary>Pixel height of the last completed frame.</summary>
        Friend ReadOnly Property LastFrameHeight As Integer
        ''' <summary>Motion frame-clock advances.</summary>
        Friend ReadOnly Property MotionClockAdvances As Long
        ''' <summary>Sum of the active consumers over all motion clock advances.</summary>
        Friend ReadOnly Property MotionConsumerAdvances As Long
        ''' <summary>Motion clock advances at or above the motion warning budget.</summary>
        Friend ReadOnly Property SlowMotionClockAdvances As Long
        ''' <summary>Motion timeline runners started.</summary>
        Friend ReadOnly Property MotionTimelineRunnerStarts As Long
        ''' <summary>Motion timeline runners completed.</summary>
        Friend ReadOnly Property MotionTimelineRunnerCompletions As Long
        ''' <summary>Duration of the last motion clock advance.</summary>
        Friend ReadOnly Property LastMotionClockElapsedMs As Double
        ''' <summary>Render stages at or above the render-stage warning budget.</summary>
        Friend ReadOnly Property SlowRenderStages As Long
        ''' <summary>Active consumers at the last motion clock advance.</summary>
        Friend ReadOnly Property LastMotionActiveConsumerCount As Integer
        ''' <summary>Consumer inputs recorded by scroll repeat clocks.</summary>
        Friend ReadOnly Property ScrollRepeatTicks As Long
        ''' <summary>Sum of all measured render-stage durations.</summary>
        Friend ReadOnly Property TotalRenderStageElapsedMs As Double
        ''' <summary>Render stages measured.</summary>
        Friend ReadOnly Property RenderStageSamples As Long
        ''' <summary>Render stages whose name differed from the one before.</summary>
        Friend ReadOnly Property RenderStageNameChanges As Long
        ''' <summary>Name of the last measured render stage.</summary>
        Friend ReadOnly Property LastRenderStageName As String
        ''' <summary>Duration of the last measured render stage.</summary>
        Friend ReadOnly Property LastRenderStageElapsedMs As Double
        ''' <summary>Cache hits of every cache kind.</summary>
        Friend ReadOnly Property CacheHits As Long
        ''' <summary>Cache misses of every cache kind.</summary>
        Friend ReadOnly Property CacheMisses As Long
        ''' <summary>Cache entries invalidated.</summary>
        Friend ReadOnly Property CacheInvalidations As Long
        ''' <summary>Asynchronous loads started.</summary>
        Friend ReadOnly Property AsyncLoadStarts As Long
        ''' <summary>Asynchronous loads completed.</summary>
        Friend ReadOnly Property AsyncLoadCompletions As Long
        ''' <summary>Asynchronous loads cancelled.</summary>
        Friend ReadOnly Property AsyncLoadCancellations As Long
        ''' <summary>Asynchronous loads failed.</summary>
        Friend ReadOnly Property AsyncLoadFailures As Long
        ''' <summary>Virtualization item measurements written.</summary>
        Friend ReadOnly Property VirtualizationMeasurementWrites As Long
        ''' <summary>Measurement revision at the last measurement change.</summary>
        Friend ReadOnly Property LastVirtualizationMeasurementRevision As Integer
        ''' <summary>Virtualization measurement caches invalidated.</summary>
        Friend ReadOnly Property VirtualizationMeasurementInvalidations As Long
        ''' <summary>Virtualization prefix sums rebuilt.</summary>
        Friend ReadOnly Property VirtualizationPrefixRebuilds As Long
        ''' <summary>Virtualization measurement cache hits.</summary>
        Friend ReadOnly Property VirtualizationMeasurementCacheHits As Long
        ''' <summary>Virtualization measurement cache misses.</summary>
        Friend ReadOnly Property VirtualizationMeasurementCacheMisses As Long
        ''' <summary>Virtualization snapshots recorded after a plan update.</summary>
        Friend ReadOnly Property VirtualizationPlanUpdates As Long
        ''' <summary>Recycle-pool leases created, at the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationCreatedLeaseCount As Integer
        ''' <summary>Virtualization snapshots that realized no item.</summary>
        Friend ReadOnly Property EmptyVirtualizationPlans As Long
        ''' <summary>Recycle-pool leases reused, at the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationReusedLeaseCount As Integer
        ''' <summary>Item count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationItemCount As Integer
        ''' <summary>Realized item count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationRealizedCount As Integer
        ''' <summary>Measurement count of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationMeasurementCount As Integer
        ''' <summary>Measured extents at the last measurement change.</summary>
        Friend ReadOnly Property LastVirtualizationMeasuredExtentCount As Integer
        ''' <summary>Measurement revision of the last virtualization snapshot.</summary>
        Friend ReadOnly Property LastVirtualizationRevision As Integer
        ''' <summary>Largest realized item count of any virtualization snapshot.</summary>
        Friend ReadOnly Property MaxVirtualizationRealizedCount As Integer
        ''' <summary>Consumer input events.</summary>
        Friend ReadOnly Property ConsumerInputs As Long
        ''' <summary>Consumer events of every kind (input, state, invalidation, render, pressure).</summary>
        Friend ReadOnly Property ConsumerEvents As Long
        ''' <summary>Consumer pressure events (pumps and repeat clocks started).</summary>
        Friend ReadOnly Property ConsumerPressureEvents As Long
        ''' <summary>Most asynchronous loads pending at once.</summary>
        Friend ReadOnly Property AsyncLoadsPeakPending As Long
        ''' <summary>Consumer invalidation requests.</summary>
        Friend ReadOnly Property InvalidateRequests As Long
        ''' <summary>Completed frames whose size differed from the frame before.</summary>
        Friend ReadOnly Property FrameDimensionChanges As Long
        ''' <summary>Distinct render-stage names measured.</summary>
        Friend ReadOnly Property RenderStageNames As Integer
        ''' <summary>Events of generic controls.</summary>
        Friend ReadOnly Property ControlConsumerEvents As Long
        ''' <summary>Events of scroll adapters and repeat clocks.</summary>
        Friend ReadOnly Property ScrollConsumerEvents As Long
        ''' <summary>Consumer layout plus render refreshes.</summary>
        Friend ReadOnly Property ConsumerRefreshes As Long
        ''' <summary>Events of combo boxes, drop-down menus and lists, and context menus.</summary>
        Friend ReadOnly Property MenuConsumerEvents As Long
        ''' <summary>Events of list boxes, list views, tree views and tile boxes.</summary>
        Friend ReadOnly Property ItemsConsumerEvents As Long
        ''' <summary>Events of text inputs.</summary>
        Friend ReadOnly Property TextInputConsumerEvents As Long
        ''' <summary>Consumer state refreshes, each of which lays the consumer out again.</summary>
        Friend ReadOnly Property ConsumerLayoutRefreshes As Long
        ''' <summary>Consumer render refreshes.</summary>
        Friend ReadOnly Property ConsumerRenderRefreshes As Long
        ''' <summary>Events of the float runtime and overlay content.</summary>
        Friend ReadOnly Property FloatConsumerEvents As Long
        ''' <summary>Events of file pickers and file explorers.</summary>
        Friend ReadOnly Property FileSystemConsumerEvents As Long
        ''' <summary>Events of motion consumers.</summary>
        Friend ReadOnly Property MotionConsumerEvents As Long
        ''' <summary>Events of the theme system.</summary>
        Friend ReadOnly Property ThemeConsumerEvents As Long
        ''' <summary>Distinct consumer kinds that recorded a layout refresh.</summary>
        Friend ReadOnly Property LayoutRefreshConsumerKinds As Integer
        ''' <summary>Events of data grids and data views.</summary>
        Friend ReadOnly Property DataConsumerEvents As Long
        ''' <summary>Events of top bars.</summary>
        Friend ReadOnly Property TopBarConsumerEvents As Long
        ''' <summary>Events of icon resolvers.</summary>
        Friend ReadOnly Property IconConsumerEvents As Long
        ''' <summary>Events of virtualization consumers.</summary>
        Friend ReadOnly Property VirtualizationConsumerEvents As Long
        ''' <summary>Distinct consumer kinds that recorded a render refresh.</summary>
        Friend ReadOnly Property RenderRefreshConsumerKinds As Integer
        ''' <summary>Virtualization snapshots whose item count differed from the snapshot before.</summary>
        Friend ReadOnly Property VirtualizationItemCountChanges As Integer
        ''' <summary>Consumer kind of the last consumer event; an undefined value reads Generic.</summary>
        Friend ReadOnly Property LastConsumerKind As DRAVOLIOPerformanceConsumerKind
        ''' <summary>Operation name of the last consumer event.</summary>
        Friend ReadOnly Property LastConsumerOperation As String

        ''' <summary>Cache hits plus misses.</summary>
        Friend ReadOnly Property CacheRequests As Long
            Get
                Return CacheHits + CacheMisses
            End Get
        End Property

        ''' <summary>Asynchronous loads that ended: completed, cancelled or failed.</summary>
        Friend ReadOnly Property AsyncLoadFinishes As Long
            Get
                Return AsyncLoadCompletions + AsyncLoadCancellations + AsyncLoadFailures
            End Get
        End Property

    End Class

End Namespace
