Imports System.Diagnostics
Imports Privarex.UI.Performance

Namespace Diagnostics

    ''' <summary>
    ''' Hands the host's frames, render stages, input route times, invalidation requests and
    ''' top-bar cache use on to the performance system; the other calls record nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFrameDiagnostics

        ''' <summary>
        ''' The class is only a set of shared entry points and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Timestamp() As Long
            ' Raw Stopwatch ticks, not milliseconds; the value only has meaning as a start token
            ' handed back to EndFrame, RecordRenderStage or RecordInputRoute.
            Return Stopwatch.GetTimestamp()
        End Function

        Private Shared Function ElapsedMs(startTimestamp As Long) As Double
            ' A zero or negative token means no start was taken, so the duration reads 0 instead
            ' of the whole running time of the timer.
            If startTimestamp <= 0L Then Return 0.0R
            ' Ticks are scaled by the timer frequency: at 10,000,000 ticks per second, a
            ' difference of 25,000 ticks gives 2.5 ms. The floor at zero keeps a token from the
            ' future from giving a negative time.
            Return Math.Max(0.0R, (Stopwatch.GetTimestamp() - startTimestamp) * 1000.0R / Stopwatch.Frequency)
        End Function

        ''' <summary>
        ''' Returns the token that EndFrame needs to measure the frame.
        ''' </summary>
        Friend Shared Function BeginFrame(widthPx As Integer, heightPx As Integer) As Long
            ' The start is reported before the token is taken, so the measured time covers only
            ' the work after this call.
            DRAVOLIOPerformanceSystem.RecordFrameStarted(widthPx, heightPx)
            Return Timestamp()
        End Function

        Friend Shared Sub EndFrame(frameToken As Long, widthPx As Integer, heightPx As Integer)
            ' No state is kept between BeginFrame and EndFrame; the caller holds the token and
            ' passes the size again.
            DRAVOLIOPerformanceSystem.RecordFrameCompleted(widthPx, heightPx, ElapsedMs(frameToken))
        End Sub

        Friend Shared Sub RecordRenderStage(stageName As String, startTimestamp As Long)
            ' A Nothing stage name is sent as empty text.
            DRAVOLIOPerformanceSystem.RecordRenderStage(If(stageName, String.Empty), ElapsedMs(startTimestamp))
        End Sub

        Friend Shared Sub RecordInvalidateRequest(isImmediateInteraction As Boolean)
            DRAVOLIOPerformanceSystem.RecordInvalidateRequest()
        End Sub

        Friend Shared Sub RecordCoalescedInvalidateRequest()
        End Sub

        Friend Shared Sub RecordSurfaceInvalidate()
        End Sub

        Friend Shared Sub RecordSchedulerCoalescedDuringPaint()
        End Sub

        Friend Shared Sub RecordSchedulerCoalescedSurfacePending()
        End Sub

        Friend Shared Sub RecordSchedulerDispatcherPost()
        End Sub

        Friend Shared Sub RecordSchedulerPaintCompleted()
        End Sub

        Friend Shared Sub RecordInputRoute(participantName As String, dispatchTimestamp As Long, handled As Boolean, requiresInvalidate As Boolean)
            ' Input routing is timed from the dispatch timestamp and recorded as a render stage
            ' named "Input." followed by the participant name.
            RecordRenderStage("Input." & participantName, dispatchTimestamp)
        End Sub

        Friend Shared Sub RecordNativeControlSyncExecuted()
        End Sub

        Friend Shared Sub RecordNativeControlSyncSkipped()
        End Sub

        Friend Shared Sub RecordTopBarStaticCacheHit()
            ' Each hit and miss is counted under the TopBarStatic cache kind.
            DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.TopBarStatic)
        End Sub

        Friend Shared Sub RecordTopBarStaticCacheMiss()
            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.TopBarStatic)
        End Sub

    End Class

End Namespace
