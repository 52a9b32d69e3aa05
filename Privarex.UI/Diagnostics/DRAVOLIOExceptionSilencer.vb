' Records exceptions that UI code chose to swallow, and may rethrow them instead when a strict
' mode is switched on. Each call to Swallow, usually through one of the category wrappers, builds
' a counter key from the caller's context, file, line, severity, category and exception type. It
' counts that key under a shared lock and publishes a fault record for every call. Only the first
' occurrence of a retained key, and a few later milestones, are written to trace output and, when
' disk logging is on, appended to a size-capped log file under local application data. That file
' rotates into up to three numbered archives. The counters are capped at a fixed number of keys,
' and any overflow is folded into one reserved bucket.
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Diagnostics

    ''' <summary>
    ''' Central diagnostics helper for intentionally swallowed UI-layer exceptions.
    ''' It preserves the original "do not crash the UI" behavior while leaving a
    ''' release-safe breadcrumb in trace output, an on-disk log under
    ''' %LocalAppData%\DRAVOLIO\Diagnostics\DRAVOLIORuntimeDiagnostics.log (with one-shot
    ''' rotation into DRAVOLIORuntimeDiagnostics.log.1 / .2 / .3 once
    ''' <see cref="DiagnosticsDiskLoggingEnabled"/> is flipped on and the file
    ''' crosses ~1 MB before the next append), and aggregate counters for
    ''' self-heal loops.
    ''' </summary>
    Friend Module DRAVOLIOExceptionSilencer
        ''' <summary>
        ''' Guards the strictness switches, the counter dictionary, the seen set and the overflow
        ''' count, so that a count and its first-seen decision are always made together.
        ''' </summary>
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Separate from _gate, so that disk I/O and rotation never hold the counter lock and
        ''' concurrent appends never interleave a size check with another thread's write.
        ''' </summary>
        Private ReadOnly _logFileGate As New Object()
        ''' <summary>
        ''' Retained counter keys that have already produced their one full trace line; it is
        ''' cleared only by ResetCountersForProof.
        ''' </summary>
        Private ReadOnly _seen As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Call count per retained counter key, saturating at Integer.MaxValue; its key count never
        ''' exceeds MaxSilencerCounterKeys, overflow bucket included.
        ''' </summary>
        Private ReadOnly _counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private Const ReleaseDiagnosticLogFileName As String = "DRAVOLIORuntimeDiagnostics.log"
        ''' <summary>
        ''' 1,048,576 bytes; a write that would push the active log past this rotates the file
        ''' first.
        ''' </summary>
        Private Const MaxReleaseDiagnosticLogBytes As Long = 1024 * 1024
        Private Const MaxReleaseDiagnosticArchiveCount As Integer = 3
        ''' <summary>
        ''' Cap on distinct keys in _counts, including the overflow bucket, so that callers who pass
        ''' unique context strings cannot grow memory without bound.
        ''' </summary>
        Private Const MaxSilencerCounterKeys As Integer = 512
        ''' <summary>
        ''' Bucket that absorbs every new key once the cap is reached; it is also an ordinary entry
        ''' in _counts and _seen.
        ''' </summary>
        Friend Const CounterOverflowKeyForProof As String = "Privarex.UI.Diagnostics.ExceptionSilencerCounterOverflow"
        ''' <summary>
        ''' Counts calls redirected to the overflow bucket, not distinct keys; ten calls with the
        ''' same unretained key add ten.
        ''' </summary>
        Private _counterOverflowCount As Long
        ''' <summary>
        ''' Checked on each first or milestone trace, so switching it on takes effect on the next
        ''' logged line without restarting anything.
        ''' </summary>
        Friend Property DiagnosticsDiskLoggingEnabled As Boolean = False
        ''' <summary>
        ''' Optional strict-mode switch for integration tests and internal runtime
        ''' validation. When enabled, the silencer rethrows so tests can prove a
        ''' boundary intentionally swallows an exception instead of just not
        ''' crashing by accident.
        ''' </summary>
        Friend Property ThrowOnSwallowedException As Boolean = False
        ''' <summary>
        ''' Narrower strict switch for integration tests and internal runtime
        ''' validation near lifecycle-sensitive UI boundaries.
        ''' </summary>
        Friend Property ThrowOnLifecycleBreakingException As Boolean = False
        ''' <summary>
        ''' Optional lightweight counter trace for repeated swallowed exceptions.
        ''' Unique exceptions still get one boundary trace; repeated exceptions can
        ''' be summarized without adopting a full logging platform.
        ''' </summary>
        Friend Property TraceRepeatedBoundaryExceptions As Boolean = False

        ''' <summary>
        ''' Applies all runtime strictness switches as one coherent profile so tests
        ''' and startup wiring do not need to mutate three independent properties.
        ''' Repeated boundary tracing is atomic but does not imply disk logging.
        ''' </summary>
        Friend Sub ConfigureStrictness(throwOnAnySwallowedException As Boolean,
                                       throwOnLifecycleBreakingException As Boolean,
                                       traceRepeatedBoundaryExceptions As Boolean)
            ' Takes the same lock as CaptureStrictnessSnapshot, so that a snapshot never sees a
            ' half-applied profile; disk logging is deliberately left unchanged here.
            SyncLock _gate
                ThrowOnSwallowedException = throwOnAnySwallowedException
                ' Qualified with the module name because the parameter has the same name as the
                ' property, and Visual Basic names are case-insensitive, so an unqualified name
                ' would assign the parameter to itself.
                DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException = throwOnLifecycleBreakingException
                DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions = traceRepeatedBoundaryExceptions
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns all four switches, disk logging included, read under one lock so that
        ''' ApplyStrictnessSnapshot can restore exactly this state later.
        ''' </summary>
        Friend Function CaptureStrictnessSnapshot() As DRAVOLIORuntimeFaultStrictnessSnapshot
            SyncLock _gate
                Return New DRAVOLIORuntimeFaultStrictnessSnapshot(
                    ThrowOnSwallowedException,
                    ThrowOnLifecycleBreakingException,
                    TraceRepeatedBoundaryExceptions,
                    DiagnosticsDiskLoggingEnabled)
            End SyncLock
        End Function

        Friend Sub ApplyStrictnessSnapshot(snapshot As DRAVOLIORuntimeFaultStrictnessSnapshot)
            ' A null snapshot is a no-op, so restoring code can pass whatever it captured without
            ' checking it first.
            If snapshot Is Nothing Then
                Return
            End If

            SyncLock _gate
                ThrowOnSwallowedException = snapshot.ThrowOnAnySwallowedException
                ThrowOnLifecycleBreakingException = snapshot.ThrowOnLifecycleBreakingException
                TraceRepeatedBoundaryExceptions = snapshot.TraceRepeatedBoundaryExceptions
                DiagnosticsDiskLoggingEnabled = snapshot.DiagnosticsDiskLoggingEnabled
            End SyncLock
        End Sub

        ''' <summary>
        ''' Logs an intentionally swallowed exception at the given severity along
        ''' with a taxonomy category. The first occurrence per call site is logged
        ''' in full; subsequent occurrences only contribute to the counter
        ''' dictionary (retrievable via GetCountersSnapshot).
        ''' </summary>
        Friend Sub Swallow(ex As Exception,
                           Optional context As String = Nothing,
                           Optional severity As DRAVOLIOExceptionSeverity = DRAVOLIOExceptionSeverity.Recoverable,
                           Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.Recoverable,
                           <CallerMemberName> Optional memberName As String = Nothing,
                           <CallerFilePath> Optional sourceFile As String = Nothing,
                           <CallerLineNumber> Optional sourceLine As Integer = 0)
            ' A null exception is ignored entirely: it is not counted, published or traced.
            If ex Is Nothing Then Return
            ' Strict checks run before any counting, so an exception that is rethrown here never
            ' appears in the counters or the fault channel. The narrower switch fires only for
            ' CriticalStateTransition, which the lifecycle-breaking and critical-state wrappers
            ' pass.
            If ThrowOnSwallowedException OrElse (ThrowOnLifecycleBreakingException AndAlso severity = DRAVOLIOExceptionSeverity.CriticalStateTransition) Then
                Throw New InvalidOperationException("DRAVOLIOExceptionSilencer was asked to swallow an exception while strict exception diagnostics are enabled.", ex)
            End If

            ' A context that is empty or whitespace falls back to the caller member name, and then
            ' to "<unknown>" when no member name was supplied.
            Dim key As String
            If Not String.IsNullOrWhiteSpace(context) Then
                key = context
            Else
                key = If(memberName, "<unknown>")
            End If
            ' Separates each dimension with a pipe, for example
            ' "Load|Form1.vb|42|BoundaryFailure|InputBoundary|System.IO.IOException". The same
            ' context thrown from two different lines therefore counts as two keys.
            Dim counterKey As String =
                key & "|" &
                If(sourceFile, String.Empty) & "|" &
                sourceLine.ToString(CultureInfo.InvariantCulture) & "|" &
                severity.ToString() & "|" &
                category.ToString() & "|" &
                ex.GetType().FullName
            Dim count As Integer = 0
            Dim isFirst As Boolean = False
            ' Resolving, incrementing and marking seen all happen in one lock, so that two threads
            ' hitting the same new key cannot both treat it as first.
            SyncLock _gate
                ' The key may be swapped for the overflow bucket here, and then the count and the
                ' first-seen flag both apply to that bucket rather than to the original key.
                Dim retainedCounterKey = ResolveRetainedCounterKeyLocked(counterKey)
                count = IncrementRetainedCounterLocked(retainedCounterKey)
                ' After overflow, only the first redirected key is traced in full; later new keys
                ' share the bucket and are handled as repeats.
                If Not _seen.Contains(retainedCounterKey) Then
                    _seen.Add(retainedCounterKey)
                    isFirst = True
                End If
            End SyncLock

            ' Published outside the lock on every call, repeats included, carrying the running
            ' count and the first-seen flag so that subscribers can apply their own throttling.
            DRAVOLIORuntimeFaultChannel.Publish(New DRAVOLIORuntimeFaultRecord(
                Timing.DRAVOLIOTimeProvider.UtcNowOffset(),
                severity,
                category,
                key,
                If(sourceFile, "<unknown>"),
                sourceLine,
                ex.GetType().FullName,
                ex.Message,
                count,
                isFirst))

            ' The trace line uses the caller-facing key, not the counter key; file, line and type
            ' are appended separately.
            If isFirst Then
                Dim message = "[Privarex UI swallowed " & severity.ToString() & "/" & category.ToString() & "] " & key & " @ " & (If(sourceFile, "<unknown>")) & ":" & sourceLine.ToString(CultureInfo.InvariantCulture) & " -> " & (ex.GetType().FullName) & ": " & (ex.Message)
                Trace.WriteLine(message)
                ' A failure to write the file is handled inside AppendReleaseDiagnostic, so it
                ' never escapes Swallow.
                If DiagnosticsDiskLoggingEnabled Then
                    AppendReleaseDiagnostic(message)
                End If
            ElseIf TraceRepeatedBoundaryExceptions AndAlso (count = 5 OrElse count = 25 OrElse count Mod 100 = 0) Then
                ' Milestones fire at counts 5, 25 and every multiple of 100, for example 100, 200
                ' and 300, so a tight failure loop yields a handful of lines rather than
                ' thousands. Once the counter saturates, no further milestone is reached.
                Dim message = "[Privarex UI repeated swallowed " & severity.ToString() & "/" & category.ToString() & "] " & key &
                    " repeated " & count.ToString(CultureInfo.InvariantCulture) & " times -> " & ex.GetType().FullName
                Trace.WriteLine(message)
                If DiagnosticsDiskLoggingEnabled Then
                    AppendReleaseDiagnostic(message)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Defaults to the DiagnosticOnly category, but unlike SwallowDiagnosticOnly it marks the
        ''' call as a BoundaryFailure.
        ''' </summary>
        Friend Sub SwallowBoundary(ex As Exception,
                                   Optional context As String = Nothing,
                                   Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                   <CallerMemberName> Optional memberName As String = Nothing,
                                   <CallerFilePath> Optional sourceFile As String = Nothing,
                                   <CallerLineNumber> Optional sourceLine As Integer = 0)
            ' The caller attributes are forwarded explicitly; if they were left to default, every
            ' record would name this wrapper instead of the real call site.
            Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, category, memberName, sourceFile, sourceLine)
        End Sub

        ''' <summary>
        ''' Uses CriticalStateTransition severity, so ThrowOnLifecycleBreakingException alone is
        ''' enough to make this throw.
        ''' </summary>
        Friend Sub SwallowCriticalStateTransition(ex As Exception,
                                                  Optional context As String = Nothing,
                                                  Optional category As DRAVOLIOExceptionHandlingCategory = DRAVOLIOExceptionHandlingCategory.LifecycleBreaking,
                                                  <CallerMemberName> Optional memberName As String = Nothing,
                                                  <CallerFilePath> Optional sourceFile As String = Nothing,
                                                  <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.CriticalStateTransition, category, memberName, sourceFile, sourceLine)
        End Sub

        ''' <summary>
        ''' Each fixed-category wrapper pins one severity and category pair; for example,
        ''' SwallowInputBoundary gives BoundaryFailure with InputBoundary, and
        ''' SwallowClipboardBoundary gives Recoverable with ClipboardBoundary.
        ''' </summary>
        Friend Sub SwallowRecoverable(ex As Exception,
                                      Optional context As String = Nothing,
                                      <CallerMemberName> Optional memberName As String = Nothing,
                                      <CallerFilePath> Optional sourceFile As String = Nothing,
                                      <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.Recoverable, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowDiagnosticOnly(ex As Exception,
                                         Optional context As String = Nothing,
                                         <CallerMemberName> Optional memberName As String = Nothing,
                                         <CallerFilePath> Optional sourceFile As String = Nothing,
                                         <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowRenderFallback(ex As Exception,
                                         Optional context As String = Nothing,
                                         <CallerMemberName> Optional memberName As String = Nothing,
                                         <CallerFilePath> Optional sourceFile As String = Nothing,
                                         <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.RenderFallback, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowInputBoundary(ex As Exception,
                                        Optional context As String = Nothing,
                                        <CallerMemberName> Optional memberName As String = Nothing,
                                        <CallerFilePath> Optional sourceFile As String = Nothing,
                                        <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.InputBoundary, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowDisposeCleanup(ex As Exception,
                                         Optional context As String = Nothing,
                                         <CallerMemberName> Optional memberName As String = Nothing,
                                         <CallerFilePath> Optional sourceFile As String = Nothing,
                                         <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.DisposeCleanup, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowLifecycleBreaking(ex As Exception,
                                            Optional context As String = Nothing,
                                            <CallerMemberName> Optional memberName As String = Nothing,
                                            <CallerFilePath> Optional sourceFile As String = Nothing,
                                            <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.CriticalStateTransition, DRAVOLIOExceptionHandlingCategory.LifecycleBreaking, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowNativeInterop(ex As Exception,
                                        Optional context As String = Nothing,
                                        <CallerMemberName> Optional memberName As String = Nothing,
                                        <CallerFilePath> Optional sourceFile As String = Nothing,
                                        <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.NativeInterop, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowFileSystemBoundary(ex As Exception,
                                             Optional context As String = Nothing,
                                             <CallerMemberName> Optional memberName As String = Nothing,
                                             <CallerFilePath> Optional sourceFile As String = Nothing,
                                             <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.FileSystemBoundary, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowClipboardBoundary(ex As Exception,
                                            Optional context As String = Nothing,
                                            <CallerMemberName> Optional memberName As String = Nothing,
                                            <CallerFilePath> Optional sourceFile As String = Nothing,
                                            <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.ClipboardBoundary, memberName, sourceFile, sourceLine)
        End Sub

        Friend Sub SwallowTextShapingFallback(ex As Exception,
                                              Optional context As String = Nothing,
                                              <CallerMemberName> Optional memberName As String = Nothing,
                                              <CallerFilePath> Optional sourceFile As String = Nothing,
                                              <CallerLineNumber> Optional sourceLine As Integer = 0)
            Swallow(ex, context, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.TextShapingFallback, memberName, sourceFile, sourceLine)
        End Sub

        ''' <summary>
        ''' Returns a snapshot of the aggregate swallow counters keyed by the
        ''' resolved context/source/severity/category/exception type string. Used
        ''' by self-heal loops that want to escalate after repeated failures
        ''' without crossing the UI/core layer boundary.
        ''' </summary>
        Friend Function GetCountersSnapshot() As Dictionary(Of String, Integer)
            ' Returns an independent copy with the same ordinal comparer, so callers can enumerate
            ' it or hold onto it without taking the lock or seeing later increments.
            SyncLock _gate
                Return New Dictionary(Of String, Integer)(_counts, StringComparer.Ordinal)
            End SyncLock
        End Function

        ''' <summary>
        ''' Reports the constant cap; since one slot is kept for the overflow bucket, at most 511
        ''' ordinary keys are retained.
        ''' </summary>
        Friend Function GetCounterRetentionLimitForProof() As Integer
            Return MaxSilencerCounterKeys
        End Function

        Friend Function GetCounterOverflowCountForProof() As Long
            SyncLock _gate
                Return _counterOverflowCount
            End SyncLock
        End Function

        ''' <summary>
        ''' Clears the seen set together with the counts; otherwise a key that had been traced
        ''' before would never get its first full trace again after a reset.
        ''' </summary>
        Friend Sub ResetCountersForProof()
            SyncLock _gate
                _seen.Clear()
                _counts.Clear()
                _counterOverflowCount = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Must be called with _gate held. A null or empty key is stored as "&lt;empty&gt;",
        ''' matching ResolveRetainedCounterKeyLocked, so both methods agree on the key they touch.
        ''' </summary>
        Private Function IncrementRetainedCounterLocked(retainedKey As String) As Integer
            Dim key As String = If(retainedKey, String.Empty)
            If key.Length = 0 Then
                key = "<empty>"
            End If

            If _counts.ContainsKey(key) Then
                ' Saturates instead of overflowing, so a key that fails forever stays at
                ' Integer.MaxValue rather than throwing.
                If _counts(key) < Integer.MaxValue Then
                    _counts(key) += 1
                End If
            Else
                _counts(key) = 1
            End If

            Return _counts(key)
        End Function

        ''' <summary>
        ''' Must be called with _gate held and before IncrementRetainedCounterLocked, because the
        ''' cap check depends on whether the key is already in _counts.
        ''' </summary>
        Private Function ResolveRetainedCounterKeyLocked(key As String) As String
            Dim requestedKey As String = If(key, String.Empty)
            If requestedKey.Length = 0 Then
                requestedKey = "<empty>"
            End If

            ' Keys that are already retained keep their own counter even after the cap is reached;
            ' only new keys are redirected.
            If _counts.ContainsKey(requestedKey) Then
                Return requestedKey
            End If

            ' Keep one slot for the explicit overflow bucket so the retained
            ' dimensionality cannot creep past the cap by one.
            If _counts.Count >= MaxSilencerCounterKeys - 1 Then
                ' For example, with 511 keys retained, a new key is redirected here and the
                ' increment then adds the bucket as entry 512, so the total stays at the cap.
                _counterOverflowCount += 1
                Return CounterOverflowKeyForProof
            End If

            Return requestedKey
        End Function

        Private Sub AppendReleaseDiagnostic(line As String)
            Try
                ' The directory is created on every append, which also recreates it if it was
                ' deleted while the program was running.
                Dim logDirectory = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DRAVOLIO", "Diagnostics")
                System.IO.Directory.CreateDirectory(logDirectory)
                Dim logFilePath = System.IO.Path.Combine(logDirectory, ReleaseDiagnosticLogFileName)
                ' Uses the local time with offset in round-trip format. The published fault record
                ' uses DRAVOLIOTimeProvider's UTC time instead.
                Dim logLine As String = DateTimeOffset.Now.ToString("o", CultureInfo.InvariantCulture) & " " & line & Environment.NewLine
                ' The bytes are counted with this same encoding without a byte order mark, so the
                ' size passed to rotation matches what AppendAllText actually writes.
                Dim utf8NoBom As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)
                ' Rotation and append share one lock, so another thread in this process cannot
                ' append between the size check and the write.
                SyncLock _logFileGate
                    RotateReleaseDiagnosticLogIfNeeded(logFilePath, utf8NoBom.GetByteCount(logLine))
                    System.IO.File.AppendAllText(logFilePath, logLine, utf8NoBom)
                End SyncLock
            Catch logEx As Exception
                ' Any error from path lookup, rotation or writing ends here and is reported
                ' instead of rethrown, keeping logging failures from crashing the UI.
                RecordReleaseDiagnosticWriteFailure(logEx)
            End Try
        End Sub

        ''' <summary>
        ''' Reports the name, byte cap, archive count and archive naming pattern that the rotation
        ''' code uses.
        ''' </summary>
        Friend Function GetReleaseDiagnosticLoggingPolicySnapshotForProof() As DRAVOLIOReleaseDiagnosticsLoggingPolicySnapshot
            Return New DRAVOLIOReleaseDiagnosticsLoggingPolicySnapshot(
                ReleaseDiagnosticLogFileName,
                MaxReleaseDiagnosticLogBytes,
                MaxReleaseDiagnosticArchiveCount,
                "DRAVOLIORuntimeDiagnostics.log.{n}")
        End Function

        ''' <summary>
        ''' Runs the same rotation logic against any path, with no lock, so retention can be
        ''' exercised on a scratch file.
        ''' </summary>
        Friend Sub ApplyReleaseDiagnosticRetentionForProof(logFilePath As String, upcomingLineBytes As Long)
            RotateReleaseDiagnosticLogIfNeeded(logFilePath, upcomingLineBytes)
        End Sub

        ''' <summary>
        ''' Rotates before the append: the active file is moved aside whenever the current size plus
        ''' the incoming line would exceed the cap.
        ''' </summary>
        Private Sub RotateReleaseDiagnosticLogIfNeeded(logFilePath As String, upcomingLineBytes As Long)
            If String.IsNullOrWhiteSpace(logFilePath) Then
                Return
            End If

            ' A negative line size is treated as zero.
            Dim pendingBytes As Long = Math.Max(0L, upcomingLineBytes)
            Dim currentBytes As Long = 0L
            If System.IO.File.Exists(logFilePath) Then
                currentBytes = New System.IO.FileInfo(logFilePath).Length
            End If

            ' A missing or empty file with a line that fits needs no rotation. An empty file with
            ' a single line larger than the cap still falls through and shifts the archives.
            If currentBytes <= 0L AndAlso pendingBytes <= MaxReleaseDiagnosticLogBytes Then
                Return
            End If

            ' For example, 1,048,000 bytes on disk plus a 700-byte line gives 1,048,700, which is
            ' over 1,048,576, so the file is rotated; with a 500-byte line it would stay.
            If currentBytes + pendingBytes <= MaxReleaseDiagnosticLogBytes Then
                Return
            End If

            RotateReleaseDiagnosticArchives(logFilePath)
        End Sub

        Private Sub RotateReleaseDiagnosticArchives(logFilePath As String)
            ' The oldest archive, .3, is deleted first so that the next shift has a free slot.
            Dim exceededArchive As String = BuildReleaseDiagnosticArchivePath(logFilePath, MaxReleaseDiagnosticArchiveCount)
            If System.IO.File.Exists(exceededArchive) Then
                System.IO.File.Delete(exceededArchive)
            End If

            ' Works from the highest index down, .2 to .3 and then .1 to .2, so that no move lands
            ' on an archive that has not yet been shifted.
            For archiveIndex As Integer = MaxReleaseDiagnosticArchiveCount - 1 To 1 Step -1
                Dim currentArchivePath As String = BuildReleaseDiagnosticArchivePath(logFilePath, archiveIndex)
                If Not System.IO.File.Exists(currentArchivePath) Then
                    Continue For
                End If

                Dim shiftedArchivePath As String = BuildReleaseDiagnosticArchivePath(logFilePath, archiveIndex + 1)
                If System.IO.File.Exists(shiftedArchivePath) Then
                    System.IO.File.Delete(shiftedArchivePath)
                End If
                ' File.Move throws if the target exists, which is why the target is deleted just
                ' before.
                System.IO.File.Move(currentArchivePath, shiftedArchivePath)
            Next

            ' Only the active file becomes .1; the next append then creates a fresh, empty active
            ' file.
            If System.IO.File.Exists(logFilePath) Then
                Dim firstArchivePath As String = BuildReleaseDiagnosticArchivePath(logFilePath, 1)
                If System.IO.File.Exists(firstArchivePath) Then
                    System.IO.File.Delete(firstArchivePath)
                End If
                System.IO.File.Move(logFilePath, firstArchivePath)
            End If
        End Sub

        Private Function BuildReleaseDiagnosticArchivePath(logFilePath As String, archiveIndex As Integer) As String
            ' Indices below 1 are clamped, so index 0 builds the same ".1" path as index 1.
            Return logFilePath & "." & Math.Max(1, archiveIndex).ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Sub RecordReleaseDiagnosticWriteFailureForProof(ex As Exception)
            RecordReleaseDiagnosticWriteFailure(ex)
        End Sub

        ''' <summary>
        ''' A null exception is ignored. This path only publishes and traces; it never touches the
        ''' file again, so a broken log cannot recurse.
        ''' </summary>
        Private Sub RecordReleaseDiagnosticWriteFailure(logEx As Exception)
            If logEx Is Nothing Then
                Return
            End If

            ' Published under a fixed context string, so these failures are reported apart from
            ' the exceptions the module swallows for its callers.
            DRAVOLIORuntimeFaultChannel.PublishDiagnosticsFailure(logEx, "Privarex.UI.Diagnostics.LoggingFailure.ReleaseDiagnosticWrite")
            Trace.WriteLine("[Privarex UI diagnostics write failed] " & logEx.GetType().FullName & ": " & logEx.Message)
        End Sub
    End Module

End Namespace
