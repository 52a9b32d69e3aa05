Imports System.Collections.Generic
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

Namespace Application

''' <summary>
''' Builds a read-only summary of recent runtime faults and the current strictness settings.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationDiagnostics

    ''' <summary>
    ''' Used when the caller passes no limit. It is below the cap, so the clamp leaves it unchanged
    ''' and a plain GetSnapshot() call returns at most 32 recent summaries.
    ''' </summary>
    Private Const DefaultRecentFaultLimit As Integer = 32
    ''' <summary>
    ''' Upper bound for the recent list. Any larger request is cut to this value, so the summary
    ''' list stays bounded however many faults the channel snapshot holds.
    ''' </summary>
    Private Const MaxRecentFaultLimit As Integer = 256

    ''' <summary>
    ''' Only code in this assembly can create an instance. The class keeps no state of its own, so
    ''' each GetSnapshot call reads the fault channel and the silencer settings afresh.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Builds one snapshot object. It copies the newest faults into summaries, tallies every fault
    ''' by severity and category, then adds the current time and four settings from
    ''' DRAVOLIOExceptionSilencer. Later faults do not change a snapshot already returned, so
    ''' callers must call again for fresh data.
    ''' </summary>
    Public Function GetSnapshot(Optional maxRecentFaults As Integer = DefaultRecentFaultLimit) As DRAVOLIOApplicationDiagnosticsSnapshot
        ' Everything below reads this one snapshot, so the recent list and the counters describe
        ' the same faults.
        Dim runtimeFaults As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
        ' Clamps the request to 0..256. For example, 1000 gives 256, and -5 gives 0 with an empty
        ' recent list.
        Dim limit As Integer = Math.Max(0, Math.Min(MaxRecentFaultLimit, maxRecentFaults))
        ' Takes the last "limit" entries. For example, 40 faults with limit 32 gives a start index
        ' of 8, covering indices 8..39.
        Dim startIndex As Integer = Math.Max(0, runtimeFaults.Count - limit)
        ' Filled oldest to newest in channel order, so the last item is the newest fault in the
        ' slice.
        Dim recentFaults As List(Of DRAVOLIOApplicationDiagnosticsFaultSummary) = New List(Of DRAVOLIOApplicationDiagnosticsFaultSummary)()

        ' When the limit is 0, startIndex equals Count and the body never runs. An empty channel
        ' gives the range 0 To -1, which also runs nothing.
        For index As Integer = startIndex To runtimeFaults.Count - 1
            ' Each record is converted here, so the snapshot holds summaries with string severity
            ' and category rather than the runtime records themselves.
            recentFaults.Add(DRAVOLIOApplicationDiagnosticsFaultSummary.FromRuntimeRecord(runtimeFaults(index)))
        Next

        ' The counters cover every fault in the snapshot, not only the recent slice. Severities or
        ' categories not listed below are not counted, so the sums can be below the total.
        Dim recoverableCount As Integer = 0
        Dim boundaryFailureCount As Integer = 0
        Dim criticalStateTransitionCount As Integer = 0
        Dim diagnosticOnlyCount As Integer = 0
        Dim renderFallbackCount As Integer = 0
        Dim inputBoundaryCount As Integer = 0
        Dim disposeCleanupCount As Integer = 0
        Dim lifecycleBreakingCount As Integer = 0
        Dim nativeInteropCount As Integer = 0
        Dim fileSystemBoundaryCount As Integer = 0
        Dim clipboardBoundaryCount As Integer = 0
        Dim textShapingFallbackCount As Integer = 0

        ' The two Select Case blocks are independent, so one fault can raise one severity counter
        ' and one category counter. For example, a BoundaryFailure fault in the NativeInterop
        ' category adds 1 to both boundaryFailureCount and nativeInteropCount.
        For Each runtimeFault As DRAVOLIORuntimeFaultRecord In runtimeFaults
            Select Case runtimeFault.Severity
                Case DRAVOLIOExceptionSeverity.Recoverable
                    recoverableCount += 1
                Case DRAVOLIOExceptionSeverity.BoundaryFailure
                    boundaryFailureCount += 1
                Case DRAVOLIOExceptionSeverity.CriticalStateTransition
                    criticalStateTransitionCount += 1
            End Select

            Select Case runtimeFault.Category
                Case DRAVOLIOExceptionHandlingCategory.DiagnosticOnly
                    diagnosticOnlyCount += 1
                Case DRAVOLIOExceptionHandlingCategory.RenderFallback
                    renderFallbackCount += 1
                Case DRAVOLIOExceptionHandlingCategory.InputBoundary
                    inputBoundaryCount += 1
                Case DRAVOLIOExceptionHandlingCategory.DisposeCleanup
                    disposeCleanupCount += 1
                Case DRAVOLIOExceptionHandlingCategory.LifecycleBreaking
                    lifecycleBreakingCount += 1
                Case DRAVOLIOExceptionHandlingCategory.NativeInterop
                    nativeInteropCount += 1
                Case DRAVOLIOExceptionHandlingCategory.FileSystemBoundary
                    fileSystemBoundaryCount += 1
                Case DRAVOLIOExceptionHandlingCategory.ClipboardBoundary
                    clipboardBoundaryCount += 1
                Case DRAVOLIOExceptionHandlingCategory.TextShapingFallback
                    textShapingFallbackCount += 1
            End Select
        Next

        ' The timestamp is taken after counting. The four flags are read at this moment, so they
        ' show the current settings, not the ones in force when each fault was recorded.
        Return New DRAVOLIOApplicationDiagnosticsSnapshot(
            DRAVOLIOTimeProvider.UtcNowOffset(),
            runtimeFaults.Count,
            recentFaults.AsReadOnly(),
            recoverableCount,
            boundaryFailureCount,
            criticalStateTransitionCount,
            diagnosticOnlyCount,
            renderFallbackCount,
            inputBoundaryCount,
            disposeCleanupCount,
            lifecycleBreakingCount,
            nativeInteropCount,
            fileSystemBoundaryCount,
            clipboardBoundaryCount,
            textShapingFallbackCount,
            DRAVOLIOExceptionSilencer.DiagnosticsDiskLoggingEnabled,
            DRAVOLIOExceptionSilencer.ThrowOnSwallowedException,
            DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException,
            DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions)
    End Function

End Class


''' <summary>
''' String properties are never Nothing, and OccurrenceCount is at least 1.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationDiagnosticsFaultSummary

    ''' <summary>
    ''' Instances come only from FromRuntimeRecord, so the Nothing-to-empty and minimum-count rules
    ''' are applied in this one place.
    ''' </summary>
    Private Sub New(
            timestampUtc As DateTimeOffset,
            severity As String,
            category As String,
            context As String,
            exceptionTypeName As String,
            message As String,
            occurrenceCount As Integer,
            isFirstOccurrence As Boolean)
        Me.TimestampUtc = timestampUtc
        ' With two arguments, If returns the second only when the first is Nothing, so an empty
        ' but non-Nothing string passes through unchanged.
        Me.Severity = If(severity, String.Empty)
        Me.Category = If(category, String.Empty)
        Me.Context = If(context, String.Empty)
        Me.ExceptionTypeName = If(exceptionTypeName, String.Empty)
        Me.Message = If(message, String.Empty)
        ' A zero or negative count becomes 1.
        Me.OccurrenceCount = Math.Max(1, occurrenceCount)
        ' Copied as given and not normalized. A placeholder summary for a Nothing record carries
        ' False.
        Me.IsFirstOccurrence = isFirstOccurrence
    End Sub

    ''' <summary>
    ''' Copied from the record without conversion. For a Nothing record it is
    ''' DateTimeOffset.MinValue, a value callers can test for.
    ''' </summary>
    Public ReadOnly Property TimestampUtc As DateTimeOffset
    Public ReadOnly Property Severity As String
    Public ReadOnly Property Category As String
    Public ReadOnly Property Context As String
    Public ReadOnly Property ExceptionTypeName As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property OccurrenceCount As Integer
    Public ReadOnly Property IsFirstOccurrence As Boolean

    ''' <summary>
    ''' GetSnapshot calls this for each record in the recent slice. It produces a display-ready
    ''' summary whose fields hold the record's values.
    ''' </summary>
    Friend Shared Function FromRuntimeRecord([record] As DRAVOLIORuntimeFaultRecord) As DRAVOLIOApplicationDiagnosticsFaultSummary
        ' A Nothing record yields a placeholder with DateTimeOffset.MinValue and empty strings
        ' instead of throwing.
        If [record] Is Nothing Then
            Return New DRAVOLIOApplicationDiagnosticsFaultSummary(
                DateTimeOffset.MinValue,
                String.Empty,
                String.Empty,
                String.Empty,
                String.Empty,
                String.Empty,
                1,
                False)
        End If

        ' Severity and Category are turned into text with ToString, while the counters in
        ' GetSnapshot compare the original values. Nothing strings and a count below 1 are fixed
        ' by the constructor, so a count of 0 becomes 1.
        Return New DRAVOLIOApplicationDiagnosticsFaultSummary(
            [record].TimestampUtc,
            [record].Severity.ToString(),
            [record].Category.ToString(),
            [record].Context,
            [record].ExceptionTypeName,
            [record].Message,
            [record].OccurrenceCount,
            [record].IsFirstOccurrence)
    End Function

End Class

End Namespace
