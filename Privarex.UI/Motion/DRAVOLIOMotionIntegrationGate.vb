Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Controls
Imports Privarex.UI.FloatRuntime

Namespace Motion

    ''' <summary>
    ''' Only shared members and a private constructor, so this class is never instantiated or
    ''' subclassed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationGate

        ''' <summary>
        ''' The class keeps no fields, so each call to EvaluateCurrentConsumers starts from nothing
        ''' and depends only on what the catalog returns at that moment.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every check appends to one findings list and none of them stops the run, so one report
        ''' holds all failures. An empty findings list means every rule passed. Findings appear in
        ''' the order the checks run: structural rules first, then required registrations,
        ''' frame-clock flags, timeline-runner flags and proof kinds.
        ''' </summary>
        Friend Shared Function EvaluateCurrentConsumers() As DRAVOLIOMotionIntegrationReport
            ' The catalog is read once, so every check and the returned report see the same list.
            Dim consumers As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding) = DRAVOLIOMotionConsumerCatalog.GetCurrentConsumers()
            ' A new list is made on each call, so findings never carry over from one evaluation to
            ' the next. Every helper receives this same list object and appends to it in place.
            ' That is how their results reach the report without any return values.
            Dim findings As New List(Of DRAVOLIOMotionIntegrationFinding)()

            ' Only this check reports null entries. Every later check skips nulls without a
            ' finding, so dropping this call would let null bindings pass unreported.
            RequireNoDuplicateBindings(consumers, findings)
            ' This runs before RequireNoDeclaredOnlyBindings, so all consistency findings for the
            ' whole catalog come before any DeclaredOnlyConsumer finding. For one binding, its
            ' InvalidDeclaredOnlyProof entry is therefore listed ahead of its DeclaredOnlyConsumer
            ' entry.
            RequireValidProofConsistency(consumers, findings)
            ' This reports every declared-only binding, even one already reported by
            ' RequireValidProofConsistency. A declared-only binding that also carries runtime
            ' flags therefore yields two findings.
            RequireNoDeclaredOnlyBindings(consumers, findings)

            ' These pairs only need a binding with this exact type and primary token, whatever its
            ' flags or proof kind. A type with several tokens needs a separate binding per token
            ' because each binding has one PrimaryToken. A pair that is absent here and also
            ' required below produces a finding from each check that covers it, up to three for
            ' one missing binding.
            RequireBinding(consumers, GetType(DRAVOLIOButton), DRAVOLIOMotionTokenId.PressDown, findings)
            ' This pair is also named in the frame-clock and timeline lists. One binding with
            ' ConsumesFrameClock and UsesTimelineRunner set and TimelineRunner proof clears all
            ' three entries for it, as long as it is not declared-only.
            RequireBinding(consumers, GetType(DRAVOLIOCheckBox), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireBinding(consumers, GetType(DRAVOLIORadioButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            ' Many types share SelectionMove, but the check matches type and token together. A
            ' SelectionMove binding registered for one type never satisfies this entry for
            ' DRAVOLIOToggleSwitch.
            RequireBinding(consumers, GetType(DRAVOLIOToggleSwitch), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOSplitButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireBinding(consumers, GetType(GlyphButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            ' ValueScrub is required here only for DRAVOLIOSlider and DRAVOLIOColorPicker. Each of
            ' them needs its own binding because the type comparison is exact.
            RequireBinding(consumers, GetType(DRAVOLIOSlider), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireBinding(consumers, GetType(DRAVOLIORating), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireBinding(consumers, GetType(DRAVOLIOProgressBar), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireBinding(consumers, GetType(DRAVOLIOBadge), DRAVOLIOMotionTokenId.BadgePulse, findings)
            RequireBinding(consumers, GetType(DRAVOLIOValidationMessage), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            RequireBinding(consumers, GetType(DRAVOLIOStatusBanner), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemAdd, findings)
            ' This is the second entry for the same type. If only the ItemAdd binding exists, the
            ' finding added here ends with "token ItemRemove", which tells it apart from a failure
            ' of the entry above.
            RequireBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemAdd, findings)
            RequireBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            ' DRAVOLIOFormValidationSummary needs bindings for two unrelated tokens,
            ' ValidationReveal and RowSelectionMove. A failure on either one is reported on its
            ' own, with its own finding.
            RequireBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireBinding(consumers, GetType(DRAVOLIOSplitView), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireBinding(consumers, GetType(DRAVOLIOMasterDetailView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIODashboardGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIONavigationRail), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOPagination), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOBreadcrumb), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOListBox), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOListView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOTreeView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOTileBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOSelectorItemControl), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            ' Only IndicatorMove is required here for DRAVOLIOTabControl. The frame-clock and
            ' timeline lists also demand a SelectionMove binding for it. A catalog holding only
            ' this pair still gets two findings for SelectionMove, one from each of those lists.
            RequireBinding(consumers, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIODataGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' The frame-clock and timeline lists ask DRAVOLIOComboBox for PressDown, not
            ' FloatOpen, and the proof list asks this FloatOpen pair for FloatRuntimeInherited
            ' proof. Passing everything takes two ComboBox bindings: a PressDown one with both
            ' flags and TimelineRunner proof, and a FloatOpen one with FloatRuntimeInherited proof
            ' and UsesTimelineRunner off.
            RequireBinding(consumers, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.FloatOpen, findings)
            ' This FloatOpen pair has no frame-clock or timeline entry, so its binding may leave
            ' both flags off. The HoverEnter binding for the same type, required below, needs both
            ' flags.
            RequireBinding(consumers, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            ' Unlike the two FloatOpen pairs above, this one is in the frame-clock and timeline
            ' lists and not in the proof list. Its binding must therefore set UsesTimelineRunner,
            ' which in turn demands TimelineRunner proof.
            RequireBinding(consumers, GetType(DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            ' This pair is required here and on the frame clock only. A binding with
            ' ConsumesFrameClock set and UsesTimelineRunner off passes every check that names it,
            ' whatever its proof kind, provided it is not declared-only and not duplicated.
            RequireBinding(consumers, GetType(DRAVOLIOToastFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            ' MenuButtonMorph is named only for TopBarEngine in the lists that use it. A binding
            ' with that token registered for any other type satisfies none of these entries.
            RequireBinding(consumers, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)
            RequireBinding(consumers, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DropDownMenuFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireBinding(consumers, GetType(DRAVOLIOMenuBarDropDownFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            ' This is the second required token for DRAVOLIODropDownListFloatContent. Its
            ' HoverEnter binding is also in the frame-clock and timeline lists, while its
            ' FloatOpen binding above is not.
            RequireBinding(consumers, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireBinding(consumers, GetType(DRAVOLIODatePickerCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOTimePickerClockView), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            ' This is the third DRAVOLIOColorPicker entry. Worked case: if only SelectionMove and
            ' ValueChange bindings exist, this entry and its two counterparts in the frame-clock
            ' and timeline lists each add a finding for ValueScrub, three in all.
            RequireBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireBinding(consumers, GetType(DRAVOLIODateRangePicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireBinding(consumers, GetType(DRAVOLIOCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOTagInput), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            ' DropFeedback is required here for DRAVOLIOTransferList and DRAVOLIOKanbanBoard only.
            ' Each needs a binding of its own type.
            RequireBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireBinding(consumers, GetType(DRAVOLIOStepper), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOCommandPalette), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOAgendaView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DragFeedback, findings)
            ' DRAVOLIOKanbanBoard has three required tokens. If all three bindings are missing,
            ' this list, the frame-clock list and the timeline list each add three findings, nine
            ' in total.
            RequireBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PanelReveal, findings)
            ' PressRelease is required here for a panel type as well as for the button types
            ' above. The token is not tied to one kind of control, only to the exact type named.
            RequireBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireBinding(consumers, GetType(DRAVOLIOCallout), DRAVOLIOMotionTokenId.PanelReveal, findings)
            ' This is the last required pair. After this block every MissingRequiredConsumerCode
            ' finding has been added, so they sit together in the report, between the structural
            ' findings and the frame-clock findings.
            RequireBinding(consumers, GetType(DRAVOLIOAvatarOverflowFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)

            ' These pairs need ConsumesFrameClock on the binding that carries that token. Some
            ' pairs appear here but not in the list above, such as DRAVOLIOTreeGrid, DRAVOLIOPropertyGrid,
            ' DRAVOLIOPivotTable, SegmentedControlBox and DRAVOLIOTooltip. For those, a missing binding is
            ' reported only as MissingFrameClockConsumer and MissingTimelineRunnerConsumer.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOButton), DRAVOLIOMotionTokenId.PressDown, findings)
            ' A binding that meets the matching required entry but lacks ConsumesFrameClock still
            ' adds a finding here, even though RequireBinding passed for it.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOCheckBox), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIORadioButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOToggleSwitch), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSplitButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireFrameClockBinding(consumers, GetType(GlyphButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSlider), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIORating), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOProgressBar), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOBadge), DRAVOLIOMotionTokenId.BadgePulse, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOValidationMessage), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOStatusBanner), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemAdd, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemAdd, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSplitView), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOMasterDetailView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIODashboardGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIONavigationRail), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOPagination), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOBreadcrumb), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOListBox), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOListView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTreeView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTileBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSelectorItemControl), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIODataGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' DRAVOLIOTreeGrid first appears here. A catalog with no binding for it gets exactly
            ' two findings, this one and its timeline counterpart.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTreeGrid), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOPropertyGrid), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOPivotTable), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' DRAVOLIOComboBox appears here with PressDown, a pair the required-binding list does
            ' not name, since that list asks for FloatOpen. A missing PressDown binding is
            ' therefore reported only here and in the timeline list.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.PressDown, findings)
            RequireFrameClockBinding(consumers, GetType(SegmentedControlBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' This pair is frame-clock only, because the timeline list skips it. A tooltip
            ' HoverEnter binding with UsesTimelineRunner off never triggers the TimelineRunner
            ' proof rule.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTooltip), DRAVOLIOMotionTokenId.HoverEnter, findings)
            ' Together with the tooltip entry above, this is one of the two pairs whose bindings
            ' must tick on the frame clock without needing the timeline flag.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOToastFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            ' The SelectionMove pair for DRAVOLIOTabControl is not in the required-binding list,
            ' which names only IndicatorMove. It needs its own binding with ConsumesFrameClock
            ' set.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' Of the FloatOpen pairs, only this one and the toast pair are checked for the frame
            ' clock. DRAVOLIOComboBox and DRAVOLIODropDownListFloatContent FloatOpen bindings
            ' never are.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireFrameClockBinding(consumers, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)
            RequireFrameClockBinding(consumers, GetType(DropDownMenuFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOMenuBarDropDownFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIODatePickerCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTimePickerClockView), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIODateRangePicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTagInput), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOStepper), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOCommandPalette), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAgendaView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DragFeedback, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOCallout), DRAVOLIOMotionTokenId.PanelReveal, findings)
            ' This is the last frame-clock pair. All MissingFrameClockConsumer findings are now in
            ' the list, ahead of any timeline-runner findings.
            RequireFrameClockBinding(consumers, GetType(DRAVOLIOAvatarOverflowFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)

            ' This list is the frame-clock list without DRAVOLIOTooltip HoverEnter and
            ' DRAVOLIOToastFloatContent FloatOpen. Those two must tick on the frame clock but are not
            ' required to use the timeline runner. Every binding that satisfies this list must
            ' also have ProofKind TimelineRunner, or RequireValidProofConsistency reports
            ' InvalidTimelineProof.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOButton), DRAVOLIOMotionTokenId.PressDown, findings)
            ' Passing here means UsesTimelineRunner is set on this exact binding.
            ' RequireValidProofConsistency has already checked that same flag against the proof
            ' kind, so a wrong proof shows up there, not here.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOCheckBox), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIORadioButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOToggleSwitch), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSplitButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireTimelineRunnerBinding(consumers, GetType(GlyphButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSlider), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIORating), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOProgressBar), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOBadge), DRAVOLIOMotionTokenId.BadgePulse, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOValidationMessage), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOStatusBanner), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemAdd, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemAdd, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionTokenId.ItemRemove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.ValidationReveal, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOExpander), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureOpen, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAccordion), DRAVOLIOMotionTokenId.DisclosureClose, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSplitView), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOMasterDetailView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIODashboardGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIONavigationRail), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOPagination), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOBreadcrumb), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOListBox), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOListView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTreeView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTileBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSelectorItemControl), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIODataGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' DRAVOLIOTreeGrid, DRAVOLIOPropertyGrid, DRAVOLIOPivotTable and SegmentedControlBox
            ' are checked only here and in the frame-clock list. The required-binding list never
            ' names them.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTreeGrid), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOPropertyGrid), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOPivotTable), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' This PressDown binding for DRAVOLIOComboBox is the one that must carry the timeline
            ' flag. The ComboBox FloatOpen binding must stay off the timeline runner to keep its
            ' FloatRuntimeInherited proof consistent.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.PressDown, findings)
            RequireTimelineRunnerBinding(consumers, GetType(SegmentedControlBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            ' This is the only FloatOpen pair in the timeline list. Its binding and the
            ' FloatRuntimeInherited bindings below belong to different types, so the opposite
            ' proof demands never meet on one binding.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireTimelineRunnerBinding(consumers, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DropDownMenuFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOMenuBarDropDownFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIODatePickerCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTimePickerClockView), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOColorPicker), DRAVOLIOMotionTokenId.ValueScrub, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIODateRangePicker), DRAVOLIOMotionTokenId.ValueChange, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOCalendarView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTagInput), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOTransferList), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOStepper), DRAVOLIOMotionTokenId.IndicatorMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOCommandPalette), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAgendaView), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.RowSelectionMove, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DragFeedback, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionTokenId.DropFeedback, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PanelReveal, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOSidePanel), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOCallout), DRAVOLIOMotionTokenId.PanelReveal, findings)
            ' This is the last timeline pair. MissingTimelineRunnerConsumer findings are complete
            ' before the proof-kind checks add theirs.
            RequireTimelineRunnerBinding(consumers, GetType(DRAVOLIOAvatarOverflowFloatContent), DRAVOLIOMotionTokenId.HoverEnter, findings)

            ' These FloatOpen bindings must carry FloatRuntimeInherited proof. Because
            ' UsesTimelineRunner demands TimelineRunner proof, a binding that passes this check
            ' must not set UsesTimelineRunner. DRAVOLIOComboBox and DRAVOLIODropDownListFloatContent meet
            ' their timeline requirements through separate bindings for other tokens. DRAVOLIODrawer
            ' and DRAVOLIOPopover are required only here.
            RequireProofKindBinding(consumers, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited, findings)
            ' The proof list covers only FloatOpen pairs. A binding that passes here can still
            ' fail RequireValidProofConsistency if it is runtime-proven without
            ' ConsumesFrameClock.
            RequireProofKindBinding(consumers, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited, findings)
            ' DRAVOLIODrawer has no entry in any earlier list. A missing FloatOpen binding for it
            ' yields exactly one finding, MissingConsumerProof.
            RequireProofKindBinding(consumers, GetType(DRAVOLIODrawer), DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited, findings)
            ' A DRAVOLIOPopover FloatOpen binding with another proof kind fails here. Adding a
            ' second binding with FloatRuntimeInherited proof would pass, and the duplicate check
            ' accepts the pair because their proof kinds differ.
            RequireProofKindBinding(consumers, GetType(DRAVOLIOPopover), DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited, findings)

            ' The report carries the same consumer list the checks read, together with all
            ' findings.
            Return New DRAVOLIOMotionIntegrationReport(consumers, findings)
        End Function

        ''' <summary>
        ''' Compares every pair once, from the earlier entry forward. Three identical bindings
        ''' produce three findings: for pairs 0-1, 0-2 and 1-2. The duplicate key is type, primary
        ''' token, consumer kind and proof kind. Bindings that differ only in ConsumesFrameClock or
        ''' UsesTimelineRunner still count as duplicates. Bindings that differ in proof kind do not.
        ''' </summary>
        Private Shared Sub RequireNoDuplicateBindings(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' The loops are index-based because the inner loop must start just past the current
            ' entry's position, which For Each would not provide.
            Dim index As Integer = 0
            ' Count is read on each pass. An empty catalog skips the loop entirely and adds
            ' nothing here.
            Do While index < bindings.Count
                Dim binding As DRAVOLIOMotionConsumerBinding = bindings(index)

                ' Each null entry yields exactly one finding here. Null candidates are skipped in
                ' the inner loop so they are not compared.
                If binding Is Nothing Then
                    ' The finding code and message are fixed text, so several null entries give
                    ' several identical findings.
                    findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.NullConsumerBinding", "Motion consumer catalog contains a null binding."))
                Else
                    ' Starting one past the outer entry means no entry is compared with itself and
                    ' each pair is visited once. Four entries give 3 + 2 + 1 = 6 comparisons.
                    Dim compareIndex As Integer = index + 1
                    Do While compareIndex < bindings.Count
                        ' Example: for the list A, Nothing, B, where B has A's type, token,
                        ' consumer kind and proof, the pass for A skips the null and matches B,
                        ' adding one duplicate finding. The next pass adds the null finding, so
                        ' the duplicate is listed first.
                        Dim candidate As DRAVOLIOMotionConsumerBinding = bindings(compareIndex)
                        ' Type instances for one runtime type are shared, so reference comparison
                        ' matches the GetType results used by the required-binding checks.
                        If candidate IsNot Nothing AndAlso Object.ReferenceEquals(binding.ConsumerType, candidate.ConsumerType) AndAlso
                           binding.PrimaryToken = candidate.PrimaryToken AndAlso
                           binding.ConsumerKind = candidate.ConsumerKind AndAlso
                           binding.ProofKind = candidate.ProofKind Then
                            ' The message takes its values from the earlier binding, which equal
                            ' the candidate's on the compared fields. ConsumerKind is compared but
                            ' not printed, so duplicates that differ only in consumer kind group
                            ' produce findings that read alike.
                            findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.DuplicateConsumerBinding", binding.ConsumerType.FullName & " has a duplicate motion binding for token " & binding.PrimaryToken.ToString() & " and proof " & binding.ProofKind.ToString()))
                        End If
                        compareIndex += 1
                    Loop
                End If
                index += 1
            Loop
        End Sub

        ''' <summary>
        ''' The three rules are independent, so one binding can produce several findings. Together
        ''' they require that a timeline-runner binding has TimelineRunner proof, that a
        ''' runtime-proven binding consumes the frame clock, and that a declared-only binding
        ''' carries neither runtime flag.
        ''' </summary>
        Private Shared Sub RequireValidProofConsistency(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' Unlike the duplicate check, this needs no positions. Each binding is judged alone,
            ' so a For Each loop is enough.
            For Each binding As DRAVOLIOMotionConsumerBinding In bindings
                If binding Is Nothing Then Continue For

                ' Only the flag implies the proof. A binding with TimelineRunner proof but without
                ' the flag passes this rule.
                If binding.UsesTimelineRunner AndAlso binding.ProofKind <> DRAVOLIOMotionConsumerProofKind.TimelineRunner Then
                    ' Example: UsesTimelineRunner True with FloatRuntimeInherited proof adds this
                    ' finding. UsesTimelineRunner False with any proof adds nothing here.
                    findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.InvalidTimelineProof", binding.ConsumerType.FullName & " uses a timeline runner flag without TimelineRunner proof."))
                End If

                ' Example: IsRuntimeProven True with ConsumesFrameClock False adds
                ' InvalidRuntimeProof. When IsRuntimeProven is False, this rule is silent whatever
                ' the flag.
                If binding.IsRuntimeProven AndAlso Not binding.ConsumesFrameClock Then
                    findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.InvalidRuntimeProof", binding.ConsumerType.FullName & " is runtime-proven but not marked as a frame-clock consumer."))
                End If

                ' Either runtime flag on a declared-only binding produces a single finding, not
                ' one per flag.
                If binding.IsDeclaredOnly Then
                    ' Example: a declared-only binding with both flags set and proof other than
                    ' TimelineRunner gets InvalidTimelineProof and InvalidDeclaredOnlyProof here,
                    ' then DeclaredOnlyConsumer from the next check, three findings for one entry.
                    If binding.ConsumesFrameClock OrElse binding.UsesTimelineRunner Then
                        findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.InvalidDeclaredOnlyProof", binding.ConsumerType.FullName & " is declared-only but also has runtime consumer flags."))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Any declared-only binding fails the gate, whatever its flags. The catalog must hold none
        ''' for a clean report.
        ''' </summary>
        Private Shared Sub RequireNoDeclaredOnlyBindings(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), findings As List(Of DRAVOLIOMotionIntegrationFinding))
            For Each binding As DRAVOLIOMotionConsumerBinding In bindings
                If binding IsNot Nothing AndAlso binding.IsDeclaredOnly Then
                    ' Each declared-only binding gets its own finding, so two declared-only
                    ' bindings of one type give two findings with the same text.
                    findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.DeclaredOnlyConsumer", binding.ConsumerType.FullName & " is declared-only. Runtime motion consumers must use TimelineRunner/FrameConsumer proof or explicitly inherit FloatRuntime."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Any stops at the first match, so additional bindings for the same pair are accepted
        ''' here. Duplicates are judged only by RequireNoDuplicateBindings. The type must match
        ''' exactly, so a binding registered for a subclass does not satisfy a requirement on its
        ''' base type.
        ''' </summary>
        Private Shared Sub RequireBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' On an empty catalog Enumerable.Any returns False, so every required pair is
            ' reported. The lambda ignores flags and proof kind, so a declared-only binding
            ' satisfies this entry even though other checks reject it.
            Dim found As Boolean = bindings.Any(Function(binding As DRAVOLIOMotionConsumerBinding) binding IsNot Nothing AndAlso Object.ReferenceEquals(binding.ConsumerType, consumerType) AndAlso binding.PrimaryToken = tokenId)
            If Not found Then
                ' FullName gives the namespace-qualified type name and the enum's ToString gives
                ' the member name. A missing pair therefore reads as the full type name followed
                ' by "is not registered with token PressDown".
                findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingRequiredConsumerCode", consumerType.FullName & " is not registered with token " & tokenId.ToString()))
            End If
        End Sub

        ''' <summary>
        ''' The flag must be on a binding for this exact token. ConsumesFrameClock on the same
        ''' type's binding for a different token does not count.
        ''' </summary>
        Private Shared Sub RequireFrameClockBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' Example: a DRAVOLIOColorPicker SelectionMove binding with ConsumesFrameClock and a
            ' ValueChange binding without it pass the SelectionMove entry. The ValueChange entry
            ' then adds a finding here.
            Dim found As Boolean = bindings.Any(Function(binding As DRAVOLIOMotionConsumerBinding) binding IsNot Nothing AndAlso Object.ReferenceEquals(binding.ConsumerType, consumerType) AndAlso binding.PrimaryToken = tokenId AndAlso binding.ConsumesFrameClock)
            If Not found Then
                findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingFrameClockConsumer", consumerType.FullName & " is not registered as a DRAVOLIOMotionFrameClock consumer for token " & tokenId.ToString()))
            End If
        End Sub

        ''' <summary>
        ''' As with the frame-clock check, UsesTimelineRunner must be set on the binding for this
        ''' token, not on another binding of the same type.
        ''' </summary>
        Private Shared Sub RequireTimelineRunnerBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' Example: a DRAVOLIOCheckBox PressRelease binding with ConsumesFrameClock True and
            ' UsesTimelineRunner False passes the frame-clock entry but adds
            ' MissingTimelineRunnerConsumer here.
            Dim found As Boolean = bindings.Any(Function(binding As DRAVOLIOMotionConsumerBinding) binding IsNot Nothing AndAlso Object.ReferenceEquals(binding.ConsumerType, consumerType) AndAlso binding.PrimaryToken = tokenId AndAlso binding.UsesTimelineRunner)
            If Not found Then
                findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingTimelineRunnerConsumer", consumerType.FullName & " is not registered as a DRAVOLIOMotionTimelineRunner consumer for token " & tokenId.ToString()))
            End If
        End Sub

        ''' <summary>
        ''' Only the proof kind is compared, so the binding's runtime flags do not affect this
        ''' check.
        ''' </summary>
        Private Shared Sub RequireProofKindBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, proofKind As DRAVOLIOMotionConsumerProofKind, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            ' Example: a DRAVOLIOComboBox FloatOpen binding with TimelineRunner proof fails here.
            ' Its message names FloatRuntimeInherited and FloatOpen, the required proof and the
            ' token.
            Dim found As Boolean = bindings.Any(Function(binding As DRAVOLIOMotionConsumerBinding) binding IsNot Nothing AndAlso Object.ReferenceEquals(binding.ConsumerType, consumerType) AndAlso binding.PrimaryToken = tokenId AndAlso binding.ProofKind = proofKind)
            If Not found Then
                ' The proof kind in the text is the required one passed in, not the kind the
                ' catalog actually holds for that binding.
                findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingConsumerProof", consumerType.FullName & " is not registered with " & proofKind.ToString() & " proof for token " & tokenId.ToString()))
            End If
        End Sub

    End Class

End Namespace
