' Runs a fixed series of self-checks on the diagnostics layer and reports whether every one of
' them passes. Passes chains the probes with AndAlso, so the first failure stops the rest.
' RunProbe turns any exception a probe throws into a silenced diagnostic and a False result. The
' probes flood the exception silencer and the fault channel and read back their retention
' snapshots and counters. They also toggle the strictness switches through a scope, rotate a
' seeded log in a temporary folder and check evidence certification labels. The second and third
' probes restore the strictness baseline they captured, in Finally blocks.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Privarex.UI.Diagnostics

Namespace Quality

Friend NotInheritable Class DRAVOLIODiagnosticsQualityResidualReviewGate

    ''' <summary>
    ''' This count must exceed the fault channel's recent window limit, because the probe fails
    ''' unless some recent faults were evicted.
    ''' </summary>
    Private Const FaultStormCount As Integer = 320
    ''' <summary>
    ''' Each iteration uses its own context, so each one can become a separate counter key; 1200
    ''' keys are meant to push the silencer's counter table past its retention limit.
    ''' </summary>
    Private Const SilencerCounterStormCount As Integer = 1200
    ''' <summary>
    ''' The loop index is appended to this prefix, so every stormed fault carries a distinct
    ''' context.
    ''' </summary>
    Private Const FaultStormContextPrefix As String = "DRAVOLIODiagnosticsQualityResidualReviewGate.FaultStorm."
    Private Const SilencerCounterStormContextPrefix As String = "DRAVOLIODiagnosticsQualityResidualReviewGate.SilencerCounterStorm."

    ''' <summary>
    ''' Only shared members exist, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The probes run left to right. For example, if the counter probe returns False, the
    ''' strictness, rotation and label probes never run.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return RunProbe(AddressOf ProbeFaultStormRetentionCounters) AndAlso
               RunProbe(AddressOf ProbeExceptionSilencerCounterRetentionBound) AndAlso
               RunProbe(AddressOf ProbeStrictModeScopeRestoresProcessWideSwitches) AndAlso
               RunProbe(AddressOf ProbeReleaseDiagnosticsDiskLogRotation) AndAlso
               RunProbe(AddressOf ProbeEvidenceCertificationLabels)
    End Function

    ''' <summary>
    ''' A thrown exception goes to the silencer as diagnostic-only instead of propagating, so a
    ''' faulty probe makes the gate fail rather than crash its caller.
    ''' </summary>
    Private Shared Function RunProbe(probe As Func(Of Boolean)) As Boolean
        Try
            Return probe()

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODiagnosticsQualityResidualReviewGate")
            Return False
        End Try
    End Function

    Private Shared Function ProbeFaultStormRetentionCounters() As Boolean
        ' Earlier faults are cleared so that the published and evicted counts reflect only this
        ' storm.
        DRAVOLIORuntimeFaultChannel.ResetForTests()

        Dim i As Integer = 0

        ' The loop runs i = 0 through 319.
        Do While i <= FaultStormCount - 1

            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                New InvalidOperationException("Fault storm retention probe " & i.ToString(CultureInfo.InvariantCulture)),
                FaultStormContextPrefix & i.ToString(CultureInfo.InvariantCulture))

            i = i + 1

        Loop

        Dim snapshot As DRAVOLIORuntimeFaultRetentionSnapshot = DRAVOLIORuntimeFaultChannel.GetRetentionSnapshot()

        If snapshot Is Nothing Then
            Return False
        End If

        ' This is a lower bound, so extra records published during the storm do not fail the
        ' check.
        If snapshot.PublishedFaultCount < FaultStormCount Then
            Return False
        End If

        If snapshot.RetainedFaultCount > snapshot.RecentWindowLimit Then
            Return False
        End If

        If snapshot.EvictedRecentFaultCount <= 0 Then
            Return False
        End If

        If Not snapshot.HasRetentionOverflow OrElse Not snapshot.LostRecentFaultsSummarized Then
            Return False
        End If

        ' Eviction tallies are keyed by category name. DiagnosticOnly must appear because every
        ' stormed fault went through SwallowDiagnosticOnly.
        If snapshot.EvictedCategoryCounts Is Nothing OrElse
           Not snapshot.EvictedCategoryCounts.ContainsKey(DRAVOLIOExceptionHandlingCategory.DiagnosticOnly.ToString()) Then
            Return False
        End If

        Dim recentWindow As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()

        If recentWindow Is Nothing OrElse recentWindow.Count = 0 OrElse recentWindow.Count > snapshot.RecentWindowLimit Then
            Return False
        End If

        ' The first overflow-summary record found decides the result; if none is in the window,
        ' control reaches the final Return False.
        For Each fault As DRAVOLIORuntimeFaultRecord In recentWindow

            If fault IsNot Nothing AndAlso String.Equals(fault.Context, "Privarex.UI.Diagnostics.RecentFaultWindowOverflow", StringComparison.Ordinal) Then
                Return fault.Message IsNot Nothing AndAlso
                       fault.Message.IndexOf("LostRecentFaultsSummarized=True", StringComparison.Ordinal) >= 0 AndAlso
                       fault.Message.IndexOf("EvictedRecentFaultCount=", StringComparison.Ordinal) >= 0
            End If

        Next

        Return False

    End Function

    Private Shared Function ProbeExceptionSilencerCounterRetentionBound() As Boolean
        ' The baseline is captured before anything is reset, so the Finally block can put back the
        ' host's own strictness settings.
        Dim strictnessBaseline As DRAVOLIORuntimeFaultStrictnessSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()

        DRAVOLIORuntimeFaultChannel.ResetForTests()
        DRAVOLIOExceptionSilencer.ResetCountersForProof()
        ' All three switches are forced off so that the storm runs from a known state regardless
        ' of the host's settings.
        DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, False)

        Try
            Dim i As Integer = 0

            Do While i <= SilencerCounterStormCount - 1

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    New InvalidOperationException("Silencer counter retention probe " & i.ToString(CultureInfo.InvariantCulture)),
                    SilencerCounterStormContextPrefix & i.ToString(CultureInfo.InvariantCulture))

                i = i + 1

            Loop

            Dim counters As Dictionary(Of String, Integer) = DRAVOLIOExceptionSilencer.GetCountersSnapshot()

            If counters Is Nothing Then
                Return False
            End If

            Dim retentionLimit As Integer = DRAVOLIOExceptionSilencer.GetCounterRetentionLimitForProof()

            If retentionLimit <= 0 Then
                Return False
            End If

            ' The counter table may hold at most the retention limit, even though 1200 distinct
            ' contexts were swallowed.
            If counters.Count > retentionLimit Then
                Return False
            End If

            ' This key must exist, showing that contexts beyond the limit were folded into an
            ' overflow entry rather than dropped silently.
            If Not counters.ContainsKey("Privarex.UI.Diagnostics.ExceptionSilencerCounterOverflow") Then
                Return False
            End If

            If DRAVOLIOExceptionSilencer.GetCounterOverflowCountForProof() <= 0 Then
                Return False
            End If

            Dim retentionSnapshot As DRAVOLIORuntimeFaultRetentionSnapshot = DRAVOLIORuntimeFaultChannel.GetRetentionSnapshot()

            ' The fault channel must still record every swallow, at least 1200, even though the
            ' counter table is capped.
            If retentionSnapshot Is Nothing OrElse retentionSnapshot.PublishedFaultCount < SilencerCounterStormCount Then
                Return False
            End If

            Return True

        Finally
            ' This cleanup runs on every exit, including the early Return False paths. It leaves
            ' no storm residue for later probes and restores the strictness captured at entry.
            DRAVOLIOExceptionSilencer.ResetCountersForProof()
            DRAVOLIORuntimeFaultChannel.ResetForTests()
            DRAVOLIOExceptionSilencer.ApplyStrictnessSnapshot(strictnessBaseline)
        End Try

    End Function

    Private Shared Function ProbeStrictModeScopeRestoresProcessWideSwitches() As Boolean
        Dim before As DRAVOLIORuntimeFaultStrictnessSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()

        ' A snapshot that could change after capture would be useless as a baseline to compare
        ' against.
        If before Is Nothing OrElse Not before.IsReadOnlySnapshot Then
            Return False
        End If

        ' The known all-off state gives the post-scope check a definite expected value.
        DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, False)

        Try
            Dim strictDuringScope As Boolean = False
            Dim restoredInsideScope As Boolean = False
            Dim restoredAfterScope As Boolean

            ' The arguments (True, False, True) are expected to appear as throw-on-any on,
            ' lifecycle off and trace on, with StrictModeEnabled set. Disposing the scope must
            ' bring back the all-off state.
            Using New DRAVOLIORuntimeFaultStrictModeScope(True, False, True)

                Dim duringScope As DRAVOLIORuntimeFaultStrictnessSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()

                If duringScope Is Nothing Then
                    ' Returning inside Using still disposes the scope, and the outer Finally then
                    ' reapplies the baseline.
                    Return False
                End If

                strictDuringScope = duringScope.ThrowOnAnySwallowedException AndAlso
                                    Not duringScope.ThrowOnLifecycleBreakingException AndAlso
                                    duringScope.TraceRepeatedBoundaryExceptions AndAlso
                                    duringScope.StrictModeEnabled

                If Not strictDuringScope Then
                    Return False
                End If

            End Using

            ' This snapshot is taken right after disposal and before the baseline is reapplied, so
            ' it shows what the scope alone restored.
            Dim insideAfterScope As DRAVOLIORuntimeFaultStrictnessSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()

            restoredInsideScope = insideAfterScope IsNot Nothing AndAlso
                                  Not insideAfterScope.ThrowOnAnySwallowedException AndAlso
                                  Not insideAfterScope.ThrowOnLifecycleBreakingException AndAlso
                                  Not insideAfterScope.TraceRepeatedBoundaryExceptions

            ' The baseline is reapplied here so the check below can read it back; Finally reapplies
            ' it on the other exits.
            DRAVOLIOExceptionSilencer.ApplyStrictnessSnapshot(before)

            If Not restoredInsideScope Then
                Return False
            End If

            ' The restored state is compared with the original baseline field by field.
            ' DiagnosticsDiskLoggingEnabled is included here, although the scope checks never read
            ' it.
            Dim after As DRAVOLIORuntimeFaultStrictnessSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()
            restoredAfterScope = after IsNot Nothing AndAlso
                                 after.ThrowOnAnySwallowedException = before.ThrowOnAnySwallowedException AndAlso
                                 after.ThrowOnLifecycleBreakingException = before.ThrowOnLifecycleBreakingException AndAlso
                                 after.TraceRepeatedBoundaryExceptions = before.TraceRepeatedBoundaryExceptions AndAlso
                                 after.DiagnosticsDiskLoggingEnabled = before.DiagnosticsDiskLoggingEnabled

            Return strictDuringScope AndAlso restoredInsideScope AndAlso restoredAfterScope

        Finally
            DRAVOLIOExceptionSilencer.ApplyStrictnessSnapshot(before)
        End Try
    End Function

    Private Shared Function ProbeReleaseDiagnosticsDiskLogRotation() As Boolean
        ' The policy snapshot supplies the log file name, the size cap and the archive count that
        ' the rotation check relies on.
        Dim policy As DRAVOLIOReleaseDiagnosticsLoggingPolicySnapshot = DRAVOLIOExceptionSilencer.GetReleaseDiagnosticLoggingPolicySnapshotForProof()

        If policy Is Nothing OrElse Not policy.HasRotationPolicy Then
            Return False
        End If

        If Not String.Equals(policy.LogFileName, "DRAVOLIORuntimeDiagnostics.log", StringComparison.Ordinal) Then
            Return False
        End If

        ' A "N"-formatted GUID (32 hex digits) gives every run its own folder, so runs do not
        ' collide over the same log file.
        Dim tempRoot As String = Path.Combine(Path.GetTempPath(), "Privarex UI-DiagRotation-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempRoot)

        Try
            Dim logPath As String = Path.Combine(tempRoot, policy.LogFileName)
            ' The seed is ASCII and is written without a BOM, so each character is one byte. For
            ' example, MaxLogBytes = 1,000,000 gives a 1,000,064-byte file that starts 64 bytes
            ' over the cap. The Math.Min bound keeps the length within CInt range.
            Dim preSeed As String = New String("x"c, CInt(Math.Min(policy.MaxLogBytes + 64L, 1200000L)))
            File.WriteAllText(logPath, preSeed, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))

            ' Retention is applied as if one more line of this byte count were about to be
            ' appended: 11 bytes where the newline is CRLF.
            DRAVOLIOExceptionSilencer.ApplyReleaseDiagnosticRetentionForProof(logPath, Encoding.UTF8.GetByteCount("next-line" & Environment.NewLine))

            Dim archivedPath As String = logPath & ".1"

            If Not File.Exists(archivedPath) Then
                Return False
            End If

            ' After rotation the live log may be absent; if it exists, it must be within the cap.
            If File.Exists(logPath) AndAlso New FileInfo(logPath).Length > policy.MaxLogBytes Then
                Return False
            End If

            If New FileInfo(archivedPath).Length <= 0L Then
                Return False
            End If

            ' The two indices just past the archive limit must not exist. For example,
            ' MaxArchiveCount = 3 checks ".4" and ".5".
            For archiveIndex As Integer = policy.MaxArchiveCount + 1 To policy.MaxArchiveCount + 2
                If File.Exists(logPath & "." & archiveIndex.ToString(CultureInfo.InvariantCulture)) Then
                    Return False
                End If
            Next

            Return True

        Finally
            ' A failed delete is swallowed here, because an exception escaping this Finally would
            ' replace the probe's return value.
            Try
                Directory.Delete(tempRoot, recursive:=True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex,
                                                               "DRAVOLIODiagnosticsQualityResidualReviewGate.CleanupRotationProof")
            End Try
        End Try

    End Function

    Private Shared Function ProbeEvidenceCertificationLabels() As Boolean
        ' Labels are compared ordinally, so case and hyphenation must match exactly.
        If Not String.Equals(DRAVOLIOQualityEvidenceCertificationLabels.Resolve(DRAVOLIOQualityEvidenceCertificationKind.GateCertified), "GATE-CERTIFIED", StringComparison.Ordinal) Then
            Return False
        End If

        If Not String.Equals(DRAVOLIOQualityEvidenceCertificationLabels.Resolve(DRAVOLIOQualityEvidenceCertificationKind.DeclaredOnly), "DECLARED-ONLY", StringComparison.Ordinal) Then
            Return False
        End If

        Dim manifest As DRAVOLIOReleaseFreezeEvidenceManifest = DRAVOLIOReleaseFreezeEvidenceManifest.CreateDefault()

        If manifest Is Nothing OrElse Not manifest.ReadyForReleaseFreezeEvidence Then
            Return False
        End If

        If Not manifest.AllRecordsHaveCertificationLabels Then
            Return False
        End If

        ' Each record is checked again directly, beyond the manifest flag. Null records fail, as
        ' do kinds other than GateCertified and DeclaredOnly.
        For Each record As DRAVOLIOReleaseFreezeEvidenceRecord In manifest.Records

            If record Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(record.CertificationLabel) Then
                Return False
            End If

            If record.CertificationKind <> DRAVOLIOQualityEvidenceCertificationKind.GateCertified AndAlso
               record.CertificationKind <> DRAVOLIOQualityEvidenceCertificationKind.DeclaredOnly Then
                Return False
            End If

        Next

        Return True

    End Function

End Class

End Namespace
