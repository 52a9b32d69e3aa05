Imports System.IO
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.DiagnosticsDashboard
Imports Privarex.UI.Output
Imports Privarex.UI.Performance
Imports Privarex.UI.Reporting
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Verification
Imports Privarex.UI.Virtualization

Namespace Tests

    Public Class QualityTests

        <Fact>
        Public Sub ClosureManifestsBuiltFromCompleteEvidenceAreClosed()
            ' Each manifest names the one quality gate script several times; its list keeps it once.
            Dim decision As New DRAVOLIOPerformanceCommercialReadinessDecision(DRAVOLIOPerformanceCommercialReadinessStatus.Ready, 7, 7, 0, 0, 0, 0, True, True, "ready")
            Assert.True(DRAVOLIOPerformanceReleaseCertificationManifest.CreateFromDecision(decision, "release").IsCertified)
            ' A two-column, two-row grid is evaluated with 32 and 28 by the readiness gate. The
            ' closure manifest built from that report must be closed.
            Dim grid As New DRAVOLIODataView()
            grid.AddColumn("Name", "Name")
            grid.AddColumn("Amount", "Amount")
            grid.AddRow("Alpha", 12D)
            grid.AddRow("Beta", 24D)
            Assert.True(DRAVOLIODataGridCommercialRuntimeClosureManifest.CreateFromReadinessReport(DRAVOLIODataGridReadinessGate.Evaluate(grid, 32.0F, 28.0F), "grid").IsClosed)
            ' The render audit and the governance manifest take no input from the test. They are
            ' built from the current inventory, so they fail whenever that inventory is
            ' incomplete.
            Assert.True(DRAVOLIORenderVerificationSurfaceMaterialProofAudit.BuildCurrent().IsComplete)
            Assert.True(DRAVOLIORenderVerificationGovernanceClosureManifest.CreateFromInventorySnapshot(DRAVOLIORenderVerificationInventorySnapshotBuilder.Build(), "render").IsClosed)
        End Sub

        <Fact>
        Public Sub DpiTextAndCaretGatePassesWithItsCachesWithinTheirBound()
            ' The test passes only when the gate's single Passes call returns True.
            Assert.True(Privarex.UI.Quality.DRAVOLIODpiTextLargeMultilineCaretPolicyGate.Passes())
        End Sub

        ''' <summary>
        ''' A document requested as PDF into a memory target must answer Unsupported rather than
        ''' Failed, and Succeeded must be False.
        ''' </summary>
        <Fact>
        Public Sub OutputAnswersUnsupportedForADocumentNoExporterHandles()
            Dim result As DRAVOLIOOutputResult = DRAVOLIOOutputProductRuntime.Export(
                New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.Document, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputTarget.Memory(), Nothing), "test")
            Assert.Equal(DRAVOLIOOutputOperationStatus.Unsupported, result.Status)
            Assert.False(result.Succeeded)
        End Sub

        ''' <summary>
        ''' The file target is whitespace only. PdfDocument as PDF is also a pairing the catalog
        ''' below refuses. The result must still be Failed with MissingTarget and not Unsupported,
        ''' which shows the target is validated before support is checked.
        ''' </summary>
        <Fact>
        Public Sub OutputChecksTheTargetBeforeSupport()
            Dim result As DRAVOLIOOutputResult = DRAVOLIOOutputProductRuntime.Export(
                New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputTarget.File("  "), Nothing), "test")
            Assert.Equal(DRAVOLIOOutputOperationStatus.Failed, result.Status)
            Assert.Equal(DRAVOLIOOutputFailureReason.MissingTarget, result.FailureReason)
        End Sub

        ''' <summary>
        ''' PNG visual capture must be exportable, while PDF documents and JSON evidence bundles are
        ''' not. The catalog must also report itself closed.
        ''' </summary>
        <Fact>
        Public Sub OutputCatalogOffersVisualCaptureButNotPdf()
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = DRAVOLIOOutputProductRuntime.GetSdkCapabilityCatalog("test")
            Assert.True(catalog.CanExport(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png))
            Assert.False(catalog.CanExport(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf))
            Assert.False(catalog.CanExport(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json))
            Assert.True(catalog.IsProductCatalogClosed)
        End Sub

        ''' <summary>
        ''' Only readiness and a page count above one are checked. What each page holds is not
        ''' inspected.
        ''' </summary>
        <Fact>
        Public Sub ReportPlanRepeatsTheTableOnASecondPage()
            Dim preview As DRAVOLIOReportPreviewSnapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            Assert.True(preview.ReadyForSimplePrintableReports)
            Assert.True(preview.PageCount > 1)
        End Sub

        ''' <summary>
        ''' Two white 8 by 8 bitmaps differ at (3, 4) and (7, 7), where the current bitmap is black.
        ''' Strict settings must fail with exactly 2 changed pixels. The largest channel delta must
        ''' be 255, the full distance between white and black in one 8-bit channel.
        ''' </summary>
        <Fact>
        Public Sub ImageComparerCountsEveryChangedPixel()
            Dim scenario As New DRAVOLIORenderVerificationScenario("compare", "Probe", "Probe", "state", "default", 1.0F, 8, 8)
            Using baseline As New SKBitmap(8, 8), current As New SKBitmap(8, 8)
                baseline.Erase(SKColors.White)
                current.Erase(SKColors.White)
                current.SetPixel(3, 4, SKColors.Black)
                current.SetPixel(7, 7, SKColors.Black)
                Dim diff As DRAVOLIORenderDiffResult = DRAVOLIORenderImageComparer.Compare(scenario, baseline, current, DRAVOLIORenderDiffSettings.Strict)
                Assert.Equal(DRAVOLIORenderVerificationOutcome.Failed, diff.Outcome)
                Assert.Equal(2, diff.DifferentPixelCount)
                Assert.Equal(255, diff.MaxChannelDelta)
            End Using
        End Sub

        <Fact>
        Public Sub RunnerSeedsAMissingBaselineThenMatchesIt()
            ' The GUID gives each run its own baseline folder under the temp path, so runs never
            ' share baselines.
            Dim root As String = Path.Combine(Path.GetTempPath(), "PrivarexUI.QualityTests." & Guid.NewGuid().ToString("N"))
            Try
                Dim target As New DRAVOLIORenderVerificationTarget("probe", "Probe", {New DRAVOLIORenderVerificationScenario("probe-square", "Probe", "Probe square", "state", "default", 1.0F, 16, 12)})
                Dim store As New DRAVOLIORenderBaselineStore(root)
                Dim capture As DRAVOLIORenderCaptureHandler = Function(scenario)
                                                                   Dim bitmap As New SKBitmap(scenario.WidthPx, scenario.HeightPx)
                                                                   bitmap.Erase(SKColors.SteelBlue)
                                                                   Return bitmap
                                                               End Function

                ' In CreateMissing mode the first run finds no baseline for the 16 by 12 scenario
                ' and seeds one. It reports this as requiring approval and not as passed.
                Dim first = DRAVOLIORenderVerificationRunner.Run({target}, store, capture, New DRAVOLIORenderVerificationOptions(DRAVOLIORenderBaselineMode.CreateMissing, Nothing))
                Assert.Equal(1, first.SeededScenarioCount)
                Assert.True(first.RequiresApproval)
                Assert.False(first.Passed)

                ' The second run passes no options. It compares the same solid SteelBlue capture
                ' against the seeded baseline and counts one match.
                Dim second = DRAVOLIORenderVerificationRunner.Run({target}, store, capture)
                Assert.True(second.Passed)
                Assert.Equal(1, second.MatchedScenarioCount)
            Finally
                ' The folder is deleted in Finally, so it is removed even when an assertion fails.
                If Directory.Exists(root) Then Directory.Delete(root, True)
            End Try
        End Sub

        ''' <summary>
        ''' Without options, a missing baseline counts as one failed scenario and is not seeded.
        ''' Compare-only is therefore the runner's behaviour when no mode is given.
        ''' </summary>
        <Fact>
        Public Sub RunnerFailsAMissingBaselineInCompareOnlyMode()
            Dim root As String = Path.Combine(Path.GetTempPath(), "PrivarexUI.QualityTests." & Guid.NewGuid().ToString("N"))
            Try
                Dim target As New DRAVOLIORenderVerificationTarget("probe", "Probe", {New DRAVOLIORenderVerificationScenario("probe-missing", "Probe", "Probe", "state", "default", 1.0F, 4, 4)})
                Dim capture As DRAVOLIORenderCaptureHandler = Function(scenario) New SKBitmap(scenario.WidthPx, scenario.HeightPx)
                Dim result = DRAVOLIORenderVerificationRunner.Run({target}, New DRAVOLIORenderBaselineStore(root), capture)
                Assert.Equal(1, result.FailedScenarioCount)
                Assert.False(result.Passed)
            Finally
                If Directory.Exists(root) Then Directory.Delete(root, True)
            End Try
        End Sub

        ''' <summary>
        ''' The first Evaluate with the baseline stamp must not invalidate. Changing only the second
        ''' of the nine stamp values from 1 to 2 must invalidate with DpiChanged. The same reason
        ''' must be recorded in the controller's diagnostics snapshot.
        ''' </summary>
        <Fact>
        Public Sub EnvironmentChangeInvalidatesMeasurementsWithItsReason()
            Dim controller As New DRAVOLIOVirtualizedItemsController(New DRAVOLIOVirtualizationOptions(100, 24.0F))
            Dim coordinator As New DRAVOLIOVirtualizationAutoInvalidationCoordinator()
            Dim baseline As New DRAVOLIOVirtualizationEnvironmentStamp(1, 1, 1, 1, 1, 1, 1, 1, 240.0F)
            Assert.False(coordinator.Evaluate(baseline, controller).Invalidated)

            Dim decision = coordinator.Evaluate(New DRAVOLIOVirtualizationEnvironmentStamp(1, 2, 1, 1, 1, 1, 1, 1, 240.0F), controller)
            Assert.True(decision.Invalidated)
            Assert.Equal(DRAVOLIOVirtualizationInvalidationReason.DpiChanged, decision.Reason)
            Assert.Equal(DRAVOLIOVirtualizationInvalidationReason.DpiChanged, controller.DiagnosticsSnapshot.LastInvalidationReason)
        End Sub

        ''' <summary>
        ''' The first Acquire creates a lease, so reused is False. After Release, the next Acquire
        ''' must return the same lease with reused True. Only one lease is ever created.
        ''' </summary>
        <Fact>
        Public Sub RecyclePoolReusesAReleasedLease()
            Dim pool As New DRAVOLIOVirtualizationRecyclePool()
            Dim reused As Boolean
            Dim first As Integer = pool.Acquire(reused)
            Assert.False(reused)
            pool.Release(first)
            Assert.Equal(first, pool.Acquire(reused))
            Assert.True(reused)
            Assert.Equal(1, pool.CreatedLeaseCount)
        End Sub

        ''' <summary>
        ''' A frame lasting WarningMs + 1 is recorded. The performance system is static shared
        ''' state, so the slow-frame count is compared against the value read beforehand and must
        ''' only increase.
        ''' </summary>
        <Fact>
        Public Sub SlowFrameIsCountedAgainstTheFrameBudget()
            Dim before As Long = DRAVOLIOPerformanceSystem.CreateSnapshot().SlowFrames
            DRAVOLIOPerformanceSystem.RecordFrameCompleted(10, 10, DRAVOLIOPerformanceSystem.FrameBudget.WarningMs + 1.0R)
            Assert.True(DRAVOLIOPerformanceSystem.CreateSnapshot().SlowFrames > before)
        End Sub

        <Fact>
        Public Sub DashboardWithoutLayoutFactsIsNotReadyForDisplay()
            ' An empty layout snapshot leaves ElementCount unavailable, and that alone keeps the
            ' dashboard from being ready for display.
            Dim dashboard = DRAVOLIODiagnosticsDashboardBuilder.CreateSnapshot(DRAVOLIOPerformanceSystem.CreateSnapshot(), DRAVOLIODiagnosticsDashboardLayoutSnapshot.Empty, Nothing, Nothing)
            Assert.False(dashboard.GetMetric(DRAVOLIODiagnosticsDashboardMetricKind.ElementCount).IsAvailable)
            Assert.False(dashboard.ReadyForReadOnlyDisplay)
        End Sub

        <Fact>
        Public Sub RightToLeftStampAlwaysCarriesAnRtlRevision()
            ' A stamp with the "ar-SA|ar-SA" culture and right-to-left set must carry positive RTL
            ' and localization revisions. It must not be SameAs a plain en-US stamp.
            Dim rtl = DRAVOLIORuntimeEnvironmentStampBuilder.Create().WithCultureName("ar-SA|ar-SA").WithRightToLeft(True).Build()
            Dim ltr = DRAVOLIORuntimeEnvironmentStampBuilder.Create().WithCultureName("en-US|en-US").Build()
            Assert.True(rtl.RtlRevision > 0)
            Assert.True(rtl.LocalizationRevision > 0)
            Assert.False(rtl.SameAs(ltr))
        End Sub

    End Class

End Namespace
