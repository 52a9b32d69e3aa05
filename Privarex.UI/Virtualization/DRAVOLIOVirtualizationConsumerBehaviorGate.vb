' Runs a fixed set of behavior checks against virtualization consumer bindings and gathers the
' outcome into a report of findings, proved consumer ids and proved behavior keys. Evaluate drops
' null bindings and skips any binding that is neither active nor composed. It sends composed
' bindings to a child-proof check, tile bindings to a grid proof and every other active binding to
' a linear proof. Each proof drives its own coordinator through a sequence that depends on earlier
' steps: 100,000-item plans, measurement, scroll-to-index, hit mapping, release and reuse, then
' environment invalidation. Every step appends to shared finding and behavior-key lists.
' Afterwards the proved counts and per-binding dimension keys are checked against the required
' totals. The tile RTL step changes the runtime culture and restores it before returning.
Imports System.Globalization
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Virtualization
    ''' <summary>
    ''' Holds only shared members and constants; the private constructor below prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerBehaviorGate

        ''' <summary>
        ''' Each code constant tags one kind of failed check in a finding. The finding carries the
        ''' string value, not the constant name, so a consumer of the report matches on the value.
        ''' </summary>
        Friend Const MissingBehaviorProofCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.MissingProof"
        Friend Const BoundedRealizationCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.UnboundedRealization"
        Friend Const SparseMeasurementCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.UnboundedMeasurement"
        Friend Const ScrollToIndexCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.ScrollToIndex"
        Friend Const HitMappingCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.HitMapping"
        Friend Const InvalidationCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.Invalidation"
        Friend Const RecyclingCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.Recycling"
        Friend Const ComposedConsumerCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.ComposedConsumer"
        Friend Const ExceptionCode As String =
            "DRAVOLIOVirtualizationConsumerBehavior.Exception"

        ''' <summary>
        ''' Every linear and tile proof uses this logical item count. The linear sparse-measurement
        ''' check also requires the measurement count to stay below it.
        ''' </summary>
        Friend Const RequiredLogicalItemCount As Integer = 100000
        ''' <summary>
        ''' These three thresholds are compared with the proved counts after the binding loop. Six
        ''' active proofs plus one composed proof make the seven required in total.
        ''' </summary>
        Friend Const RequiredActiveSharedControllerProofs As Integer = 6
        Friend Const RequiredComposedSharedControllerProofs As Integer = 1
        Friend Const RequiredTotalConsumerProofs As Integer = 7

        ''' <summary>
        ''' Linear proof geometry: 24 px estimated items in a 240 px viewport with 2 overscan items.
        ''' From these, ResolveLinearRealizationBudget derives a budget of 18.
        ''' </summary>
        Private Const LinearEstimatedExtentPx As Single = 24.0F
        Private Const LinearViewportExtentPx As Single = 240.0F
        Private Const LinearOverscanItemCount As Integer = 2

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Evaluates whatever bindings the catalog currently reports, with the same rules as
        ''' Evaluate.
        ''' </summary>
        Friend Shared Function EvaluateCurrentConsumers() _
            As DRAVOLIOVirtualizationConsumerBehaviorReport
            Return Evaluate(DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
        End Function

        ''' <summary>
        ''' Produces a report even when every proof fails. Failures become Error findings instead of
        ''' exceptions, except for a throw that escapes outside the per-binding Try.
        ''' </summary>
        Friend Shared Function Evaluate(
            bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)
        ) As DRAVOLIOVirtualizationConsumerBehaviorReport
            ' A Nothing argument becomes an empty sequence, and null entries are removed. ToArray
            ' fixes the set, so the later count lookups and the dimension check see exactly the
            ' bindings that were proved.
            Dim source = If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)())
            Dim safeBindings =
                source.Where(Function(binding) binding IsNot Nothing).ToArray()

            ' The proof methods below mutate these three lists, and the same lists go into the
            ' report. provedIds holds each consumer id at most once because AddProof rejects
            ' duplicates.
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Dim provedIds As New List(Of String)()
            Dim provedBehaviorKeys As New List(Of String)()

            ' Bindings are processed in enumeration order. A composed binding can only succeed if
            ' its child ids were proved earlier in this loop, so children must come before the
            ' composed binding in the sequence.
            For Each binding In safeBindings
                ' Bindings of any other stage produce no proof and no finding here, and the
                ' dimension check later ignores them too.
                If Not binding.IsActiveOrComposedSharedControllerConsumer Then
                    Continue For
                End If

                If binding.Stage =
                   DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer Then
                    ' A composed consumer is only proven by its official child
                    ' proofs completing successfully; composition by itself is
                    ' deliberately insufficient.
                    If TryProveComposedConsumer(
                        binding,
                        provedIds,
                        findings,
                        provedBehaviorKeys) Then
                        AddProof(provedIds, binding.Id)
                    End If
                    Continue For
                End If

                ' Only the active proofs run inside this Try. A throw reports one Exception
                ' finding and leaves the binding unproved. Behavior keys recorded before the throw
                ' stay in the list.
                Try
                    ' The active behavior proof is a production runtime path,
                    ' not a synthetic test-only implementation.
                    Dim behaviorProofSucceeded As Boolean
                    ' A binding takes the tile-grid path if either its kind is TileSurface or its
                    ' extent strategy is TileGridMeasuredCells. Everything else takes the linear
                    ' path.
                    If binding.Kind =
                       DRAVOLIOVirtualizationConsumerKind.TileSurface OrElse
                       binding.ExtentStrategy =
                       DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells Then
                        behaviorProofSucceeded = RunTileGridConsumerBehaviorProof(
                            binding,
                            findings,
                            provedBehaviorKeys)
                    Else
                        behaviorProofSucceeded = RunLinearConsumerBehaviorProof(
                            binding,
                            findings,
                            provedBehaviorKeys)
                    End If

                    ' The id is added only when every check in the proof passed. Behavior keys for
                    ' the steps that did pass are kept either way, so the report can show partial
                    ' coverage.
                    If behaviorProofSucceeded Then
                        AddProof(provedIds, binding.Id)
                    End If
                Catch ex As Exception
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        ExceptionCode,
                        String.Concat(
                            "Virtualization consumer behavior proof threw for ",
                            binding.Id, ": ", ex.GetType().Name, " - ",
                            ex.Message),
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End Try
            Next

            ' Counts proved ids that belong to an active-stage binding. The next query counts
            ' those belonging to a composed-stage binding. Both look up stage through the filtered
            ' binding array.
            Dim activeProofCount = provedIds.Where(
                Function(id) safeBindings.Any(
                    Function(binding) binding.Id = id AndAlso
                        binding.Stage =
                        DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer)).Count()
            Dim composedProofCount = provedIds.Where(
                Function(id) safeBindings.Any(
                    Function(binding) binding.Id = id AndAlso
                        binding.Stage =
                        DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer)).Count()

            ' The three count checks are independent and can all fire together. For example, 6
            ' active and 0 composed proofs give a composed-count finding and a total finding,
            ' because 6 < 7.
            If activeProofCount < RequiredActiveSharedControllerProofs Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    MissingBehaviorProofCode,
                    String.Concat(
                        "Virtualization behavior proof must execute all active ",
                        "shared-controller consumers. ActiveProofs=",
                        activeProofCount.ToString(CultureInfo.InvariantCulture)),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If composedProofCount < RequiredComposedSharedControllerProofs Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    MissingBehaviorProofCode,
                    String.Concat(
                        "Virtualization behavior proof must include composed ",
                        "consumers through their official child proofs. ",
                        "ComposedProofs=",
                        composedProofCount.ToString(CultureInfo.InvariantCulture)),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If provedIds.Count < RequiredTotalConsumerProofs Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    MissingBehaviorProofCode,
                    "Virtualization behavior proof must cover the full current catalog. Proofs=" &
                    provedIds.Count.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Runs even when the counts already failed, so each binding gets a finding for every
            ' missing dimension key.
            ValidateRequiredBehaviorDimensions(
                safeBindings,
                provedBehaviorKeys,
                findings)

            Return New DRAVOLIOVirtualizationConsumerBehaviorReport(
                safeBindings,
                findings,
                provedIds,
                provedBehaviorKeys)
        End Function

        ''' <summary>
        ''' Runs the linear proof on one fresh coordinator. Later steps rely on state left by
        ''' earlier ones: measured extents, leases created, and the last environment stamp.
        ''' Reordering the steps changes what is being proved.
        ''' </summary>
        Private Shared Function RunLinearConsumerBehaviorProof(
            binding As DRAVOLIOVirtualizationConsumerBinding,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String)
        ) As Boolean
            ' A failed step clears this flag but does not stop the sequence, so one run reports
            ' every failing dimension rather than just the first.
            Dim succeeded As Boolean = True
            Dim coordinator As New DRAVOLIOLinearVirtualizationConsumerCoordinator()
            coordinator.Configure(
                RequiredLogicalItemCount,
                LinearEstimatedExtentPx,
                LinearOverscanItemCount,
                binding.RecommendedAxis,
                binding.ExtentStrategy)
            ' The item-pressure dimension is recorded as soon as Configure returns without
            ' throwing; no further check guards it.
            AddBehaviorProof(
                provedConsumerBehaviorKeys, binding.Id, "100kLogicalItemPressure")

            ' Baseline stamp with every revision at 1 and a 240 px viewport. Evaluating it must
            ' not invalidate, and a Nothing decision counts as a failure.
            Dim stamp = CreateStamp(
                themeRevision:=1,
                itemRevision:=1,
                viewportExtentPx:=LinearViewportExtentPx)
            Dim invalidation = coordinator.EvaluateEnvironment(stamp)
            If invalidation Is Nothing OrElse invalidation.Invalidated Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidationCode,
                    binding.Id & " behavior proof rejected baseline environment invalidation.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            End If

            ' Budget 18 applies to the initial, measured and scroll-to-index plans.
            Dim budget = ResolveLinearRealizationBudget()
            Dim plan = coordinator.UpdateViewport(0.0F, LinearViewportExtentPx)
            If AssertBoundedPlan(
                binding.Id, "initial", plan, budget, findings) Then
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "RenderPlan")
            Else
                succeeded = False
            End If

            ' Feeds a measured extent back for each request in the first plan. Re-planning at the
            ' same offset then checks that the plan stays within budget after measurement.
            Dim measuredCount = RecordMeasuredOverridesForPlan(coordinator, plan)
            plan = coordinator.UpdateViewport(0.0F, LinearViewportExtentPx)
            If Not AssertBoundedPlan(
                binding.Id, "measured", plan, budget, findings) Then
                succeeded = False
            End If

            ' Measurement must stay sparse. The count may not exceed the number of extents just
            ' recorded and must stay below 100,000. For example, 14 recorded requests allow at
            ' most 14. Math.Max lets an empty plan report up to one measurement.
            Dim diagnostics = coordinator.DiagnosticsSnapshot
            If diagnostics Is Nothing OrElse
               diagnostics.MeasurementCount > Math.Max(1, measuredCount) OrElse
               diagnostics.MeasurementCount >= RequiredLogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    SparseMeasurementCode,
                    binding.Id & " behavior proof rejected non-sparse measurement count.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "SparseMeasurement")
            End If

            ' Target 75,000 lies far outside the initial viewport, so the scroll has to move the
            ' realized range, not just reuse it.
            Dim targetIndex As Integer = 75000
            Dim scrollRequest = coordinator.CreateScrollToIndexRequest(
                targetIndex, 0.0F, LinearViewportExtentPx,
                DRAVOLIOVirtualizationAlignment.Start)
            If scrollRequest Is Nothing OrElse scrollRequest.Index <> targetIndex Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ScrollToIndexCode,
                    binding.Id & " behavior proof rejected scroll-to-index request identity.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            End If

            ' If no request came back, offset 0 is used so the bounded-plan check still runs. The
            ' range-contains check below then fails for the distant target.
            Dim scrollPlan = coordinator.UpdateViewport(
                If(scrollRequest Is Nothing, 0.0F, scrollRequest.TargetOffsetPx),
                LinearViewportExtentPx)
            If Not AssertBoundedPlan(
                binding.Id, "scroll-to-index", scrollPlan, budget, findings) Then
                succeeded = False
            End If

            If scrollPlan Is Nothing OrElse
               scrollPlan.Range Is Nothing OrElse
               Not scrollPlan.Range.Contains(targetIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ScrollToIndexCode,
                    binding.Id & " behavior proof rejected range that does not contain the scroll target.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "ScrollToIndex")
            End If

            ' Y = 8 falls inside the 0 to 240 viewport at the scrolled offset. The resolved index
            ' must be non-negative and lie within the range realized by the scroll plan.
            Dim hitIndex = coordinator.ResolveIndexAtPointY(
                8.0F, 0.0F, LinearViewportExtentPx,
                If(scrollRequest Is Nothing, 0.0F, scrollRequest.TargetOffsetPx))
            If hitIndex < 0 OrElse
               scrollPlan Is Nothing OrElse
               scrollPlan.Range Is Nothing OrElse
               Not scrollPlan.Range.Contains(hitIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    HitMappingCode,
                    binding.Id & " behavior proof rejected point-to-index mapping inside the realized range.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "HitTest")
            End If

            ' Captures the created-lease count before the viewport collapses. Reuse is only
            ' demanded afterwards if at least one lease existed.
            Dim createdLeasesBeforeRelease =
                If(coordinator.DiagnosticsSnapshot IsNot Nothing,
                   coordinator.DiagnosticsSnapshot.CreatedLeaseCount,
                   0)
            ' A zero-extent viewport must yield a plan that reports IsEmpty; that is the release
            ' path.
            Dim releasePlan = coordinator.UpdateViewport(0.0F, 0.0F)
            If releasePlan Is Nothing OrElse Not releasePlan.IsEmpty Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    RecyclingCode,
                    binding.Id & " behavior proof rejected empty viewport release plan.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            End If

            ' Re-realizing the same 240 px viewport must reuse leases and realize at least one
            ' item. When no leases were created before release, this check passes and
            ' DetachRelease is recorded. The release-plan check above is reported separately and
            ' does not affect this key.
            Dim reusePlan = coordinator.UpdateViewport(0.0F, LinearViewportExtentPx)
            Dim postReleaseDiagnostics = coordinator.DiagnosticsSnapshot
            If createdLeasesBeforeRelease > 0 AndAlso
               (postReleaseDiagnostics Is Nothing OrElse
                postReleaseDiagnostics.ReusedLeaseCount <= 0 OrElse
                reusePlan Is Nothing OrElse
                reusePlan.RealizedCount <= 0) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    RecyclingCode,
                    binding.Id & " behavior proof rejected lease reuse after release/re-realize.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "DetachRelease")
            End If

            ' The four invalidation stamps are applied in sequence. Each differs from the one
            ' evaluated before it only in the field tied to the expected reason: theme 1→2, then
            ' DPI 1→2, then RTL 1→2, then viewport 240→360, which also changes the derived
            ' control-size revision.
            If Not ProveLinearEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateStamp(2, 1, LinearViewportExtentPx),
                DRAVOLIOVirtualizationInvalidationReason.ThemeChanged,
                "ThemeInvalidation") Then
                succeeded = False
            End If

            If Not ProveLinearEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateStamp(2, 1, LinearViewportExtentPx,
                            dpiRevision:=2, rtlRevision:=1),
                DRAVOLIOVirtualizationInvalidationReason.DpiChanged,
                "DpiInvalidation") Then
                succeeded = False
            End If

            If Not ProveLinearEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateStamp(2, 1, LinearViewportExtentPx,
                            dpiRevision:=2, rtlRevision:=2),
                DRAVOLIOVirtualizationInvalidationReason.RtlChanged,
                "RtlInvalidation") Then
                succeeded = False
            End If

            If Not ProveLinearEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateStamp(2, 1, 360.0F,
                            dpiRevision:=2, rtlRevision:=2),
                DRAVOLIOVirtualizationInvalidationReason.ControlSizeChanged,
                "ResizeInvalidation") Then
                succeeded = False
            End If

            Return succeeded
        End Function

        ''' <summary>
        ''' Runs the grid proof on a fresh tile coordinator. Five columns of 96 px rows cover
        ''' 100,000 items in a 500×480 viewport. The sequence runs through plan, hit test, scroll to
        ''' item, empty viewport, then theme, DPI, resize and RTL changes.
        ''' </summary>
        Private Shared Function RunTileGridConsumerBehaviorProof(
            binding As DRAVOLIOVirtualizationConsumerBinding,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String)
        ) As Boolean
            Dim succeeded As Boolean = True
            Dim coordinator As New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
            ' The initial theme context has stamp 1 and DPI scale 1.0. The later invalidation
            ' steps derive their expected reasons from changes against these values.
            Dim ctx = CreateThemeContext(1, 1.0F)
            Dim viewport = New SKRect(0, 0, 500, 480)
            Dim itemCount = RequiredLogicalItemCount
            Dim columns = 5
            Dim rowExtent As Single = 96.0F
            ' Realized-count budget: ceil(480 / 96) = 5, plus 4, plus 2, giving 11.
            Dim rowBudget = CInt(Math.Ceiling(viewport.Height / rowExtent)) + 4 + 2

            AddBehaviorProof(
                provedConsumerBehaviorKeys, binding.Id, "100kLogicalItemPressure")

            Dim plan = coordinator.PrepareGridPlan(
                ctx, itemCount, columns, rowExtent, viewport, 0.0F,
                itemCollectionRevision:=1, layoutRevision:=1)
            ' A single bounded initial plan grants RenderPlan and SparseMeasurement together; this
            ' path makes no separate measurement check.
            If AssertBoundedPlan(
                binding.Id, "tile-initial", plan, rowBudget, findings) Then
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "RenderPlan")
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "SparseMeasurement")
            Else
                succeeded = False
            End If

            ' Point (40, 40) in an unscrolled grid must map into the first row. With five columns,
            ' that means an index from 0 to 4.
            Dim hitIndex = coordinator.ResolveGridHitIndex(
                New SKPoint(40, 40), viewport,
                0.0F, 0.0F, 100.0F, rowExtent, 0.0F, columns, itemCount)
            If hitIndex < 0 OrElse hitIndex >= columns Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    HitMappingCode,
                    binding.Id & " behavior proof rejected tile-grid hit mapping for the first visible row.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "HitTest")
            End If

            ' Target item 99,990 falls in row 99,990 \ 5 = 19,998. The request and the realized
            ' range are both checked against that row, not the item index.
            Dim targetIndex = itemCount - 10
            Dim targetRow = targetIndex \ columns
            Dim scrollRequest = coordinator.CreateScrollToItemRequest(
                targetIndex, columns, 0.0F, viewport.Height,
                DRAVOLIOVirtualizationAlignment.Start)
            If scrollRequest Is Nothing OrElse scrollRequest.Index <> targetRow Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ScrollToIndexCode,
                    binding.Id & " behavior proof rejected tile-grid scroll-to-item row identity.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            End If

            ' If no request came back, offset 0 is used so the bounded check still runs. The
            ' row-range check below then fails.
            Dim scrollPlan = coordinator.PrepareGridPlan(
                ctx, itemCount, columns, rowExtent, viewport,
                If(scrollRequest Is Nothing, 0.0F, scrollRequest.TargetOffsetPx),
                itemCollectionRevision:=1, layoutRevision:=1)
            If Not AssertBoundedPlan(
                binding.Id, "tile-scroll", scrollPlan, rowBudget, findings) Then
                succeeded = False
            End If

            If scrollPlan Is Nothing OrElse
               scrollPlan.Range Is Nothing OrElse
               Not scrollPlan.Range.Contains(targetRow) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ScrollToIndexCode,
                    binding.Id & " behavior proof rejected tile-grid realized row range for scroll target.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "ScrollToIndex")
            End If

            ' A zero-height viewport of the same width must give an empty plan. This grid path
            ' records DetachRelease on that alone, with no lease-reuse check.
            Dim emptyPlan = coordinator.PrepareGridPlan(
                ctx, itemCount, columns, rowExtent, New SKRect(0, 0, 500, 0),
                0.0F, itemCollectionRevision:=1, layoutRevision:=1)
            If emptyPlan Is Nothing OrElse Not emptyPlan.IsEmpty Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    RecyclingCode,
                    binding.Id & " behavior proof rejected tile-grid empty viewport release plan.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                succeeded = False
            Else
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, binding.Id, "DetachRelease")
            End If

            ' Each step prepares a plan with changed inputs and expects diagnostics to name one
            ' reason. Theme stamp 1→2 comes first, then DPI 1.0→1.25, then height 480→600 with
            ' budget 13 (ceil(600 / 96) = 7 plus 6), then the culture switch.
            If Not ProveTileEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateThemeContext(2, 1.0F), itemCount, columns, rowExtent,
                viewport, 0.0F, 1, 1,
                DRAVOLIOVirtualizationInvalidationReason.ThemeChanged,
                "ThemeInvalidation", rowBudget, "tile-theme-change") Then
                succeeded = False
            End If

            If Not ProveTileEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateThemeContext(2, 1.25F), itemCount, columns, rowExtent,
                viewport, 0.0F, 1, 1,
                DRAVOLIOVirtualizationInvalidationReason.DpiChanged,
                "DpiInvalidation", rowBudget, "tile-dpi-change") Then
                succeeded = False
            End If

            If Not ProveTileEnvironmentInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                CreateThemeContext(2, 1.25F), itemCount, columns, rowExtent,
                New SKRect(0, 0, 500, 600), 0.0F, 1, 1,
                DRAVOLIOVirtualizationInvalidationReason.ControlSizeChanged,
                "ResizeInvalidation", rowBudget + 2, "tile-resize-change") Then
                succeeded = False
            End If

            ' The RTL step expects LocalizationChanged rather than an RTL-specific reason, but
            ' records the same RtlInvalidation dimension key as the linear path.
            If Not ProveTileRtlInvalidation(
                binding.Id, coordinator, findings, provedConsumerBehaviorKeys,
                itemCount, columns, rowExtent, viewport, rowBudget) Then
                succeeded = False
            End If

            Return succeeded
        End Function

        ''' <summary>
        ''' Proves a composed binding only through ids already in provedIds. It runs no coordinator
        ''' of its own, so whether it passes depends entirely on proofs completed earlier in the
        ''' loop.
        ''' </summary>
        Private Shared Function TryProveComposedConsumer(
            binding As DRAVOLIOVirtualizationConsumerBinding,
            provedConsumerIds As IList(Of String),
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String)
        ) As Boolean
            ' Evaluate already routed this binding by stage. This flag is checked separately, and
            ' a false value rejects the binding before any child is looked at.
            If Not binding.IsComposedSharedControllerConsumer Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ComposedConsumerCode,
                    binding.Id & " behavior proof rejected composed binding without official child consumers.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            ' The first child id not yet proved ends the check with a single finding naming that
            ' child. Any later missing children go unreported.
            For Each childId In binding.ComposedThroughConsumerIds
                If provedConsumerIds.Contains(childId) Then
                    Continue For
                End If

                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ComposedConsumerCode,
                    binding.Id &
                    " behavior proof requires completed child proof: " &
                    childId,
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            Next

            AddBehaviorProof(
                provedConsumerBehaviorKeys, binding.Id, "ComposedThroughChildren")
            Return True
        End Function

        ''' <summary>
        ''' Returns how many measurements were recorded so the caller can bound the coordinator's
        ''' measurement count. Nothing inputs or a missing request list record nothing and return 0.
        ''' </summary>
        Private Shared Function RecordMeasuredOverridesForPlan(
            coordinator As DRAVOLIOLinearVirtualizationConsumerCoordinator,
            plan As DRAVOLIOVirtualizationRealizationPlan
        ) As Integer
            If coordinator Is Nothing OrElse plan Is Nothing OrElse plan.Requests Is Nothing Then
                Return 0
            End If

            Dim measuredCount As Integer = 0
            For Each request In plan.Requests
                If request Is Nothing Then
                    Continue For
                End If

                ' The measured extent varies by index mod 3: index 0 gets 24 px, 1 gets 28, 2 gets
                ' 32, and 3 gets 24 again. The re-plan therefore sees extents that differ from the
                ' 24 px estimate.
                coordinator.RecordMeasuredExtent(
                    request.Index,
                    LinearEstimatedExtentPx + (request.Index Mod 3) * 4)
                measuredCount += 1
            Next

            Return measuredCount
        End Function

        ''' <summary>
        ''' Checks in order that the plan exists, that its realized count is within 0 to
        ''' maxRealizedCount, and that its total extent is positive. The first failing check adds
        ''' one BoundedRealization finding and returns False.
        ''' </summary>
        Private Shared Function AssertBoundedPlan(
            consumerId As String,
            scenario As String,
            plan As DRAVOLIOVirtualizationRealizationPlan,
            maxRealizedCount As Integer,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)
        ) As Boolean
            If plan Is Nothing Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedRealizationCode,
                    consumerId & " behavior proof produced no plan for " &
                    scenario & ".",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            If plan.RealizedCount < 0 OrElse plan.RealizedCount > maxRealizedCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedRealizationCode,
                    consumerId &
                    " behavior proof rejected unbounded realized count for " &
                    scenario &
                    ". Realized=" & plan.RealizedCount.ToString(
                        CultureInfo.InvariantCulture) &
                    ", Budget=" & maxRealizedCount.ToString(
                        CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            If plan.TotalExtentPx <= 0.0F Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedRealizationCode,
                    consumerId &
                    " behavior proof rejected invalid total extent for " &
                    scenario & ".",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' ceil(240 / 24) = 10 visible items, plus 2 × 2 overscan, plus 4, giving 18.
        ''' </summary>
        Private Shared Function ResolveLinearRealizationBudget() As Integer
            Return CInt(Math.Ceiling(LinearViewportExtentPx / LinearEstimatedExtentPx)) +
                   LinearOverscanItemCount * 2 +
                   4
        End Function

        ''' <summary>
        ''' Both the returned decision and the coordinator's diagnostics must name the expected
        ''' reason. A decision that is missing, not invalidated or names another reason fails before
        ''' diagnostics are read.
        ''' </summary>
        Private Shared Function ProveLinearEnvironmentInvalidation(
            consumerId As String,
            coordinator As DRAVOLIOLinearVirtualizationConsumerCoordinator,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String),
            stamp As DRAVOLIOVirtualizationEnvironmentStamp,
            expectedReason As DRAVOLIOVirtualizationInvalidationReason,
            dimensionId As String
        ) As Boolean
            Dim decision = coordinator.EvaluateEnvironment(stamp)
            If decision Is Nothing OrElse
               Not decision.Invalidated OrElse
               decision.Reason <> expectedReason Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidationCode,
                    consumerId & " behavior proof rejected " &
                    expectedReason.ToString() & " environment invalidation path.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Dim diagnostics = coordinator.DiagnosticsSnapshot
            If diagnostics Is Nothing OrElse
               diagnostics.LastInvalidationReason <> expectedReason Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidationCode,
                    consumerId & " behavior proof rejected diagnostics after " &
                    expectedReason.ToString() & " environment invalidation.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            AddBehaviorProof(
                provedConsumerBehaviorKeys, consumerId, dimensionId)
            Return True
        End Function

        ''' <summary>
        ''' Preparing the plan with changed inputs is what triggers invalidation in this path. The
        ''' bounded result is taken first, so its finding is kept even if the diagnostics check then
        ''' fails. The dimension key needs both checks to pass.
        ''' </summary>
        Private Shared Function ProveTileEnvironmentInvalidation(
            consumerId As String,
            coordinator As DRAVOLIOTileGridVirtualizationConsumerCoordinator,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String),
            ctx As DRAVOLIOThemeContext,
            itemCount As Integer,
            columns As Integer,
            rowExtent As Single,
            viewport As SKRect,
            viewportOffset As Single,
            itemRevision As Integer,
            layoutRevision As Integer,
            expectedReason As DRAVOLIOVirtualizationInvalidationReason,
            dimensionId As String,
            rowBudget As Integer,
            scenario As String
        ) As Boolean
            Dim plan = coordinator.PrepareGridPlan(
                ctx, itemCount, columns, rowExtent, viewport, viewportOffset,
                itemRevision, layoutRevision)
            Dim planIsBounded = AssertBoundedPlan(
                consumerId, scenario, plan, rowBudget, findings)
            Dim diagnostics = coordinator.DiagnosticsSnapshot
            If diagnostics Is Nothing OrElse
               diagnostics.LastInvalidationReason <> expectedReason Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidationCode,
                    consumerId & " behavior proof rejected tile-grid diagnostics after " &
                    expectedReason.ToString() & " environment invalidation.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            If planIsBounded Then
                AddBehaviorProof(
                    provedConsumerBehaviorKeys, consumerId, dimensionId)
            End If
            Return planIsBounded
        End Function

        ''' <summary>
        ''' Temporarily switches the runtime culture to a right-to-left one and runs the tile
        ''' invalidation proof under it. The culture must report IsRightToLeft, otherwise the step
        ''' fails before any plan is prepared.
        ''' </summary>
        Private Shared Function ProveTileRtlInvalidation(
            consumerId As String,
            coordinator As DRAVOLIOTileGridVirtualizationConsumerCoordinator,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding),
            provedConsumerBehaviorKeys As IList(Of String),
            itemCount As Integer,
            columns As Integer,
            rowExtent As Single,
            viewport As SKRect,
            rowBudget As Integer
        ) As Boolean
            Dim environmentSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = Nothing
            ' The Finally runs on every exit, including the early Return False and any exception,
            ' so the culture is always put back.
            Try
                environmentSnapshot = DRAVOLIOLocalization.GetRuntimeEnvironmentSnapshot()
                Dim rtlSnapshot = DRAVOLIOLocalization.SetRuntimeCulture(
                    "ar-SY", "VirtualizationConsumerBehaviorGate.RtlProof")
                If rtlSnapshot Is Nothing OrElse Not rtlSnapshot.IsRightToLeft Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidationCode,
                        consumerId & " behavior proof rejected RTL runtime culture snapshot for tile-grid proof.",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                    Return False
                End If

                Return ProveTileEnvironmentInvalidation(
                    consumerId, coordinator, findings, provedConsumerBehaviorKeys,
                    CreateThemeContext(2, 1.25F), itemCount, columns, rowExtent,
                    viewport, 0.0F, 1, 1,
                    DRAVOLIOVirtualizationInvalidationReason.LocalizationChanged,
                    "RtlInvalidation", rowBudget, "tile-rtl-change")
            Finally
                ' Restores according to the earlier snapshot. A ThreadCulture source goes back to
                ' the thread culture, and a non-empty culture name is set again. Otherwise,
                ' including when no snapshot was taken, it falls back to the thread culture.
                If environmentSnapshot IsNot Nothing AndAlso
                   String.Equals(
                       environmentSnapshot.Source,
                       "ThreadCulture",
                       StringComparison.Ordinal) Then
                    DRAVOLIOLocalization.UseCurrentThreadCulture(
                        "VirtualizationConsumerBehaviorGate.RestoreThreadCulture")
                ElseIf environmentSnapshot IsNot Nothing AndAlso
                       environmentSnapshot.CultureName.Length > 0 Then
                    DRAVOLIOLocalization.SetRuntimeCulture(
                        environmentSnapshot.CultureName,
                        "VirtualizationConsumerBehaviorGate.RestoreCulture")
                Else
                    DRAVOLIOLocalization.UseCurrentThreadCulture(
                        "VirtualizationConsumerBehaviorGate.RestoreThreadCulture")
                End If
            End Try
        End Function

        ''' <summary>
        ''' Checks dimension keys per binding, whether or not the binding's overall proof succeeded.
        ''' Active bindings need every id in the report's required list, and each missing one gets
        ''' its own finding. Composed bindings need only ComposedThroughChildren. Other stages are
        ''' not checked.
        ''' </summary>
        Private Shared Sub ValidateRequiredBehaviorDimensions(
            bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding),
            provedConsumerBehaviorKeys As IList(Of String),
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)
        )
            For Each binding In If(
                bindings,
                Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)())
                If binding Is Nothing Then
                    Continue For
                End If

                If binding.Stage =
                   DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer Then
                    For Each dimensionId In
                        DRAVOLIOVirtualizationConsumerBehaviorReport.
                            RequiredActiveBehaviorDimensionIds
                        If Not HasBehaviorProof(
                            provedConsumerBehaviorKeys,
                            binding.Id,
                            dimensionId) Then
                            findings.Add(
                                New DRAVOLIOVirtualizationReadinessFinding(
                                    MissingBehaviorProofCode,
                                    String.Concat(
                                        binding.Id,
                                        " behavior proof is missing required dimension: ",
                                        dimensionId),
                                    DRAVOLIOVirtualizationFindingSeverity.Error))
                        End If
                    Next
                ElseIf binding.Stage =
                       DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
                       Not HasBehaviorProof(
                           provedConsumerBehaviorKeys,
                           binding.Id,
                           "ComposedThroughChildren") Then
                    findings.Add(
                        New DRAVOLIOVirtualizationReadinessFinding(
                            MissingBehaviorProofCode,
                            String.Concat(
                                binding.Id,
                                " behavior proof is missing composed child proof dimension."),
                            DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the key with the same CreateBehaviorKey call as AddBehaviorProof, so a recorded
        ''' proof is always found. A Nothing list means no proofs.
        ''' </summary>
        Private Shared Function HasBehaviorProof(
            provedConsumerBehaviorKeys As IList(Of String),
            consumerId As String,
            dimensionId As String
        ) As Boolean
            Return provedConsumerBehaviorKeys IsNot Nothing AndAlso
                provedConsumerBehaviorKeys.Contains(
                    DRAVOLIOVirtualizationConsumerBehaviorReport.CreateBehaviorKey(
                        consumerId,
                        dimensionId))
        End Function

        ''' <summary>
        ''' Records a consumer/dimension key once. A Nothing list is ignored, a key of one character
        ''' or fewer is not recorded, and duplicates are dropped, so the list holds unique keys.
        ''' </summary>
        Private Shared Sub AddBehaviorProof(
            provedConsumerBehaviorKeys As IList(Of String),
            consumerId As String,
            dimensionId As String
        )
            If provedConsumerBehaviorKeys Is Nothing Then
                Return
            End If

            Dim behaviorKey =
                DRAVOLIOVirtualizationConsumerBehaviorReport.CreateBehaviorKey(
                    consumerId,
                    dimensionId)
            If behaviorKey.Length <= 1 OrElse
               provedConsumerBehaviorKeys.Contains(behaviorKey) Then
                Return
            End If

            provedConsumerBehaviorKeys.Add(behaviorKey)
        End Sub

        ''' <summary>
        ''' Stores the trimmed id and ignores ids that are Nothing, blank or already present. Each
        ''' consumer therefore counts at most once toward the required totals.
        ''' </summary>
        Private Shared Sub AddProof(
            provedConsumerIds As IList(Of String),
            id As String
        )
            Dim normalizedId = (If(id, String.Empty)).Trim()
            If normalizedId.Length = 0 OrElse provedConsumerIds.Contains(normalizedId) Then
                Return
            End If

            provedConsumerIds.Add(normalizedId)
        End Sub

        ''' <summary>
        ''' Builds an environment stamp with two fixed revisions of 1 and revisions for theme, DPI,
        ''' localization, RTL and items. The control-size revision comes from a fixed 320 and the
        ''' viewport extent, so changing only the extent, as the resize step does, changes both.
        ''' </summary>
        Private Shared Function CreateStamp(
            themeRevision As Integer,
            itemRevision As Integer,
            viewportExtentPx As Single,
            Optional dpiRevision As Integer = 1,
            Optional localizationRevision As Integer = 1,
            Optional rtlRevision As Integer = 1
        ) As DRAVOLIOVirtualizationEnvironmentStamp
            Return New DRAVOLIOVirtualizationEnvironmentStamp(
                themeRevision,
                dpiRevision,
                1,
                1,
                localizationRevision,
                rtlRevision,
                itemRevision,
                DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                    320.0F, viewportExtentPx),
                viewportExtentPx)
        End Function

        ''' <summary>
        ''' Wraps the current core theme with a fixed 1.0 typography scale. The invalidation steps
        ''' only vary themeStamp and dpi, so those are the only inputs that change between the
        ''' contexts.
        ''' </summary>
        Private Shared Function CreateThemeContext(
            themeStamp As Integer,
            Optional dpi As Single = 1.0F
        ) As DRAVOLIOThemeContext
            Return New DRAVOLIOThemeContext(
                dpi,
                New DRAVOLIOTypography(1.0F),
                ThemeManager.CurrentCore,
                themeStamp)
        End Function
    End Class
End Namespace
