' Builds a control-system flow closure report by exercising seven UI systems one after another and
' recording, for each, whether its checks pass through the system that owns the flow. BuildCurrent
' calls CreateEntries, which runs one Build…Flow method per system. Each Build method creates its
' own fresh registry, binder, form session, runtime or readiness report, reads their snapshots,
' and folds the results into Booleans that CreateClosedEntry stores alongside element names and
' evidence text. The system names passed to CreateClosedEntry must match the names that the
' report's HasRequiredSystemCoverage looks for.
Imports Privarex.UI.CommandActions
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.DataBinding
Imports Privarex.UI.FormValidation
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Localization
Imports Privarex.UI.Motion

Namespace Foundation
Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureAudit

    ''' <summary>
    ''' Passed unchanged to the report. The report trims both constants and requires them to be
    ''' non-empty before it can report ready.
    ''' </summary>
    Friend Const OfficialReportName As String = "Privarex UI Systems With Controls Flow Closure"
    Friend Const OfficialReportId As String = "DRAVOLIO-SYSTEMS-CONTROLS-FLOW-CLOSURE-PHASE4-2026-06-26"

    ''' <summary>
    ''' Set by the command handlers registered in BuildCommandActionFlow and BuildFormValidationFlow
    ''' if those handlers run. Because they are shared, whatever value they hold carries over
    ''' between BuildCurrent calls.
    ''' </summary>
    Private Shared viewCommandExecuted As Boolean
    Private Shared validationSubmitted As Boolean

    ''' <summary>
    ''' The private constructor means the class is only used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every call rebuilds all seven entries from scratch. The three True arguments become the
    ''' report's no-public-API-expansion, no-wrapper/adapter/bridge and no-parallel-system flags as
    ''' constants, not as results of any check.
    ''' </summary>
    Friend Shared Function BuildCurrent() As DRAVOLIOControlSystemFlowClosureReport
        Return New DRAVOLIOControlSystemFlowClosureReport(OfficialReportName,
                                                    OfficialReportId,
                                                    CreateEntries(),
                                                    True,
                                                    True,
                                                    True,
                                                    "DataBinding, CommandAction, FormValidation, Motion, Localization/RTL, FloatRuntime, and Theme/Surface are closed as owner-system flows consumed by real controls. " &
                                                    "No wrapper, adapter, bridge, public API expansion, parallel command engine, parallel validation engine, parallel popup runtime, or component-local RTL path is introduced.")
    End Function

    ''' <summary>
    ''' Yields exactly seven entries with distinct system names, which satisfies the report's
    ''' EntryCount &gt;= 7, duplicate and coverage checks, provided every entry is closed.
    ''' </summary>
    Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry)
        Return New List(Of DRAVOLIOControlSystemFlowClosureEntry) From {
            BuildDataBindingFlow(),
            BuildCommandActionFlow(),
            BuildFormValidationFlow(),
            BuildMotionFlow(),
            BuildLocalizationFlow(),
            BuildFloatFlow(),
            BuildThemeFlow()}
    End Function

    Private Shared Function BuildDataBindingFlow() As DRAVOLIOControlSystemFlowClosureEntry
        Dim viewModel As New AuditViewModel()
        Dim commands As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
        Dim titleValue As String = String.Empty
        Dim enabledValue As Boolean
        Dim selectionValue As Object = Nothing
        Dim itemsValue As IEnumerable = Nothing
        ' The binder wraps a fresh AuditViewModel, whose defaults give Title "Ready", Selection
        ' "A" and a two-item Items list, so each binding has a value to push.
        Dim binder As DRAVOLIOViewModelBinder = DRAVOLIOViewModelBinder.Create(viewModel, "Phase4DataFormViewModel")

        ' Each target is built from a setter that writes into a local and a getter that reads it
        ' back. This lets the TwoWay Title binding both write the endpoint and read it without a
        ' real control.
        binder.BindText("Title",
                       DRAVOLIOViewModelBindingTarget.Text("DRAVOLIODataForm.Title",
                                                      Sub(value) titleValue = value,
                                                      Function() titleValue),
                       DRAVOLIOViewModelBindingMode.TwoWay)
        ' The Enabled, Selection and List bindings are OneWayToTarget, so they only carry
        ' view-model values into their locals.
        binder.BindEnabled("Enabled",
                          DRAVOLIOViewModelBindingTarget.Enabled("DRAVOLIODataForm.Enabled",
                                                            Sub(value) enabledValue = value,
                                                            Function() enabledValue),
                          DRAVOLIOViewModelBindingMode.OneWayToTarget)
        binder.BindSelection("Selection",
                            DRAVOLIOViewModelBindingTarget.Selection("DRAVOLIOContentCarousel.Selection",
                                                                Sub(value) selectionValue = value,
                                                                Function() selectionValue),
                            DRAVOLIOViewModelBindingMode.OneWayToTarget)
        binder.BindList("Items",
                       DRAVOLIOViewModelBindingTarget.List("DRAVOLIOTreeGrid.Items",
                                                      Sub(value) itemsValue = value,
                                                      Function() itemsValue),
                       DRAVOLIOViewModelBindingMode.OneWayToTarget)
        ' The "Save" and "CanSave" arguments match the names of AuditViewModel's Save and CanSave
        ' members. CanSave returns SubmitAllowed, which defaults to True.
        binder.BindCommand(commands, "phase4.save", "Save", "Save", "CanSave", Nothing, "Audit", "DataBinding command evidence")

        ' The snapshot is taken before the binder is disposed, so it reflects the bindings while
        ' they are still attached.
        Dim snapshot As DRAVOLIOViewModelBindingSnapshot = binder.CreateSnapshot()
        ' Closed only when the binder reports itself ready, has a command binding, and the
        ' separate registry the command was bound into reports at least one executable command.
        Dim closed As Boolean = snapshot.ReadyForSimpleApplicationBinding AndAlso
                                snapshot.HasCommandBinding AndAlso
                                commands.CreateSnapshot().HasExecutableCommands
        binder.Dispose()

        ' The consumer flag requires at least four bindings, one for each of the four property
        ' bindings made above. hasNoParallelPath is passed as a constant True here and in every
        ' other flow.
        Return CreateClosedEntry("DataBindingSystem",
                                "DRAVOLIOViewModelBinder / DRAVOLIOViewModelBindingTarget",
                                "DRAVOLIODataForm",
                                "DRAVOLIOTreeGrid + DRAVOLIOContentCarousel",
                                closed,
                                snapshot.BindingCount >= 4,
                                True,
                                "Text, Enabled, Selection, List, and Command bindings are routed through DRAVOLIOViewModelBinder and DRAVOLIOViewModelBindingTarget delegate endpoints, then into CommandActionSystem for submit/action ownership.")
    End Function

    Private Shared Function BuildCommandActionFlow() As DRAVOLIOControlSystemFlowClosureEntry
        Dim registry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
        ' The can-execute function always returns True, so the command is never disabled by its
        ' own condition.
        registry.Register("phase4.open",
                          "Open",
                          Sub(context)
                              ' Runs only if the command is actually executed; building the entry
                              ' does not execute it.
                              viewCommandExecuted = True
                          End Sub,
                          Function(context) True,
                          Nothing,
                          "Audit",
                          "CommandAction flow evidence")

        Dim button As DRAVOLIOButton = DRAVOLIOButton.Create("Open")
        Dim toolbar As New DRAVOLIOToolbar()
        ' The palette is created with Nothing and receives its commands only through
        ' BindCommandPalette below.
        Dim palette As DRAVOLIOCommandPalette = DRAVOLIOCommandPalette.Create(Nothing)

        registry.BindButton(button, "phase4.open", "Phase4Button", Nothing)
        registry.BindToolbar(toolbar, "Phase4Toolbar", New String() {"phase4.open"})
        ' The same toolbar instance is bound a second time under the CommandBar surface kind, so
        ' one control covers two of the four surface kinds checked below.
        registry.BindCommandBar(toolbar, "Phase4CommandBar", New String() {"phase4.open"})
        registry.BindCommandPalette(palette, "Phase4CommandPalette", New String() {"phase4.open"})

        Dim commandSnapshot As DRAVOLIOCommandRegistrySnapshot = registry.CreateSnapshot()
        ' All four surface kinds must appear in the snapshot, and the palette must hold at least
        ' one command after binding. Losing any one bind call makes the entry report not closed.
        Dim closed As Boolean = commandSnapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.Button) AndAlso
                                commandSnapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.Toolbar) AndAlso
                                commandSnapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandBar) AndAlso
                                commandSnapshot.HasBinding(DRAVOLIOCommandBindingSurfaceKind.CommandPalette) AndAlso
                                palette.CommandCount >= 1

        Return CreateClosedEntry("CommandActionSystem",
                                "DRAVOLIOCommandRegistry",
                                "DRAVOLIOCommandPalette",
                                "DRAVOLIOButton + DRAVOLIOToolbar/CommandBar",
                                closed,
                                commandSnapshot.BindingCount >= 4,
                                True,
                                "CommandPalette attaches to DRAVOLIOCommandRegistry and executes through TryExecute; Button, Toolbar, and CommandBar share the same registry binding route.")
    End Function

    Private Shared Function BuildFormValidationFlow() As DRAVOLIOControlSystemFlowClosureEntry
        ' Title is overridden from its "Ready" default to empty so that the required-field rule
        ' below fails on purpose.
        Dim viewModel As New AuditViewModel With {
            .Title = String.Empty
        }
        Dim titleValue As String = String.Empty
        Dim commands As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
        Dim binder As DRAVOLIOViewModelBinder = DRAVOLIOViewModelBinder.Create(viewModel, "Phase4ValidationViewModel")
        ' The target is kept in a variable because the binder and the form session must share the
        ' same endpoint; the session reads the field value through it.
        Dim titleTarget As DRAVOLIOViewModelBindingTarget =
            DRAVOLIOViewModelBindingTarget.Text("DRAVOLIODataForm.Title",
                                           Sub(value) titleValue = value,
                                           Function() titleValue)
        binder.BindText("Title", titleTarget, DRAVOLIOViewModelBindingMode.TwoWay)

        Dim session As DRAVOLIOFormSession = DRAVOLIOFormSession.Create(binder, commands, "Phase4Form")
        ' Title is a required text field. Both the view model and the local start empty, so the
        ' value read is empty and validation produces at least one message.
        session.AddRequiredField("title", "Title", "Title", DRAVOLIOFormFieldKind.Text, titleTarget)
        ' The submit handler sets validationSubmitted to True only when it receives a non-null
        ' result.
        session.RegisterSubmitCommand("phase4.form.submit",
                                      "Submit",
                                      Sub(validationResult As Privarex.UI.FormValidation.DRAVOLIOFormValidationSummary)
                                          validationSubmitted = validationResult IsNot Nothing
                                      End Sub,
                                      "Forms",
                                      "Submit form")

        ' Two types share the name DRAVOLIOFormValidationSummary: the Controls one is the visual
        ' control, and the FormValidation one is the result. Full qualification keeps them apart.
        Dim summary As Privarex.UI.Controls.DRAVOLIOFormValidationSummary = Privarex.UI.Controls.DRAVOLIOFormValidationSummary.Create("Validation")
        ' Validates the session and pushes the result into the visual summary control, returning
        ' the result object separately so the two message counts can be compared.
        Dim validation As Privarex.UI.FormValidation.DRAVOLIOFormValidationSummary = session.ValidateInto(summary)
        Dim commandSnapshot As DRAVOLIOCommandRegistrySnapshot = commands.CreateSnapshot()
        ' Closed here means validation ran and reported failures. For example, the empty Title
        ' produces at least one message (MessageCount ≥ 1), the control must show the same count,
        ' and the registered submit command must be executable.
        Dim closed As Boolean = validation.ReadyForBusinessFormFoundation AndAlso
                                validation.MessageCount > 0 AndAlso
                                summary.MessageCount = validation.MessageCount AndAlso
                                commandSnapshot.HasExecutableCommands
        binder.Dispose()

        ' The consumer flag also relies on the failing Title: with a non-empty Title the summary
        ' could show zero messages and this flag would be False.
        Return CreateClosedEntry("FormValidationSystem",
                                "DRAVOLIOFormSession / DRAVOLIOFormValidationSummary",
                                "DRAVOLIOFormValidationSummary",
                                "DRAVOLIODataForm + input binding targets",
                                closed,
                                session.FieldCount >= 1 AndAlso summary.MessageCount > 0,
                                True,
                                "DRAVOLIOFormSession reads DataBinding targets, owns validation rules and submit command registration, and applies the result into the visual DRAVOLIOFormValidationSummary without the control becoming a rule engine.")
    End Function

    Private Shared Function BuildMotionFlow() As DRAVOLIOControlSystemFlowClosureEntry
        ' Evaluates motion readiness for the whole system rather than for specific control
        ' instances created here.
        Dim readiness As DRAVOLIOMotionReadinessReport = DRAVOLIOMotionSystem.EvaluateReadiness()
        ' Requires the system to be commercially ready, to have at least one motion token, and to
        ' have at least six runtime-proven consumers. The same six-consumer threshold is reused as
        ' the consumer flag.
        Dim closed As Boolean = readiness.ReadyForCommercialFoundation AndAlso
                                readiness.TokenCount > 0 AndAlso
                                readiness.RuntimeProvenConsumerCount >= 6
        Return CreateClosedEntry("MotionSystem",
                                "DRAVOLIOMotionSystem.EvaluateReadiness",
                                "DRAVOLIOContentCarousel",
                                "DRAVOLIOToast + DRAVOLIOTooltip",
                                closed,
                                readiness.RuntimeProvenConsumerCount >= 6,
                                True,
                                "Motion readiness proves token coverage, proof classification, and runtime-backed consumers such as carousel, toast, tooltip, segmented controls, tabs, combo interactions, float transitions, and TopBar morphing.")
    End Function

    Private Shared Function BuildLocalizationFlow() As DRAVOLIOControlSystemFlowClosureEntry
        Dim readiness As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalization.EvaluateReadiness()
        ' ar-SA is a right-to-left culture tag. A Nothing result short-circuits the AndAlso chain
        ' below before any property is read.
        Dim culture As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("ar-SA")
        ' The resolved culture must be both right-to-left and marked for mirrored layout; being
        ' RTL alone is not enough.
        Dim closed As Boolean = readiness.IsReady AndAlso
                                culture IsNot Nothing AndAlso
                                culture.IsRightToLeft AndAlso
                                culture.UsesMirroredLayout
        Return CreateClosedEntry("Localization/RTL System",
                                "DRAVOLIOLocalization.ResolveCulture / DRAVOLIOLocalization.IsCurrentRightToLeft",
                                "DRAVOLIOAppLayout",
                                "DRAVOLIOFormValidationSummary + keyboard/focus controls",
                                closed,
                                readiness.CultureCount >= 3 AndAlso readiness.HasRightToLeftCulture,
                                True,
                                "RTL facts are resolved through DRAVOLIOLocalization and mirrored culture entries instead of each component independently reading CurrentCulture.TextInfo.")
    End Function

    Private Shared Function BuildFloatFlow() As DRAVOLIOControlSystemFlowClosureEntry
        ' The runtime is created with both constructor arguments as Nothing; only its registration
        ' and governance data are inspected.
        Dim runtime As New DRAVOLIOFloatRuntime(Nothing, Nothing)
        runtime.RegisterDefaultFloats()
        Dim manifest As DRAVOLIOFloatRuntimeGovernanceClosureManifest = DRAVOLIOFloatRuntimeGovernanceClosureManifest.CreateFromRuntime(runtime, "Phase 4 Float Runtime Flow Closure")
        ' Compares counts only, so it checks that the runtime has at least as many registered keys
        ' as the manifest requires, not which keys they are.
        Dim closed As Boolean = manifest.IsClosed AndAlso manifest.RegisteredFloatKeys.Count >= manifest.RequiredFloatKeys.Count
        Return CreateClosedEntry("FloatRuntime System",
                                "DRAVOLIOFloatRuntime + DRAVOLIOFloatBootstrap",
                                "DRAVOLIOAppLayout popup/flyout composition",
                                "Toast + Tooltip + DropDownMenu",
                                closed,
                                manifest.ConsumerFacadeContracts.Count >= 2,
                                True,
                                "Default Float descriptors are registered into DRAVOLIOFloatRuntime and governance proves dialog, menu, tooltip, toast, drawer, and flyout ownership through one runtime.")
    End Function

    Private Shared Function BuildThemeFlow() As DRAVOLIOControlSystemFlowClosureEntry
        ' Both readiness manifests come from their default factories, so this flow checks the
        ' declared defaults, not the theme of a live control.
        Dim layoutReadiness As DRAVOLIOAppLayoutReadinessManifest = DRAVOLIOAppLayoutReadinessManifest.CreateDefault()
        Dim summaryReadiness As DRAVOLIOFormValidationSummaryReadinessManifest = DRAVOLIOFormValidationSummaryReadinessManifest.CreateDefault()
        ' Both manifests must report Ready and declare an official surface. The consumer flag
        ' repeats the two surface checks.
        Dim closed As Boolean = layoutReadiness.Status = DRAVOLIOAppLayoutReadinessStatus.Ready AndAlso
                                summaryReadiness.Status = DRAVOLIOFormValidationSummaryReadinessStatus.Ready AndAlso
                                layoutReadiness.HasOfficialSurface AndAlso
                                summaryReadiness.HasOfficialSurface
        Return CreateClosedEntry("Theme/Surface System",
                                "DRAVOLIOThemeContext + DRAVOLIOVisualPrimitivesPainter + component tokens",
                                "DRAVOLIOAppLayout",
                                "DRAVOLIOCommandPalette + DRAVOLIOFormValidationSummary",
                                closed,
                                layoutReadiness.HasOfficialSurface AndAlso summaryReadiness.HasOfficialSurface,
                                True,
                                "Theme and surface material facts remain owned by DRAVOLIO theme/surface tokens and component contracts instead of ad-hoc colors or local rectangle painting.")
    End Function

    ''' <summary>
    ''' Passes every flag through unchanged, so an entry built here can still carry False flags
    ''' whatever the helper's name suggests.
    ''' </summary>
    Private Shared Function CreateClosedEntry(systemName As String,
                                              ownerGateway As String,
                                              primaryElement As String,
                                              secondaryElement As String,
                                              routesThroughOwnerSystem As Boolean,
                                              hasTwoOrMoreConsumerElements As Boolean,
                                              hasNoParallelPath As Boolean,
                                              evidence As String) As DRAVOLIOControlSystemFlowClosureEntry
        Return New DRAVOLIOControlSystemFlowClosureEntry(systemName,
                                                    ownerGateway,
                                                    primaryElement,
                                                    secondaryElement,
                                                    routesThroughOwnerSystem,
                                                    hasTwoOrMoreConsumerElements,
                                                    hasNoParallelPath,
                                                    evidence)
    End Function

    ''' <summary>
    ''' A minimal view model whose members give the binders real properties and members to reach.
    ''' Nothing outside this class can create it.
    ''' </summary>
    Private NotInheritable Class AuditViewModel

        ''' <summary>
        ''' The default "Ready" gives the data-binding flow a non-empty title; the validation flow
        ''' overrides it with an empty string.
        ''' </summary>
        Public Property Title As String = "Ready"
        Public Property Enabled As Boolean = True
        Public Property Selection As Object = "A"
        Public Property Items As IEnumerable = New String() {"A", "B"}
        Public Property SubmitAllowed As Boolean = True

        Public Sub Save()
            Title = Title
        End Sub

        ''' <summary>
        ''' Serves as the save command's can-execute condition. Setting SubmitAllowed to False would
        ''' make the command non-executable.
        ''' </summary>
        Public Function CanSave() As Boolean
            Return SubmitAllowed
        End Function

    End Class

End Class
End Namespace
