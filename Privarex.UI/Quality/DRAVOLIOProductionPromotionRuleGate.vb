Imports System.Collections.Generic
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' Static gate that cross-checks each promotion rule against the control's commercial readiness
    ''' matrix record, so a stage claim must be backed by the evidence the rule requires.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProductionPromotionRuleGate

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the matrix and the rule manifest again on every call and reruns every sub-gate
        ''' that the rules reach. The result is True only when no finding of any kind was produced.
        ''' Every finding this class creates has Error severity, so a single finding makes it fail.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        ''' <summary>
        ''' Both builds are attempted before either result is checked, so if both fail, both
        ''' failures are reported in one run.
        ''' </summary>
        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' One list gathers findings from every stage: build failures, coverage, per-rule
            ' checks and both boundary validators. The same list is handed to the validators and
            ' filled in place. It is returned typed as read-only.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ' Both inputs start as Nothing, so a failed build leaves them unset, and the early
            ' returns below can detect that.
            Dim matrix As DRAVOLIOCommercialReadinessMatrix = Nothing
            Dim promotionRules As DRAVOLIOProductionPromotionRuleManifest = Nothing

            Try
                ' The matrix is built first and kept in its own Try. A failure here does not stop
                ' the manifest build that follows.
                matrix = DRAVOLIOCommercialReadinessMatrixBuilder.BuildProductControlsMatrix()
            Catch ex As Exception
                ' The exception goes to the silencer with a context label naming the gate and the
                ' step. The gate then adds its own finding, so the failure shows up in the result.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOProductionPromotionRuleGate.BuildMatrix")
                ' Failures above the rule level use the fixed id "promotion-rules" in place of a
                ' control id. The second argument ("Matrix" here) is the category that tells these
                ' findings apart.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "promotion-rules",
                    "Matrix",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Commercial readiness matrix could not be built for promotion validation."))
            End Try

            Try
                ' CreateDefault builds the eight fixed rules. The manifest constructor drops null
                ' records, so Records holds only the non-null ones.
                promotionRules = DRAVOLIOProductionPromotionRuleManifest.CreateDefault()
            Catch ex As Exception
                ' This uses a context label different from the matrix step, so the diagnostic
                ' shows which build failed.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOProductionPromotionRuleGate.CreateRules")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "promotion-rules",
                    "Build",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Production promotion rule manifest could not be built."))
            End Try

            ' Neither cross-check can run without both inputs, so only the build findings are
            ' returned.
            If matrix Is Nothing Then Return findings
            If promotionRules Is Nothing Then Return findings

            ' A coverage failure is recorded but per-rule validation still runs.
            If Not promotionRules.HasExpectedProductControlCoverage Then
                ' Coverage needs exactly eight records with the eight expected ids. The default
                ' manifest meets this, so the finding appears only if CreateDefault changes.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "promotion-rules",
                    "Coverage",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Production promotion rules must cover exactly the eight product controls."))
            End If

            ' Ids are compared case-insensitively, the same as in the manifest's FindById.
            Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Rules are visited in Records order, which for the default manifest is four data
            ' controls and then four hosting controls. The findings list follows that order.
            For Each promotionRule In promotionRules.Records
                ' This check works on Records itself, not on the manifest's constructor. When it
                ' fires, Continue For skips everything below that would dereference the record.
                If promotionRule Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "promotion-rules",
                        "Record",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Production promotion rules contain a null record."))
                    ' A null record has no id, display name or requirements, so none of the checks
                    ' below can run for it.
                    Continue For
                End If

                ' HashSet.Add returns False when an equal id is already present, ignoring case.
                ' For example, "TreeGrid" after "treegrid" is flagged. The duplicate is not
                ' skipped: it looks up the same matrix record again, so its boundary findings
                ' appear twice.
                If Not seenIds.Add(promotionRule.ComponentId) Then
                    ' The finding carries the rule's trimmed ComponentId, because this check is
                    ' about the rule itself.
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        promotionRule.ComponentId,
                        "DuplicateId",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Production promotion rule id is duplicated."))
                End If

                ' A structurally invalid rule is reported but still goes on to the matrix lookup
                ' and the boundary checks below.
                If Not promotionRule.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        promotionRule.ComponentId,
                        "Structure",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        promotionRule.DisplayName & " production promotion rule is structurally invalid."))
                End If

                ' The loop is driven by the rules, so a matrix record with no matching rule is
                ' never checked here. A rule with no matrix record gets one finding and skips the
                ' boundary checks.
                Dim [record] = matrix.FindById(promotionRule.ComponentId)
                If [record] Is Nothing Then
                    ' No matrix record exists here, so the finding uses the rule's id and display
                    ' name instead of the record's.
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        promotionRule.ComponentId,
                        "MatrixRecord",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        promotionRule.DisplayName & " has promotion rules but no commercial readiness matrix record."))
                    ' Both validators need the matrix record, so skipping them avoids stacking
                    ' further findings on a missing record.
                    Continue For
                End If

                ' Each validator returns at once unless the record is at its stage, so at most one
                ' of the two applies to a given record.
                ValidatePreviewBoundary([record], promotionRule, findings)
                ' The preview validator runs first, so for any record its findings come before any
                ' production findings.
                ValidateProductionBoundary([record], promotionRule, findings)
            Next

            ' An empty list is what Passes treats as success.
            Return findings
        End Function

        ''' <summary>
        ''' Adds at most two findings for one record: one for a stage/evaluation mismatch and one
        ''' for missing blocker text.
        ''' </summary>
        Private Shared Sub ValidatePreviewBoundary(
            [record] As DRAVOLIOCommercialReadinessRecord,
            rule As DRAVOLIOProductionPromotionRuleRecord,
            findings As List(Of DRAVOLIOCommercialReadinessFinding))

            ' EvaluateFindings passes only non-null arguments, since it checks the rule for
            ' Nothing and the record after lookup. The guard makes other callers get a quiet
            ' return instead of an exception.
            If [record] Is Nothing OrElse rule Is Nothing Then Return
            ' Only CompactPreview records are checked here; other stages return with no findings.
            If [record].Stage <> DRAVOLIOCommercialReadinessStage.CompactPreview Then Return

            ' A preview record must not also evaluate as production ready; the stage and the
            ' evaluation have to agree.
            If [record].IsCommercialProductionReady Then
                ' From here on, findings use the matrix record's Id and DisplayName, not the
                ' rule's. Their spelling therefore follows the matrix.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PreviewBoundary",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " is CompactPreview but evaluates as production ready."))
            End If

            ' Both the record's and the rule's blocker summaries must be non-blank. One finding
            ' covers either gap.
            If String.IsNullOrWhiteSpace([record].BlockerSummary) OrElse
               String.IsNullOrWhiteSpace(rule.PromotionBlockerSummary) Then
                ' The rule's summary is trimmed in its constructor, so a whitespace-only summary
                ' arrives as empty. Every default rule has non-blank text, so with the default
                ' manifest this fires only when the record's summary is blank.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PromotionBlockers",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " must keep explicit blockers while it remains CompactPreview."))
            End If
        End Sub

        ''' <summary>
        ''' Every missing piece of evidence adds its own finding, and none of them stops the rest.
        ''' One ProductionReady control can therefore produce many findings.
        ''' </summary>
        Private Shared Sub ValidateProductionBoundary(
            [record] As DRAVOLIOCommercialReadinessRecord,
            rule As DRAVOLIOProductionPromotionRuleRecord,
            findings As List(Of DRAVOLIOCommercialReadinessFinding))

            ' This guard works the same way as in ValidatePreviewBoundary. EvaluateFindings never
            ' passes Nothing here.
            If [record] Is Nothing OrElse rule Is Nothing Then Return
            ' Records at any stage other than ProductionReady produce no findings from this
            ' method.
            If [record].Stage <> DRAVOLIOCommercialReadinessStage.ProductionReady Then Return

            ' This check runs for every ProductionReady record, whether or not the rule lists
            ' PublicAdapterPolicy. A missing policy counts the same as one that blocks promotion.
            Dim adapterPolicy = DRAVOLIOPublicAdapterPolicyGate.FindPolicy([record].Id)
            ' The policy is looked up by the matrix record's id. A policy that is found but blocks
            ' promotion gives the same finding as no policy at all.
            If adapterPolicy Is Nothing OrElse adapterPolicy.BlocksProductionPromotion Then
                ' This finding does not depend on rule.Requires, so it appears even for a rule
                ' whose list leaves out PublicAdapterPolicy.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PublicAdapterPolicy",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without an approved public adapter/hosting policy."))
            End If

            ' The record's own production-ready evaluation is required in addition to the
            ' per-requirement checks below.
            If Not [record].IsCommercialProductionReady Then
                ' A record can fail this summary check and several of the specific checks below at
                ' once. Each failure adds its own finding.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "ProductionEvidence",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " is marked ProductionReady without the required commercial readiness evidence."))
            End If

            ' Each check is an independent If block. Findings come out in the order of these
            ' blocks, not in the order of the rule's requirement list. AndAlso means the record
            ' property is read only when the rule lists the requirement.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.ArchitectureRegistration) AndAlso
               Not [record].HasArchitectureRegistration Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "ArchitectureRegistration",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without architecture registry coverage."))
            End If

            ' Both default rule sets list PublicAddGateway, so every ProductionReady product
            ' control is checked here.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.PublicAddGateway) AndAlso
               Not [record].HasPublicAddGateway Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PublicAddGateway",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without a public Add gateway."))
            End If

            ' RelationCoverage is read from the record's HasRelationCoverage. The rule only
            ' decides whether the check applies.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.RelationCoverage) AndAlso
               Not [record].HasRelationCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "RelationCoverage",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without relation-provider coverage."))
            End If

            ' Either contract is enough; the finding appears only when both are absent.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.DataSourceOrHostingContract) AndAlso
               Not [record].HasDataSourceContract AndAlso
               Not [record].HasHostingContract Then
                ' For example, HasDataSourceContract False with HasHostingContract True adds
                ' nothing, while both False adds this single finding.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "DataSourceOrHostingContract",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without a data-source or hosted-content contract."))
            End If

            ' Only hosting-control rules list PersistenceContract, so data controls skip this
            ' check.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.PersistenceContract) AndAlso
               Not [record].HasPersistenceContract Then
                ' The category string matches the requirement name. Some categories below do not
                ' match their requirement names.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PersistenceContract",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without a persistence/snapshot contract."))
            End If

            ' Requires compares enum values by a linear scan of the rule's de-duplicated list.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.DedicatedRenderCoverage) AndAlso
               Not [record].HasDedicatedRenderCoverage Then
                ' The category is "RenderCoverage", not the requirement name
                ' DedicatedRenderCoverage. Code that matches findings must use this string.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "RenderCoverage",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without dedicated render coverage."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.VirtualizationOrBoundedLayoutProof) AndAlso
               Not [record].HasVirtualizationContract Then
                ' This category is shortened to "Virtualization", although the requirement is
                ' VirtualizationOrBoundedLayoutProof.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "Virtualization",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without bounded virtualization/layout proof."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.PerformanceProof) AndAlso
               Not [record].HasPerformanceProof Then
                ' This is the last check that reads a property of the matrix record. The checks
                ' that follow call other gates.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "PerformanceProof",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without performance proof."))
            End If

            ' This gate and the library-wide gates below it do not take the record's id. A failing
            ' gate adds the same finding to every ProductionReady control whose rule requires it,
            ' and it is rerun for each record.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.RuntimeFaultStrictMode) AndAlso
               Not DRAVOLIORuntimeFaultStrictModeGate.Passes() Then
                ' Every default rule lists this requirement. For example, three ProductionReady
                ' controls with a failing strict-mode gate call the gate three times and get three
                ' findings, one per record id.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "RuntimeFaultStrictMode",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without runtime fault developer visibility and strict swallowed-exception mode."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.TimeMotionOwnership) AndAlso
               Not DRAVOLIOTimeMotionOwnershipGate.Passes() Then
                ' This gate is called again for each ProductionReady record whose rule requires
                ' it. Its answer is not cached between records.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "TimeMotionOwnership",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without centralized time/motion ownership and approved timer exceptions."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.DocumentationAndSamples) AndAlso
               Not DRAVOLIODocumentationSampleEvidenceGate.Passes() Then
                ' Both default rule sets include DocumentationAndSamples, so this library-wide
                ' gate applies to all eight controls.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "DocumentationAndSamples",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without CompactPreview documentation, consumer-safe samples, and an evidence-pack boundary."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.MeasuredRuntimeBenchmark) AndAlso
               Not DRAVOLIOMeasuredRuntimeBenchmarkGate.Passes() Then
                ' MeasuredRuntimeBenchmark and the baseline/threshold policy below are separate
                ' requirements with separate gates, so both can fail for one record.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "MeasuredRuntimeBenchmark",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without measured runtime benchmark evidence for its official proof path."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.BenchmarkBaselineThresholdPolicy) AndAlso
               Not DRAVOLIOBenchmarkBaselineThresholdPolicyGate.Passes() Then
                ' Both default rule sets list BenchmarkBaselineThresholdPolicy, so every
                ' ProductionReady record reaches this gate.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "BenchmarkBaselineThresholdPolicy",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without benchmark baseline capture and internal threshold-policy evidence."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.KeyboardAccessibilityStressProof) AndAlso
               Not DRAVOLIOKeyboardAccessibilityStressGate.Passes() Then
                ' This is the last library-wide gate shared by both rule sets. Like the others, it
                ' ignores the record's id.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "KeyboardAccessibilityStressProof",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without keyboard/focus contract and accessibility-state stress evidence."))
            End If

            ' This is the only requirement checked per control, by record id.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.ControlSpecificProductionGapClosure) AndAlso
               Not DRAVOLIOControlSpecificProductionGapGate.AreProductionGapsClosedFor([record].Id) Then
                ' The record's id is passed in, so one control's open gaps do not add findings to
                ' the other controls.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "ControlSpecificProductionGapClosure",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady until its control-specific production gaps are closed with evidence."))
            End If

            ' HostingContractClosure and the three closure requirements below appear only in
            ' hosting-control rules.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.HostingContractClosure) AndAlso
               Not DRAVOLIOHostingContractClosureGate.Passes() Then
                ' For data-control rules, Requires returns False and AndAlso skips the call, so
                ' this gate is never run for them.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "HostingContractClosure",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without hosted-content lifecycle closure evidence for the hosting-oriented product controls."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.RoutingShellBoundaryClosure) AndAlso
               Not DRAVOLIORoutingShellBoundaryClosureGate.Passes() Then
                ' RoutingShellBoundaryClosure is another hosting-only requirement. A failure adds
                ' a finding to each ProductionReady hosting control.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "RoutingShellBoundaryClosure",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without route/shell ownership boundary closure evidence."))
            End If

            If rule.Requires(DRAVOLIOProductionPromotionRequirement.ProviderHostAdoptionClosure) AndAlso
               Not DRAVOLIODashboardProviderHostAdoptionClosureGate.Passes() Then
                ' The gate's name refers to dashboard provider hosting, but every hosting rule
                ' lists ProviderHostAdoptionClosure. AppLayout, SplitView and MasterDetailView
                ' therefore depend on it too.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "ProviderHostAdoptionClosure",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without provider-adapter policy and host-adoption closure evidence for product hosting controls."))
            End If

            ' The message names DashboardGrid, AppLayout and SplitView, but every hosting rule
            ' lists this requirement, so MasterDetailView is checked against it too.
            If rule.Requires(DRAVOLIOProductionPromotionRequirement.DashboardResizeHostSampleClosure) AndAlso
               Not DRAVOLIODashboardResizeHostSampleClosureGate.Passes() Then
                ' This is the last check. After it, the method returns with all findings already
                ' added to the shared list.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    [record].Id,
                    "DashboardResizeHostSampleClosure",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    [record].DisplayName & " cannot be ProductionReady without DashboardGrid keyboard/a11y resize thresholds and AppLayout/SplitView real host-adoption sample evidence."))
            End If
        End Sub

    End Class

End Namespace
