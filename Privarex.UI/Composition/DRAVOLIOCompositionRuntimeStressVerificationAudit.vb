' Drives a fixed set of probes against Composition scroll state, the retained-scroll scalability
' policy and the vertical scroll layout node, and uses reflection to confirm that certain
' lifecycle and refresh-diagnostic members exist, turning each failed expectation into an error
' finding. VerifyCurrent calls the five verifiers in a fixed order, sharing one findings list and
' a ByRef probe counter; only the first also reports the largest hit-test probe count it saw. A
' nested content node emits one placement per row, giving the scroll node oversized
' non-virtualized content to reject. An exception in any verifier stops the remaining ones and
' becomes one error, and when no finding was recorded an info finding is added, so the report's
' list is never empty.
Imports System.Globalization
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Composition
''' <summary>
''' Internal stress/scalability verifier for Composition runtime guarantees.
''' It accepts varying record counts while keeping the default evidence profile
''' focused on bounded input, retained scroll blocking, cleanup ownership, and
''' developer-visible refresh diagnostics.
''' </summary>
Friend NotInheritable Class DRAVOLIOCompositionRuntimeStressVerificationAudit

    ''' <summary>
    ''' Used as the number of scroll requests built and expected back, the row count of the stress
    ''' content node, the record count in the first argument of both policy probes, and the record
    ''' count stored in the report.
    ''' </summary>
    Friend Const DefaultStressScrollRecordCount As Integer = 1000

    ''' <summary>
    ''' Upper bound for both hit-test candidate counts and per-lookup probe counts; a value of zero
    ''' or anything above 16 is reported as unbounded.
    ''' </summary>
    Private Const MaxExpectedLookupProbes As Integer = 16
    ''' <summary>
    ''' Requests are 240 wide, so the viewport probe at x=24 and the scrollbar probe at x=236 both
    ''' fall inside each request's horizontal span.
    ''' </summary>
    Private Const StressViewportWidth As Single = 240.0F
    Private Const StressViewportHeight As Single = 40.0F
    ''' <summary>
    ''' Request tops are 128 apart while each request is only 40 tall, leaving an 88-unit gap
    ''' between neighbouring rects.
    ''' </summary>
    Private Const StressRowSpacing As Single = 128.0F
    ''' <summary>
    ''' Content height 480 against a 40 viewport makes every request scrollable.
    ''' </summary>
    Private Const StressContentHeight As Single = 480.0F
    ''' <summary>
    ''' The same key is used to apply requests, run lookups and clear the owner, so cleanup checks
    ''' see exactly the records this audit created.
    ''' </summary>
    Private Const StressOwnerKey As String = "DRAVOLIOComposition.RuntimeStress.Owner."

    ''' <summary>
    ''' Private constructor; the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the current stress/scalability verification suite.
    ''' </summary>
    Friend Shared Function VerifyCurrent() As DRAVOLIOCompositionRuntimeStressReport
        Dim findings As New List(Of DRAVOLIOCompositionRuntimeStressFinding)()
        Dim probeCount As Integer = 0
        ' Stays zero if the first verifier throws before its first wheel lookup.
        Dim maxLookupProbeCount As Integer = 0

        ' Because all verifiers share one Try, an exception in an early verifier skips every later
        ' one while keeping the probeCount reached so far.
        Try
            VerifyScrollInputStormBoundedLookup(findings, probeCount, maxLookupProbeCount)
            VerifyRetainedScrollScalabilityPolicy(findings, probeCount)
            VerifyRetainedScrollLayoutNodeBlocking(findings, probeCount)
            VerifyLifecycleCleanupEvidence(findings, probeCount)
            VerifyRefreshDiagnosticsEvidence(findings, probeCount)
        Catch ex As Exception
            ' The exception finding is always filed under ScrollInputStormBoundedLookup, whichever
            ' verifier actually threw.
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                     "DRAVOLIOComposition.RuntimeStress.Exception",
                     "Composition runtime stress verification threw before completing: " & ex.GetType().Name & ": " & ex.Message)
        End Try

        ' Only errors are ever added by the verifiers, so an empty list here means every probe met
        ' its expectation.
        If findings.Count = 0 Then
            AddInfo(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                    "DRAVOLIOComposition.RuntimeStress.NoFindings",
                    "All Composition runtime stress verification probes completed without warning or error findings.")
        End If

        Return New DRAVOLIOCompositionRuntimeStressReport(probeCount, DefaultStressScrollRecordCount, maxLookupProbeCount, findings)
    End Function

    Private Shared Sub VerifyScrollInputStormBoundedLookup(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                                           ByRef probeCount As Integer,
                                                           ByRef maxLookupProbeCount As Integer)
        ' The callback passed to the state increments this counter; the value is not checked
        ' afterwards.
        Dim dirtyCount As Integer = 0
        Dim state As New DRAVOLIOCompositionScrollState(Sub() dirtyCount += 1)
        Dim themeContext = CreateStressThemeContext()
        Dim requests = BuildStressScrollRequests(DefaultStressScrollRecordCount)
        probeCount += 1
        ' probeCount is incremented before applying, so a throw during ApplyRequests still counts
        ' the attempted probe.
        state.ApplyRequests(requests, StressOwnerKey, themeContext)

        ' Every one of the 1000 requests must become a record under the owner; any drop or
        ' duplicate shows up as a count mismatch.
        Dim actualRecords As Integer = state.RuntimeRecordCountForOwner(StressOwnerKey)
        If actualRecords <> DefaultStressScrollRecordCount Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollRecordRealization,
                     "DRAVOLIOComposition.RuntimeStress.ScrollRecordCount",
                     "Expected " & DefaultStressScrollRecordCount.ToString(CultureInfo.InvariantCulture) &
                     " Composition scroll records, actual " & actualRecords.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        ' 500 * 128 + 12 = 64012, which lies 12 units inside the request at index 500 (y 64000 to
        ' 64040), so the lookup targets the middle of the list where a linear scan would be
        ' costly.
        Dim middleY As Single = (500 * StressRowSpacing) + 12.0F
        Dim viewportPoint As New SKPoint(24.0F, middleY)
        ' Same row as the viewport point but 4 units from the 240 right edge; it is queried with
        ' the scrollbar flag set to True.
        Dim scrollbarPoint As New SKPoint(236.0F, middleY)
        probeCount += 1
        Dim viewportCandidateCount As Integer = state.RuntimeCandidateCountAt(StressOwnerKey, viewportPoint, False)
        ' Zero candidates counts as a failure too, because the point is known to sit inside a
        ' record.
        If viewportCandidateCount <= 0 OrElse viewportCandidateCount > MaxExpectedLookupProbes Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                     "DRAVOLIOComposition.RuntimeStress.ViewportCandidates",
                     "Viewport hit-test candidates were not bounded. Candidates=" &
                     viewportCandidateCount.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        probeCount += 1
        ' A single wheel step of -120 at the mid-list point; the state exposes how many hit-test
        ' probes that lookup needed.
        state.TryWheelAt(StressOwnerKey, viewportPoint, -120)
        ' Keeps the larger of the wheel and pointer-move probe counts for the report.
        maxLookupProbeCount = Math.Max(maxLookupProbeCount, state.LastHitTestProbeCount)
        If state.LastHitTestProbeCount <= 0 OrElse state.LastHitTestProbeCount > MaxExpectedLookupProbes Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                     "DRAVOLIOComposition.RuntimeStress.WheelProbeCount",
                     "Wheel input lookup was not bounded. ProbeCount=" & state.LastHitTestProbeCount.ToString(CultureInfo.InvariantCulture) &
                     "; CandidateCount=" & state.LastHitTestCandidateCount.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        probeCount += 1
        Dim scrollbarCandidateCount As Integer = state.RuntimeCandidateCountAt(StressOwnerKey, scrollbarPoint, True)
        If scrollbarCandidateCount <= 0 OrElse scrollbarCandidateCount > MaxExpectedLookupProbes Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                     "DRAVOLIOComposition.RuntimeStress.ScrollbarCandidates",
                     "Scrollbar hit-test candidates were not bounded. Candidates=" &
                     scrollbarCandidateCount.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        probeCount += 1
        ' Pointer move over the scrollbar point exercises the hover lookup path, which must also
        ' stay within 16 probes.
        state.TryPointerMoveAt(StressOwnerKey, scrollbarPoint)
        maxLookupProbeCount = Math.Max(maxLookupProbeCount, state.LastHitTestProbeCount)
        If state.LastHitTestProbeCount <= 0 OrElse state.LastHitTestProbeCount > MaxExpectedLookupProbes Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollInputStormBoundedLookup,
                     "DRAVOLIOComposition.RuntimeStress.PointerMoveProbeCount",
                     "Pointer-move lookup was not bounded. ProbeCount=" & state.LastHitTestProbeCount.ToString(CultureInfo.InvariantCulture) &
                     "; CandidateCount=" & state.LastHitTestCandidateCount.ToString(CultureInfo.InvariantCulture) & ".")
        End If

        probeCount += 1
        ' PointerLeave runs before ClearOwner so any hover tracking tied to the owner is released
        ' before the records are removed.
        state.PointerLeave(StressOwnerKey)
        state.ClearOwner(StressOwnerKey)
        ' Both the owner's count and the global count must be zero, since this state instance only
        ' ever held this one owner.
        If state.RuntimeRecordCountForOwner(StressOwnerKey) <> 0 OrElse state.RuntimeRecordCount <> 0 Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.ScrollOwnerCleanup,
                     "DRAVOLIOComposition.RuntimeStress.ScrollOwnerCleanup",
                     "Composition scroll owner cleanup left records attached after the stress recipe. RemainingRecords=" &
                     state.RuntimeRecordCount.ToString(CultureInfo.InvariantCulture) & ".")
        End If
    End Sub

    Private Shared Sub VerifyRetainedScrollScalabilityPolicy(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                                             ByRef probeCount As Integer)
        probeCount += 1
        ' The policy is expected to warn for this exact argument set; a false result is an error.
        If Not DRAVOLIOCompositionScrollScalabilityPolicy.ShouldWarn(128, 64, 400.0F, 1600.0F) Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollScalabilityPolicy,
                     "DRAVOLIOComposition.RuntimeStress.ScrollWarnPolicy",
                     "Retained Composition scroll did not warn at the documented commercial warning threshold.")
        End If

        probeCount += 1
        ' The same policy must block when given 1000 records with these arguments, before any
        ' ControlsLayer change.
        If Not DRAVOLIOCompositionScrollScalabilityPolicy.ShouldBlock(DefaultStressScrollRecordCount, 512, 400.0F, 120000.0F) Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollScalabilityPolicy,
                     "DRAVOLIOComposition.RuntimeStress.ScrollBlockPolicy",
                     "Retained Composition scroll did not block a 1k/10k-style non-virtualized misuse before ControlsLayer mutation.")
        End If

        probeCount += 1
        Dim detail As String = DRAVOLIOCompositionScrollScalabilityPolicy.BuildBlockDetail(DefaultStressScrollRecordCount, 512, 400.0F, 120000.0F)
        ' All three markers are searched ordinally, so they must appear with exact casing; missing
        ' any single one raises the one ScrollBlockDetail error.
        If detail.IndexOf("Action=BlockedBeforeRetainedPlacementPublication", StringComparison.Ordinal) < 0 OrElse
           detail.IndexOf("ControlsLayerAction=BlockedBeforeControlsLayerMutation", StringComparison.Ordinal) < 0 OrElse
           detail.IndexOf("DRAVOLIOVirtualizedItemsSystem", StringComparison.Ordinal) < 0 Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollScalabilityPolicy,
                     "DRAVOLIOComposition.RuntimeStress.ScrollBlockDetail",
                     "Retained Composition scroll block diagnostics do not identify the fail-before-placement-publication action, fail-before-mutate action, and official virtualization owner route.")
        End If
    End Sub

    Private Shared Sub VerifyRetainedScrollLayoutNodeBlocking(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                                                  ByRef probeCount As Integer)
        probeCount += 1
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        ' 1000 rows with a 24 pitch measure 24000 tall, far more than the 120-tall viewport used
        ' below.
        Dim contentNode As New RetainedScrollStressContentNode(DefaultStressScrollRecordCount, rowPitch:=24.0F, rowHeight:=20.0F)
        ' Zero spacing and a default thickness, so the content node alone decides the measured
        ' extent.
        Dim scrollNode As New DRAVOLIOVerticalScrollLayoutNode(contentNode,
                                                          "DRAVOLIOComposition.RuntimeStress.RetainedScroll.Node",
                                                          0.0F,
                                                          New DRAVOLIOLayoutThickness())
        ' Measure runs before Arrange with the same 240 by 120 size, and both share one
        ' diagnostics bag so block diagnostics from either pass are collected together.
        scrollNode.Measure(New DRAVOLIOLayoutMeasureContext(New SKSize(StressViewportWidth, 120.0F),
                                                       DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                       diagnostics))
        ' The final Nothing argument passes no further arrange context.
        Dim result As DRAVOLIOLayoutArrangeResult = scrollNode.Arrange(New DRAVOLIOLayoutArrangeContext(New SKRect(0.0F, 0.0F, StressViewportWidth, 120.0F),
                                                                                             DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                             diagnostics,
                                                                                             Nothing))
        ' Returning early is needed because the later checks read result.Placements.
        If result Is Nothing Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollLayoutNodeBlock,
                     "DRAVOLIOComposition.RuntimeStress.ScrollNodeMissingResult",
                     "Retained Composition scroll node did not return a safe arrange result for blocked large content.")
            Return
        End If

        ' Blocking must surface as at least one error diagnostic in the bag, not only as an empty
        ' result.
        If Not diagnostics.HasErrors Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollLayoutNodeBlock,
                     "DRAVOLIOComposition.RuntimeStress.ScrollNodeNoBlockDiagnostic",
                     "Retained Composition scroll node did not emit a blocking diagnostic for 1k non-virtualized placements.")
        End If

        ' A blocked arrange must publish no placements; any non-zero length is reported with its
        ' count.
        If result.Placements.Length <> 0 Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollLayoutNodeBlock,
                     "DRAVOLIOComposition.RuntimeStress.ScrollNodePublishedPlacements",
                     "Retained Composition scroll node published " & result.Placements.Length.ToString(CultureInfo.InvariantCulture) &
                     " placements after the block policy fired. Blocked results must not publish retained placements downstream.")
        End If

        Dim sawCanonicalBlockCode As Boolean = False
        ' Null entries are skipped, and the code must match exactly under ordinal comparison; the
        ' loop stops at the first match.
        For Each diagnostic As DRAVOLIOLayoutDiagnostic In diagnostics.ToArray()
            If diagnostic IsNot Nothing AndAlso
               String.Equals(diagnostic.Code, "DRAVOLIOLayout.ScrollNonVirtualizedContentBlocked", StringComparison.Ordinal) Then
                sawCanonicalBlockCode = True
                Exit For
            End If
        Next

        If Not sawCanonicalBlockCode Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RetainedScrollLayoutNodeBlock,
                     "DRAVOLIOComposition.RuntimeStress.ScrollNodeBlockCodeMissing",
                     "Retained Composition scroll node did not emit the canonical non-virtualized scroll block diagnostic code.")
        End If
    End Sub

    ''' <summary>
    ''' Only the presence of the methods is checked; neither is invoked.
    ''' </summary>
    Private Shared Sub VerifyLifecycleCleanupEvidence(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                                      ByRef probeCount As Integer)
        probeCount += 1
        Dim runtimeType = GetType(DRAVOLIOCompositionHostRuntime)
        ' Clear must be a non-public instance method and Dispose a public one; if either name had
        ' several overloads, GetMethod would throw AmbiguousMatchException, which the outer Try
        ' records as the exception finding.
        Dim clearMethod As Reflection.MethodInfo = runtimeType.GetMethod("Clear", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim disposeMethod As Reflection.MethodInfo = runtimeType.GetMethod("Dispose", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        If clearMethod Is Nothing OrElse disposeMethod Is Nothing Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.LifecycleCleanupEvidence,
                     "DRAVOLIOComposition.RuntimeStress.LifecycleMethods",
                     "Composition runtime lifecycle methods could not be reflected for certification evidence.")
        End If
    End Sub

    ''' <summary>
    ''' Checks, by reflection only, that the refresh-failure event and its two status properties are
    ''' public instance members of the window controls type.
    ''' </summary>
    Private Shared Sub VerifyRefreshDiagnosticsEvidence(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                                        ByRef probeCount As Integer)
        probeCount += 1
        Dim controlsType = GetType(Application.DRAVOLIOApplicationWindowControls)
        Dim eventInfo = controlsType.GetEvent("LayoutRefreshFailed", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        Dim hasFailureProperty = controlsType.GetProperty("HasLastLayoutRefreshFailure", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        Dim messageProperty = controlsType.GetProperty("LastLayoutRefreshFailureMessage", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        ' One combined error is raised if any of the three members is missing.
        If eventInfo Is Nothing OrElse hasFailureProperty Is Nothing OrElse messageProperty Is Nothing Then
            AddError(findings, DRAVOLIOCompositionRuntimeStressFindingKind.RefreshDiagnosticsEvidence,
                     "DRAVOLIOComposition.RuntimeStress.RefreshDiagnostics",
                     "Developer-visible Application layout refresh diagnostics are not exposed on DRAVOLIOApplicationWindow.Controls.")
        End If
    End Sub

    ''' <summary>
    ''' Layout node that reports a height proportional to its row count and places one fresh label
    ''' per row, giving the scroll node non-virtualized content to block.
    ''' </summary>
    Private NotInheritable Class RetainedScrollStressContentNode
        Implements IMASLayoutNode

        Private ReadOnly _count As Integer
        Private ReadOnly _rowPitch As Single
        Private ReadOnly _rowHeight As Single

        Friend Sub New(count As Integer, rowPitch As Single, rowHeight As Single)
            ' Negative counts become 0, pitch is at least 1, and row height is kept between 1 and
            ' the pitch so rows never overlap; for example rowHeight 30 with pitch 24 becomes 24.
            _count = Math.Max(0, count)
            _rowPitch = Math.Max(1.0F, rowPitch)
            _rowHeight = Math.Max(1.0F, Math.Min(_rowPitch, rowHeight))
        End Sub

        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            Dim width As Single = StressViewportWidth
            ' Falls back to the 240 stress width when there is no context or the available width
            ' is 1 or less or infinite.
            If context IsNot Nothing AndAlso context.AvailableSize.Width > 1.0F AndAlso Not Single.IsInfinity(context.AvailableSize.Width) Then
                width = context.AvailableSize.Width
            End If
            ' Height is count times pitch, 1000 * 24 = 24000 for the audit's node.
            Return New SKSize(width, _count * _rowPitch)
        End Function

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' With no context an empty result is returned instead of throwing.
            If context Is Nothing Then Return result
            Dim bounds = context.BoundsLogical
            Dim width As Single = Math.Max(1.0F, bounds.Width)
            ' Each Arrange call creates new label instances, one per row, so 1000 controls are
            ' allocated per pass.
            For index As Integer = 0 To _count - 1
                ' Row tops step by the pitch from the bounds top, e.g. index 2 with pitch 24
                ' starts 48 below it.
                Dim y As Single = bounds.Top + (index * _rowPitch)
                Dim rowBounds As New SKRect(bounds.Left, y, bounds.Left + width, y + _rowHeight)
                result.Add(New DRAVOLIOLayoutPlacement(CreateRegisteredRetainedProbeControl(index), rowBounds))
            Next
            Return result
        End Function

        Private Shared Function CreateRegisteredRetainedProbeControl(index As Integer) As DRAVOLIOControlBase
            ' Each label is given an empty text and a name of the form
            ' RetainedScrollProbe.<index>, formatted with the invariant culture.
            Return New DRAVOLIOLabel(String.Empty) With {.Name = "RetainedScrollProbe." & index.ToString(CultureInfo.InvariantCulture)}
        End Function
    End Class

    Private Shared Function BuildStressScrollRequests(count As Integer) As DRAVOLIOLayoutScrollRequest()
        Dim safeCount As Integer = Math.Max(0, count)
        ' A count of zero or less yields an empty array rather than an error.
        If safeCount = 0 Then Return New DRAVOLIOLayoutScrollRequest(-1) {}

        Dim requests(safeCount - 1) As DRAVOLIOLayoutScrollRequest
        For index As Integer = 0 To safeCount - 1
            ' Row index times 128 gives each request's top, so request 500 starts at 64000.
            Dim y As Single = index * StressRowSpacing
            ' Each request gets a unique identifier from its index, a 240 by 40 rect, a 480
            ' content height and a 40 viewport height.
            requests(index) = New DRAVOLIOLayoutScrollRequest("Stress.Scroll." & index.ToString(CultureInfo.InvariantCulture),
                                                         New SKRect(0.0F, y, StressViewportWidth, y + StressViewportHeight),
                                                         StressContentHeight,
                                                         StressViewportHeight)
        Next
        Return requests
    End Function

    Private Shared Function CreateStressThemeContext() As DRAVOLIOThemeContext
        ' Unit scale and typography with the current core theme, so lookups run against a fixed
        ' theme rather than the live display scale.
        Return New DRAVOLIOThemeContext(1.0F, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 0)
    End Function

    ''' <summary>
    ''' Appends an Error-severity finding; every verifier reports failures through this helper.
    ''' </summary>
    Private Shared Sub AddError(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                                kind As DRAVOLIOCompositionRuntimeStressFindingKind,
                                code As String,
                                message As String)
        findings.Add(New DRAVOLIOCompositionRuntimeStressFinding(DRAVOLIOCompositionRuntimeStressFindingSeverity.Error,
                                                           kind,
                                                           code,
                                                           message))
    End Sub

    ''' <summary>
    ''' Appends an Info-severity finding; used only for the no-findings summary.
    ''' </summary>
    Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOCompositionRuntimeStressFinding),
                               kind As DRAVOLIOCompositionRuntimeStressFindingKind,
                               code As String,
                               message As String)
        findings.Add(New DRAVOLIOCompositionRuntimeStressFinding(DRAVOLIOCompositionRuntimeStressFindingSeverity.Info,
                                                           kind,
                                                           code,
                                                           message))
    End Sub

End Class

''' <summary>
''' Event payload raised after Composition has applied a scoped runtime action
''' to live covered controls.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOCompositionAppliedEventArgs
    Inherits EventArgs

    Friend ReadOnly Property Succeeded As Boolean
    Friend ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnostic()

    Friend Sub New(succeeded As Boolean, diagnostics As DRAVOLIOLayoutDiagnostic())
        _Succeeded = succeeded
        ' A null diagnostics argument is replaced with an empty array, so consumers can enumerate
        ' Diagnostics without a null check.
        _Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnostic(-1) {})
    End Sub

End Class
End Namespace
