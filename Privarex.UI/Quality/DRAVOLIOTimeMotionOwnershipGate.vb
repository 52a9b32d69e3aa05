' Checks that time and motion handling goes through the central clock types by running four checks
' in a fixed order, each adding to one shared findings list. The manifest check validates coverage
' and per-record declarations. The provider check installs a deterministic override, reads it back
' and confirms it is removed. The visual and interaction checks probe clock arithmetic with fixed
' inputs. Passes is True only when no finding was recorded, and only the manifest and provider
' checks catch exceptions.
Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

Namespace Quality
    Friend NotInheritable Class DRAVOLIOTimeMotionOwnershipGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        ''' <summary>
        ''' Each step runs even when earlier ones found problems, so one call reports every failing
        ''' area rather than only the first.
        ''' </summary>
        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateManifest(findings)
            ValidateProviderScope(findings)
            ValidateVisualClock(findings)
            ValidateInteractionClock(findings)
            Return findings
        End Function

        ''' <summary>
        ''' A build failure or missing coverage adds one finding and returns, skipping the
        ''' per-record checks. Otherwise each record can add a null, duplicate-id or structure
        ''' finding, and one record can add both of the last two.
        ''' </summary>
        Private Shared Sub ValidateManifest(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Dim manifest As DRAVOLIOTimeMotionOwnershipManifest = Nothing
            Try
                manifest = DRAVOLIOTimeMotionOwnershipManifest.CreateDefault()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTimeMotionOwnershipGate.CreateManifest")
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "Manifest", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Time/motion ownership manifest could not be built."))
                Return
            End Try

            If manifest Is Nothing OrElse Not manifest.HasRequiredOwnershipCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "Coverage", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Time/motion ownership manifest does not cover the required central clocks and approved scheduling exceptions."))
                Return
            End If

            ' Ids are compared ignoring case, so "Timer" and "timer" count as a duplicate. The
            ' first occurrence is accepted and only later ones are reported.
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each record In manifest.Records
                If record Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "Record", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Time/motion ownership manifest contains a null record."))
                    Continue For
                End If

                If Not ids.Add(record.OwnerId) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.OwnerId, "DuplicateId", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Time/motion ownership id is duplicated."))
                End If

                If Not record.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.OwnerId, "Structure", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " has an invalid time/motion ownership declaration."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' The baseline snapshot is taken before the scope is created, so it reflects the provider
        ''' state the gate started from. Its validity is checked only at the end.
        ''' </summary>
        Private Shared Sub ValidateProviderScope(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Dim baseline = DRAVOLIOTimeProvider.CaptureSnapshot()
            ' The reads inside the scope must return these fixed values exactly. The local and UTC
            ' values differ, so a read that returns the wrong one is caught.
            Dim localNow = New DateTime(2026, 7, 3, 12, 0, 0, DateTimeKind.Local)
            Dim utcNow = New DateTime(2026, 7, 3, 10, 0, 0, DateTimeKind.Utc)

            Try
                ' Using disposes the scope even when a check inside it throws, so the restore
                ' check after it sees the state that disposal left.
                Using scope As New DRAVOLIOTimeProviderScope(localNow, utcNow, 12345, 987654321L)
                    If scope Is Nothing OrElse Not scope.IsActive Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderScope", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider diagnostic scope did not activate."))
                    End If

                    Dim snapshot = DRAVOLIOTimeProvider.CaptureSnapshot()
                    If snapshot Is Nothing OrElse Not snapshot.IsStructurallyValid OrElse Not snapshot.HasDiagnosticOverride Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderSnapshot", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider snapshot did not report a valid deterministic override."))
                    End If

                    ' All four reads must equal the injected values, and any mismatch adds a
                    ' single ProviderValues finding.
                    If DRAVOLIOTimeProvider.LocalNow() <> localNow OrElse
                       DRAVOLIOTimeProvider.UtcNow() <> utcNow OrElse
                       DRAVOLIOTimeProvider.TickCount() <> 12345 OrElse
                       DRAVOLIOTimeProvider.Timestamp() <> 987654321L Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderValues", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider did not return the deterministic diagnostic values."))
                    End If
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTimeMotionOwnershipGate.ProviderScope")
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderScope", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider diagnostic scope failed during validation."))
            End Try

            ' Runs after disposal whether or not the scope succeeded. An override still active
            ' here is reported, including one that was already active before the gate started.
            If DRAVOLIOTimeProvider.HasDiagnosticOverride() Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderRestore", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider diagnostic scope did not restore the previous provider state."))
            End If

            If baseline Is Nothing OrElse Not baseline.IsStructurallyValid Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "ProviderBaseline", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOTimeProvider baseline snapshot is invalid."))
            End If
        End Sub

        ''' <summary>
        ''' The second timestamp is one sixtieth of a second after the first, and at least one tick
        ''' after it; with a frequency of 10,000,000 the gap is 166,666 ticks. The resulting delta
        ''' must lie between 1 and 64 milliseconds inclusive.
        ''' </summary>
        Private Shared Sub ValidateVisualClock(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Dim delta = DRAVOLIOVisualClock.TimestampDeltaMilliseconds(1000L, 1000L + CInt(Math.Max(1L, DRAVOLIOTimeProvider.TimestampFrequency \ 60L)))
            If delta <= 0 OrElse delta > 64 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "VisualDelta", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOVisualClock did not produce a bounded frame delta."))
            End If

            ' Only the ends are probed: a negative delta must become 0, and 1200 must be capped at
            ' 1000.
            If DRAVOLIOVisualClock.NormalizeFrameDeltaMs(-1) <> 0 OrElse
               DRAVOLIOVisualClock.NormalizeFrameDeltaMs(1200) <> 1000 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "VisualNormalize", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOVisualClock frame delta normalization is invalid."))
            End If

            ' A zero pulse interval must be raised to 1, and 5000 must be lowered to 1000.
            If DRAVOLIOVisualClock.NormalizeVisualPulseIntervalMs(0) <> 1 OrElse
               DRAVOLIOVisualClock.NormalizeVisualPulseIntervalMs(5000) <> 1000 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "VisualPulse", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOVisualClock visual pulse interval normalization is invalid."))
            End If
        End Sub

        ''' <summary>
        ''' This step has no Catch, so an exception here escapes EvaluateFindings and Passes, though
        ''' Using still disposes the scope.
        ''' </summary>
        Private Shared Sub ValidateInteractionClock(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            If DRAVOLIOInteractionClock.ElapsedMilliseconds(100, 250) <> 150 Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "InteractionElapsed", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOInteractionClock elapsed tick calculation is invalid."))
            End If

            ' TickCount is pinned to 200 inside this scope, so IsWithinWindow(50, 200) is judged
            ' against a fixed tick rather than the real clock, and the gate expects True.
            Using New DRAVOLIOTimeProviderScope(New DateTime(2026, 7, 3, 12, 0, 0), New DateTime(2026, 7, 3, 10, 0, 0, DateTimeKind.Utc), 200, 10000L)
                If Not DRAVOLIOInteractionClock.IsWithinWindow(50, 200) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding("time-motion", "InteractionWindow", DRAVOLIOCommercialReadinessFindingSeverity.Error, "DRAVOLIOInteractionClock did not evaluate a deterministic interaction window correctly."))
                End If
            End Using
        End Sub
    End Class
End Namespace
