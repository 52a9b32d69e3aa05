' Drives a visual regression pass. A gate first checks the targets and the store, and if it is not
' ready the run returns only its findings. Otherwise each non-null scenario of each non-null
' target is captured through the delegate and checked for size. The capture is saved as the
' current PNG and then settled in one of three ways: a missing baseline is seeded or failed, a
' matching baseline file hash passes at once, or the image is compared pixel by pixel against the
' loaded baseline. Progress is reported before and after each scenario, and everything collected
' is returned as a run result.
Imports SkiaSharp

Namespace Verification
    ''' <summary>Runs a target list through capture, persistence, comparison, and baseline policy.</summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationRunner
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The targets sequence is enumerated by the gate, by CountScenarios and by the main loop,
        ''' so it should yield the same items each time or the progress totals will not match.
        ''' </summary>
        Friend Shared Function Run(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), store As DRAVOLIORenderBaselineStore, capture As DRAVOLIORenderCaptureHandler, Optional options As DRAVOLIORenderVerificationOptions = Nothing, Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing) As DRAVOLIORenderVerificationRunResult
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If

            If options Is Nothing Then
                ' Without options the run only compares and never creates baselines. Nothing is
                ' passed as the diff settings.
                options = New DRAVOLIORenderVerificationOptions(DRAVOLIORenderBaselineMode.CompareOnly, Nothing)
            End If

            Dim snapshots As New List(Of DRAVOLIORenderSnapshotResult)()
            Dim diffs As New List(Of DRAVOLIORenderDiffResult)()
            Dim findings As New List(Of DRAVOLIORenderVerificationFinding)()
            ' The gate runs before any directory is created or capture is invoked. Its findings
            ' are kept in the result even when it reports ready.
            Dim report = DRAVOLIORenderVerificationGate.Evaluate(targets, store)
            findings.AddRange(report.Findings)
            If Not report.IsReady Then
                ' Returning with no diffs makes the result's Passed false.
                Return New DRAVOLIORenderVerificationRunResult(snapshots, diffs, findings)
            End If

            ' Directories must exist before the first SaveCurrent call below.
            store.EnsureDirectories()

            ' The total uses the same null skipping as the loop, so completedScenarios reaches
            ' exactly this value.
            Dim totalScenarios As Integer = CountScenarios(targets)
            Dim completedScenarios As Integer = 0
            For Each target In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario In target.Scenarios
                    If scenario Is Nothing Then
                        Continue For
                    End If

                    DRAVOLIORenderVerification.ReportProgress(progress, completedScenarios, totalScenarios, "Capturing " & scenario.DisplayName & "...", target.DisplayName, scenario.DisplayName, Double.NaN)

                    ' Using disposes the captured bitmap when the scenario ends, including on
                    ' every Continue For path.
                    Using currentBitmap = capture(scenario)
                        If currentBitmap Is Nothing Then
                            ' A missing bitmap is recorded as Invalid with all numeric values
                            ' zero, and nothing is saved.
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Invalid, 0, 0, 0, options.DiffSettings, "Capture returned no bitmap."))
                            completedScenarios += 1
                            DRAVOLIORenderVerification.ReportProgress(progress, completedScenarios, totalScenarios, "Capture returned no bitmap.", target.DisplayName, scenario.DisplayName, Double.NaN)
                            Continue For
                        End If

                        ' For example, a 800x600 scenario captured at 800x601 is recorded as
                        ' Invalid with "Expected=800x600, Actual=800x601." and is not persisted.
                        If currentBitmap.Width <> scenario.WidthPx OrElse currentBitmap.Height <> scenario.HeightPx Then
                            Dim sizeMessage As String = "Captured bitmap size does not match scenario. " &
                                "Expected=" & scenario.WidthPx & "x" & scenario.HeightPx & ", " &
                                "Actual=" & currentBitmap.Width & "x" & currentBitmap.Height & "."
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Invalid, 0, 0, 0, options.DiffSettings, sizeMessage))
                            completedScenarios += 1
                            DRAVOLIORenderVerification.ReportProgress(progress, completedScenarios, totalScenarios, "Captured bitmap size was invalid.", target.DisplayName, scenario.DisplayName, Double.NaN)
                            Continue For
                        End If

                        ' The current PNG is saved before the baseline check because seeding
                        ' copies the baseline from this saved file.
                        Dim currentPng = store.SaveCurrent(scenario, currentBitmap)
                        snapshots.Add(currentPng)

                        If Not store.BaselineExists(scenario) Then
                            Dim message As String
                            If options.BaselineMode = DRAVOLIORenderBaselineMode.CreateMissing Then
                                snapshots.Add(store.SaveBaselineFromCurrent(scenario, currentPng))
                                ' The seeded outcome records the full pixel count and zero in the
                                ' next two values, so the result's RequiresApproval becomes true.
                                diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.BaselineSeeded, currentBitmap.Width * currentBitmap.Height, 0, 0, options.DiffSettings, "Missing baseline was seeded and is waiting for approval."))
                                message = "Seeded missing baseline for " & scenario.DisplayName & "; approval is still required."
                            Else
                                ' A 100x50 capture records 5000, 5000 and 255 here, treating the
                                ' whole image as changed.
                                diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Failed, currentBitmap.Width * currentBitmap.Height, currentBitmap.Width * currentBitmap.Height, 255, options.DiffSettings, "Approved baseline is missing."))
                                message = "Approved baseline is missing for " & scenario.DisplayName & "."
                            End If

                            completedScenarios += 1
                            DRAVOLIORenderVerification.ReportProgress(progress, completedScenarios, totalScenarios, message, target.DisplayName, scenario.DisplayName, Double.NaN)
                            Continue For
                        End If

                        Dim baselineHash As String = store.ComputeBaselineFileHash(scenario)
                        ' The byte hash shortcut needs a non-empty baseline hash. An empty hash
                        ' falls through to decoding and a pixel comparison.
                        If baselineHash.Length > 0 AndAlso String.Equals(baselineHash, currentPng.Hash, StringComparison.OrdinalIgnoreCase) Then
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Passed, currentBitmap.Width * currentBitmap.Height, 0, 0, options.DiffSettings, "Screenshot matches approved baseline by persisted PNG hash."))
                        Else
                            ' The baseline bitmap is loaded and disposed separately for each
                            ' scenario.
                            Using baselineBitmap = store.LoadBaseline(scenario)
                                diffs.Add(DRAVOLIORenderImageComparer.Compare(scenario, baselineBitmap, currentBitmap, options.DiffSettings))
                            End Using
                        End If

                        ' Every path through a scenario raises the completed count exactly once
                        ' before reporting progress.
                        completedScenarios += 1
                        DRAVOLIORenderVerification.ReportProgress(progress, completedScenarios, totalScenarios, "Compared " & scenario.DisplayName & ".", target.DisplayName, scenario.DisplayName, Double.NaN)
                    End Using
                Next
            Next

            Return New DRAVOLIORenderVerificationRunResult(snapshots, diffs, findings)
        End Function

        ''' <summary>
        ''' Mirrors Run's skipping rules so the progress total counts only the scenarios that will
        ''' be processed. A null targets sequence counts as zero.
        ''' </summary>
        Private Shared Function CountScenarios(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As Integer
            If targets Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0
            For Each target In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario In target.Scenarios
                    If scenario IsNot Nothing Then
                        count += 1
                    End If
                Next
            Next
            Return count
        End Function
    End Class
End Namespace
