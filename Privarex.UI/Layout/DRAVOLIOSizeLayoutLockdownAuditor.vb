' Audits the size and layout library's API surface by reflection and collects the outcome into a
' lockdown report. AuditSellabilityLockdown creates one findings list and hands it in turn to ten
' audit groups. Each group calls Require helpers that inspect a type or a named member (public or
' not, marked EditorBrowsable Advanced or not, present or absent) and append exactly one Info,
' Warning or Error finding per check through AddInfo, AddWarning or AddError. Two groups instead
' run the migration and source-contract auditors and condense each report into a single finding,
' and one group records a fixed documentation entry. The list is the only shared state, so the
' order of the audit calls is the order of findings in the report.
Option Strict On
Option Explicit On

Namespace Layout
''' <summary>
''' Holds only Shared members behind a Private constructor, so it works as a static module and is
''' never instantiated. Every result leaves through the report returned by AuditSellabilityLockdown,
''' not through fields.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownAuditor
    ''' <summary>
    ''' Private so no instance can be created; AuditSellabilityLockdown is the only entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs every audit group against the same list, then wraps that list in the report. No group
    ''' reads findings added by another, so reordering the calls only reorders the findings. An
    ''' exception thrown inside any group propagates out of this function, and no report is
    ''' produced.
    ''' </summary>
    Friend Shared Function AuditSellabilityLockdown() As DRAVOLIOSizeLayoutLockdownReport
        ' Shared accumulator. The same list object reaches every group and helper, and the helpers
        ' only ever call Add on it, so earlier findings are never removed or reordered.
        Dim findings As New List(Of DRAVOLIOSizeLayoutLockdownFinding)()

        ' Types that consumers are expected to use must be visible; each check adds one finding
        ' under the PublicApi surface.
        AuditPublicApi(findings)
        ' The opposite direction: engine, token, session and auditor types must not be Public.
        AuditInternalExposure(findings)
        ' Gateway members on the window controls, plus the explicit-region vocabulary that must
        ' stay advanced or internal.
        AuditApplicationGatewayContracts(findings)
        ' Checks which builder member names must and must not be public for command and region
        ' backgrounds and footer placement.
        AuditApplicationSurfaceCommandBackgroundContract(findings)
        ' Checks the non-public gate and decision members that guard layout apply, session
        ' replacement and hosted-control release.
        AuditApplicationLayoutApplyIntegrity(findings)
        ' Support types here may be internal, or public with the Advanced marker; this group never
        ' adds an Error.
        AuditAdvancedPublicSupportTypes(findings)
        ' This group and the next run another auditor and condense its report into one finding. A
        ' Nothing report becomes an Error finding, not an exception.
        AuditMigrationClosure(findings)
        AuditFinalSourceContractClosure(findings)
        ' Numeric and coordinate members must exist and be marked Advanced. Only a missing member
        ' gives an Error here; an unmarked one gives a Warning.
        AuditCompatibilityPrimitives(findings)
        ' Inspects nothing and always contributes one Info entry at the end of the list.
        AuditDocumentationManifest(findings)

        ' The report receives the accumulated list. Findings appear in the order the groups above
        ' ran, and within each group in the order of its Require calls.
        Return New DRAVOLIOSizeLayoutLockdownReport(findings)
    End Function

    ''' <summary>
    ''' Each listed type must be Public, or Public and nested; every check yields PublicApiReady
    ''' Info or PublicApiMissing Error. The detail string given here is stored verbatim in the
    ''' finding as the reason for the rule. Making any of these types Friend turns its finding into
    ''' an Error. Exposing a new consumer type as part of the audited API means adding a
    ''' RequirePublic line here.
    ''' </summary>
    Private Shared Sub AuditPublicApi(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        ' Types are named through GetType at compile time, so renaming or deleting one breaks the
        ' build instead of producing a finding. Member checks elsewhere in this file use plain
        ' name strings and have no such protection.
        RequirePublic(findings, GetType(DRAVOLIOSize), "DRAVOLIOSize is the official consumer size intent API.")
        RequirePublic(findings, GetType(DRAVOLIOSizeIntentKind), "DRAVOLIOSizeIntentKind is part of the stable size intent vocabulary.")
        RequirePublic(findings, GetType(DRAVOLIOControlDensity), "DRAVOLIOControlDensity is the official consumer density vocabulary.")
        RequirePublic(findings, GetType(DRAVOLIOSizeProfileKind), "DRAVOLIOSizeProfileKind is the official runtime size profile vocabulary.")
        RequirePublic(findings, GetType(DRAVOLIOSizeProfile), "DRAVOLIOSizeProfile is the immutable runtime size profile snapshot.")
        RequirePublic(findings, GetType(DRAVOLIOSizeProfileChangedEventArgs), "DRAVOLIOSizeProfileChangedEventArgs is the stable settings-page change payload.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSizing), "DRAVOLIOApplication.Sizing is the official application-level size profile gateway.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowSizing), "DRAVOLIOApplicationWindow.Sizing is the official window-facing size profile gateway.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowGeometry), "DRAVOLIOApplicationWindow.Geometry is the official gateway for DPI, viewport, and layout-slot bounds conversion.")
        RequirePublic(findings, GetType(DRAVOLIOLayoutSpacing), "DRAVOLIOLayoutSpacing is the official semantic spacing vocabulary for page/application-surface gaps and padding.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder), "LayoutPage builder is the official page layout language.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder), "Grid builder is part of the public LayoutPage language.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Flow builder is part of the public LayoutPage language.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutStackBuilder), "Stack builder is part of the public LayoutPage language.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "ActionGroup builder is the official semantic language for equal-width and aligned action rows.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationActionGroupAlignment), "ActionGroup alignment choices keep action placement semantic instead of coordinate-based.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "FilterBar builder is the official semantic language for search boxes, combo boxes, toggles, and compact filter controls.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "FormRow builder is the official semantic language for label/input rows and compact settings fields.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarDirection), "FilterBar direction choices keep filter placement semantic instead of coordinate-based.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarAlignment), "FilterBar alignment choices keep filter placement semantic instead of coordinate-based.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Gallery builder is the official semantic language for tile, icon, preview, and card grids.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryTileSize), "Gallery tile-size choices keep tile sizing semantic instead of numeric by default.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryAlignment), "Gallery alignment choices keep capped tile grids semantic instead of coordinate-based.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "LayoutApplicationSurface builder is the official semantic screen layout language for command bars, sidebars, content, inspectors, and footers.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceSideSize), "Application surface side-region size choices keep application-surface regions semantic instead of numeric by default.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBarSize), "Application surface bar size choices keep command/footer heights semantic instead of numeric by default.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceRhythm), "Application surface rhythm choices keep section spacing semantic and prevent application-specific layout math.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceCommandBarPlacement), "Application surface command-bar placement is semantic vocabulary and not a coordinate API.")
        RequirePublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceFooterPlacement), "Application surface footer placement is semantic vocabulary and not a coordinate API.")
        ' Only the visibility of DRAVOLIOControlBase itself is checked here. The SetSize member
        ' named in the detail text is not inspected by this call.
        RequirePublic(findings, GetType(Privarex.UI.Controls.DRAVOLIOControlBase), "DRAVOLIOControlBase.SetSize is the unified size-intent gateway.")
    End Sub

    ''' <summary>
    ''' Mirror of AuditPublicApi: each type must not be Public, yielding InternalProtected Info or
    ''' InternalLeak Error under InternalExposure. Any non-public accessibility passes, whether
    ''' Friend, or Private or Protected on a nested type. Several of these types are checked again
    ''' by later groups. Each call appends its own finding, so the report can hold more than one
    ''' entry for the same type.
    ''' </summary>
    Private Shared Sub AuditInternalExposure(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutContext), "DRAVOLIOLayoutContext must stay engine-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutSlot), "DRAVOLIOLayoutSlot is the single internal geometry truth and must not leak as consumer API.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutSlotBoundsResolver), "DRAVOLIOLayoutSlotBoundsResolver is the internal owner for selecting Visual/Content/Hit/Focus/FloatAnchor facts.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutPlan), "DRAVOLIOLayoutPlan is applied internally by the host.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutNode), "DRAVOLIOLayoutNode is a builder implementation detail.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutBuilder), "DRAVOLIOLayoutBuilder is internal engine vocabulary.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutMeasureEngine), "Measure engine must stay internal.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutArrangeEngine), "Arrange engine must stay internal.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutEngine), "Combined layout engine must stay internal.")
        RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutIntegrationContext), "Integration snapshot is internal.")
        RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutIntegrationGateway), "Integration gateway is internal.")
        RequireNonPublic(findings, GetType(DRAVOLIORuntimeSizeProfileService), "Runtime size profile owner must stay internal behind DRAVOLIOApplication.Sizing/DRAVOLIOApplicationWindow.Sizing.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSettingsLayoutPolicy), "Owned Application settings layout policy must stay internal and must not become a public layout helper.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationPanelShellLayoutPolicy), "Owned PanelShell layout policy must stay internal and must not become a public layout helper.")
        RequireNonPublic(findings, GetType(DRAVOLIOLayoutTextMeasureGateway), "Text measurement gateway is internal.")
        RequireNonPublic(findings, GetType(DRAVOLIOFloatSurfaceSizeResolver), "Float surface sizing is runtime/internal-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOSurfaceLayoutSizeResolver), "Surface layout sizing is internal-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOIntrinsicControlSizeMetrics), "Shared intrinsic control metrics must stay inside DRAVOLIOSize.")
        RequireNonPublic(findings, GetType(DRAVOLIOApplicationSurfaceSizeTokens), "Application surface size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOApplicationLayoutSizeTokens), "Application layout consumer size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOWindowPresentationSizeTokens), "Window presentation size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOFloatSurfaceSizeTokens), "Float surface size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOSurfaceLayoutSizeTokens), "Surface layout size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOCompositionSectionSizeTokens), "Composition section size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(DRAVOLIOCompositionPageSizeTokens), "Composition page and row size tokens must stay internal and Size/Layout-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.TitleTokens), "Title/header sizing tokens must stay internal and component-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.ToolbarTokens), "Toolbar sizing tokens must stay internal and component-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.FilePickerTokens), "FilePicker surface sizing tokens must stay internal and component-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.FileBrowserTokens), "FileBrowser/FileExplorer sizing tokens must stay internal and component-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.MessageBoxTokens), "MessageBox content sizing tokens must stay internal and component-owned.")
        RequireNonPublic(findings, GetType(Privarex.UI.Values.ToastTokens), "Toast sizing tokens must stay internal and component-owned.")
        ' The auditor called by AuditFinalSourceContractClosure must itself stay non-public, and
        ' so must its report and item types.
        RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditor), "Group 10 source-contract auditor must stay internal and must not become SDK surface area.")
        RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditReport), "Group 10 source-contract report is internal validation data only.")
        RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditItem), "Group 10 source-contract items are internal validation data only.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationControlsLayoutSession), "LayoutPage sessions are retained Application internals, not user-created layout objects.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationControlsRegionLayoutSession), "Explicit-region sessions are retained Application internals, not user-created layout objects.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession), "LayoutApplicationSurface sessions are retained Application internals, not user-created layout objects.")
        ' Also checked by AuditApplicationGatewayContracts with the same helper, so this type gets
        ' two InternalExposure findings in every report.
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutRegionEntry), "Region entries are internal plan facts and must not become public screen placement API.")
        ' This type and the two that follow are checked again in
        ' AuditApplicationSurfaceCommandBackgroundContract, each adding a second finding.
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "Application surface background registry is internal renderer ownership, not a public material registry.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBackgroundEntry), "Application surface background entries are internal renderer-owned facts.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutModel), "Application surface layout model is internal session data and not a second public layout system.")
    End Sub

    ''' <summary>
    ''' Mixes helper kinds, so its findings land under several surfaces: RequirePublicMember uses
    ''' ApplicationGateway, RequireAdvancedMember uses CompatibilityPrimitive, RequireAdvanced uses
    ''' PublicApi and RequireNonPublic uses InternalExposure. Each helper fixes its own surface; the
    ''' calling group has no say in it.
    ''' </summary>
    Private Shared Sub AuditApplicationGatewayContracts(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        ' Passes if at least one Public member, instance or Shared, has this exact name. The
        ' member's kind (method, property, field) and its signature are not checked.
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "LayoutPage", "LayoutPage is the beginner-facing page layout gateway.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "LayoutApplicationSurface", "LayoutApplicationSurface is the preferred semantic application-surface gateway.")
        ' LayoutRegions is checked again in AuditCompatibilityPrimitives, so the report carries
        ' two CompatibilityPrimitive findings for it.
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "LayoutRegions", "Explicit regions are an advanced compatibility escape hatch, not normal screen construction.")
        ' An internal builder type passes here just as an advanced public one does. Only a public
        ' type without the Advanced marker gives a Warning.
        RequireAdvanced(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutRegionsBuilder), "Explicit regions remain advanced support vocabulary only.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutRegionEntry), "Explicit region entries remain internal facts consumed by DRAVOLIOLayout.")
    End Sub

    ''' <summary>
    ''' Fixes which builder member names are public intent and which must never become public.
    ''' RequireNoPublicMember looks only at public members, so a Friend or Private member named
    ''' CommandBackground still passes. RequireNoMember, used for ResetForPass, rejects the name at
    ''' any accessibility.
    ''' </summary>
    Private Shared Sub AuditApplicationSurfaceCommandBackgroundContract(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        ' These public-member checks report under ApplicationGateway, while the no-public-member
        ' checks below report under ApplicationSurfaceContract.
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowCommandBackground", "Command-region background is exposed as a Boolean intent only.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowRegionBackgrounds", "Application surface region backgrounds are exposed as Boolean semantic intent only.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ReserveStandardTopBar", "Application-surface chrome reservation flows through the Application shell, not local coordinates.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ApplicationChrome", "Application-surface chrome reservation has an Application-owned semantic alias.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "FooterMainAreaBottom", "Application-surface footer placement must be semantic and must not require local footer bounds.")
        RequirePublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "FooterFullApplicationSurfaceBottom", "Application-surface global footer placement must remain explicit semantic vocabulary.")
        ' Absence gives Info. Any public member with this name, whatever its kind, gives
        ' ApplicationSurfacePublicMemberLeak Error.
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackground", "Consumers must not select command-background materials or card implementations directly.")
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackgroundStyle", "Command-background visual style must stay Privarex UI-owned.")
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackgroundCard", "The card implementation remains internal and borderless/default-owned.")
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "RegionBackgroundStyle", "Region-background visual style must stay Privarex UI-owned.")
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "RegionBackgroundCard", "Region card implementation remains internal and borderless/default-owned.")
        RequireNoPublicMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowApplicationBackground", "Full application-surface background rendering is implicit Privarex UI ownership, not another public rendering switch.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "Application surface background visual source stays inside the application surface background registry.")
        ' Unlike the checks around it, this one searches public and non-public members. Its
        ' finding is filed under ApplicationIntegrity, because RequireNoMember always uses that
        ' surface.
        RequireNoMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "ResetForPass", "Application surface background registry must not keep an empty per-pass reset hook; background facts are rebuilt as immutable layout-model output.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceBackgroundEntry), "Command background bounds stay renderer-owned facts, not hosted controls.")
        RequireNonPublic(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutModel), "Application surface layout model stays internal and does not become a parallel public layout model.")
    End Sub


    ''' <summary>
    ''' Confirms that the apply path on the window controls is split into non-public gate and
    ''' decision members; every finding is filed under ApplicationIntegrity. RequireInternalMember
    ''' accepts any non-public accessibility but rejects a name that also has a public member.
    ''' RequirePrivateMember demands that every method and property accessor with the name be
    ''' Private. RequireNoMember demands that the name not exist at all. Names are literal strings,
    ''' so renaming a member without updating its string here produces a Missing Error.
    ''' </summary>
    Private Shared Sub AuditApplicationLayoutApplyIntegrity(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "TryApplySizeLayoutPlanInternal", "Application layout sessions must pass through a diagnostic-clean owner gate before any direct-control geometry mutation occurs.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldBlockMissingApplicationLayoutPlan", "Application layout must treat a missing engine plan as a diagnostic failure before hosting controls or replacing retained sessions.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldBlockMissingApplicationRegionLayoutPlan", "Application layout must treat missing explicit-region/application-surface-region plans as diagnostic failures before hosting controls or replacing retained sessions.")
        ' Stricter than the checks around it: a Friend or Protected overload with this name is
        ' enough to give PrivateMemberLeak.
        RequirePrivateMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ApplySizeLayoutPlanCore", "The unguarded geometry mutation core must be private and reachable only through TryApplySizeLayoutPlanInternal.")
        ' Any member with this exact name, at any accessibility and of any kind, turns this into a
        ' MemberStillExists Error.
        RequireNoMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ApplySizeLayoutPlanInternal", "The old unguarded Friend geometry apply gateway must not survive after diagnostic-gated application integrity hardening.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldRetainExistingLayoutSessionAfterFailedApply", "Application layout session replacement must stay atomic: failed new recipes retain the previously valid session.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ClearRetainedLayoutSessionsInternal", "Application retained-session cleanup must be named broadly because it clears LayoutPage, LayoutRegions, and LayoutApplicationSurface sessions.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ReconcileLayoutHostedControlsInternal", "Application layout must reconcile controls hosted by retained layout sessions after a successful next recipe.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ReleaseLayoutHostedControlsInternal", "Application layout must release layout-hosted controls when the consumer leaves the retained layout path.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldRemoveStaleLayoutHostedControl", "Application layout must remove stale controls that were admitted by a previous successful layout recipe but omitted by the next one.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "AdoptConsumerOwnedControlInternal", "Direct Add/AddControl must explicitly release retained-layout ownership marks when a control is re-admitted as consumer-owned.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldReleaseLayoutOwnershipForDirectAdd", "Direct Add/AddControl ownership transfer must remain an internal decision contract.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ReleaseRetainedLayoutForDirectMutationInternal", "Direct Remove/Clear/Place must release retained Application layout state through one owner gate.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldReleaseRetainedLayoutForDirectMutation", "Direct mutation retained-layout release must remain an internal decision contract.")
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "ShouldReportRetainedLayoutStateReleased", "Direct mutation retained-layout release must report disposed sessions even when no layout-hosted controls were removed.")
        ' The owner here is the application-surface session type, not the window controls used by
        ' every other check in this group.
        RequireInternalMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession), "ShouldInvalidateAfterApplicationSurfaceDispose", "LayoutApplicationSurface must repaint when disposal removes renderer-owned command background facts.")
    End Sub



    ''' <summary>
    ''' A listed type passes when it is internal, or when it is public and carries
    ''' EditorBrowsable(Advanced). A public type without that marker is reported only as a Warning,
    ''' so this group can never add an Error.
    ''' </summary>
    Private Shared Sub AuditAdvancedPublicSupportTypes(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        RequireAdvanced(findings, GetType(DRAVOLIOLayoutInset), "Insets are support vocabulary, not the first-level consumer layout language.")
        RequireAdvanced(findings, GetType(DRAVOLIOSizeAdjustment), "Numeric size adjustment is advanced and must not dominate the public API.")
        RequireAdvanced(findings, GetType(DRAVOLIOSizeContext), "Size contexts are control-internal implementation details.")
        RequireAdvanced(findings, GetType(DRAVOLIOSizeResult), "Size results are control-internal implementation details.")
        RequireAdvanced(findings, GetType(IMASIntrinsicSizeContract), "Intrinsic size contracts are for Privarex UI controls, not normal consumers.")
        RequireAdvanced(findings, GetType(IMASScrollContentSizeContract), "Scroll content size contracts are for scroll-aware controls, not normal consumers.")
        RequireAdvanced(findings, GetType(DRAVOLIOSizeResolver), "Size resolver is internal engineering support.")
        RequireAdvanced(findings, GetType(DRAVOLIOIntrinsicSizeRegistry), "Fallback intrinsic registry is internal engineering support.")
    End Sub

    ''' <summary>
    ''' Delegates to the migration auditor and condenses its report into one ControlMigration
    ''' finding.
    ''' </summary>
    Private Shared Sub AuditMigrationClosure(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        Dim report As DRAVOLIOSizeLayoutMigrationAuditReport = DRAVOLIOSizeLayoutMigrationAuditor.AuditFinalControlMigration()
        ' A missing report is an Error with an empty detail. Returning here keeps the properties
        ' below from being read on Nothing.
        If report Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.MigrationAuditMissing", "Phase 6E migration audit did not return a report.", String.Empty)
            Return
        End If

        ' Only IsReadyForLockdown decides the outcome; the counts are copied into the detail
        ' text. Closed gives e.g. "Total=25" and pending gives e.g. "Pending=3".
        If report.IsReadyForLockdown Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.MigrationClosed", "Final control migration audit has no pending controls.", "Total=" & report.TotalItems.ToString())
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.PendingControls", "Some controls are still pending DRAVOLIOSize/DRAVOLIOLayout migration.", "Pending=" & report.PendingItems.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as AuditMigrationClosure, applied to the source-contract auditor and filed
    ''' under SourceContract. Only IsClosedForFinalLockdown chooses between Info and Error; the
    ''' counts appear in the detail text only.
    ''' </summary>
    Private Shared Sub AuditFinalSourceContractClosure(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        Dim report As DRAVOLIOSizeLayoutSourceContractAuditReport = DRAVOLIOSizeLayoutSourceContractAuditor.AuditFinalSourceContract()
        ' Nothing gives SourceContractMissing with an empty detail, and the method returns before
        ' any property is read.
        If report Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract, "DRAVOLIOSizeLayout.SourceContractMissing", "Group 10 source-contract audit did not return a report.", String.Empty)
            Return
        End If

        ' The closed case joins four counts with semicolons. With Total 40, Closed 30, EngineOwned
        ' 6 and Compatibility 4, the detail reads "Total=40; Closed=30; EngineOwned=6;
        ' Compatibility=4". Nothing here requires the counts to add up.
        If report.IsClosedForFinalLockdown Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract,
                    "DRAVOLIOSizeLayout.SourceContractClosed",
                    "Final source-contract audit has no pending review items.",
                    "Total=" & report.TotalItems.ToString() &
                    "; Closed=" & report.ClosedItems.ToString() &
                    "; EngineOwned=" & report.EngineOwnedItems.ToString() &
                    "; Compatibility=" & report.CompatibilityItems.ToString())
        Else
            ' The pending case reports only PendingReviewItems, for example "Pending=2". It does
            ' not list which items are pending.
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract,
                     "DRAVOLIOSizeLayout.SourceContractPending",
                     "Some size/layout source contract areas are still pending review.",
                     "Pending=" & report.PendingReviewItems.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Each named member must exist, and at least one of its overloads must carry
    ''' EditorBrowsable(Advanced). A missing name gives PrimitiveMissing Error. A present but
    ''' unmarked name gives PrimitiveVisible Warning, so the group's outcome for existing members is
    ''' never worse than a Warning. This helper searches instance members, public and non-public;
    ''' the member-kind and signature are not checked.
    ''' </summary>
    Private Shared Sub AuditCompatibilityPrimitives(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        ' Place and LayoutRegions are members of the window controls; the rest of the group
        ' targets builders, controls and the toolbar component.
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "Place", "Place remains available as a low-level primitive but must not be the normal showcase API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationWindowControls), "LayoutRegions", "LayoutRegions remains available only as an explicit-region escape hatch; LayoutApplicationSurface/LayoutPage/ActionGroup are the normal path.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutRegionsBuilder), "Region", "Explicit regions must stay advanced and must not become the default product-screen language.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder), "Spacing", "Numeric page spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder), "Padding", "Numeric page padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder), "MaxContentWidth", "Numeric page max-width is advanced page policy support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Spacing", "Numeric action-group spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Gap", "Numeric action-group gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Padding", "Numeric action-group padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Spacing", "Numeric filter-bar spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Gap", "Numeric filter-bar gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Padding", "Numeric filter-bar padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Spacing", "Numeric form-row spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Gap", "Numeric form-row gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Padding", "Numeric form-row padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder), "Gap", "Numeric grid gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder), "Spacing", "Numeric grid spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder), "Padding", "Numeric grid padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Gap", "Numeric flow gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Padding", "Numeric flow padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutStackBuilder), "Spacing", "Numeric stack spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationLayoutStackBuilder), "Padding", "Numeric stack padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "Gap", "Numeric application-surface gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBodyGap", "Numeric command/body section gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "BodyFooterGap", "Numeric body/footer section gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ColumnGap", "Numeric application-surface column gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "SidebarFooterGap", "Numeric sidebar/footer gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "Padding", "Numeric application-surface padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "MinimumContentWidth", "Numeric application-surface content-width policy is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "TileSize", "Numeric gallery tile size is an advanced compatibility primitive; semantic gallery tile sizes are the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Gap", "Numeric gallery gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Spacing", "Numeric gallery spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Padding", "Numeric gallery padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
        ' Control members are checked like builder members: the name alone is matched, and the
        ' marker must sit on at least one overload.
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOButton), "WithMinSize", "Numeric button min-size setters are compatibility primitives; DRAVOLIOSize intent is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOButton), "WithPreferredSize", "Numeric button preferred-size setters are compatibility primitives; DRAVOLIOSize intent is the normal API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOButton), "PreferredWidth", "Numeric preferred width is compatibility state and must not dominate the public API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOButton), "PreferredHeight", "Numeric preferred height is compatibility state and must not dominate the public API.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOProgressBar), "ApplyRecommendedSize", "Recommended-size mutation is compatibility support; DRAVOLIOLayout should own placement.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOProgressBar), "WithRecommendedBounds", "Recommended bounds are compatibility support; DRAVOLIOLayout should own placement.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOProgressBar), "WithDefaultBounds", "Default bounds are compatibility support; DRAVOLIOLayout should own placement.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOProgressBar), "WithLabelGap", "Numeric label gap is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOProgressBar), "WithLabelExtent", "Numeric label extent is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOOperationProgressBox), "WithRecommendedSize", "Operation progress recommended sizing is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOOperationProgressBox), "WithRecommendedBounds", "Operation progress recommended bounds are advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOSelectorItemControl), "WithOuterPadding", "Numeric selector padding is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOSelectorItemControl), "WithContentPaddingX", "Numeric selector content padding is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Controls.DRAVOLIOSelectorItemControl), "WithRowHeight", "Numeric selector row height is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.WinForms.DRAVOLIOMenuButton), "WithSize", "WinForms toolbox numeric menu-button sizing is advanced compatibility support; DRAVOLIOApplication shell builders are the normal path.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "WithHorizontalPadding", "Numeric toolbar padding is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "WithVerticalInset", "Numeric toolbar inset is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "WithGap", "Numeric toolbar gap is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "WithItemHeight", "Numeric toolbar item height is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
        ' One marked overload is enough. If AddSearchBox has two overloads and only one carries
        ' Advanced, the finding is still PrimitiveHidden Info.
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "AddSearchBox", "Numeric toolbar search-box width parameters are advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "AddSpacer", "Numeric toolbar spacer width is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "AddFlexibleSpacer", "Numeric toolbar flexible-spacer min/max widths are advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "AddControl", "Numeric toolbar child width is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "AddFillControl", "Numeric toolbar fill-control min/max widths are advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "SetItemWidth", "Numeric toolbar item mutation is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "SetItemMinWidth", "Numeric toolbar item min-width mutation is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "SetItemMaxWidth", "Numeric toolbar item max-width mutation is advanced compatibility support.")
        RequireAdvancedMember(findings, GetType(Privarex.UI.Components.DRAVOLIOToolbar), "SetItemSizing", "Numeric toolbar item sizing mutation is advanced compatibility support.")
    End Sub

    ''' <summary>
    ''' Records the expected documentation set as a single Info finding. No file is opened or
    ''' checked, so this entry is the same on every run whatever the docs folder holds.
    ''' </summary>
    Private Shared Sub AuditDocumentationManifest(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
        ' The detail is a semicolon-separated list of file names; changing the expected set means
        ' editing this string.
        AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.Documentation, "DRAVOLIOSizeLayout.DocsManifest", "Phase 7 documentation manifest is expected in docs.", "DRAVOLIO_SIZE_LAYOUT_SELLABILITY_LOCKDOWN_REPORT.md; DRAVOLIO_LAYOUT_PUBLIC_API_GUIDE.md; DRAVOLIO_SIZE_LAYOUT_INTELLIGENCE_SYSTEM.md; DRAVOLIO_SIZE_LAYOUT_RUNTIME_PROFILE_PASS6.md; DRAVOLIO_APPLICATION_SURFACE_LAYOUT_CONTRACT_PASS_2026_06_10.md; DRAVOLIO_ACTION_GROUP_LAYOUT_LOCKDOWN_PASS_2026_06_10.md; DRAVOLIO_FILTER_FORM_LAYOUT_PASS_2026_06_10.md; DRAVOLIO_GALLERY_TILEGRID_LAYOUT_PASS_2026_06_10.md; DRAVOLIO_SLOT_BOUNDS_CONTRACT_HARDENING_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_APPLICATION_PAGES_MIGRATION_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_SURFACES_BREAKING_CLEANUP_PASS_2026_06_10.md; DRAVOLIO_BOUNDS_API_LOCKDOWN_GROUP4_PASS_2026_06_10.md; DRAVOLIO_COMMAND_HEADER_SECTION_SIZE_CONTRACT_GROUP6_PASS_2026_06_10.md; DRAVOLIO_COMPOSITION_PAGE_ROW_SIZE_CONTRACT_GROUP7_PASS_2026_06_10.md; DRAVOLIO_APPLICATION_LAYOUT_CONSUMER_SIZE_CONTRACT_GROUP8_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_APPLICATION_SURFACE_CONSUMER_GROUP9_PASS_2026_06_10.md; DRAVOLIO_SIZE_LAYOUT_FINAL_LOCKDOWN_GROUP10_PASS_2026_06_10.md")
    End Sub

    ''' <summary>
    ''' Two outcomes only: Info when IsPublicSurface holds, Error otherwise, both under PublicApi.
    ''' The message starts with type.Name, the simple name without namespace or enclosing type, so
    ''' the caller's detail text is what identifies the rule.
    ''' </summary>
    Private Shared Sub RequirePublic(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                     ByVal type As Type,
                                     ByVal detail As String)
        If IsPublicSurface(type) Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.PublicApiReady", String.Concat(type.Name, " is available to consumers."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.PublicApiMissing", String.Concat(type.Name, " is not public but is required for the consumer API."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Exact inverse of RequirePublic: a non-public type gives InternalProtected Info, a public one
    ''' gives InternalLeak Error. Both are filed under InternalExposure whichever group calls it.
    ''' </summary>
    Private Shared Sub RequireNonPublic(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                        ByVal type As Type,
                                        ByVal detail As String)
        If Not IsPublicSurface(type) Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.InternalExposure, "DRAVOLIOSizeLayout.InternalProtected", String.Concat(type.Name, " is not public."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.InternalExposure, "DRAVOLIOSizeLayout.InternalLeak", String.Concat(type.Name, " is public but must remain internal."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Three-way check, always filed under PublicApi. A non-public type returns early with
    ''' SupportTypeInternal Info, so the attribute is read only for public types. A public type with
    ''' EditorBrowsable(Advanced) gives AdvancedSupportType Info. Any other case gives
    ''' SupportTypeVisible Warning, including state Never or no attribute at all.
    ''' </summary>
    Private Shared Sub RequireAdvanced(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                       ByVal type As Type,
                                       ByVal detail As String)
        If Not IsPublicSurface(type) Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.SupportTypeInternal", String.Concat(type.Name, " is internal."), detail)
            ' The early return means an internal type never reaches the attribute test, which
            ' exists only to judge public types.
            Return
        End If

        ' Public and marked Advanced counts as acceptable. Public and unmarked is downgraded to a
        ' Warning rather than an Error.
        If HasAdvancedEditorBrowsable(type) Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.AdvancedSupportType", String.Concat(type.Name, " is public only as advanced support vocabulary."), detail)
        Else
            AddWarning(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.SupportTypeVisible", String.Concat(type.Name, " is public and not marked advanced."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Looks the name up twice, once among non-public and once among public members, both instance
    ''' and Shared. The public result is tested first, so a name with one Friend and one Public
    ''' overload is an InternalMemberPublicLeak Error even though a non-public member exists.
    ''' Non-public covers Private, Protected and Friend alike, so a Private member passes as
    ''' internal. With no match in either lookup, the result is InternalMemberMissing Error.
    ''' </summary>
    Private Shared Sub RequireInternalMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                             ByVal owner As Type,
                                             ByVal memberName As String,
                                             ByVal detail As String)
        ' With no owner there is no owner.Name, so the message is built from memberName alone.
        If owner Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalOwnerMissing", String.Concat(memberName, " owner type was not found."), detail)
            Return
        End If

        ' GetMember matches by name across all member kinds, so a field, property, method, event
        ' or nested type with this name all count. Members inherited by instance are included as
        ' well.
        Dim internalMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                                System.Reflection.BindingFlags.Instance Or
                                                                                System.Reflection.BindingFlags.Static Or
                                                                                System.Reflection.BindingFlags.NonPublic)
        Dim publicMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                              System.Reflection.BindingFlags.Instance Or
                                                                              System.Reflection.BindingFlags.Static Or
                                                                              System.Reflection.BindingFlags.Public)
        ' Checked before the internal result so that any public exposure outranks a matching
        ' non-public member.
        If publicMembers IsNot Nothing AndAlso publicMembers.Length > 0 Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberPublicLeak", String.Concat(owner.Name, ".", memberName, " is public but must stay internal."), detail)
        ElseIf internalMembers IsNot Nothing AndAlso internalMembers.Length > 0 Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberAvailable", String.Concat(owner.Name, ".", memberName, " is internal."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberMissing", String.Concat(owner.Name, ".", memberName, " is missing."), detail)
        End If
    End Sub


    ''' <summary>
    ''' Searches every accessibility so it can tell a missing name from a present but non-private
    ''' one. Each method or constructor candidate must be Private. Each property must have
    ''' accessors, all of them Private; GetAccessors(True) is used so non-public accessors are
    ''' returned too. A property with no accessors counts as non-private. Other member kinds leave
    ''' the flag unchanged. Example: a property with a Private getter and a Friend setter sets the
    ''' flag and yields PrivateMemberLeak.
    ''' </summary>
    Private Shared Sub RequirePrivateMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                            ByVal owner As Type,
                                            ByVal memberName As String,
                                            ByVal detail As String)
        If owner Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateOwnerMissing", String.Concat(memberName, " owner type was not found."), detail)
            Return
        End If

        Dim allMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                           System.Reflection.BindingFlags.Instance Or
                                                                           System.Reflection.BindingFlags.Static Or
                                                                           System.Reflection.BindingFlags.Public Or
                                                                           System.Reflection.BindingFlags.NonPublic)
        ' No member of any accessibility means the name is gone, which is reported as missing
        ' before any privacy test.
        If allMembers Is Nothing OrElse allMembers.Length = 0 Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberMissing", String.Concat(owner.Name, ".", memberName, " is missing."), detail)
            Return
        End If

        ' Starts False and can only turn True. The loop does not stop at the first hit, which
        ' leaves the outcome unchanged.
        Dim hasNonPrivateSurface As Boolean = False
        For Each candidate As System.Reflection.MemberInfo In allMembers
            ' MethodBase covers both ordinary methods and constructors.
            Dim method As System.Reflection.MethodBase = TryCast(candidate, System.Reflection.MethodBase)
            If method IsNot Nothing Then
                If Not method.IsPrivate Then hasNonPrivateSurface = True
                ' Skips the property cast, since a method candidate cannot also be a property.
                Continue For
            End If

            Dim prop As System.Reflection.PropertyInfo = TryCast(candidate, System.Reflection.PropertyInfo)
            If prop IsNot Nothing Then
                Dim accessors() As System.Reflection.MethodInfo = prop.GetAccessors(True)
                ' A property with no accessors cannot be shown to be private, so it counts as
                ' exposed.
                If accessors Is Nothing OrElse accessors.Length = 0 Then
                    hasNonPrivateSurface = True
                Else
                    For Each accessor As System.Reflection.MethodInfo In accessors
                        ' Every accessor must be Private; one Friend or Public accessor is enough
                        ' to flag the property.
                        If accessor IsNot Nothing AndAlso Not accessor.IsPrivate Then hasNonPrivateSurface = True
                    Next
                End If
            End If
        Next

        If hasNonPrivateSurface Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberLeak", String.Concat(owner.Name, ".", memberName, " exists but is not private."), detail)
        Else
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberAvailable", String.Concat(owner.Name, ".", memberName, " is private."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Passes only when no member of any kind, accessibility, instance or Shared carries the name.
    ''' The finding is always filed under ApplicationIntegrity, whichever group calls it.
    ''' </summary>
    Private Shared Sub RequireNoMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                       ByVal owner As Type,
                                       ByVal memberName As String,
                                       ByVal detail As String)
        If owner Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.NoMemberOwnerMissing", String.Concat(memberName, " owner type was not found."), detail)
            Return
        End If

        Dim allMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                           System.Reflection.BindingFlags.Instance Or
                                                                           System.Reflection.BindingFlags.Static Or
                                                                           System.Reflection.BindingFlags.Public Or
                                                                           System.Reflection.BindingFlags.NonPublic)
        If allMembers Is Nothing OrElse allMembers.Length = 0 Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.MemberAbsent", String.Concat(owner.Name, ".", memberName, " is absent."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.MemberStillExists", String.Concat(owner.Name, ".", memberName, " still exists."), detail)
        End If
    End Sub

    ''' <summary>
    ''' At least one public instance or Shared member with the name gives GatewayAvailable Info;
    ''' otherwise the result is GatewayMissing Error. Non-public members are not searched, so a
    ''' Friend member with this name still yields the Error.
    ''' </summary>
    Private Shared Sub RequirePublicMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                           ByVal owner As Type,
                                           ByVal memberName As String,
                                           ByVal detail As String)
        If owner Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayOwnerMissing", String.Concat(memberName, " owner type was not found."), detail)
            Return
        End If

        Dim publicMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                              System.Reflection.BindingFlags.Instance Or
                                                                              System.Reflection.BindingFlags.Static Or
                                                                              System.Reflection.BindingFlags.Public)
        If publicMembers IsNot Nothing AndAlso publicMembers.Length > 0 Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayAvailable", String.Concat(owner.Name, ".", memberName, " is public."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayMissing", String.Concat(owner.Name, ".", memberName, " is missing from the official public gateway."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Inverse of RequirePublicMember, filed under ApplicationSurfaceContract. Only public members
    ''' are searched, so a non-public member with the name gives
    ''' ApplicationSurfacePublicMemberAbsent Info.
    ''' </summary>
    Private Shared Sub RequireNoPublicMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                             ByVal owner As Type,
                                             ByVal memberName As String,
                                             ByVal detail As String)
        If owner Is Nothing Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfaceOwnerMissing", String.Concat(memberName, " owner type was not found."), detail)
            Return
        End If

        Dim publicMembers() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                              System.Reflection.BindingFlags.Instance Or
                                                                              System.Reflection.BindingFlags.Static Or
                                                                              System.Reflection.BindingFlags.Public)
        If publicMembers Is Nothing OrElse publicMembers.Length = 0 Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfacePublicMemberAbsent", String.Concat(owner.Name, ".", memberName, " is not public."), detail)
        Else
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfacePublicMemberLeak", String.Concat(owner.Name, ".", memberName, " is public but must stay hidden."), detail)
        End If
    End Sub

    ''' <summary>
    ''' Requires the member name to exist and at least one of its overloads to carry
    ''' EditorBrowsable(Advanced). A missing name gives PrimitiveMissing Error; an unmarked one
    ''' gives PrimitiveVisible Warning. Both are filed under CompatibilityPrimitive.
    ''' </summary>
    Private Shared Sub RequireAdvancedMember(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                             ByVal owner As Type,
                                             ByVal memberName As String,
                                             ByVal detail As String)
        ' The binding flags cover instance members, public and non-public; Shared members are not
        ' part of this lookup.
        Dim members() As System.Reflection.MemberInfo = owner.GetMember(memberName,
                                                                        System.Reflection.BindingFlags.Instance Or
                                                                        System.Reflection.BindingFlags.Public Or
                                                                        System.Reflection.BindingFlags.NonPublic)
        If members Is Nothing OrElse members.Length = 0 Then
            AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveMissing", String.Concat(owner.Name, ".", memberName, " was not found."), detail)
            Return
        End If

        ' Set on the first overload found with the Advanced marker; later overloads are not
        ' examined.
        Dim advanced As Boolean = False
        For Each member As System.Reflection.MemberInfo In members
            If HasAdvancedEditorBrowsable(member) Then
                advanced = True
                Exit For
            End If
        Next

        ' Advanced means the member is still callable but hidden from normal editor listings,
        ' which is what PrimitiveHidden records.
        If advanced Then
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveHidden", String.Concat(owner.Name, ".", memberName, " is marked advanced."), detail)
        Else
            AddWarning(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveVisible", String.Concat(owner.Name, ".", memberName, " remains visible as a normal API."), detail)
        End If
    End Sub

    ''' <summary>
    ''' IsPublic is True only for a top-level Public type, and IsNestedPublic only for a nested
    ''' Public type, so both tests are needed to cover either declaration. Nothing yields False.
    ''' Only the type's own modifier is examined, not that of any enclosing type.
    ''' </summary>
    Private Shared Function IsPublicSurface(ByVal type As Type) As Boolean
        Return type IsNot Nothing AndAlso (type.IsPublic OrElse type.IsNestedPublic)
    End Function

    ''' <summary>
    ''' Reads the EditorBrowsable attribute declared directly on the type; inherit is False, so a
    ''' marker on a base class does not count. Only the Advanced state returns True; Always, Never
    ''' and a missing attribute all return False. Example: a public support type marked
    ''' EditorBrowsable(EditorBrowsableState.Never) makes RequireAdvanced issue a Warning.
    ''' </summary>
    Private Shared Function HasAdvancedEditorBrowsable(ByVal type As Type) As Boolean
        If type Is Nothing Then Return False

        ' GetCustomAttribute returns Nothing when the attribute is absent; TryCast keeps the
        ' result typed without throwing.
        Dim browsable As ComponentModel.EditorBrowsableAttribute =
            TryCast(Attribute.GetCustomAttribute(type, GetType(ComponentModel.EditorBrowsableAttribute), False),
                    ComponentModel.EditorBrowsableAttribute)
        Return browsable IsNot Nothing AndAlso browsable.State = ComponentModel.EditorBrowsableState.Advanced
    End Function

    ''' <summary>
    ''' Same rule for a single member. With inherit False, an overriding member does not pick up the
    ''' marker from the member it overrides.
    ''' </summary>
    Private Shared Function HasAdvancedEditorBrowsable(ByVal member As System.Reflection.MemberInfo) As Boolean
        If member Is Nothing Then Return False

        Dim browsable As ComponentModel.EditorBrowsableAttribute =
            TryCast(Attribute.GetCustomAttribute(member, GetType(ComponentModel.EditorBrowsableAttribute), False),
                    ComponentModel.EditorBrowsableAttribute)
        Return browsable IsNot Nothing AndAlso browsable.State = ComponentModel.EditorBrowsableState.Advanced
    End Function

    ''' <summary>
    ''' The three Add helpers differ only in the severity they stamp. Every finding in this class is
    ''' created through them, which keeps the argument order consistent.
    ''' </summary>
    Private Shared Sub AddInfo(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                               ByVal surface As DRAVOLIOSizeLayoutLockdownSurface,
                               ByVal code As String,
                               ByVal message As String,
                               ByVal detail As String)
        ' The finding constructor takes severity, surface, code, message and detail, in that
        ' order.
        findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.Info, surface, code, message, detail))
    End Sub

    ''' <summary>
    ''' Called only from RequireAdvanced and RequireAdvancedMember, for public types or members that
    ''' lack the Advanced marker.
    ''' </summary>
    Private Shared Sub AddWarning(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                  ByVal surface As DRAVOLIOSizeLayoutLockdownSurface,
                                  ByVal code As String,
                                  ByVal message As String,
                                  ByVal detail As String)
        findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.Warning, surface, code, message, detail))
    End Sub

    ''' <summary>
    ''' Used for every failed requirement, including a missing owner type and a missing auditor
    ''' report.
    ''' </summary>
    Private Shared Sub AddError(ByVal findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding),
                                ByVal surface As DRAVOLIOSizeLayoutLockdownSurface,
                                ByVal code As String,
                                ByVal message As String,
                                ByVal detail As String)
        ' Error is bracketed because it is a reserved word in Visual Basic.
        findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.[Error], surface, code, message, detail))
    End Sub

End Class
End Namespace
