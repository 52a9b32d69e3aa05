' Runs and scores synthetic readiness checks for virtualized list and tile views, and keeps each
' outcome in an immutable report. The list-view gate builds a 100,000-item synthetic source and a
' variable-height probe, then drives one coordinator through four linear planning passes in a
' fixed order. Each pass feeds the probe's resolver call count and the coordinator's diagnostics
' into running maxima and pass counters, which are passed by reference, and adds a finding for any
' out-of-range value. The report then combines those counters with its own thresholds to decide
' readiness.
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports Privarex.UI.Components

Namespace Virtualization

    ''' <summary>
    ''' Immutable outcome of the list-view bounded measurement check; IsReady holds only when no
    ''' finding was recorded and all three proof properties pass.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewBoundedMeasurementReport

        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        ''' <summary>
        ''' Negative counts are clamped to zero, so a later comparison such as "&gt; 0" never sees a
        ''' negative value.
        ''' </summary>
        Friend Sub New(logicalItemCount As Integer,
                       maxMeasuredResolverCallsPerPass As Integer,
                       maxObservedResolverCallsPerPass As Integer,
                       maxCachedMeasurementsPerPass As Integer,
                       passCount As Integer,
                       provedInvalidationPassCount As Integer,
                       distinctMeasuredExtentCount As Integer,
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Me.LogicalItemCount = Math.Max(0, logicalItemCount)
            Me.MaxMeasuredResolverCallsPerPass = Math.Max(0, maxMeasuredResolverCallsPerPass)
            Me.MaxObservedResolverCallsPerPass = Math.Max(0, maxObservedResolverCallsPerPass)
            Me.MaxCachedMeasurementsPerPass = Math.Max(0, maxCachedMeasurementsPerPass)
            Me.PassCount = Math.Max(0, passCount)
            Me.ProvedInvalidationPassCount = Math.Max(0, provedInvalidationPassCount)
            Me.DistinctMeasuredExtentCount = Math.Max(0, distinctMeasuredExtentCount)
            ' Null entries and a null sequence are both accepted: a null sequence becomes an empty
            ' list and null findings are dropped. ToList copies the input, so later changes to the
            ' caller's list do not reach this report.
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(
                    Function(finding As DRAVOLIOVirtualizationReadinessFinding) finding IsNot Nothing).ToList()
            )
        End Sub

        Friend ReadOnly Property LogicalItemCount As Integer

        Friend ReadOnly Property MaxMeasuredResolverCallsPerPass As Integer

        Friend ReadOnly Property MaxObservedResolverCallsPerPass As Integer

        Friend ReadOnly Property MaxCachedMeasurementsPerPass As Integer

        Friend ReadOnly Property PassCount As Integer

        Friend ReadOnly Property ProvedInvalidationPassCount As Integer

        Friend ReadOnly Property DistinctMeasuredExtentCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property HasFindings As Boolean
            Get
                Return _findings.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' The thresholds repeat the gate's Required* constants (100000, 4, 3, 3); if those
        ''' constants change, these literals must change with them.
        ''' </summary>
        Friend ReadOnly Property Proves100kVariableHeightInvalidation As Boolean
            Get
                Return LogicalItemCount >= 100000 AndAlso
                       PassCount >= 4 AndAlso
                       ProvedInvalidationPassCount >= 3 AndAlso
                       DistinctMeasuredExtentCount >= 3
            End Get
        End Property

        ''' <summary>
        ''' True only for a positive count no greater than the gate's cap and below the item count.
        ''' For example, 40 observed calls with a cap of 64 and 100,000 items gives True; 0 calls
        ''' gives False, because a pass that measured nothing proves nothing.
        ''' </summary>
        Friend ReadOnly Property IsResolverMeasurementBounded As Boolean
            Get
                Return MaxObservedResolverCallsPerPass > 0 AndAlso
                       MaxObservedResolverCallsPerPass <= MaxMeasuredResolverCallsPerPass AndAlso
                       MaxObservedResolverCallsPerPass < LogicalItemCount
            End Get
        End Property

        ''' <summary>
        ''' Uses the same three bounds as the resolver check, applied to the largest cached
        ''' measurement count seen across passes.
        ''' </summary>
        Friend ReadOnly Property IsCacheMeasurementSparse As Boolean
            Get
                Return MaxCachedMeasurementsPerPass > 0 AndAlso
                       MaxCachedMeasurementsPerPass <= MaxMeasuredResolverCallsPerPass AndAlso
                       MaxCachedMeasurementsPerPass < LogicalItemCount
            End Get
        End Property

        ''' <summary>
        ''' A report can satisfy all three proofs and still not be ready, because any recorded
        ''' finding blocks readiness by itself.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not HasFindings AndAlso
                       Proves100kVariableHeightInvalidation AndAlso
                       IsResolverMeasurementBounded AndAlso
                       IsCacheMeasurementSparse
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Static-only gate: it builds a synthetic workload, runs planning passes against it and turns
    ''' the results into a DRAVOLIOListViewBoundedMeasurementReport.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewBoundedMeasurementGate

        ''' <summary>
        ''' These minimums match the literals in the report's Proves100kVariableHeightInvalidation,
        ''' and Evaluate runs exactly four passes, three of them invalidation passes, to meet them.
        ''' </summary>
        Friend Const RequiredLogicalItemCount As Integer = 100000
        Friend Const RequiredMeasurementPassCount As Integer = 4
        Friend Const RequiredInvalidationPassCount As Integer = 3
        Friend Const RequiredDistinctMeasuredExtentCount As Integer = 3
        ''' <summary>
        ''' The per-pass cap on resolver calls and on cached measurements; the tile-grid report also
        ''' uses it as its realized-row cap.
        ''' </summary>
        Friend Const MaxMeasuredResolverCallsPerPass As Integer = 64
        ''' <summary>
        ''' Finding codes; a pass can add more than one of them, for example an unbounded resolver
        ''' count and an unbounded cache count together.
        ''' </summary>
        Friend Const UnboundedResolverCallCode As String = "DRAVOLIOListViewVirtualization.UnboundedResolverMeasurement"
        Friend Const UnboundedCacheMeasurementCode As String = "DRAVOLIOListViewVirtualization.UnboundedCacheMeasurement"
        Friend Const MissingVariableHeightCode As String = "DRAVOLIOListViewVirtualization.MissingVariableHeightProof"
        Friend Const InvalidPlanCode As String = "DRAVOLIOListViewVirtualization.InvalidPlan"
        Friend Const ExceptionCode As String = "DRAVOLIOListViewVirtualization.Exception"
        ''' <summary>
        ''' With 24 px rows, the 240 px viewport holds about 10 rows, so a bounded plan should need
        ''' far fewer than 64 measurements.
        ''' </summary>
        Private Const DefaultExtentPx As Single = 24.0F
        Private Const ViewportHeightPx As Single = 240.0F
        Private Const ViewportWidthPx As Single = 520.0F

        ''' <summary>
        ''' The private constructor prevents instances; callers use only the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Entry point. It never lets an exception escape: any throw from Evaluate becomes an Error
        ''' finding plus a report that cannot pass.
        ''' </summary>
        Friend Shared Function EvaluateDefault() As DRAVOLIOListViewBoundedMeasurementReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            Try
                Return Evaluate(findings)
            Catch ex As Exception
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ExceptionCode,
                    "DRAVOLIOListView bounded measurement proof threw: " & ex.GetType().Name & " - " & ex.Message,
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                ' The failure report sets observed and cached counts to 100,000 and all pass
                ' counts to 0. That fails every proof (for example, 100000 > 64 fails the bounded
                ' check), so IsReady is False even apart from the finding.
                Return New DRAVOLIOListViewBoundedMeasurementReport(
                    RequiredLogicalItemCount,
                    MaxMeasuredResolverCallsPerPass,
                    RequiredLogicalItemCount,
                    RequiredLogicalItemCount,
                    0,
                    0,
                    0,
                    findings)
            End Try
        End Function

        ''' <summary>
        ''' Runs four passes against one shared coordinator and probe, so the coordinator keeps
        ''' state from pass to pass. The order matters because each pass is compared with the one
        ''' before it.
        ''' </summary>
        Private Shared Function Evaluate(findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As DRAVOLIOListViewBoundedMeasurementReport
            ' A lightweight source that reports 100,000 items without allocating them.
            Dim items As IReadOnlyList(Of DRAVOLIOListViewItem) = New SyntheticListViewItems(RequiredLogicalItemCount)
            Dim coordinator As New DRAVOLIOListViewVirtualizationCoordinator()
            Dim probe As New VariableHeightMeasurementProbe(DefaultExtentPx)
            Dim maxObservedResolverCalls As Integer = 0
            Dim maxCachedMeasurements As Integer = 0
            Dim passCount As Integer = 0
            Dim invalidationPassCount As Integer = 0
            ' The viewport is fixed for every pass, so only the theme, DPI, offset and revisions
            ' vary.
            Dim viewport As New SkiaSharp.SKRect(0, 0, ViewportWidthPx, ViewportHeightPx)

            ' The baseline pass sets up the coordinator's state. It expects no invalidation and
            ' does not add to the invalidation count.
            RunMeasurementPass("baseline", coordinator, items, probe, CreateThemeContext(1, 1.0F), viewport, 0.0F,
                               1, 1, DRAVOLIOVirtualizationInvalidationReason.None, False, findings,
                               maxObservedResolverCalls, maxCachedMeasurements, passCount, invalidationPassCount)
            ' Only the theme stamp changes (1 to 2), so ThemeChanged is the expected reason.
            RunMeasurementPass("theme-invalidation", coordinator, items, probe, CreateThemeContext(2, 1.0F), viewport, 0.0F,
                               1, 1, DRAVOLIOVirtualizationInvalidationReason.ThemeChanged, True, findings,
                               maxObservedResolverCalls, maxCachedMeasurements, passCount, invalidationPassCount)
            ' The theme stamp stays at 2 and DPI goes from 1.0 to 1.25, so DpiChanged is the
            ' expected reason.
            RunMeasurementPass("dpi-invalidation", coordinator, items, probe, CreateThemeContext(2, 1.25F), viewport, 0.0F,
                               1, 1, DRAVOLIOVirtualizationInvalidationReason.DpiChanged, True, findings,
                               maxObservedResolverCalls, maxCachedMeasurements, passCount, invalidationPassCount)
            ' With the nominal 24 px rows, 100,000 items span about 2,400,000 px, so this offset
            ' lands about three quarters of the way down the list.
            Dim deepScrollOffsetPx = 1800000.0F
            ' The theme and DPI repeat the previous pass, and only the revisions rise from 1 to 2,
            ' so ItemCollectionChanged is the expected reason.
            RunMeasurementPass("deep-scroll-item-invalidation", coordinator, items, probe, CreateThemeContext(2, 1.25F), viewport, deepScrollOffsetPx,
                               2, 2, DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged, True, findings,
                               maxObservedResolverCalls, maxCachedMeasurements, passCount, invalidationPassCount)

            ' The distinct-extent set builds up across all four passes, so this check runs once,
            ' after they finish.
            If probe.DistinctMeasuredExtentCount < RequiredDistinctMeasuredExtentCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    MissingVariableHeightCode,
                    "DRAVOLIOListView bounded measurement proof did not observe enough variable item extents. DistinctExtents=" & probe.DistinctMeasuredExtentCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' The report gets the observed maxima even when findings were added, so its proof
            ' properties still reflect what was measured.
            Return New DRAVOLIOListViewBoundedMeasurementReport(
                RequiredLogicalItemCount,
                MaxMeasuredResolverCallsPerPass,
                maxObservedResolverCalls,
                maxCachedMeasurements,
                passCount,
                invalidationPassCount,
                probe.DistinctMeasuredExtentCount,
                findings)
        End Function

        ''' <summary>
        ''' Runs one planning pass and updates the shared counters passed ByRef. A pass that fails a
        ''' check adds a finding, and some failures return early, skipping the later checks.
        ''' </summary>
        Private Shared Sub RunMeasurementPass(name As String,
                                              coordinator As DRAVOLIOListViewVirtualizationCoordinator,
                                              items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                              probe As VariableHeightMeasurementProbe,
                                              themeContext As Theming.DRAVOLIOThemeContext,
                                              viewport As SkiaSharp.SKRect,
                                              offsetPx As Single,
                                              itemCollectionRevision As Integer,
                                              layoutRevision As Integer,
                                              expectedInvalidation As DRAVOLIOVirtualizationInvalidationReason,
                                              isInvalidationPass As Boolean,
                                              findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
                                              ByRef maxObservedResolverCalls As Integer,
                                              ByRef maxCachedMeasurements As Integer,
                                              ByRef passCount As Integer,
                                              ByRef invalidationPassCount As Integer)
            ' The probe's per-pass call count is reset here, so PassResolverCallCount counts only
            ' the calls made during this pass.
            probe.BeginPass()
            ' The probe's ResolveExtentPx is passed as the extent callback, which is how the probe
            ' counts resolver calls. Negative offsets are clamped to 0.
            Dim plan As DRAVOLIOVirtualizationRealizationPlan =
                coordinator.PrepareLinearPlan(themeContext, items, DRAVOLIOListViewMode.Details, DefaultExtentPx, viewport,
                                              Math.Max(0.0F, offsetPx), itemCollectionRevision, layoutRevision,
                                              AddressOf probe.ResolveExtentPx)
            ' The pass count goes up before any validation, so a pass that yields an invalid plan
            ' still counts toward the minimum of four.
            passCount += 1

            ' The observed maximum is recorded before the plan check, so calls made during a pass
            ' whose plan is rejected are still counted.
            maxObservedResolverCalls = Math.Max(maxObservedResolverCalls, probe.PassResolverCallCount)
            ' A null, empty or zero-extent plan ends the pass here. That skips the cache and
            ' invalidation checks, so the invalidation count does not go up.
            If plan Is Nothing OrElse plan.IsEmpty OrElse plan.RealizedCount <= 0 OrElse plan.TotalExtentPx <= 0.0F Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidPlanCode,
                    "DRAVOLIOListView bounded measurement proof produced an invalid plan for " & name & ".",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return
            End If

            ' A count is rejected when it is zero, above 64, or at or above the item count. The
            ' last condition can only matter if the cap ever reaches 100,000 or more.
            If probe.PassResolverCallCount <= 0 OrElse
               probe.PassResolverCallCount > MaxMeasuredResolverCallsPerPass OrElse
               probe.PassResolverCallCount >= RequiredLogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    UnboundedResolverCallCode,
                    "DRAVOLIOListView bounded measurement proof rejected resolver call count for " & name & ". Calls=" & probe.PassResolverCallCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            Dim diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot = coordinator.LinearDiagnosticsSnapshot
            ' The coordinator's cached measurement count is held to the same bounds as the
            ' resolver calls; a missing snapshot is also rejected.
            If diagnostics Is Nothing OrElse
               diagnostics.MeasurementCount <= 0 OrElse
               diagnostics.MeasurementCount > MaxMeasuredResolverCallsPerPass OrElse
               diagnostics.MeasurementCount >= RequiredLogicalItemCount Then
                Dim measurements As String = If(diagnostics Is Nothing,
                                                "<none>",
                                                diagnostics.MeasurementCount.ToString(CultureInfo.InvariantCulture))
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    UnboundedCacheMeasurementCode,
                    "DRAVOLIOListView bounded measurement proof rejected cached measurement count for " & name & ". Measurements=" & measurements,
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            Else
                ' Only in-range counts raise the cached maximum, so a rejected count leaves it
                ' unchanged and the failure shows up as a finding instead.
                maxCachedMeasurements = Math.Max(maxCachedMeasurements, diagnostics.MeasurementCount)
            End If

            If isInvalidationPass Then
                ' ItemExtentChanged is accepted in place of the expected reason. A missing
                ' snapshot or any other reason ends the pass without adding to the invalidation
                ' count.
                If diagnostics Is Nothing OrElse Not AcceptInvalidationReason(diagnostics.LastInvalidationReason, expectedInvalidation) Then
                    Dim actual As String = If(diagnostics Is Nothing,
                                              "<none>",
                                              diagnostics.LastInvalidationReason.ToString())
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidPlanCode,
                        "DRAVOLIOListView bounded measurement proof rejected invalidation reason for " & name & ". Expected=" & expectedInvalidation.ToString() & " or ItemExtentChanged; Actual=" & actual & ".",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                    Return
                End If

                ' Only invalidation passes whose reason is accepted reach this line, which is what
                ' feeds ProvedInvalidationPassCount.
                invalidationPassCount += 1
            End If
        End Sub

        ''' <summary>
        ''' For example, expected DpiChanged with actual ItemExtentChanged returns True, while
        ''' actual ThemeChanged returns False.
        ''' </summary>
        Private Shared Function AcceptInvalidationReason(actual As DRAVOLIOVirtualizationInvalidationReason,
                                                         expected As DRAVOLIOVirtualizationInvalidationReason) As Boolean
            Return actual = expected OrElse
                   actual = DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged
        End Function

        ''' <summary>
        ''' Typography scale is fixed at 1.0 and the current core theme is reused, so only the DPI
        ''' and theme stamp vary between calls.
        ''' </summary>
        Private Shared Function CreateThemeContext(themeStamp As Integer, dpi As Single) As Theming.DRAVOLIOThemeContext
            Return New Theming.DRAVOLIOThemeContext(dpi, New Values.DRAVOLIOTypography(1.0F), Theming.ThemeManager.CurrentCore, themeStamp)
        End Function

        ''' <summary>
        ''' A deterministic extent resolver that counts its calls in each pass and records, across
        ''' all passes, every distinct raw extent it computes.
        ''' </summary>
        Private NotInheritable Class VariableHeightMeasurementProbe

            Private ReadOnly _defaultExtentPx As Single
            ''' <summary>
            ''' Extents are stored as integer hundredths of a pixel, so values that differ only
            ''' below 0.01 px count as one extent.
            ''' </summary>
            Private ReadOnly _distinctExtentCodes As HashSet(Of Integer)
            Private _passResolverCallCount As Integer

            Friend Sub New(defaultExtentPx As Single)
                ' A floor of 1 px keeps the default extent positive.
                _defaultExtentPx = Math.Max(1.0F, defaultExtentPx)
                _passResolverCallCount = 0
                _distinctExtentCodes = New HashSet(Of Integer)()
            End Sub

            Friend ReadOnly Property PassResolverCallCount As Integer
                Get
                    Return _passResolverCallCount
                End Get
            End Property

            Friend ReadOnly Property DistinctMeasuredExtentCount As Integer
                Get
                    Return _distinctExtentCodes.Count
                End Get
            End Property

            Friend Sub BeginPass()
                _passResolverCallCount = 0
            End Sub

            ''' <summary>
            ''' Called once for each item the coordinator measures. Each call adds to the pass
            ''' count, whether or not the index was seen before.
            ''' </summary>
            Friend Function ResolveExtentPx(index As Integer) As Single
                _passResolverCallCount += 1

                Dim extent As Single = _defaultExtentPx
                ' The Mod 11 test runs first, so an index divisible by both 11 and 7 gets the tall
                ' extent. With a 24 px default: index 77 gives 33, index 14 gives 19 and index 5
                ' gives 24. That yields codes 3300, 1900 and 2400, which is the three distinct
                ' extents required.
                If index Mod 11 = 0 Then
                    extent = _defaultExtentPx + 9.0F
                ElseIf index Mod 7 = 0 Then
                    extent = _defaultExtentPx - 5.0F
                End If

                ' The raw extent is recorded before the 1 px floor below, so a negative raw value
                ' would be counted as its own code.
                _distinctExtentCodes.Add(CInt(extent * 100.0F))
                Return Math.Max(1.0F, extent)
            End Function

        End Class

        ''' <summary>
        ''' A read-only list of a fixed length in which every index returns the same shared item, so
        ''' the 100,000-item source allocates only one item.
        ''' </summary>
        Private NotInheritable Class SyntheticListViewItems
            Implements IReadOnlyList(Of DRAVOLIOListViewItem)

            Private ReadOnly _count As Integer
            Private Shared ReadOnly _item As DRAVOLIOListViewItem =
                DRAVOLIOListViewItem.Create("Synthetic variable-height row")

            Friend Sub New(count As Integer)
                _count = Math.Max(0, count)
            End Sub

            Default Public ReadOnly Property Item(index As Integer) As DRAVOLIOListViewItem Implements IReadOnlyList(Of DRAVOLIOListViewItem).Item
                Get
                    ' Out-of-range indexes throw, as a real list would, so a coordinator that
                    ' reads past the count fails inside the try in EvaluateDefault.
                    If index < 0 OrElse index >= _count Then
                        Throw New ArgumentOutOfRangeException(NameOf(index))
                    End If

                    Return _item
                End Get
            End Property

            Public ReadOnly Property Count As Integer Implements IReadOnlyList(Of DRAVOLIOListViewItem).Count
                Get
                    Return _count
                End Get
            End Property

            ''' <summary>
            ''' Yields the shared item Count times; enumerating the whole list still walks all
            ''' 100,000 positions.
            ''' </summary>
            Public Iterator Function GetEnumerator() As IEnumerator(Of DRAVOLIOListViewItem) Implements IEnumerable(Of DRAVOLIOListViewItem).GetEnumerator
                For i As Integer = 0 To _count - 1
                    Yield _item
                Next
            End Function

            Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Immutable outcome of a tile-grid planning check, built the same way as the list-view report.
    ''' Null findings are dropped and negative counts are clamped.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileBoxSinglePlanningReport

        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        Friend Sub New(logicalItemCount As Integer,
                       passCount As Integer,
                       scrollExtentResolvedBeforePlanningPassCount As Integer,
                       maxPrepareGridPlanCallsPerPass As Integer,
                       duplicatePlanningPassCount As Integer,
                       maxRealizedRowsPerPass As Integer,
                       minResolvedScrollExtentPx As Single,
                       maxResolvedScrollExtentPx As Single,
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Me.LogicalItemCount = Math.Max(0, logicalItemCount)
            Me.PassCount = Math.Max(0, passCount)
            Me.ScrollExtentResolvedBeforePlanningPassCount = Math.Max(0, scrollExtentResolvedBeforePlanningPassCount)
            Me.MaxPrepareGridPlanCallsPerPass = Math.Max(0, maxPrepareGridPlanCallsPerPass)
            Me.DuplicatePlanningPassCount = Math.Max(0, duplicatePlanningPassCount)
            Me.MaxRealizedRowsPerPass = Math.Max(0, maxRealizedRowsPerPass)
            ' Scroll extents go through the numeric guard and are then floored at zero, so the
            ' comparisons below never see a negative extent.
            Me.MinResolvedScrollExtentPx = Math.Max(0.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(minResolvedScrollExtentPx))
            Me.MaxResolvedScrollExtentPx = Math.Max(0.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(maxResolvedScrollExtentPx))
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(
                    Function(finding As DRAVOLIOVirtualizationReadinessFinding) finding IsNot Nothing).ToList()
            )
        End Sub

        Friend ReadOnly Property LogicalItemCount As Integer

        Friend ReadOnly Property PassCount As Integer

        Friend ReadOnly Property ScrollExtentResolvedBeforePlanningPassCount As Integer

        Friend ReadOnly Property MaxPrepareGridPlanCallsPerPass As Integer

        Friend ReadOnly Property DuplicatePlanningPassCount As Integer

        Friend ReadOnly Property MaxRealizedRowsPerPass As Integer

        Friend ReadOnly Property MinResolvedScrollExtentPx As Single

        Friend ReadOnly Property MaxResolvedScrollExtentPx As Single

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property HasFindings As Boolean
            Get
                Return _findings.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' A per-pass maximum of 0 PrepareGridPlan calls still passes the "&lt;= 1" test; only
        ''' duplicate planning passes or more than one call per pass fail it.
        ''' </summary>
        Friend ReadOnly Property Proves100kTileGridSinglePlanning As Boolean
            Get
                Return LogicalItemCount >= 100000 AndAlso
                       PassCount >= 4 AndAlso
                       MaxPrepareGridPlanCallsPerPass <= 1 AndAlso
                       DuplicatePlanningPassCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Needs at least four passes that resolved the scroll extent before planning, plus a
        ''' positive, ordered min/max extent range.
        ''' </summary>
        Friend ReadOnly Property ProvesScrollExtentResolvedBeforePlanning As Boolean
            Get
                Return ScrollExtentResolvedBeforePlanningPassCount >= 4 AndAlso
                       MaxResolvedScrollExtentPx > 0.0F AndAlso
                       MaxResolvedScrollExtentPx >= MinResolvedScrollExtentPx
            End Get
        End Property

        ''' <summary>
        ''' The realized-row cap is borrowed from the list-view gate's 64, so changing that constant
        ''' changes this proof too.
        ''' </summary>
        Friend ReadOnly Property ProvesBoundedTileGridRealization As Boolean
            Get
                Return MaxRealizedRowsPerPass > 0 AndAlso
                       MaxRealizedRowsPerPass <= DRAVOLIOListViewBoundedMeasurementGate.MaxMeasuredResolverCallsPerPass AndAlso
                       MaxRealizedRowsPerPass < LogicalItemCount
            End Get
        End Property

        ''' <summary>
        ''' As with the list-view report, any finding blocks readiness even when all three proofs
        ''' pass.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not HasFindings AndAlso
                       Proves100kTileGridSinglePlanning AndAlso
                       ProvesScrollExtentResolvedBeforePlanning AndAlso
                       ProvesBoundedTileGridRealization
            End Get
        End Property

    End Class

End Namespace
