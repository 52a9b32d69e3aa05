' Runs a fixed series of probes against the responsive Size/Layout engine and folds the outcomes
' into one immutable report. VerifyCurrent calls six verification groups in a fixed order, and all
' of them share one findings list and one probe counter passed ByRef. Each probe bumps the
' counter, and each failed check appends an Error or Warning finding. Nested audits are collapsed
' into single findings. The report class then filters nulls, counts findings by severity, decides
' IsVerified (at least one probe and no errors), and renders summary and detail strings using
' invariant-culture numbers.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports SkiaSharp

Namespace Layout

    ''' <summary>Aggregate Size/Layout runtime verification report.</summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationReport

        ''' <summary>
        ''' Fixed at construction, keeping the caller's order but without null entries; nothing
        ''' mutates it afterwards.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)

        ''' <summary>
        ''' Tolerates bad input: a negative probeCount becomes 0, and a Nothing sequence gives an
        ''' empty report. For example, (-3, Nothing) yields ProbeCount 0 and no findings, so
        ''' IsVerified is False.
        ''' </summary>
        Friend Sub New(probeCount As Integer, findings As IEnumerable(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding))
            ' Assigns the backing field of the auto-implemented ProbeCount property, which has no
            ' setter, so this is the only place the value is set.
            _ProbeCount = Math.Max(0, probeCount)
            Dim list = New List(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)()
            If findings IsNot Nothing Then
                For Each finding In findings
                    If finding IsNot Nothing Then
                        list.Add(finding)
                    End If
                Next
            End If
            ' The wrapper is built over a private list that no other member holds, so later
            ' changes can only come from inside this constructor.
            _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)(list)
        End Sub

        Friend ReadOnly Property ProbeCount As Integer

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        ''' <summary>
        ''' Each severity count rescans the whole findings list on every access, and Summary and
        ''' CreateSummaryDetails read several counts, so a large list is walked repeatedly.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property InfoCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info)
            End Get
        End Property

        ''' <summary>
        ''' A report with zero probes is never verified, even with no errors. Warnings and Info
        ''' findings never block verification.
        ''' </summary>
        Friend ReadOnly Property IsVerified As Boolean
            Get
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Picks one of three texts: verified with warnings, verified clean, or failed. The failed
        ''' text reports ErrorCount, so an empty report (0 probes, 0 errors) reads "0 blocking ...
        ''' error(s) were found across 0 probe(s)."
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                If IsVerified Then
                    If WarningCount > 0 Then
                        Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Size/Layout runtime probe(s) passed with " & WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s)."
                    End If

                    Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Size/Layout runtime probe(s) passed across resolver modes, runtime profiles, DPI conversion, tiny bounds, hit/visual overflow contracts, Composition runtime stress recipes, and direct ControlsLayer scalability policy."
                End If

                Return ErrorCount.ToString(CultureInfo.InvariantCulture) & " blocking Size/Layout runtime verification error(s) were found across " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns the first maxItems findings in insertion order, which is the order VerifyCurrent
        ''' produced them. A zero or negative maxItems gives an empty list; maxItems 3 over 5
        ''' findings gives 3 strings.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim items = New List(Of String)()
            Dim limit = Math.Max(0, maxItems)
            For Each finding In _findings
                ' The limit is checked before adding, so the result never exceeds the limit and a
                ' limit of 0 adds nothing.
                If items.Count >= limit Then
                    Exit For
                End If

                items.Add(finding.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(items)
        End Function

        ''' <summary>
        ''' Builds five fixed header lines, then appends Warning and Error findings until the whole
        ''' list reaches 16 entries.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim items = New List(Of String)()
            items.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Info findings: " & InfoCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Runtime proof: responsive resolver, DRAVOLIOSizeProfile propagation, DPI-to-bounds conversion, tiny/collapsed bounds, hit/visual overflow facts, and Composition runtime stress recipes, and direct ControlsLayer scalability policy were evaluated without UI allocation.")

            For Each finding In _findings
                ' The cap of 16 counts the five header lines too, so at most 11 findings are
                ' added. Info findings are skipped entirely. Once the cap is hit, the loop keeps
                ' running but adds nothing.
                If finding.Severity <> DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info AndAlso items.Count < 16 Then
                    items.Add(finding.ToString())
                End If
            Next

            Return New ReadOnlyCollection(Of String)(items)
        End Function

        Private Function CountBySeverity(severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity) As Integer
            Dim count = 0
            For Each finding In _findings
                If finding.Severity = severity Then
                    count += 1
                End If
            Next
            Return count
        End Function

    End Class

    ''' <summary>Runtime verification for the professional responsive Size/Layout engine.</summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationAudit

        ''' <summary>
        ''' Absolute tolerance used by NearlyEqual for pixel, DIP and scale comparisons alike.
        ''' </summary>
        Private Const FloatTolerance As Single = 0.05F

        ''' <summary>
        ''' Private constructor: the class is only a holder for shared verification routines.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The groups run in a fixed order, so findings appear in that order in the report.
        ''' probeCount is threaded ByRef so that each group adds to one running total.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOSizeLayoutRuntimeVerificationReport
            Dim findings = New List(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)()
            Dim probeCount = 0

            VerifyResponsiveModeTransitions(findings, probeCount)
            VerifyDpiAndRuntimeProfilePropagation(findings, probeCount)
            VerifySizeResolverAndHitOverflowContracts(findings, probeCount)
            VerifyExistingSizeLayoutGovernanceReports(findings, probeCount)
            VerifyCompositionRuntimeStressEvidence(findings, probeCount)
            VerifyDirectControlsScalabilityEvidence(findings, probeCount)

            ' Adds the NoFindings marker only when every existing finding is Info. Because the
            ' marker is itself Info, it never changes IsVerified. It reuses the ScaledFactsFinite
            ' kind.
            If Not findings.Exists(Function(f) f.Severity <> DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info) Then
                AddInfo(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.NoFindings", "All Size/Layout runtime verification probes completed without warning or error findings.")
            End If

            Return New DRAVOLIOSizeLayoutRuntimeVerificationReport(probeCount, findings)
        End Function

        ''' <summary>
        ''' Five probes run from the largest size to the smallest, each expecting one step down from
        ''' Full to Collapsed. The resolver gets Nothing as its second argument.
        ''' </summary>
        Private Shared Sub VerifyResponsiveModeTransitions(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            AssertMode(findings, probeCount, "full", New SKSize(360F, 260F), DRAVOLIOResponsiveLayoutMode.Full)
            AssertMode(findings, probeCount, "dense", New SKSize(300F, 230F), DRAVOLIOResponsiveLayoutMode.Dense)
            AssertMode(findings, probeCount, "compact", New SKSize(240F, 170F), DRAVOLIOResponsiveLayoutMode.Compact)
            AssertMode(findings, probeCount, "minimal", New SKSize(160F, 100F), DRAVOLIOResponsiveLayoutMode.Minimal)
            AssertMode(findings, probeCount, "collapsed", New SKSize(96F, 80F), DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Sub

        ''' <summary>
        ''' Counts one probe per call. On a mismatch it records an error whose code ends with the
        ''' given name, for example "DRAVOLIOSizeLayout.Runtime.Mode.dense".
        ''' </summary>
        Private Shared Sub AssertMode(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer, name As String, sizeDip As SKSize, expected As DRAVOLIOResponsiveLayoutMode)
            probeCount += 1
            Dim actual = DRAVOLIOResponsiveLayoutResolver.ResolveMode(sizeDip, Nothing)
            If actual <> expected Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ResponsiveModeTransition, "DRAVOLIOSizeLayout.Runtime.Mode." & name, "Expected responsive mode " & expected.ToString() & " for " & FormatSize(sizeDip) & ", but resolver returned " & actual.ToString() & ".")
            End If
        End Sub

        ''' <summary>
        ''' Contributes six probes: one per listed profile kind (five), plus one pixel-to-DIP probe.
        ''' Each profile probe builds a context at DPI 1.75 and resolves a 360x260 logical size,
        ''' then checks that the kind, the DPI and the pixel bounds survive.
        ''' </summary>
        Private Shared Sub VerifyDpiAndRuntimeProfilePropagation(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            For Each profileKind In New DRAVOLIOSizeProfileKind() {DRAVOLIOSizeProfileKind.Compact, DRAVOLIOSizeProfileKind.[Default], DRAVOLIOSizeProfileKind.Comfortable, DRAVOLIOSizeProfileKind.Large, DRAVOLIOSizeProfileKind.TouchFriendly}
                probeCount += 1
                Dim runtimeProfile = DRAVOLIOSizeProfile.FromKind(profileKind)
                Dim context = DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, runtimeProfile, 1.75F, Nothing)
                Dim profile = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(context, New SKSize(360F, 260F), DRAVOLIOSize.Default, Nothing)
                ' Profile members are read here, before VerifyFiniteScaleFacts performs its own
                ' Nothing check.
                If profile.SizeProfile.Kind <> profileKind Then
                    AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.RuntimeSizeProfilePropagation, "DRAVOLIOSizeLayout.Runtime.Profile." & profileKind.ToString(), "Responsive profile did not preserve DRAVOLIOSizeProfileKind " & profileKind.ToString() & ".")
                End If

                If Not NearlyEqual(profile.DpiScale, 1.75F) Then
                    AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion, "DRAVOLIOSizeLayout.Runtime.Dpi." & profileKind.ToString(), "Responsive profile did not preserve the requested DPI scale 1.75.")
                End If

                ' Expected pixel bounds are logical size times DPI: 360 x 1.75 = 630 and 260 x
                ' 1.75 = 455, each within the 0.05 tolerance.
                If Not NearlyEqual(profile.AvailableBoundsPx.Width, 630F) OrElse Not NearlyEqual(profile.AvailableBoundsPx.Height, 455F) Then
                    AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion, "DRAVOLIOSizeLayout.Runtime.BoundsFromLogical." & profileKind.ToString(), "Logical size 360x260 DIP at 1.75 DPI did not resolve to 630x455 px bounds. Actual: " & FormatRect(profile.AvailableBoundsPx) & ".")
                End If

                ' The finite-facts check adds errors but does not count as a separate probe.
                VerifyFiniteScaleFacts(findings, profile, "Profile." & profileKind.ToString())
            Next

            ' Reverse direction: pixel bounds are divided by the DPI scale, so 720 / 2 = 360 and
            ' 520 / 2 = 260 DIP are expected.
            probeCount += 1
            Dim pixelContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIOSizeProfile.[Default], 2F, Nothing)
            Dim pixelProfile = DRAVOLIOResponsiveLayoutResolver.FromIntegration(pixelContext, New SKRect(0F, 0F, 720F, 520F), DRAVOLIOSize.Default, Nothing)
            If Not NearlyEqual(pixelProfile.AvailableSizeDip.Width, 360F) OrElse Not NearlyEqual(pixelProfile.AvailableSizeDip.Height, 260F) Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DpiBoundsConversion, "DRAVOLIOSizeLayout.Runtime.BoundsToDip", "Pixel bounds 720x520 at 2.0 DPI did not resolve to 360x260 DIP. Actual: " & FormatSize(pixelProfile.AvailableSizeDip) & ".")
            End If

            VerifyFiniteScaleFacts(findings, pixelProfile, "PixelBounds")
        End Sub

        ''' <summary>
        ''' A Nothing profile gives one error and stops further checks. Otherwise the four scale
        ''' facts must each be finite and strictly positive, and both pressures must lie in the
        ''' inclusive range 0 to 1. Each of these two groups produces at most one error.
        ''' </summary>
        Private Shared Sub VerifyFiniteScaleFacts(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), profile As DRAVOLIOResponsiveLayoutProfile, codeSuffix As String)
            If profile Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.Profile.Null." & codeSuffix, "Responsive resolver returned no profile.")
                Return
            End If

            If HasInvalidPositiveScale(profile.DpiScale) OrElse HasInvalidPositiveScale(profile.ChromeScale) OrElse HasInvalidPositiveScale(profile.GapScale) OrElse HasInvalidPositiveScale(profile.ContentScale) Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.ScaleFacts." & codeSuffix, "Responsive profile returned invalid DPI/chrome/gap/content scale facts.")
            End If

            If profile.WidthPressure < 0F OrElse profile.WidthPressure > 1F OrElse profile.HeightPressure < 0F OrElse profile.HeightPressure > 1F Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.PressureFacts." & codeSuffix, "Responsive profile pressure values must remain clamped to [0, 1].")
            End If
        End Sub

        ''' <summary>
        ''' Two probes. The first resolves a measured size under a compact 120x80 context at DPI
        ''' 1.25, with insets of 4, 2 and 6. It then checks that the desired and minimum sizes are
        ''' usable, that desired is not below minimum on either axis, and that hit overflow covers
        ''' visual overflow on both axes.
        ''' </summary>
        Private Shared Sub VerifySizeResolverAndHitOverflowContracts(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            probeCount += 1
            Dim compactContext = New DRAVOLIOSizeContext(New SKSize(120F, 80F), DRAVOLIOSizeProfile.Compact, 1.25F, Nothing)
            Dim compactSize = DRAVOLIOSizeResolver.FromMeasured(New SKSize(96F, 32F), New SKSize(80F, 28F), New SKSize(160F, 60F), DRAVOLIOSize.[Default], compactContext, False, False, New DRAVOLIOLayoutInset(4F), New DRAVOLIOLayoutInset(2F), New DRAVOLIOLayoutInset(6F), False)
            ' HasFiniteUsableSize requires strictly positive dimensions, so a zero width or height
            ' also fails here, not just NaN or infinity.
            If Not HasFiniteUsableSize(compactSize.DesiredSize) OrElse Not HasFiniteUsableSize(compactSize.MinSize) Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.SizeResult.Finite", "DRAVOLIOSizeResolver produced invalid compact desired/minimum size facts.")
            End If

            If compactSize.DesiredSize.Width < compactSize.MinSize.Width OrElse compactSize.DesiredSize.Height < compactSize.MinSize.Height Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ScaledFactsFinite, "DRAVOLIOSizeLayout.Runtime.SizeResult.Clamp", "DRAVOLIOSizeResolver did not clamp desired size to the resolved minimum size.")
            End If

            ' Each inset is compared by its Horizontal and Vertical totals, so a hit inset may be
            ' smaller on one side as long as the axis totals still cover the visual ones.
            If compactSize.HitOverflowInset.Horizontal < compactSize.VisualOverflowInset.Horizontal OrElse compactSize.HitOverflowInset.Vertical < compactSize.VisualOverflowInset.Vertical Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.HitVisualOverflowContract, "DRAVOLIOSizeLayout.Runtime.HitOverflow", "Hit overflow inset must not shrink below visual overflow inset after profile scaling.")
            End If

            ' The second probe uses a 64x40 DIP size at DPI 1 with the compact profile and size.
            ' Both the Mode value and the IsCollapsed flag must report collapse; either one alone
            ' is an error.
            probeCount += 1
            Dim tinyProfile = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIOSizeProfile.Compact, 1F, Nothing), New SKSize(64F, 40F), DRAVOLIOSize.Compact, Nothing)
            If tinyProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed OrElse Not tinyProfile.IsCollapsed Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.TinyBoundsProtection, "DRAVOLIOSizeLayout.Runtime.TinyCollapsed", "Tiny 64x40 DIP bounds must resolve to Collapsed mode so components can hide/stack chrome instead of clipping it.")
            End If

            VerifyFiniteScaleFacts(findings, tinyProfile, "TinyCollapsed")
        End Sub

        ''' <summary>
        ''' Eight probes, each asking another auditor for its report. A Nothing report or one not
        ''' closed becomes an error whose message shows a pending or error count, or "unknown" when
        ''' the report is Nothing.
        ''' </summary>
        Private Shared Sub VerifyExistingSizeLayoutGovernanceReports(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            probeCount += 1
            Dim responsiveConsumption = DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()
            ' The count in the message adds pending and partial items together, for example 2
            ' pending plus 3 partial shows 5.
            If responsiveConsumption Is Nothing OrElse Not responsiveConsumption.IsClosedForResponsiveLockdown Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.ResponsiveConsumptionClosure, "DRAVOLIOSizeLayout.Runtime.ResponsiveConsumption", "Responsive consumption audit is not closed for every tracked component. Pending/needs-work items: " & CStr(If(responsiveConsumption Is Nothing, "unknown", (responsiveConsumption.PendingItems + responsiveConsumption.PartialItems).ToString(CultureInfo.InvariantCulture))) & ".")
            End If

            probeCount += 1
            Dim bypassAudit = DRAVOLIOSizeLayoutBypassAuditor.AuditBypasses()
            If bypassAudit Is Nothing OrElse Not bypassAudit.IsClosedForRuntimeBypassLockdown Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BypassClosure, "DRAVOLIOSizeLayout.Runtime.BypassClosure", "Known Size/Layout runtime bypass classes are not closed. Pending review items: " & CStr(If(bypassAudit Is Nothing, "unknown", bypassAudit.PendingReviewItems.ToString(CultureInfo.InvariantCulture))) & ".")
            End If

            probeCount += 1
            Dim weakPathAudit = DRAVOLIOSizeLayoutWeakPathAuditor.AuditWeakPaths()
            If weakPathAudit Is Nothing OrElse Not weakPathAudit.IsClosedForCleanupLockdown Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.WeakPathClosure, "DRAVOLIOSizeLayout.Runtime.WeakPathClosure", "Known Size/Layout weak paths are not closed. Pending review items: " & CStr(If(weakPathAudit Is Nothing, "unknown", weakPathAudit.PendingReviewItems.ToString(CultureInfo.InvariantCulture))) & ".")
            End If

            probeCount += 1
            Dim behavioralLockdown = DRAVOLIOSizeLayoutBehavioralLockdownAuditor.AuditBehavioralLockdown()
            If behavioralLockdown Is Nothing OrElse Not behavioralLockdown.IsBehaviorallyLocked Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BehavioralLockdownClosure, "DRAVOLIOSizeLayout.Runtime.BehavioralLockdown", "Size/Layout behavioral lockdown is not closed. Errors: " & CStr(If(behavioralLockdown Is Nothing, "unknown", behavioralLockdown.ErrorCount.ToString(CultureInfo.InvariantCulture))) & ".")
            ElseIf behavioralLockdown.WarningCount > 0 Then
                AddWarning(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.BehavioralLockdownClosure, "DRAVOLIOSizeLayout.Runtime.BehavioralLockdown.Warning", "Size/Layout behavioral lockdown has " & behavioralLockdown.WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s).")
            End If

            probeCount += 1
            Dim sourceContractAudit = DRAVOLIOSizeLayoutSourceContractAuditor.AuditFinalSourceContract()
            If sourceContractAudit Is Nothing OrElse Not sourceContractAudit.IsClosedForFinalLockdown Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SourceContractClosure, "DRAVOLIOSizeLayout.Runtime.SourceContract", "Size/Layout source-contract lockdown is not closed. Pending review items: " & CStr(If(sourceContractAudit Is Nothing, "unknown", sourceContractAudit.PendingReviewItems.ToString(CultureInfo.InvariantCulture))) & ".")
            End If

            probeCount += 1
            Dim migrationAudit = DRAVOLIOSizeLayoutMigrationAuditor.AuditFinalControlMigration()
            If migrationAudit Is Nothing OrElse Not migrationAudit.IsReadyForLockdown Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.MigrationClosure, "DRAVOLIOSizeLayout.Runtime.Migration", "Size/Layout control migration audit is not ready for lockdown. Pending items: " & CStr(If(migrationAudit Is Nothing, "unknown", migrationAudit.PendingItems.ToString(CultureInfo.InvariantCulture))) & ".")
            End If

            probeCount += 1
            Dim surfaceBoundaryAudit = DRAVOLIOLayoutSurfaceBoundaryAudit.BuildCurrent()
            If surfaceBoundaryAudit Is Nothing OrElse Not surfaceBoundaryAudit.IsComplete Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SurfaceBoundaryClosure, "DRAVOLIOSizeLayout.Runtime.SurfaceBoundary", "Size/Layout surface-boundary audit is not complete. Status: " & CStr(If(surfaceBoundaryAudit Is Nothing, "unknown", surfaceBoundaryAudit.Status.ToString())) & ".")
            End If

            probeCount += 1
            Dim sellabilityAudit = DRAVOLIOSizeLayoutLockdownAuditor.AuditSellabilityLockdown()
            If sellabilityAudit Is Nothing OrElse Not sellabilityAudit.IsReadyForSdkSellability Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SellabilityLockdownClosure, "DRAVOLIOSizeLayout.Runtime.SellabilityLockdown", "Size/Layout sellability lockdown is not ready. Errors: " & CStr(If(sellabilityAudit Is Nothing, "unknown", sellabilityAudit.ErrorCount.ToString(CultureInfo.InvariantCulture))) & ".")
            ElseIf sellabilityAudit.WarningCount > 0 Then
                AddWarning(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.SellabilityLockdownClosure, "DRAVOLIOSizeLayout.Runtime.SellabilityLockdown.Warning", "Size/Layout sellability lockdown has " & sellabilityAudit.WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s).")
            End If
        End Sub


        ''' <summary>
        ''' One probe, however many probes the nested composition audit ran. Its errors collapse
        ''' into one Error and its warnings into one Warning, so the counts here differ from the
        ''' nested report's counts.
        ''' </summary>
        Private Shared Sub VerifyCompositionRuntimeStressEvidence(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            probeCount += 1
            Dim report = Privarex.UI.Composition.DRAVOLIOCompositionRuntimeStressVerificationAudit.VerifyCurrent()
            If report Is Nothing OrElse Not report.IsVerified Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.CompositionRuntimeStressClosure, "DRAVOLIOSizeLayout.Runtime.CompositionStress", "Composition runtime stress verification is not closed. Errors: " & CStr(If(report Is Nothing, "unknown", report.ErrorCount.ToString(CultureInfo.InvariantCulture))) & ".")
            ElseIf report.WarningCount > 0 Then
                AddWarning(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.CompositionRuntimeStressClosure, "DRAVOLIOSizeLayout.Runtime.CompositionStress.Warning", "Composition runtime stress verification passed with " & report.WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s).")
            End If
        End Sub


        ''' <summary>
        ''' The probe count here takes the nested report's ProbeCount, with a minimum of 1, and
        ''' counts a Nothing report as 1; a nested report with 12 probes adds 12. On success the
        ''' nested summary is stored as an Info finding, which does not stop the NoFindings marker
        ''' from being added.
        ''' </summary>
        Private Shared Sub VerifyDirectControlsScalabilityEvidence(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), ByRef probeCount As Integer)
            Dim scalabilityReport = Privarex.UI.Controls.DRAVOLIOControlsLayerScalabilityAudit.VerifyCurrent()
            probeCount += If(scalabilityReport Is Nothing, 1, Math.Max(1, scalabilityReport.ProbeCount))

            If scalabilityReport Is Nothing OrElse Not scalabilityReport.IsVerified Then
                AddError(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DirectControlsScalabilityClosure, "DRAVOLIOSizeLayout.Runtime.DirectControlsScalability", "Direct ControlsLayer scalability policy is not closed. Errors: " & CStr(If(scalabilityReport Is Nothing, "unknown", scalabilityReport.ErrorCount.ToString(CultureInfo.InvariantCulture))) & ".")
            Else
                AddInfo(findings, DRAVOLIOSizeLayoutRuntimeVerificationFindingKind.DirectControlsScalabilityClosure, "DRAVOLIOSizeLayout.Runtime.DirectControlsScalability.Closed", scalabilityReport.Summary)
            End If
        End Sub

        ''' <summary>
        ''' True only when both dimensions are finite and strictly greater than zero. Zero passes
        ''' IsFiniteNonNegative but fails the explicit &gt; 0 tests.
        ''' </summary>
        Private Shared Function HasFiniteUsableSize(size As SKSize) As Boolean
            Return IsFiniteNonNegative(size.Width) AndAlso IsFiniteNonNegative(size.Height) AndAlso size.Width > 0F AndAlso size.Height > 0F
        End Function

        ''' <summary>
        ''' Rejects NaN and both infinities. Zero counts as valid.
        ''' </summary>
        Private Shared Function IsFiniteNonNegative(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value >= 0F
        End Function

        ''' <summary>
        ''' Returns True for a bad value, meaning NaN, infinity, zero or negative, so callers
        ''' combine the results with OrElse.
        ''' </summary>
        Private Shared Function HasInvalidPositiveScale(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F
        End Function

        ''' <summary>
        ''' Absolute, not relative, comparison: 630.04 matches 630, but 630.06 does not.
        ''' </summary>
        Private Shared Function NearlyEqual(left As Single, right As Single) As Boolean
            Return Math.Abs(left - right) <= FloatTolerance
        End Function

        ''' <summary>
        ''' "0.##" prints at most two decimals and drops trailing zeros, so 360 prints as "360" and
        ''' 12.5 as "12.5". " DIP" is always appended.
        ''' </summary>
        Private Shared Function FormatSize(size As SKSize) As String
            Return size.Width.ToString("0.##", CultureInfo.InvariantCulture) & "x" & size.Height.ToString("0.##", CultureInfo.InvariantCulture) & " DIP"
        End Function

        ''' <summary>
        ''' Prints left, top, right and bottom rather than width and height; bounds of 630x455 at
        ''' the origin print as "0,0,630,455".
        ''' </summary>
        Private Shared Function FormatRect(rect As SKRect) As String
            Return rect.Left.ToString("0.##", CultureInfo.InvariantCulture) & "," & rect.Top.ToString("0.##", CultureInfo.InvariantCulture) & "," & rect.Right.ToString("0.##", CultureInfo.InvariantCulture) & "," & rect.Bottom.ToString("0.##", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' AddError, AddWarning and AddInfo differ only in the severity they stamp. Only Error
        ''' findings affect IsVerified.
        ''' </summary>
        Private Shared Sub AddError(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind, code As String, message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Error, kind, code, message))
        End Sub

        Private Shared Sub AddWarning(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind, code As String, message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Warning, kind, code, message))
        End Sub

        Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding), kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind, code As String, message As String)
            findings.Add(New DRAVOLIOSizeLayoutRuntimeVerificationFinding(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info, kind, code, message))
        End Sub

    End Class

End Namespace
