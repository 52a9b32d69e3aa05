' Keeps an in-memory window of the most recent fault records, guarded by a lock, and passes each
' published record to subscribers of FaultRecorded. Publish and PublishDiagnosticsFailure both go
' through PublishCore, which appends under _gate and moves overflow into per-severity and
' per-category eviction counters. Subscriber notification then runs outside the lock. A subscriber
' that throws is turned into a diagnostics-failure record, which is stored but not raised again,
' so a failing handler cannot loop back into itself. Snapshot readers copy state under the same
' lock, and the recent-faults snapshot appends one summary record once anything has been evicted.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports Privarex.UI.Timing

Namespace Diagnostics
Friend Module DRAVOLIORuntimeFaultChannel
    Friend Const DiagnosticsLoggingFailureContext As String = "Privarex.UI.Diagnostics.LoggingFailure"
    Friend Const DiagnosticsSubscriberFailureContext As String = "Privarex.UI.Diagnostics.SubscriberFailure"
    Friend Const RecentFaultWindowOverflowContext As String = "Privarex.UI.Diagnostics.RecentFaultWindowOverflow"

    ''' <summary>
    ''' Cap on retained records: the 257th publish evicts the oldest record and the evicted totals
    ''' start at 1.
    ''' </summary>
    Private Const MaxRecentFaults As Integer = 256
    ''' <summary>
    ''' Total of every non-null record accepted by PublishCore, including records later evicted from
    ''' the window.
    ''' </summary>
    Private _publishedFaultCount As Long
    Private _evictedRecentFaultCount As Long

    Private ReadOnly _gate As New Object()
    Private ReadOnly _recentFaults As New Queue(Of DRAVOLIORuntimeFaultRecord)()
    ''' <summary>
    ''' Keyed by "context|exception type name", this supplies the occurrence count and the
    ''' first-occurrence flag for diagnostics failures.
    ''' </summary>
    Private ReadOnly _diagnosticsFailureCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private ReadOnly _evictedSeverityCounts As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private ReadOnly _evictedCategoryCounts As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private _lastEvictedContext As String = String.Empty

    Friend Event FaultRecorded As EventHandler(Of DRAVOLIORuntimeFaultEventArgs)

    ''' <summary>
    ''' Entry point for ordinary fault records: it stores them and notifies subscribers, and
    ''' PublishCore ignores null records.
    ''' </summary>
    Friend Sub Publish(ByVal record As DRAVOLIORuntimeFaultRecord)
        PublishCore(record, True)
    End Sub

    Friend Sub PublishDiagnosticsFailure(ByVal ex As Exception, ByVal context As String)
        If ex Is Nothing Then
            Return
        End If

        Dim resolvedContext As String = NormalizeDiagnosticsFailureContext(context)
        Dim occurrenceCount As Integer = IncrementDiagnosticsFailureCount(resolvedContext, ex)
        ' The record is stored with notifySubscribers False, so a failure raised while notifying
        ' subscribers is kept in the window without re-entering RaiseFaultRecorded. The first
        ' record for a given context and exception type has occurrence count 1 and is flagged as
        ' first occurrence, and later ones count upward.
        PublishCore(New DRAVOLIORuntimeFaultRecord(DRAVOLIOTimeProvider.UtcNowOffset(), DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, resolvedContext, "<Privarex.UI.Diagnostics>", 0, ex.GetType().FullName, ex.Message, occurrenceCount, occurrenceCount = 1), False)
    End Sub

    Private Sub PublishCore(ByVal record As DRAVOLIORuntimeFaultRecord, ByVal notifySubscribers As Boolean)
        If record Is Nothing Then
            Return
        End If

        SyncLock _gate
            _publishedFaultCount += 1
            _recentFaults.Enqueue(record)
            ' A loop rather than a single dequeue keeps the count at or below MaxRecentFaults, and
            ' each removed record is tallied before it is dropped.
            While _recentFaults.Count > MaxRecentFaults
                RecordEvictedFaultLocked(_recentFaults.Dequeue())
            End While
        End SyncLock

        ' Subscribers run after the lock is released, so a handler may publish again or read
        ' snapshots without blocking on _gate.
        If notifySubscribers Then
            RaiseFaultRecorded(record)
        End If
    End Sub

    Friend Function GetRecentFaultsSnapshot() As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord)
        SyncLock _gate
            Dim snapshot As New List(Of DRAVOLIORuntimeFaultRecord)(_recentFaults)
            ' After 300 publishes the queue holds the newest 256. The oldest of those is dropped
            ' and the summary record is appended, so the result stays at 256 entries with the
            ' summary last.
            If _evictedRecentFaultCount > 0 Then
                If snapshot.Count >= MaxRecentFaults AndAlso snapshot.Count > 0 Then
                    snapshot.RemoveAt(0)
                End If
                snapshot.Add(BuildRetentionOverflowRecordLocked())
            End If
            Return snapshot
        End SyncLock
    End Function

    Friend Function GetRetentionSnapshot() As DRAVOLIORuntimeFaultRetentionSnapshot
        SyncLock _gate
            ' The counter dictionaries are copied, so the returned snapshot does not change when
            ' later evictions update the live counters.
            Return New DRAVOLIORuntimeFaultRetentionSnapshot(_publishedFaultCount, _recentFaults.Count, _evictedRecentFaultCount, MaxRecentFaults, New Dictionary(Of String, Long)(_evictedSeverityCounts, StringComparer.Ordinal), New Dictionary(Of String, Long)(_evictedCategoryCounts, StringComparer.Ordinal), _lastEvictedContext)
        End SyncLock
    End Function

    Friend Sub ResetForTests()
        SyncLock _gate
            _recentFaults.Clear()
            _diagnosticsFailureCounts.Clear()
            _evictedSeverityCounts.Clear()
            _evictedCategoryCounts.Clear()
            _publishedFaultCount = 0
            _evictedRecentFaultCount = 0
            _lastEvictedContext = String.Empty
        End SyncLock
    End Sub

    Private Sub RecordEvictedFaultLocked(ByVal record As DRAVOLIORuntimeFaultRecord)
        ' The eviction total counts even a null entry, while severity, category and last context
        ' are updated only for real records.
        _evictedRecentFaultCount += 1
        If record Is Nothing Then
            Return
        End If

        IncrementLongCounterLocked(_evictedSeverityCounts, record.Severity.ToString)
        IncrementLongCounterLocked(_evictedCategoryCounts, record.Category.ToString)
        _lastEvictedContext = If(record.Context, String.Empty)
    End Sub

    Private Sub IncrementLongCounterLocked(ByVal target As Dictionary(Of String, Long), ByVal key As String)
        Dim normalizedKey As String = If(key, String.Empty)
        ' Null or empty keys are grouped under "<empty>" so they still appear in the summary.
        If normalizedKey.Length = 0 Then
            normalizedKey = "<empty>"
        End If

        If target.ContainsKey(normalizedKey) Then
            target(normalizedKey) = target(normalizedKey) + 1
        Else
            target(normalizedKey) = 1
        End If
    End Sub

    Private Function BuildRetentionOverflowRecordLocked() As DRAVOLIORuntimeFaultRecord
        ' The evicted count is a Long, so it is clamped to Integer range for the record's
        ' occurrence count, and at least 1 is passed on.
        Dim overflowOccurrenceCount As Integer = CInt(Math.Min(Integer.MaxValue, _evictedRecentFaultCount))
        ' The message is a semicolon-separated key=value list built with invariant culture, so the
        ' numbers read the same under any locale.
        Dim overflowMessage As String = "LostRecentFaultsSummarized=True; " & _
                                               "EvictedRecentFaultCount=" & _evictedRecentFaultCount.ToString(CultureInfo.InvariantCulture) & "; " & _
                                               "PublishedFaultCount=" & _publishedFaultCount.ToString(CultureInfo.InvariantCulture) & "; " & _
                                               "RetainedWindowLimit=" & MaxRecentFaults.ToString(CultureInfo.InvariantCulture) & "; " & _
                                               "EvictedSeverityCounts=" & BuildCounterSummaryLocked(_evictedSeverityCounts) & "; " & _
                                               "EvictedCategoryCounts=" & BuildCounterSummaryLocked(_evictedCategoryCounts) & "; " & _
                                               "LastEvictedContext=" & _lastEvictedContext

        Return New DRAVOLIORuntimeFaultRecord(DRAVOLIOTimeProvider.UtcNowOffset(), DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, RecentFaultWindowOverflowContext, "<Privarex.UI.Diagnostics.Retention>", 0, GetType(InvalidOperationException).FullName, overflowMessage, Math.Max(1, overflowOccurrenceCount), False)
    End Function

    Private Function BuildCounterSummaryLocked(ByVal source As Dictionary(Of String, Long)) As String
        If source Is Nothing OrElse source.Count = 0 Then
            Return "<none>"
        End If

        Dim parts As New List(Of String)()
        For Each pair As KeyValuePair(Of String, Long) In source
            parts.Add(pair.Key & "=" & pair.Value.ToString(CultureInfo.InvariantCulture))
        Next

        ' Sorting the formatted "key=value" strings orders the entries by key, so counts {B:5,
        ' A:2} render as "A=2,B=5" regardless of dictionary enumeration order.
        parts.Sort(StringComparer.Ordinal)
        Return String.Join(",", parts)
    End Function

    Private Function IncrementDiagnosticsFailureCount(ByVal context As String, ByVal ex As Exception) As Integer
        Dim exceptionTypeName As String = If(ex Is Nothing, String.Empty, ex.GetType().FullName)
        Dim key As String = If(context, String.Empty) & "|" & exceptionTypeName

        ' This lock is taken separately from PublishCore's lock, so the count is fixed before the
        ' record is built.
        SyncLock _gate
            If _diagnosticsFailureCounts.ContainsKey(key) Then
                _diagnosticsFailureCounts(key) = _diagnosticsFailureCounts(key) + 1
            Else
                _diagnosticsFailureCounts(key) = 1
            End If

            Return _diagnosticsFailureCounts(key)
        End SyncLock
    End Function

    Private Function NormalizeDiagnosticsFailureContext(ByVal context As String) As String
        ' A blank or null context falls back to the logging-failure context. Other contexts are
        ' trimmed and cut to 160 characters, so a 200-character context keeps its first 160.
        If String.IsNullOrWhiteSpace(context) Then
            Return DiagnosticsLoggingFailureContext
        End If

        Dim normalizedContext As String = context.Trim()
        If normalizedContext.Length > 160 Then
            Return normalizedContext.Substring(0, 160)
        End If

        Return normalizedContext
    End Function

    Private Sub RaiseFaultRecorded(ByVal record As DRAVOLIORuntimeFaultRecord)
        ' Copying the backing delegate once gives a stable handler list even if subscriptions
        ' change during notification.
        Dim handlers As EventHandler(Of DRAVOLIORuntimeFaultEventArgs) = FaultRecordedEvent
        If handlers Is Nothing Then
            Return
        End If

        Dim args As New DRAVOLIORuntimeFaultEventArgs(record)
        ' Each handler is invoked on its own, so one throwing subscriber does not stop the rest.
        ' The sender passed is Nothing.
        For Each subscriber As [Delegate] In handlers.GetInvocationList()
            Try
                DirectCast(subscriber, EventHandler(Of DRAVOLIORuntimeFaultEventArgs))(Nothing, args)
            Catch ex As Exception
                PublishDiagnosticsFailure(ex, DiagnosticsSubscriberFailureContext)
                ' The failure is also written to Trace, since the stored record is not raised to
                ' subscribers.
                Trace.WriteLine("[Privarex UI diagnostics channel subscriber failed] " & _
                                ex.GetType().FullName & ": " & ex.Message)
            End Try
        Next
    End Sub
End Module
End Namespace
