' Builds a coverage report that classifies each registered component descriptor by how it is
' proven: a render-verification scenario matched directly, one matched through a family, a named
' contract proof, or no classification. BuildCurrent indexes the scenarios of all
' render-verification targets once. It then walks DRAVOLIOComponentRegistry.Components and passes
' each descriptor, with that shared index, to ClassifyDescriptor, which takes the first hit from
' the descriptor plan, a direct name match, the family fragment table and then the contract rules,
' in that order. Each result becomes a read-only entry with trimmed text. The report copies those
' entries and derives its counts, summary line and capped detail lists from them.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Privarex.UI.Architecture
Imports Privarex.UI.Verification

Namespace Certification

    ''' <summary>
    ''' Holds one classification result for one descriptor. Every string argument goes through
    ''' Normalize, so no property is ever Nothing and none has surrounding whitespace.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageEntry

        Friend Sub New(componentTypeName As String,
                componentFullName As String,
                categoryName As String,
                coverageKind As DRAVOLIOQualityComponentCoverageKind,
                evidenceKey As String,
                targetId As String,
                scenarioId As String,
                summary As String)
            _ComponentTypeName = Normalize(componentTypeName)
            _ComponentFullName = Normalize(componentFullName)
            _CategoryName = Normalize(categoryName)
            ' The kind is stored as given. Only HasBlockingGap gives Unclassified any meaning.
            _CoverageKind = coverageKind
            _EvidenceKey = Normalize(evidenceKey)
            _TargetId = Normalize(targetId)
            _ScenarioId = Normalize(scenarioId)
            _Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property ComponentTypeName As String
        Friend ReadOnly Property ComponentFullName As String
        Friend ReadOnly Property CategoryName As String
        Friend ReadOnly Property CoverageKind As DRAVOLIOQualityComponentCoverageKind
        Friend ReadOnly Property EvidenceKey As String
        Friend ReadOnly Property TargetId As String
        Friend ReadOnly Property ScenarioId As String
        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' TargetId and ScenarioId are not checked here. Contract-proof entries, which carry an
        ''' empty target and scenario, are therefore not gaps as long as they have an evidence key
        ''' and a summary. The null-descriptor entry from BuildCurrent is Unclassified with an empty
        ''' evidence key, so it always counts as a gap.
        ''' </summary>
        Friend ReadOnly Property HasBlockingGap As Boolean
            Get
                If CoverageKind = DRAVOLIOQualityComponentCoverageKind.Unclassified Then Return True
                If String.IsNullOrWhiteSpace(EvidenceKey) Then Return True
                If String.IsNullOrWhiteSpace(Summary) Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Supplies the text of the report's detail lists. A blank target or scenario is replaced
        ''' by a placeholder, for example "DRAVOLIOFoo =&gt; AtomicContractProof /
        ''' DRAVOLIOArchitectureValidator / no-target / no-scenario". A blank evidence key is
        ''' printed as an empty slot between the slashes.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim targetText As String = If(String.IsNullOrWhiteSpace(TargetId), "no-target", TargetId)
            Dim scenarioText As String = If(String.IsNullOrWhiteSpace(ScenarioId), "no-scenario", ScenarioId)
            Return ComponentTypeName & " => " & CoverageKind.ToString() & " / " & EvidenceKey & " / " & targetText & " / " & scenarioText
        End Function

        ''' <summary>
        ''' Maps Nothing to empty and trims, so a whitespace-only argument is stored as an empty
        ''' string.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

    End Class

    ''' <summary>
    ''' Holds only Shared members and keeps no state between calls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageMap

        ''' <summary>
        ''' Private so the class cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a fresh target catalog and index on every call, so nothing is cached and the
        ''' result reflects the registry at call time. Entries follow registry order, one per
        ''' registry item, including null items.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOQualityComponentCoverageReport
            ' The index is built once and shared by all descriptors. Each later lookup is a linear
            ' scan over it.
            Dim index As ScenarioIndex = ScenarioIndex.Build(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets())
            Dim entries As New List(Of DRAVOLIOQualityComponentCoverageEntry)()

            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                ' A null descriptor is still recorded so that ComponentCount matches the registry
                ' size. Its Unclassified kind and empty evidence key make it a blocking gap.
                If descriptor Is Nothing Then
                    entries.Add(New DRAVOLIOQualityComponentCoverageEntry(
                                "<null>",
                                "<null>",
                                "<null>",
                                DRAVOLIOQualityComponentCoverageKind.Unclassified,
                                String.Empty,
                                String.Empty,
                                String.Empty,
                                "Null component descriptor cannot be covered."))
                    Continue For
                End If

                entries.Add(ClassifyDescriptor(descriptor, index))
            Next

            Return New DRAVOLIOQualityComponentCoverageReport(entries)
        End Function

        ''' <summary>
        ''' Stages run in a fixed precedence and the first hit wins, even if a later stage would
        ''' also match. Both the descriptor-plan stage and the direct-name stage yield
        ''' DirectRenderScenario; only the evidence-key prefix tells them apart.
        ''' </summary>
        Private Shared Function ClassifyDescriptor(descriptor As DRAVOLIOComponentDescriptor,
                                                   index As ScenarioIndex) As DRAVOLIOQualityComponentCoverageEntry
            Dim typeName As String = descriptor.ComponentType.Name
            Dim fullName As String = descriptor.ComponentType.FullName
            Dim categoryName As String = descriptor.Category.ToString()

            ' The planner may return Nothing. A plan whose ScenarioId is not in the index does not
            ' produce an entry, and classification falls through to the name-based stages.
            Dim vrDescriptorScenarioPlan As DRAVOLIORenderVerificationDescriptorScenarioPlan = DRAVOLIORenderVerificationDescriptorScenarioPlanner.CreatePlan(descriptor)
            If vrDescriptorScenarioPlan IsNot Nothing Then
                Dim descriptorScenarioRef As ScenarioReference = index.FindByScenarioId(vrDescriptorScenarioPlan.ScenarioId)
                If descriptorScenarioRef IsNot Nothing Then
                    Return CreateEntry(
                        descriptor,
                        DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario,
                        "RenderVerification descriptor scenario: " & descriptorScenarioRef.Scenario.ComponentKey,
                        descriptorScenarioRef,
                        "Component descriptor has an official per-descriptor PNG scenario routed through the Privarex UI capture catalog.")
                End If
            End If

            ' Compares the bare type name, plus versions with one common suffix removed, against
            ' each scenario's ComponentKey.
            Dim directRef As ScenarioReference = index.FindDirect(typeName)
            If directRef IsNot Nothing Then
                Return CreateEntry(
                    descriptor,
                    DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario,
                    "RenderVerification direct scenario: " & directRef.Scenario.ComponentKey,
                    directRef,
                    "Component key is directly represented by the official render-verification catalog.")
            End If

            ' Only reached when neither the descriptor plan nor the direct name produced a
            ' scenario.
            Dim familyRef As ScenarioReference = ResolveFamilyScenario(descriptor, index)
            If familyRef IsNot Nothing Then
                Return CreateEntry(
                    descriptor,
                    DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario,
                    "RenderVerification family scenario: " & familyRef.Scenario.ComponentKey,
                    familyRef,
                    "Component is covered through a declared family render scenario and architecture descriptor contracts.")
            End If

            ' Kind and evidence key are resolved separately and both must be present.
            ' ResolveContractEvidenceKey returns non-empty text for every contract kind, so in
            ' practice the kind alone decides.
            Dim contractKind As DRAVOLIOQualityComponentCoverageKind = ResolveContractCoverageKind(descriptor)
            Dim contractEvidenceKey As String = ResolveContractEvidenceKey(descriptor, contractKind)
            If contractKind <> DRAVOLIOQualityComponentCoverageKind.Unclassified AndAlso Not String.IsNullOrWhiteSpace(contractEvidenceKey) Then
                ' No scenario backs a contract proof, so the target and scenario stay empty.
                ' HasBlockingGap does not require them.
                Return New DRAVOLIOQualityComponentCoverageEntry(
                    typeName,
                    fullName,
                    categoryName,
                    contractKind,
                    contractEvidenceKey,
                    String.Empty,
                    String.Empty,
                    "Component is covered by descriptor validation plus the named contract/system proof surface.")
            End If

            ' Both the Unclassified kind and the empty evidence key make this entry a blocking
            ' gap.
            Return New DRAVOLIOQualityComponentCoverageEntry(
                typeName,
                fullName,
                categoryName,
                DRAVOLIOQualityComponentCoverageKind.Unclassified,
                String.Empty,
                String.Empty,
                String.Empty,
                "No direct, family, or contract proof classification was found for this descriptor.")
        End Function

        ''' <summary>
        ''' Returns whatever Find gives for the first row whose fragments occur in the type name, or
        ''' Nothing when no row matches. With an empty hint, Find accepts the first scenario with
        ''' that key. For example, "DRAVOLIOToggleSwitch" hits the choice-controls row. It gets the
        ''' first DRAVOLIOChoiceControls scenario whose state key, display name or a tag equals the
        ''' control-kind text, or else the first scenario with that key.
        ''' </summary>
        Private Shared Function ResolveFamilyScenario(descriptor As DRAVOLIOComponentDescriptor,
                                                      index As ScenarioIndex) As ScenarioReference
            Dim typeName As String = descriptor.ComponentType.Name
            Dim fullName As String = descriptor.ComponentType.FullName
            ' Empty when the descriptor declares no control kind. The rows that pass this hint
            ' then skip hint matching.
            Dim controlKindText As String = If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), String.Empty)
            ' Used as the hint by the surfaces row only.
            Dim surfaceFamilyText As String = descriptor.SurfaceFamily.ToString()

            ' Checks run top to bottom and the first fragment hit returns whatever Find gives
            ' back, even Nothing, so later lines are never tried once an earlier one matches.
            ' Matching is by substring, so "DRAVOLIOPasswordTextBox" already stops here and a type
            ' named with "PathTextBox" stops at the TextBox line above, not the advanced-inputs
            ' line. Put more specific fragments above broader ones.
            If ContainsAny(typeName, "SplitButton", "GlyphButton") Then Return index.Find("DRAVOLIOButton", "Button")
            ' The hint is the descriptor's control kind rather than a fixed word, so each control
            ' maps to its own state within the shared key.
            If ContainsAny(typeName, "CheckBox", "RadioButton", "ToggleSwitch") Then Return index.Find("DRAVOLIOChoiceControls", controlKindText)
            If ContainsAny(typeName, "TextBox", "PasswordTextBox", "SearchTextBox", "NumericTextBox", "MultilineTextBox") Then Return index.Find("DRAVOLIOTextInputs", controlKindText)
            If ContainsAny(typeName, "PathTextBox", "ColorPicker", "Validation") Then Return index.Find("DRAVOLIOAdvancedInputs", controlKindText)
            If ContainsAny(typeName, "Segmented", "SelectorItem", "TabControl") Then Return index.Find("DRAVOLIOSelectors", controlKindText)
            If ContainsAny(typeName, "ProgressBar", "OperationProgress") Then Return index.Find("DRAVOLIOProgress", controlKindText)
            If ContainsAny(typeName, "Toolbar", "PathDisplay") Then Return index.Find("DRAVOLIOToolbar", controlKindText)
            If ContainsAny(typeName, "TopBar") Then Return index.Find("DRAVOLIOTopBar", "TopBar")
            If ContainsAny(typeName, "ListRow", "ListView") Then Return index.Find("DRAVOLIOListView", "ListView")
            If ContainsAny(typeName, "ListBox") Then Return index.Find("DRAVOLIOListBox", "ListBox")
            If ContainsAny(typeName, "TreeRow", "TreeView") Then Return index.Find("DRAVOLIOTreeView", "TreeView")
            If ContainsAny(typeName, "TileItem", "TileBox") Then Return index.Find("DRAVOLIOTileBox", "TileBox")
            If ContainsAny(typeName, "FileExplorer", "FileBrowser") Then Return index.Find("DRAVOLIOFileExplorer", "FileExplorer")
            If ContainsAny(typeName, "FilePicker") Then Return index.Find("DRAVOLIOFilePicker", "FilePicker")
            If ContainsAny(typeName, "Tooltip") Then Return index.Find("DRAVOLIOTooltip", "Tooltip")
            If ContainsAny(typeName, "MetricCard") Then Return index.Find("DRAVOLIOProductSystems", "ProductSystems")
            ' "Surface" and "Card" are broad fragments. Any name containing them that no earlier
            ' row caught lands here, with the descriptor's SurfaceFamily as the hint.
            If ContainsAny(typeName, "GroupBox", "Card", "PanelShell", "Surface") Then Return index.Find("DRAVOLIOSurfaces", surfaceFamilyText)
            If ContainsAny(typeName, "DataGrid") Then Return index.Find("DRAVOLIODataGrid", "DataGrid")
            ' Several unrelated families share the "DRAVOLIOProductSystems" key with the
            ' "ProductSystems" hint, so they all resolve to the same scenario reference.
            If ContainsAny(typeName, "Chart", "PropertyGrid", "MetricCard", "Pivot", "TreeGrid") Then Return index.Find("DRAVOLIOProductSystems", "ProductSystems")
            If ContainsAny(typeName, "Menu", "DropDown", "ContextMenu", "CommandPalette") Then Return index.Find("DRAVOLIOProductSystems", "ProductSystems")
            ' Date, time and calendar types reuse the advanced-inputs key, but with a fixed
            ' "Inputs" hint instead of the control kind.
            If ContainsAny(typeName, "DatePicker", "TimePicker", "Calendar") Then Return index.Find("DRAVOLIOAdvancedInputs", "Inputs")
            ' All these status and decoration fragments share one interaction-states scenario
            ' selected by the "States" hint.
            If ContainsAny(typeName, "Badge", "StatusBanner", "Notification", "Callout", "EmptyState", "Skeleton", "Avatar", "Timeline", "Rating") Then Return index.Find("DRAVOLIOInteractionStates", "States")
            ' Short fragments such as "Rail" and "Filter" match anywhere inside a longer name,
            ' ignoring case.
            If ContainsAny(typeName, "Navigation", "Breadcrumb", "Pagination", "Rail", "SplitView", "AppLayout", "Dashboard", "MasterDetail", "Carousel", "Kanban", "Agenda", "TransferList", "Filter") Then Return index.Find("DRAVOLIOProductSystems", "ProductSystems")
            ' This is the only row that also tests the full name. A type whose namespace or
            ' enclosing type contains "Scroll" maps here even if its own name does not.
            If ContainsAny(typeName, "ScrollBar") OrElse ContainsAny(fullName, "Scroll") Then Return index.Find("DRAVOLIOResponsiveLayoutMatrix", "TinyBounds")

            ' Nothing sends ClassifyDescriptor on to the contract rules.
            Return Nothing
        End Function

        ''' <summary>
        ''' Category checks run first, then the inventory list, then the interaction and input
        ''' roles, and name fragments last. For example, a passive descriptor named
        ''' "DRAVOLIOSplitContract" gets SizeLayoutContractProof, because "Split" is tested before
        ''' "Contract".
        ''' </summary>
        Private Shared Function ResolveContractCoverageKind(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOQualityComponentCoverageKind
            Dim typeName As String = descriptor.ComponentType.Name

            If descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then Return DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
            If descriptor.Category = DRAVOLIOComponentCategory.InternalSurface Then Return DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
            If IsAllowedSystemInventoryProof(descriptor) Then Return DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
            ' A non-passive interaction role or input role wins over any name-based rule below.
            If descriptor.InteractionRole <> DRAVOLIOInteractionRole.Passive Then Return DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
            If descriptor.InputRole <> DRAVOLIOInputRole.Passive Then Return DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
            If ContainsAny(typeName, "Layout", "Split", "Scroll") Then Return DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
            If ContainsAny(typeName, "Contract") Then Return DRAVOLIOQualityComponentCoverageKind.AtomicContractProof

            Return DRAVOLIOQualityComponentCoverageKind.Unclassified
        End Function

        ''' <summary>
        ''' Admits only CompositeContent descriptors whose type name or full name contains one of a
        ''' fixed set of names. Because matching is by substring, a name that extends one of these
        ''' also qualifies. Nested types use "+" in their full name, which is why the last full-name
        ''' entry contains one.
        ''' </summary>
        Private Shared Function IsAllowedSystemInventoryProof(descriptor As DRAVOLIOComponentDescriptor) As Boolean
            ' Returns False for a missing descriptor or type.
            If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Return False
            Dim typeName As String = descriptor.ComponentType.Name
            Dim fullName As String = descriptor.ComponentType.FullName
            If descriptor.Category <> DRAVOLIOComponentCategory.CompositeContent Then Return False

            Return ContainsAny(typeName, "DRAVOLIOTopBarComponent", "DRAVOLIOFileBrowser", "DRAVOLIOFilePickerNavigationBar", "DRAVOLIOPanelShellScrollOverlay") OrElse
                   ContainsAny(fullName, "Privarex.UI.Components.DRAVOLIOTopBarComponent", "Privarex.UI.FileSystem.DRAVOLIOFileBrowser", "Privarex.UI.FileSystem.DRAVOLIOFilePickerNavigationBar", "DRAVOLIOPanelShellFloatHost+DRAVOLIOPanelShellScrollOverlay")
        End Function

        ''' <summary>
        ''' Maps each contract kind to the fixed name of the proof surface it relies on.
        ''' AtomicContractProof splits two ways: FloatContent descriptors name the governance
        ''' manifest, and types admitted by the "Contract" fragment name the architecture validator.
        ''' Unclassified and render-scenario kinds yield an empty string.
        ''' </summary>
        Private Shared Function ResolveContractEvidenceKey(descriptor As DRAVOLIOComponentDescriptor,
                                                           kind As DRAVOLIOQualityComponentCoverageKind) As String
            Select Case kind
                Case DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
                    If descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then Return "DRAVOLIOFloatRuntimeGovernanceClosureManifest"
                    Return "DRAVOLIOArchitectureValidator"
                Case DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
                    Return "DRAVOLIOResponsiveLayoutMatrix / SizeLayoutSystem contracts"
                Case DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
                    Return "DRAVOLIORenderVerificationSurfaceMaterialProofAudit"
                Case DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
                    Return "DRAVOLIOInteractionStates render-verification proof"
                Case DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
                    Return "DRAVOLIORenderVerificationInventorySnapshotBuilder read-model proof"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Target and scenario ids come from the matched reference. Every caller tests that
        ''' reference against Nothing before passing it.
        ''' </summary>
        Private Shared Function CreateEntry(descriptor As DRAVOLIOComponentDescriptor,
                                            kind As DRAVOLIOQualityComponentCoverageKind,
                                            evidenceKey As String,
                                            scenarioRef As ScenarioReference,
                                            summary As String) As DRAVOLIOQualityComponentCoverageEntry
            Return New DRAVOLIOQualityComponentCoverageEntry(
                descriptor.ComponentType.Name,
                descriptor.ComponentType.FullName,
                descriptor.Category.ToString(),
                kind,
                evidenceKey,
                scenarioRef.Target.Id,
                scenarioRef.Scenario.Id,
                summary)
        End Function

        ''' <summary>
        ''' Tests for a case-insensitive ordinal substring, so ContainsAny("DRAVOLIOSearchTextBox",
        ''' "textbox") is True. A Nothing value is treated as empty and so matches no non-blank
        ''' fragment.
        ''' </summary>
        Private Shared Function ContainsAny(value As String, ParamArray fragments As String()) As Boolean
            Dim safeValue As String = If(value, String.Empty)
            If fragments Is Nothing Then Return False

            For Each fragment As String In fragments
                ' Blank fragments are skipped, because IndexOf with an empty string returns 0 and
                ' would otherwise match every value.
                If Not String.IsNullOrWhiteSpace(fragment) AndAlso
                   safeValue.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Pairs a scenario with the target that owns it, so an entry can record both ids.
        ''' </summary>
        Private NotInheritable Class ScenarioReference

            Friend Sub New(target As DRAVOLIORenderVerificationTarget,
                    scenario As DRAVOLIORenderVerificationScenario)
                _Target = target
                _Scenario = scenario
            End Sub

            Friend ReadOnly Property Target As DRAVOLIORenderVerificationTarget
            Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario

        End Class

        ''' <summary>
        ''' Keeps a flat list in catalog order. Every lookup is a linear scan that returns the first
        ''' match, so catalog order settles ties.
        ''' </summary>
        Private NotInheritable Class ScenarioIndex

            Private ReadOnly _refs As List(Of ScenarioReference)

            ''' <summary>
            ''' Null items are dropped, so the lookups never meet one in practice.
            ''' </summary>
            Private Sub New(refs As IEnumerable(Of ScenarioReference))
                _refs = New List(Of ScenarioReference)()

                If refs Is Nothing Then Return

                For Each item As ScenarioReference In refs
                    If item IsNot Nothing Then _refs.Add(item)
                Next
            End Sub

            ''' <summary>
            ''' Flattens targets into one reference per scenario. It skips null targets, targets
            ''' without a scenario list and null scenarios. A Nothing argument gives an empty index,
            ''' on which every lookup returns Nothing.
            ''' </summary>
            Friend Shared Function Build(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As ScenarioIndex
                Dim refs As New List(Of ScenarioReference)()

                If targets Is Nothing Then
                    Return New ScenarioIndex(refs)
                End If

                For Each target As DRAVOLIORenderVerificationTarget In targets
                    If target Is Nothing OrElse target.Scenarios Is Nothing Then Continue For

                    For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                        If scenario Is Nothing Then Continue For
                        refs.Add(New ScenarioReference(target, scenario))
                    Next
                Next

                Return New ScenarioIndex(refs)
            End Function

            ''' <summary>
            ''' Matches the whole Scenario.Id, ignoring case. A blank id returns Nothing without
            ''' scanning.
            ''' </summary>
            Friend Function FindByScenarioId(scenarioId As String) As ScenarioReference
                If String.IsNullOrWhiteSpace(scenarioId) Then Return Nothing

                For Each item As ScenarioReference In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing Then
                        If String.Equals(item.Scenario.Id, scenarioId, StringComparison.OrdinalIgnoreCase) Then
                            Return item
                        End If
                    End If
                Next

                Return Nothing
            End Function

            ''' <summary>
            ''' Catalog keys and the type name both lose "." and "+", and the type name is also
            ''' tried with one of three suffixes removed. For example, "DRAVOLIOButtonControl" matches a
            ''' scenario keyed "DRAVOLIOButton". Only one suffix is stripped per candidate and they are
            ''' never chained, so "DRAVOLIOFooControlComponent" only gets as far as "DRAVOLIOFooControl".
            ''' </summary>
            Friend Function FindDirect(typeName As String) As ScenarioReference
                ' Builds four candidates: the cleaned name itself, and the name with "Component",
                ' "Control" or "Contract" removed from its end.
                Dim normalized As String = NormalizeTypeKey(typeName)
                Dim strippedComponent As String = StripSuffix(normalized, "Component")
                Dim strippedControl As String = StripSuffix(normalized, "Control")
                Dim strippedContract As String = StripSuffix(normalized, "Contract")

                For Each item As ScenarioReference In _refs
                    If item Is Nothing OrElse item.Scenario Is Nothing Then Continue For

                    ' The scenario key is cleaned the same way. Namespace text in a key is kept,
                    ' only joined without dots, so such a key matches only a type name containing
                    ' the same run of letters.
                    Dim key As String = NormalizeTypeKey(item.Scenario.ComponentKey)
                    ' The first scenario in catalog order that equals any of the four candidates
                    ' wins.
                    If EqualsOrdinal(key, normalized) OrElse
                       EqualsOrdinal(key, strippedComponent) OrElse
                       EqualsOrdinal(key, strippedControl) OrElse
                       EqualsOrdinal(key, strippedContract) Then
                        Return item
                    End If
                Next

                Return Nothing
            End Function

            ''' <summary>
            ''' Makes two passes. The first requires the key to match and, when the hint is not
            ''' blank, the hint as well. The second ignores the hint. As a result, Nothing comes
            ''' back only when no scenario has that key. For example, Find("DRAVOLIOButton",
            ''' "Button") returns the first DRAVOLIOButton scenario matching "Button", or else the
            ''' first DRAVOLIOButton scenario at all.
            ''' </summary>
            Friend Function Find(componentKey As String, tagOrStateHint As String) As ScenarioReference
                Dim key As String = If(componentKey, String.Empty).Trim()
                Dim hint As String = If(tagOrStateHint, String.Empty).Trim()

                For Each item As ScenarioReference In _refs
                    If item Is Nothing OrElse item.Scenario Is Nothing Then Continue For
                    If String.Equals(item.Scenario.ComponentKey, key, StringComparison.OrdinalIgnoreCase) AndAlso
                       (String.IsNullOrWhiteSpace(hint) OrElse ScenarioMatchesHint(item.Scenario, hint)) Then
                        Return item
                    End If
                Next

                ' Used as a fallback when no scenario with this key matches the hint.
                For Each item As ScenarioReference In _refs
                    If item IsNot Nothing AndAlso item.Scenario IsNot Nothing AndAlso
                       String.Equals(item.Scenario.ComponentKey, key, StringComparison.OrdinalIgnoreCase) Then
                        Return item
                    End If
                Next

                Return Nothing
            End Function

            ''' <summary>
            ''' The hint must equal the whole state key, display name or one tag, ignoring case.
            ''' Partial matches do not count.
            ''' </summary>
            Private Shared Function ScenarioMatchesHint(scenario As DRAVOLIORenderVerificationScenario,
                                                        hint As String) As Boolean
                If scenario Is Nothing Then Return False
                If String.Equals(scenario.StateKey, hint, StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(scenario.DisplayName, hint, StringComparison.OrdinalIgnoreCase) Then Return True
                If scenario.Tags IsNot Nothing Then
                    For Each tag As String In scenario.Tags
                        If String.Equals(tag, hint, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                End If
                Return False
            End Function

            ''' <summary>
            ''' Removing "." and "+" makes full names and nested names such as "Outer+Inner" compare
            ''' as one run of letters. Nothing becomes empty.
            ''' </summary>
            Private Shared Function NormalizeTypeKey(value As String) As String
                Return If(value, String.Empty).Trim().Replace(".", String.Empty).Replace("+", String.Empty)
            End Function

            ''' <summary>
            ''' Only a trailing match is removed, compared ignoring case, so "DRAVOLIOControlHost" is
            ''' returned unchanged.
            ''' </summary>
            Private Shared Function StripSuffix(value As String, suffix As String) As String
                Dim safeValue As String = If(value, String.Empty)
                ' For example, "DRAVOLIOButtonControl" is 21 characters, and removing the 7 of
                ' "Control" leaves the first 14, "DRAVOLIOButton".
                If safeValue.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                    Return safeValue.Substring(0, safeValue.Length - suffix.Length)
                End If
                Return safeValue
            End Function

            ''' <summary>
            ''' Compares ordinally while ignoring case.
            ''' </summary>
            Private Shared Function EqualsOrdinal(left As String, right As String) As Boolean
                Return String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Holds a read-only snapshot of entries. Every count and text is recomputed by scanning the
    ''' entries each time a property is read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityComponentCoverageReport

        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOQualityComponentCoverageEntry)

        ''' <summary>
        ''' Copies into a new list and drops null entries, so later changes to the source sequence
        ''' do not reach the report.
        ''' </summary>
        Friend Sub New(entries As IEnumerable(Of DRAVOLIOQualityComponentCoverageEntry))
            Dim copy As New List(Of DRAVOLIOQualityComponentCoverageEntry)()

            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOQualityComponentCoverageEntry In entries
                    If entry IsNot Nothing Then copy.Add(entry)
                Next
            End If

            _entries = New ReadOnlyCollection(Of DRAVOLIOQualityComponentCoverageEntry)(copy)
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOQualityComponentCoverageEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property ComponentCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Entries are never null after construction, so this counts the entries whose
        ''' HasBlockingGap is True. For entries from BuildCurrent, every classified entry has a
        ''' non-blank evidence key and summary, so the gaps are exactly the Unclassified entries.
        ''' </summary>
        Friend ReadOnly Property BlockingGapCount As Integer
            Get
                Dim total As Integer = 0
                For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                    If entry Is Nothing OrElse entry.HasBlockingGap Then total += 1
                Next
                Return total
            End Get
        End Property

        Friend ReadOnly Property DirectRenderScenarioCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario)
            End Get
        End Property

        Friend ReadOnly Property FamilyRenderScenarioCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario)
            End Get
        End Property

        ''' <summary>
        ''' Adds up the five contract and system proof kinds. Each CountKind call is a separate scan
        ''' over the entries.
        ''' </summary>
        Friend ReadOnly Property ContractProofCount As Integer
            Get
                Return CountKind(DRAVOLIOQualityComponentCoverageKind.AtomicContractProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.InteractionStateProof) +
                       CountKind(DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof)
            End Get
        End Property

        Friend ReadOnly Property HasBlockingCoverageGaps As Boolean
            Get
                Return BlockingGapCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Invariant culture keeps the digits independent of the thread culture, for example "3
        ''' registered component descriptor(s), 1 direct render scenario coverage, ...".
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return ComponentCount.ToString(CultureInfo.InvariantCulture) & " registered component descriptor(s), " &
                       DirectRenderScenarioCount.ToString(CultureInfo.InvariantCulture) & " direct render scenario coverage, " &
                       FamilyRenderScenarioCount.ToString(CultureInfo.InvariantCulture) & " family render scenario coverage, " &
                       ContractProofCount.ToString(CultureInfo.InvariantCulture) & " contract/system proof coverage, " &
                       BlockingGapCount.ToString(CultureInfo.InvariantCulture) & " blocking coverage gap(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns up to maxCount gap lines in registry order. A maxCount of zero or less is raised
        ''' to 1, so one line still comes back when any gap exists. With no gaps the list is empty.
        ''' </summary>
        Friend Function CreateBlockingGapDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxCount)

            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                ' Skips entries that are present and free of gaps. A null entry, which the
                ' constructor already excludes, would be listed as a gap.
                If entry IsNot Nothing AndAlso Not entry.HasBlockingGap Then Continue For

                details.Add(If(entry Is Nothing, "<null coverage entry>", entry.ToString()))
                If details.Count >= limit Then Exit For
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Lists the first entries whatever their kind, with the same minimum of one line as the
        ''' gap list.
        ''' </summary>
        Friend Function CreateSampleDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxCount)

            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                If entry Is Nothing Then Continue For
                details.Add(entry.ToString())
                If details.Count >= limit Then Exit For
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Counts only an exact kind match, so Unclassified entries never reach any of the kind
        ''' totals.
        ''' </summary>
        Private Function CountKind(kind As DRAVOLIOQualityComponentCoverageKind) As Integer
            Dim total As Integer = 0
            For Each entry As DRAVOLIOQualityComponentCoverageEntry In _entries
                If entry IsNot Nothing AndAlso entry.CoverageKind = kind Then total += 1
            Next
            Return total
        End Function

    End Class

End Namespace
