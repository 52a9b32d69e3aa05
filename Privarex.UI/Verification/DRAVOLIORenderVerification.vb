' Runs render verification over the showcase target catalog and packages the outcome as a snapshot
' of per-scenario entries and artifact directories. CreateSnapshot can scope every target to one
' theme, giving each theme its own output folder, and then hands off to CreateSnapshotFromTargets.
' That method picks the baseline mode, runs the verification runner, writes difference PNGs, then
' joins the diff results back onto the targets in catalog order. One progress reporter spans the
' whole run: 0 at start, 5 to 87 while the runner works, 87 to 96 while diff artifacts are
' written, and 100 when done. AttachDashboard builds a dashboard page on a showcase window, or on
' a window and page, and returns it as the disposable handle.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports Privarex.UI.Application

Namespace Verification
    ''' <summary>
    ''' Render Verification implementation gateway used by the developer documentation production pages.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIORenderVerification
        ''' <summary>
        ''' The private constructor prevents instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets the default workspace output directory used for rendered PNG artifacts.
        ''' </summary>
        Friend Shared ReadOnly Property DefaultOutputDirectory As String
            Get
                ' LocalApplicationData can come back empty, for example when no user profile is
                ' loaded, so the temporary folder is used instead.
                Dim appDataDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                If String.IsNullOrWhiteSpace(appDataDirectory) Then
                    appDataDirectory = Path.GetTempPath()
                End If

                ' The path has the form <LocalApplicationData>\DRAVOLIO\Privarex
                ' UI\RenderVerification\ProductProof.
                Return Path.Combine(appDataDirectory, "DRAVOLIO", "Privarex UI", "RenderVerification", "ProductProof")
            End Get
        End Property

        ''' <summary>
        ''' Creates a render-verification snapshot from the showcase target catalog and current component-preview renderer.
        ''' </summary>
        ''' <param name="outputDirectory">Optional workspace output directory for generated PNG artifacts.</param>
        ''' <param name="progress">Optional progress reporter.</param>
        ''' <param name="themeId">Optional theme identifier scope. When omitted, generated artifact rows remain in the existing flat workspace layout.</param>
        ''' <returns>A render-verification snapshot.</returns>
        Public Shared Function CreateSnapshot(Optional outputDirectory As String = Nothing,
                                              Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing,
                                              Optional themeId As String = Nothing) As DRAVOLIORenderVerificationSnapshot
            ' The theme id is normalized once and used twice, both to rewrite each scenario's
            ' theme and to pick the output folder. This keeps each theme's baselines apart. For
            ' example, " Dark " becomes "Dark" and writes under <output>\themes\Dark.
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = CreateThemeScopedTargets(DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets(), normalizedThemeId)
            Dim effectiveOutputDirectory As String = ResolveOutputDirectory(outputDirectory, normalizedThemeId)

            ' Capture is bound to the showcase capture routine. Tests or other callers can use
            ' CreateSnapshotFromTargets directly with their own handler.
            Return CreateSnapshotFromTargets(targets, New DRAVOLIORenderCaptureHandler(AddressOf DRAVOLIORenderVerificationShowcaseCapture.Capture), effectiveOutputDirectory, progress)
        End Function

        ''' <summary>
        ''' Attaches a live Render Verification dashboard to a showcase application window.
        ''' </summary>
        ''' <param name="window">The showcase window that owns the command and details areas.</param>
        ''' <param name="outputDirectory">Optional workspace output directory for generated PNG artifacts.</param>
        ''' <param name="themeId">Optional theme identifier scope.</param>
        ''' <returns>An object whose disposal restores the previous window layout.</returns>
        Public Shared Function AttachDashboard(window As DRAVOLIOApplicationWindow,
                                               Optional outputDirectory As String = Nothing,
                                               Optional themeId As String = Nothing) As IDisposable
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            ' Build runs before the dashboard is returned, so the caller receives an instance that
            ' is already attached to the window.
            Dim dashboard As New DRAVOLIORenderVerificationDashboardPage(outputDirectory, themeId)
            dashboard.Build(window)
            Return dashboard
        End Function

        ''' <summary>
        ''' Attaches a live Render Verification dashboard to a showcase application window and page.
        ''' </summary>
        ''' <param name="window">The showcase window that owns the command and details areas.</param>
        ''' <param name="page">The showcase page that owns the workbench.</param>
        ''' <param name="outputDirectory">Optional workspace output directory for generated PNG artifacts.</param>
        ''' <param name="themeId">Optional theme identifier scope.</param>
        ''' <returns>An object whose disposal restores the previous window and page layout.</returns>
        Public Shared Function AttachDashboard(window As DRAVOLIOApplicationWindow,
                                               page As DRAVOLIOApplicationLayoutPageBuilder,
                                               Optional outputDirectory As String = Nothing,
                                               Optional themeId As String = Nothing) As IDisposable
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            ' Same as the window-only overload, except that Build also gets the page, and both
            ' arguments must be non-null.
            Dim dashboard As New DRAVOLIORenderVerificationDashboardPage(outputDirectory, themeId)
            dashboard.Build(window, page)
            Return dashboard
        End Function

        ''' <summary>
        ''' Creates a render-verification snapshot from supplied targets and a capture handler.
        ''' </summary>
        Friend Shared Function CreateSnapshotFromTargets(targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget),
                                                         capture As DRAVOLIORenderCaptureHandler,
                                                         outputDirectory As String,
                                                         Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing) As DRAVOLIORenderVerificationSnapshot
            ' Only the capture handler is required. A null target list is tolerated by the local
            ' helpers: it counts as zero scenarios, never finds all baselines, and yields no
            ' entries.
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If

            ' A blank directory falls back to the default root. When the call comes from
            ' CreateSnapshot, the directory has already been resolved, including any theme
            ' subfolder.
            Dim effectiveOutputDirectory As String = If(String.IsNullOrWhiteSpace(outputDirectory),
                                                        DefaultOutputDirectory,
                                                        outputDirectory)
            Dim store As New DRAVOLIORenderBaselineStore(effectiveOutputDirectory)
            ' The count includes only non-null scenarios inside non-null targets. Every progress
            ' report in this run uses it as the total.
            Dim totalScenarios As Integer = CountScenarios(targets)

            ReportProgress(progress,
                           0,
                           totalScenarios,
                           "Preparing Render Verification target catalog...",
                           "",
                           "",
                           0)

            ' CompareOnly is used only when every scenario already has a baseline. A single
            ' missing baseline switches the whole run to CreateMissing. An empty or null target list
            ' also yields CreateMissing.
            Dim mode As DRAVOLIORenderBaselineMode = If(AllBaselinesExist(targets, store),
                                                   DRAVOLIORenderBaselineMode.CompareOnly,
                                                   DRAVOLIORenderBaselineMode.CreateMissing)
            ' Strict diff settings apply in both baseline modes; only the mode varies.
            Dim options As New DRAVOLIORenderVerificationOptions(mode, DRAVOLIORenderDiffSettings.Strict)
            ' The runner's own percentages are rescaled into the 5 to 87 band. With no caller
            ' reporter, the runner gets Nothing.
            Dim gatewayProgress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = CreateGatewayProgress(progress)
            Dim runResult As DRAVOLIORenderVerificationRunResult = DRAVOLIORenderVerificationRunner.Run(targets,
                                                                                              store,
                                                                                              capture,
                                                                                              options,
                                                                                              gatewayProgress)
            ' Diff PNGs are written after the runner finishes and before entries are built.
            ' Progress in this step moves from 87 to 96.
            FinalizeDifferenceArtifacts(store, runResult.Diffs, progress, totalScenarios)
            Dim entries As IReadOnlyList(Of DRAVOLIORenderVerificationEntry) = CreateEntries(targets, store, runResult)

            ReportProgress(progress,
                           totalScenarios,
                           totalScenarios,
                           "Render Verification snapshot is ready.",
                           "",
                           "",
                           100)

            ' The snapshot takes its four directories from the store, so they reflect the resolved
            ' output root rather than the raw argument.
            Return New DRAVOLIORenderVerificationSnapshot(store.RootDirectory,
                                                     store.BaselineDirectory,
                                                     store.CurrentDirectory,
                                                     store.DifferenceDirectory,
                                                     entries)
        End Function

        ''' <summary>
        ''' Picks the root directory, then appends a themes subfolder only when a theme id is given.
        ''' For example, root C:\out with theme "High Contrast" gives C:\out\themes\High Contrast.
        ''' </summary>
        Private Shared Function ResolveOutputDirectory(outputDirectory As String,
                                                       themeId As String) As String
            Dim effectiveOutputDirectory As String = If(String.IsNullOrWhiteSpace(outputDirectory),
                                                        DefaultOutputDirectory,
                                                        outputDirectory)
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            If String.IsNullOrWhiteSpace(normalizedThemeId) Then
                Return effectiveOutputDirectory
            End If

            Return Path.Combine(effectiveOutputDirectory,
                                "themes",
                                SanitizePathSegment(normalizedThemeId))
        End Function

        Private Shared Function CreateThemeScopedTargets(targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget),
                                                         themeId As String) As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            ' With no theme, or nothing to scope, the original list is returned unchanged,
            ' including any null targets. The scoped copy drops null targets and null scenarios.
            If String.IsNullOrWhiteSpace(normalizedThemeId) OrElse targets Is Nothing OrElse targets.Count = 0 Then
                Return targets
            End If

            Dim scoped As New List(Of DRAVOLIORenderVerificationTarget)(targets.Count)
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target IsNot Nothing Then
                    scoped.Add(CreateThemeScopedTarget(target, normalizedThemeId))
                End If
            Next

            Return scoped
        End Function

        Private Shared Function CreateThemeScopedTarget(target As DRAVOLIORenderVerificationTarget,
                                                        themeId As String) As DRAVOLIORenderVerificationTarget
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                If scenario IsNot Nothing Then
                    scenarios.Add(CreateThemeScopedScenario(scenario, themeId))
                End If
            Next

            ' The rebuilt target keeps its id and display name and holds only the rescoped,
            ' non-null scenarios.
            Return New DRAVOLIORenderVerificationTarget(target.Id,
                                                   target.DisplayName,
                                                   scenarios)
        End Function

        Private Shared Function CreateThemeScopedScenario(scenario As DRAVOLIORenderVerificationScenario,
                                                          themeId As String) As DRAVOLIORenderVerificationScenario
            ' Every scenario value is copied except the theme argument, which is replaced by
            ' themeId. Scenario ids stay the same, so entries still match diffs by id.
            Return New DRAVOLIORenderVerificationScenario(scenario.Id,
                                                     scenario.ComponentKey,
                                                     scenario.DisplayName,
                                                     scenario.StateKey,
                                                     themeId,
                                                     scenario.DpiScale,
                                                     scenario.WidthPx,
                                                     scenario.HeightPx,
                                                     scenario.Tags)
        End Function

        Private Shared Function NormalizeThemeId(themeId As String) As String
            Return If(themeId, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Turns a theme id into one folder name by replacing each character that file names cannot
        ''' contain with an underscore. On Windows, for example, "Dark:HC" becomes "Dark_HC". A
        ''' blank value becomes "default".
        ''' </summary>
        Private Shared Function SanitizePathSegment(value As String) As String
            Dim safe As String = If(value, String.Empty).Trim()
            If safe.Length = 0 Then
                Return "default"
            End If

            For Each invalidCharacter As Char In Path.GetInvalidFileNameChars()
                safe = safe.Replace(invalidCharacter, "_"c)
            Next

            If safe.Length = 0 Then
                safe = "default"
            End If

            Return safe
        End Function

        ''' <summary>
        ''' Counts the same scenarios the other helpers visit, skipping null targets and null
        ''' scenarios. A null sequence counts as 0.
        ''' </summary>
        Private Shared Function CountScenarios(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As Integer
            If targets Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target IsNot Nothing Then
                    For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                        If scenario IsNot Nothing Then
                            count += 1
                        End If
                    Next
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' Does nothing without a reporter. The override defaults to NaN and is passed through
        ''' unchanged in the progress info.
        ''' </summary>
        Friend Shared Sub ReportProgress(progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo),
                                         completedScenarios As Integer,
                                         totalScenarios As Integer,
                                         statusText As String,
                                         currentTarget As String,
                                         currentScenario As String,
                                         Optional percentOverride As Double = Double.NaN)
            If progress Is Nothing Then
                Return
            End If

            progress.Report(New DRAVOLIORenderVerificationProgressInfo(completedScenarios,
                                                                  totalScenarios,
                                                                  statusText,
                                                                  currentTarget,
                                                                  currentScenario,
                                                                  percentOverride))
        End Sub

        ''' <summary>
        ''' Wraps the caller's reporter so the runner's progress fits inside the overall scale. Null
        ''' infos are ignored.
        ''' </summary>
        Private NotInheritable Class GatewayProgressReporter
            Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Private ReadOnly _inner As IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Friend Sub New(inner As IProgress(Of DRAVOLIORenderVerificationProgressInfo))
                _inner = inner
            End Sub

            Public Sub Report(info As DRAVOLIORenderVerificationProgressInfo) Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo).Report
                If _inner Is Nothing OrElse info Is Nothing Then
                    Return
                End If

                ' For runner percents from 0 to 100, 0 maps to 5, 50 to 46 and 100 to 87. The
                ' runner band therefore ends exactly where the artifact band starts.
                Dim mappedPercent As Double = 5R + (info.Percent * 0.82R)
                ReportProgress(_inner,
                               info.CompletedScenarios,
                               info.TotalScenarios,
                               info.StatusText,
                               info.CurrentTarget,
                               info.CurrentScenario,
                               mappedPercent)
            End Sub
        End Class

        Private Shared Function CreateGatewayProgress(progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo)) As IProgress(Of DRAVOLIORenderVerificationProgressInfo)
            If progress Is Nothing Then
                Return Nothing
            End If

            Return New GatewayProgressReporter(progress)
        End Function

        Private Shared Sub FinalizeDifferenceArtifacts(store As DRAVOLIORenderBaselineStore,
                                                       diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult),
                                                       progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo),
                                                       totalScenarios As Integer)
            ' With no diffs at all, progress jumps straight to 96 and nothing is written.
            If diffs Is Nothing OrElse diffs.Count = 0 Then
                ReportProgress(progress,
                               totalScenarios,
                               totalScenarios,
                               "No render-verification results were available for diff artifact finalization.",
                               "",
                               "",
                               96)
                Return
            End If

            ' The diffs needing an artifact are collected up front so their count can serve as the
            ' denominator for percentages and for the "n/total" status text.
            Dim artifactDiffs As IReadOnlyList(Of DRAVOLIORenderDiffResult) = diffs.Where(Function(diff) DRAVOLIORenderDifferenceImageWriter.RequiresDifferenceArtifact(diff)).ToArray()
            If artifactDiffs.Count = 0 Then
                ' Even when no PNG is needed, WriteDifference is still called for every diff. The
                ' status text that follows reports that stale diff artifacts were cleared.
                For Each diff As DRAVOLIORenderDiffResult In diffs
                    DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                Next

                ReportProgress(progress,
                               totalScenarios,
                               totalScenarios,
                               "No visual-difference PNG artifacts are required; stale diff artifacts were cleared.",
                               "",
                               "",
                               96)
                Return
            End If

            ' The write index advances only for diffs that need an artifact. Diffs that need none
            ' are written silently and never move the progress.
            Dim writeIndex As Integer = 0
            For Each diff As DRAVOLIORenderDiffResult In diffs
                If Not DRAVOLIORenderDifferenceImageWriter.RequiresDifferenceArtifact(diff) Then
                    DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                    Continue For
                End If

                ' A null diff or scenario gives an empty label rather than an exception.
                Dim scenarioLabel As String = If(diff Is Nothing OrElse diff.Scenario Is Nothing, "", diff.Scenario.DisplayName)
                ' Each artifact write reports a start and an end percent within 87 to 96. For
                ' example, with 3 artifacts the starts are 87, 90 and 93, and the ends are 90, 93
                ' and 96.
                Dim startPercent As Double = 87R + ((CDbl(writeIndex) / CDbl(artifactDiffs.Count)) * 9R)
                ReportProgress(progress,
                               totalScenarios,
                               totalScenarios,
                               "Writing visual-difference PNG artifact " & (writeIndex + 1I).ToString(CultureInfo.InvariantCulture) & "/" & artifactDiffs.Count.ToString(CultureInfo.InvariantCulture) & "...",
                               "",
                               scenarioLabel,
                               startPercent)

                DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                writeIndex += 1I

                Dim percent As Double = 87R + ((CDbl(writeIndex) / CDbl(artifactDiffs.Count)) * 9R)
                ReportProgress(progress,
                               totalScenarios,
                               totalScenarios,
                               "Visual-difference PNG artifact written.",
                               "",
                               scenarioLabel,
                               percent)
            Next
        End Sub

        Private Shared Function CreateEntries(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget),
                                              store As DRAVOLIORenderBaselineStore,
                                              result As DRAVOLIORenderVerificationRunResult) As IReadOnlyList(Of DRAVOLIORenderVerificationEntry)
            Dim entries As New List(Of DRAVOLIORenderVerificationEntry)()
            If targets Is Nothing OrElse result Is Nothing Then
                Return entries
            End If

            ' Ids match case-insensitively. When two diffs share an id, the first one wins, and
            ' diffs without a usable scenario id are ignored.
            Dim diffsByScenarioId As New Dictionary(Of String, DRAVOLIORenderDiffResult)(StringComparer.OrdinalIgnoreCase)
            For Each diff As DRAVOLIORenderDiffResult In result.Diffs
                If diff IsNot Nothing AndAlso
                   diff.Scenario IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(diff.Scenario.Id) AndAlso
                   Not diffsByScenarioId.ContainsKey(diff.Scenario.Id) Then
                    diffsByScenarioId.Add(diff.Scenario.Id, diff)
                End If
            Next

            ' Walking the targets, not the diffs, puts entries in catalog order. A scenario with a
            ' blank id or without a matching diff gets no entry.
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing OrElse String.IsNullOrWhiteSpace(scenario.Id) Then
                        Continue For
                    End If

                    Dim diff As DRAVOLIORenderDiffResult = Nothing
                    If diffsByScenarioId.TryGetValue(scenario.Id, diff) Then
                        entries.Add(CreateEntry(target, scenario, store, diff))
                    End If
                Next
            Next

            Return entries
        End Function

        ''' <summary>
        ''' Stops at the first scenario whose baseline is missing, so CreateSnapshotFromTargets
        ''' falls back to CreateMissing for the whole run.
        ''' </summary>
        Private Shared Function AllBaselinesExist(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget),
                                                  store As DRAVOLIORenderBaselineStore) As Boolean
            If targets Is Nothing OrElse store Is Nothing Then
                Return False
            End If

            Dim sawScenario As Boolean = False
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing Then
                        Continue For
                    End If

                    sawScenario = True
                    If Not store.BaselineExists(scenario) Then
                        Return False
                    End If
                Next
            Next

            ' A catalog with no scenarios returns False, which forces CreateMissing mode.
            Return sawScenario
        End Function

        ''' <summary>
        ''' The diff is never Nothing here, because CreateEntries adds only non-null diffs to its
        ''' lookup. The three file paths come from the store, so they follow the same output root as
        ''' the snapshot directories.
        ''' </summary>
        Private Shared Function CreateEntry(target As DRAVOLIORenderVerificationTarget,
                                            scenario As DRAVOLIORenderVerificationScenario,
                                            store As DRAVOLIORenderBaselineStore,
                                            diff As DRAVOLIORenderDiffResult) As DRAVOLIORenderVerificationEntry
            Return New DRAVOLIORenderVerificationEntry(target.Id,
                                                  target.DisplayName,
                                                  scenario.Id,
                                                  scenario.DisplayName,
                                                  scenario.ComponentKey,
                                                  scenario.StateKey,
                                                  scenario.ThemeKey,
                                                  scenario.DpiScale,
                                                  scenario.WidthPx,
                                                  scenario.HeightPx,
                                                  store.GetBaselinePath(scenario),
                                                  store.GetCurrentPath(scenario),
                                                  store.GetDifferencePath(scenario),
                                                  diff.Outcome,
                                                  diff.PixelCount,
                                                  diff.DifferentPixelCount,
                                                  diff.MaxChannelDelta,
                                                  diff.DifferenceRatio,
                                                  diff.Message)
        End Function
    End Class
End Namespace
