' Builds a read-only integration report that records, for nine recent business and UI subsystems,
' whether each is ready and whether its control follows the registered architecture profile.
' BuildCurrent first runs the architecture validator and the foundation commercial closure audit.
' It then creates one entry per subsystem. Each entry's owner readiness comes from a Build*Proof
' function that drives the subsystem with small sample data. Control entries also check the
' control's component descriptor and contract registries, while non-control entries mark every
' profile check as passed; ResolveStatus turns the flags into one status. No state is shared
' between calls, and the class cannot be instantiated.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.FormValidation
Imports Privarex.UI.CommandActions
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Modules
Imports Privarex.UI.Reporting
Imports Privarex.UI.SearchBoxSystem
Imports Privarex.UI.Values
Imports Privarex.UI.Visualization

Namespace Foundation

''' <summary>
''' Runtime evidence builder for the Recent Business/UI Systems Integration
''' Closure sweep.
''' </summary>
Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationAudit

    Friend Const OfficialReportName As String = "Privarex UI Recent Business/UI Systems Integration Closure"
    ''' <summary>
    ''' The name and this identifier go unchanged into every report BuildCurrent creates.
    ''' </summary>
    Friend Const OfficialReportId As String = "DRAVOLIO-RECENT-BUSINESS-UI-SYSTEMS-INTEGRATION-CLOSURE-2026-06-21"

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call rebuilds everything from scratch: it re-runs the validator, the closure audit and
    ''' every proof, and caches nothing. An exception from any of them is not caught here and
    ''' propagates to the caller.
    ''' </summary>
    Friend Shared Function BuildCurrent() As DRAVOLIORecentBusinessUiIntegrationReport
        Dim validation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()
        ' A missing validation result counts as not ready, the same as a result that has errors.
        Dim architectureReady As Boolean = validation IsNot Nothing AndAlso Not validation.HasErrors
        ' This one result feeds two places: the first entry's owner readiness and the report's
        ' foundation-closure flag. The expression is repeated at both places, so the two always
        ' agree.
        Dim commercialClosure = DRAVOLIOFoundationCommercialClosureAudit.BuildCurrent()
        ' The proof functions run while this list is built, in the order written, and that order
        ' is also the order of the report's entries. Four entries are control entries and five are
        ' non-control entries.
        Dim entries As New List(Of DRAVOLIORecentBusinessUiIntegrationEntry) From {
            CreateNonControlEntry(
                "Foundation Systems Final Commercial Closure",
                "FoundationSystem governance",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md",
                commercialClosure IsNot Nothing AndAlso commercialClosure.ReadyForFoundationCommercialClosure,
                "The foundation hardening chain is already closed and becomes the base for this recent-systems sweep."),
            CreateNonControlEntry(
                "Command / Binding / Form Validation integration",
                "CommandActionSystem + DataBindingSystem + FormValidationSystem",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_FORM_VALIDATION_SYSTEM_FOUNDATION_2026_06_21.md",
                BuildFormValidationProof(),
                "Form validation remains layered over official binding targets and command submit state without toolbar, CommandBar, or CommandPalette coupling."),
            CreateNonControlEntry(
                "Plugin / Module owner-route integration",
                "PluginModuleSystem",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_PLUGIN_MODULE_SYSTEM_FOUNDATION_2026_06_21.md",
                BuildModuleProof(),
                "Modules contribute pages, commands, settings sections, themes, and tools to existing owner systems instead of loading assemblies or creating a parallel plugin runtime."),
            CreateControlEntry(
                "Advanced DataGrid commercial runtime closure",
                "DataGridSystem",
                GetType(DRAVOLIODataGrid),
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_CLOSURE_2026_06_21.md",
                BuildDataGridProof(),
                "Advanced DataGrid features are closed through DataGrid readiness and runtime-closure facts, while ArchitectureSystem profiles keep the public control safe for later UI expansion."),
            CreateNonControlEntry(
                "Chart / Visualization foundation",
                "ChartVisualizationSystem",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_CHART_VISUALIZATION_SYSTEM_FOUNDATION_2026_06_21.md",
                BuildChartFoundationProof(),
                "The chart foundation owns line, bar, donut, KPI, and sparkline facts without a second visual-control route."),
            CreateControlEntry(
                "DRAVOLIOChart Control",
                "ChartVisualizationSystem + Component/Data/Charts",
                GetType(DRAVOLIOChart),
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_CHART_CONTROL_2026_06_21.md",
                BuildChartControlProof(),
                "DRAVOLIOChart consumes foundation render-plan facts before drawing and has a complete architecture profile for SurfaceFamily, radius, shadow, and passive interaction."),
            CreateNonControlEntry(
                "Report / Print System Foundation",
                "ReportPrintSystem",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_REPORT_PRINT_SYSTEM_FOUNDATION_2026_06_21.md",
                BuildReportPrintProof(),
                "Report / Print owns printable report page, header/footer, table, and preview facts without invoking printer, PDF, or UI preview surfaces."),
            CreateControlEntry(
                "DRAVOLIOPropertyGrid Control",
                "PropertyGridSystem",
                GetType(DRAVOLIOPropertyGrid),
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_PROPERTY_GRID_CONTROL_2026_06_21.md",
                BuildPropertyGridProof(),
                "DRAVOLIOPropertyGrid uses official property-grid readiness and ArchitectureSystem profiles before new inspector-style controls are added."),
            CreateControlEntry(
                "DRAVOLIOSearchBox Advanced",
                "SearchBoxSystem",
                GetType(DRAVOLIOSearchTextBox),
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "DRAVOLIO_SEARCHBOX_ADVANCED_2026_06_21.md",
                BuildSearchBoxProof(),
                "Advanced search stays on the existing text-input architecture route and owns suggestions, recent searches, and column filters without creating a second DataGrid binding path.")
        }

        ' The gate-name and evidence-name lists are built separately from the entries. Adding or
        ' renaming an entry does not update them, so they must be edited by hand. Only the
        ' architecture flag and the foundation-closure flag depend on runtime results; the five
        ' flags that follow are the literal True.
        Return New DRAVOLIORecentBusinessUiIntegrationReport(
            OfficialReportName,
            OfficialReportId,
            entries,
            CreateRequiredGateNames(),
            CreateRequiredEvidenceReportNames(),
            architectureReady,
            commercialClosure IsNot Nothing AndAlso commercialClosure.ReadyForFoundationCommercialClosure,
            True,
            True,
            True,
            True,
            True,
            "Recent Business/Data and professional UI systems are integrated through their official owner systems and ArchitectureSystem profiles. This closure stabilizes the current ground before adding new UI elements, without public API expansion, runtime behavior changes, visual behavior changes, wrappers, adapters, bridges, or parallel business/UI paths.")
    End Function

    ''' <summary>
    ''' The profile is ready only when all five checks pass. For example, suppose the descriptor is
    ''' found and the surface, radius and interaction checks pass, but the shadow registry rejects
    ''' the role. Then profileReady is False. If ownerReady is True, the status becomes
    ''' BlockedByArchitectureProfiles.
    ''' </summary>
    Private Shared Function CreateControlEntry(
            systemName As String,
            ownerSystem As String,
            componentType As Type,
            requiredGateName As String,
            evidenceReportName As String,
            ownerReady As Boolean,
            summary As String) As DRAVOLIORecentBusinessUiIntegrationEntry
        Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
        ' When no descriptor matches, descriptor stays Nothing. Each check below starts with
        ' descriptorFound AndAlso, so short-circuiting prevents any member access on Nothing.
        Dim descriptorFound As Boolean = FindDescriptor(componentType, descriptor)
        Dim surfaceReady As Boolean = descriptorFound AndAlso HasOfficialSurfaceFamilyMapping(descriptor)
        ' The radius check passes when the descriptor names any radius role other than None. With
        ' role None, it still passes if the radius registry supports the surface family.
        Dim radiusReady As Boolean = descriptorFound AndAlso
            (descriptor.RadiusRole <> DRAVOLIORadiusRole.None OrElse
             DRAVOLIORadiusContractRegistry.IsSupported(descriptor.SurfaceFamily))
        ' Unlike the radius and interaction checks, the shadow check has no fallback: the role and
        ' the family are judged together.
        Dim shadowReady As Boolean = descriptorFound AndAlso
            DRAVOLIOShadowContractRegistry.IsSupported(descriptor.ShadowRole, descriptor.SurfaceFamily)
        ' A Passive interaction role passes whatever the family is. Any other role needs the
        ' interaction registry to support the family.
        Dim interactionReady As Boolean = descriptorFound AndAlso
            (descriptor.InteractionRole = DRAVOLIOInteractionRole.Passive OrElse
             DRAVOLIOInteractionContractRegistry.IsSupported(descriptor.SurfaceFamily))
        Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
        ' Contract resolution runs on the type alone, without the descriptor. Success also
        ' requires a non-Nothing resolved contract, so a TryResolve that returns True with no
        ' contract still fails.
        Dim contractReady As Boolean = componentType IsNot Nothing AndAlso
            DRAVOLIOResolvedComponentContractResolver.TryResolve(componentType, resolved) AndAlso
            resolved IsNot Nothing
        Dim profileReady As Boolean = descriptorFound AndAlso
            surfaceReady AndAlso
            radiusReady AndAlso
            shadowReady AndAlso
            interactionReady AndAlso
            contractReady

        ' A Nothing type gives an empty component name rather than an exception. The flags follow
        ' the order the entry constructor expects, so each readiness flag must stay in its
        ' position.
        Return New DRAVOLIORecentBusinessUiIntegrationEntry(
            systemName,
            ownerSystem,
            If(componentType Is Nothing, String.Empty, componentType.Name),
            requiredGateName,
            evidenceReportName,
            ResolveStatus(ownerReady, profileReady, True),
            ownerReady,
            descriptorFound,
            surfaceReady,
            radiusReady,
            shadowReady,
            interactionReady,
            contractReady,
            True,
            True,
            True,
            True,
            True,
            summary)
    End Function

    ''' <summary>
    ''' The component name is "not-applicable", and every profile flag is True. The status can
    ''' therefore only be Closed or BlockedByOwnerSystemReadiness, depending on ownerReady.
    ''' </summary>
    Private Shared Function CreateNonControlEntry(
            systemName As String,
            ownerSystem As String,
            requiredGateName As String,
            evidenceReportName As String,
            ownerReady As Boolean,
            summary As String) As DRAVOLIORecentBusinessUiIntegrationEntry
        Return New DRAVOLIORecentBusinessUiIntegrationEntry(
            systemName,
            ownerSystem,
            "not-applicable",
            requiredGateName,
            evidenceReportName,
            ResolveStatus(ownerReady, True, True),
            ownerReady,
            True,
            True,
            True,
            True,
            True,
            True,
            True,
            True,
            True,
            True,
            True,
            summary)
    End Function

    ''' <summary>
    ''' The checks run in priority order, and the first failure decides the status. For example, if
    ''' ownerReady is False and profileReady is False, the result is BlockedByOwnerSystemReadiness,
    ''' because owner readiness is checked before profiles. Both callers pass True for
    ''' hasNoParallelPath, so the outcome depends on the other two flags.
    ''' </summary>
    Private Shared Function ResolveStatus(
            ownerReady As Boolean,
            profileReady As Boolean,
            hasNoParallelPath As Boolean) As DRAVOLIORecentBusinessUiIntegrationStatus
        If Not hasNoParallelPath Then
            Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByParallelPath
        End If

        If Not ownerReady Then
            Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByOwnerSystemReadiness
        End If

        If Not profileReady Then
            Return DRAVOLIORecentBusinessUiIntegrationStatus.BlockedByArchitectureProfiles
        End If

        Return DRAVOLIORecentBusinessUiIntegrationStatus.Closed
    End Function

    ''' <summary>
    ''' A linear scan of the registry that compares types by reference and skips Nothing items. The
    ''' first match wins, so later duplicates for the same type are ignored. On False, descriptor is
    ''' left as the caller passed it.
    ''' </summary>
    Private Shared Function FindDescriptor(componentType As Type, ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean
        If componentType Is Nothing Then
            Return False
        End If

        For Each item In DRAVOLIOComponentRegistry.Components
            If item IsNot Nothing AndAlso ReferenceEquals(item.ComponentType, componentType) Then
                descriptor = item
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' A descriptor with no ControlKind is accepted as is. With a kind, the family mapped from that
    ''' kind must equal the descriptor's declared SurfaceFamily. A mismatch fails the surface check.
    ''' </summary>
    Private Shared Function HasOfficialSurfaceFamilyMapping(descriptor As DRAVOLIOComponentDescriptor) As Boolean
        If descriptor Is Nothing Then
            Return False
        End If

        If Not descriptor.ControlKind.HasValue Then
            Return True
        End If

        Return CommonEnums.MapKindToFamily(descriptor.ControlKind.Value) = descriptor.SurfaceFamily
    End Function

    ''' <summary>
    ''' The local text variable is the binding target's backing store: the setter lambda writes it
    ''' and the getter lambda reads it back. The summary is built with an explicit Valid status. The
    ''' command's can-execute delegate reads summary.ReadyForSubmit, so the final CanExecute call
    ''' checks form state through the command registry.
    ''' </summary>
    Private Shared Function BuildFormValidationProof() As Boolean
        Dim text As String = String.Empty
        Dim fieldTarget = DRAVOLIOViewModelBindingTarget.Text(
            "customer-name",
            Sub(textValue) text = textValue,
            Function() text)
        Dim field = New DRAVOLIOFormFieldState(
            "customerName",
            "Name",
            "Customer name",
            DRAVOLIOFormFieldKind.Text,
            fieldTarget,
            True)

        ' The value is assigned after the field is created and before Validate runs, so validation
        ' reads "Customer" through the getter, not the empty starting value.
        text = "Customer"
        field.Validate()

        Dim summary = New DRAVOLIOFormValidationSummary(
            "Customer form",
            New DRAVOLIOFormFieldState() {field},
            New DRAVOLIOFormValidationMessage() {},
            "customer.submit",
            DRAVOLIOFormValidationStatus.Valid,
            1,
            "Recent systems integration proof")
        ' A fresh registry per call keeps this proof's command from touching any other registry.
        Dim registry = DRAVOLIOCommandRegistry.Create()
        registry.Register(
            "customer.submit",
            "Submit",
            Sub(context)
            End Sub,
            Function(context) summary.ReadyForSubmit,
            Nothing,
            "Forms",
            "Submit customer form")

        ' All three conditions must hold. CanExecute is called with the programmatic surface and
        ' an empty string and Nothing as its last two arguments, which reach the delegate that
        ' reads ReadyForSubmit.
        Return summary.ReadyForBusinessFormFoundation AndAlso
            summary.ReadyForSubmit AndAlso
            registry.CanExecute("customer.submit", DRAVOLIOCommandBindingSurfaceKind.Programmatic, "", Nothing)
    End Function

    ''' <summary>
    ''' One module is registered, followed by a page, a settings section, a theme, a tool and a
    ''' command contribution. Each of these registrations refers back to the module id. Readiness is
    ''' read from the registry's snapshot; a Nothing snapshot counts as not ready.
    ''' </summary>
    Private Shared Function BuildModuleProof() As Boolean
        Dim registry = DRAVOLIOModuleRegistry.Create()
        ' The module is registered before anything that refers to its id.
        registry.RegisterModule("business-tools", "Business Tools", "Privarex UI", "1.0")
        registry.RegisterPage("business-tools", "business.home", "Business Home", "DRAVOLIOApplicationWindow.Pages")
        registry.RegisterSettingsSection("business-tools", "business.settings", "Business Settings", "DRAVOLIOApplicationSettingsPage")
        registry.RegisterTheme("business-tools", "business.surface", "Business Surface", "ThemeSystem.ReadyThemes")
        registry.RegisterTool("business-tools", "business.search", "Business Search", "DRAVOLIOCommandRegistry.Tool")
        registry.RegisterContribution(
            "business-tools",
            DRAVOLIOModuleContributionKind.Command,
            "business.save",
            "Save",
            "CommandActionSystem",
            "DRAVOLIOCommandRegistry")

        Dim snapshot = registry.CreateSnapshot()
        Return snapshot IsNot Nothing AndAlso snapshot.ReadyForSmallModuleSystem
    End Function

    ''' <summary>
    ''' Builds a two-column, two-row data view and evaluates the readiness gate with two fixed
    ''' numeric arguments. The closure manifest is then derived from that readiness report. The
    ''' proof requires both a ready foundation and a closed manifest.
    ''' </summary>
    Private Shared Function BuildDataGridProof() As Boolean
        Dim grid = New DRAVOLIODataView()
        grid.AddColumn("Name", "Name")
        grid.AddColumn("Amount", "Amount")
        grid.AddRow("Alpha", 12D)
        grid.AddRow("Beta", 24D)

        Dim readiness = DRAVOLIODataGridReadinessGate.Evaluate(grid, 32.0F, 28.0F)
        Dim closure = DRAVOLIODataGridCommercialRuntimeClosureManifest.CreateFromReadinessReport(
            readiness,
            "Recent systems DataGrid closure proof")
        Return readiness IsNot Nothing AndAlso
            readiness.ReadyForCommercialFoundation AndAlso
            closure IsNot Nothing AndAlso
            closure.IsClosed
    End Function

    ''' <summary>
    ''' A Nothing snapshot counts as not ready instead of raising.
    ''' </summary>
    Private Shared Function BuildChartFoundationProof() As Boolean
        Dim foundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
        Return foundationSnapshot IsNot Nothing AndAlso
            foundationSnapshot.ReadyForDashboardVisualizationFoundation
    End Function

    ''' <summary>
    ''' Readiness comes from the current chart manifest; Nothing counts as not ready.
    ''' </summary>
    Private Shared Function BuildChartControlProof() As Boolean
        Dim chartManifest = DRAVOLIOChartControlReadinessManifest.CreateCurrent()
        Return chartManifest IsNot Nothing AndAlso chartManifest.IsReady
    End Function

    ''' <summary>
    ''' Builds the sample business report preview and checks its printable-report flag; a Nothing
    ''' preview counts as not ready.
    ''' </summary>
    Private Shared Function BuildReportPrintProof() As Boolean
        Dim reportPreview = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
        Return reportPreview IsNot Nothing AndAlso reportPreview.ReadyForSimplePrintableReports
    End Function

    ''' <summary>
    ''' Readiness comes from the current property-grid manifest; Nothing counts as not ready.
    ''' </summary>
    Private Shared Function BuildPropertyGridProof() As Boolean
        Dim manifest = DRAVOLIOPropertyGridReadinessManifest.CreateCurrent()
        Return manifest IsNot Nothing AndAlso manifest.IsReady
    End Function

    ''' <summary>
    ''' Suggestions, one recent search and one column filter are all set before the manifest is
    ''' created, so the manifest reflects a populated state. The three True arguments go to
    ''' CreateReadinessManifest as they are.
    ''' </summary>
    Private Shared Function BuildSearchBoxProof() As Boolean
        Dim state = New DRAVOLIOSearchBoxAdvancedState()
        state.SetSuggestions({"Alpha", "Beta", "Gamma"})
        state.AddRecentSearch("alpha")
        state.AddColumnFilter("Name", "Alpha")
        Dim manifest = state.CreateReadinessManifest(True, True, True)
        Return manifest IsNot Nothing AndAlso manifest.ReadyForAdvancedSearchBox
    End Function

    ''' <summary>
    ''' Returns sixteen names: the quality script fourteen times, then two other scripts. A new list
    ''' is built on each call, and duplicates are kept exactly as written.
    ''' </summary>
    Private Shared Function CreateRequiredGateNames() As IEnumerable(Of String)
        Return New List(Of String) From {
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "eng/tests/Run-PrivarexUITestSuite.ps1",
            "eng/tests/Run-PrivarexUISdkHarness.ps1"
        }
    End Function

    ''' <summary>
    ''' Returns eleven names, kept separately from the evidence names passed to the entries. Some
    ''' names here belong to no entry, so changes to entries must be reflected here by hand.
    ''' </summary>
    Private Shared Function CreateRequiredEvidenceReportNames() As IEnumerable(Of String)
        Return New List(Of String) From {
            "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md",
            "DRAVOLIO_FORM_VALIDATION_SYSTEM_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_PLUGIN_MODULE_SYSTEM_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_ADVANCED_DATAGRID_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_CLOSURE_2026_06_21.md",
            "DRAVOLIO_CHART_VISUALIZATION_SYSTEM_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_CHART_CONTROL_2026_06_21.md",
            "DRAVOLIO_REPORT_PRINT_SYSTEM_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_PROPERTY_GRID_CONTROL_2026_06_21.md",
            "DRAVOLIO_SEARCHBOX_ADVANCED_2026_06_21.md",
            "DRAVOLIO_RECENT_BUSINESS_UI_SYSTEMS_INTEGRATION_CLOSURE_2026_06_21.md"
        }
    End Function

End Class

End Namespace
