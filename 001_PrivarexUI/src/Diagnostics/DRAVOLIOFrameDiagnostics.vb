Imports System.Diagnostics
Imports System.Threading
Imports Privarex.UI.Performance

Namespace Diagnostics

    ''' <summary>
    ''' Per-process counters of the host's frame pipeline: frames and their render stages (handed
    ''' on to the performance system), invalidation requests and how the scheduler coalesced them,
    ''' input routes and native-control syncs; top-bar cache use goes to the performance system. Every
    ''' member is thread-safe.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFrameDiagnostics

        Private Shared _invalidateRequests As Long
        Private Shared _immediateInvalidateRequests As Long
        Private Shared _coalescedInvalidateRequests As Long
        Private Shared _surfaceInvalidates As Long
        Private Shared _schedulerCoalescedDuringPaint As Long
        Private Shared _schedulerCoalescedSurfacePending As Long
        Private Shared _schedulerDispatcherPosts As Long
        Private Shared _schedulerPaintsCompleted As Long
        Private Shared _inputRoutes As Long
        Private Shared _inputRoutesHandled As Long
        Private Shared _nativeControlSyncsExecuted As Long
        Private Shared _nativeControlSyncsSkipped As Long

        Private Sub New()
        End Sub

        Friend Shared Function Timestamp() As Long
            Return Stopwatch.GetTimestamp()
        End Function

        Private Shared Function ElapsedMs(startTimestamp As Long) As Double
            If startTimestamp <= 0L Then Return 0.0R
            Return Math.Max(0.0R, (Stopwatch.GetTimestamp() - startTimestamp) * 1000.0R / Stopwatch.Frequency)
        End Function

        ''' <summary>
        ''' Returns the token that EndFrame needs to measure the frame.
        ''' </summary>
        Friend Shared Function BeginFrame(widthPx As Integer, heightPx As Integer) As Long
            DRAVOLIOPerformanceSystem.RecordFrameStarted(widthPx, heightPx)
            Return Timestamp()
        End Function

        Friend Shared Sub EndFrame(frameToken As Long, widthPx As Integer, heightPx As Integer)
            DRAVOLIOPerformanceSystem.RecordFrameCompleted(widthPx, heightPx, ElapsedMs(frameToken))
        End Sub

        Friend Shared Sub RecordRenderStage(stageName As String, startTimestamp As Long)
            DRAVOLIOPerformanceSystem.RecordRenderStage(If(stageName, String.Empty), ElapsedMs(startTimestamp))
        End Sub

        Friend Shared Sub RecordInvalidateRequest(isImmediateInteraction As Boolean)
            Interlocked.Increment(_invalidateRequests)
            If isImmediateInteraction Then Interlocked.Increment(_immediateInvalidateRequests)
        End Sub

        Friend Shared Sub RecordCoalescedInvalidateRequest()
            Interlocked.Increment(_coalescedInvalidateRequests)
        End Sub

        Friend Shared Sub RecordSurfaceInvalidate()
            Interlocked.Increment(_surfaceInvalidates)
        End Sub

        Friend Shared Sub RecordSchedulerCoalescedDuringPaint()
            Interlocked.Increment(_schedulerCoalescedDuringPaint)
        End Sub

        Friend Shared Sub RecordSchedulerCoalescedSurfacePending()
            Interlocked.Increment(_schedulerCoalescedSurfacePending)
        End Sub

        Friend Shared Sub RecordSchedulerDispatcherPost()
            Interlocked.Increment(_schedulerDispatcherPosts)
        End Sub

        Friend Shared Sub RecordSchedulerPaintCompleted()
            Interlocked.Increment(_schedulerPaintsCompleted)
        End Sub

        Friend Shared Sub RecordInputRoute(participantName As String, dispatchTimestamp As Long, handled As Boolean, requiresInvalidate As Boolean)
            Interlocked.Increment(_inputRoutes)
            If handled Then Interlocked.Increment(_inputRoutesHandled)
        End Sub

        Friend Shared Sub RecordNativeControlSyncExecuted()
            Interlocked.Increment(_nativeControlSyncsExecuted)
        End Sub

        Friend Shared Sub RecordNativeControlSyncSkipped()
            Interlocked.Increment(_nativeControlSyncsSkipped)
        End Sub

        Friend Shared Sub RecordTopBarStaticCacheHit()
            DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.TopBarStatic)
        End Sub

        Friend Shared Sub RecordTopBarStaticCacheMiss()
            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.TopBarStatic)
        End Sub

    End Class

End Namespace
