Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Privarex.UI.Controls
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.FloatRuntime

Namespace Motion

    ''' <summary>
    ''' Static catalog of motion consumers. Each row ties a control type to a consumer kind, a
    ''' motion token, a description, two flags and a proof kind. The class holds no state, so all
    ''' access goes through the shared function.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionConsumerCatalog

        ''' <summary>
        ''' Private so the catalog cannot be instantiated; callers use GetCurrentConsumers.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a new list of 73 bindings on every call, so a caller that changes the returned
        ''' list through a cast does not affect later calls. Each call also allocates every binding
        ''' again.
        ''' </summary>
        Friend Shared Function GetCurrentConsumers() As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding)
            ' A type may appear on several rows, for example DRAVOLIOColorPicker and DRAVOLIOKanbanBoard
            ' three times each. The type alone is therefore not a key, but no type and token pair
            ' repeats in this list. Any lookup should use both, and new rows should keep that pair
            ' distinct.
            Return New List(Of DRAVOLIOMotionConsumerBinding) From {
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOButton), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressDown, "Button press feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOCheckBox), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressRelease, "CheckBox press release pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIORadioButton), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressRelease, "RadioButton press release pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOToggleSwitch), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "Toggle thumb selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSplitButton), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressRelease, "SplitButton main/menu press release pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(GlyphButton), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressRelease, "GlyphButton press release pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSlider), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueScrub, "Slider value scrub timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIORating), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueChange, "Rating value change timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOProgressBar), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueChange, "ProgressBar value change timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOBadge), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.BadgePulse, "Badge value/tone pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOValidationMessage), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValidationReveal, "ValidationMessage reveal timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOStatusBanner), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.PanelReveal, "StatusBanner reveal timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ItemAdd, "AppliedFiltersBar chip add timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAppliedFiltersBar), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ItemRemove, "AppliedFiltersBar chip remove timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ItemAdd, "NotificationPanel item add timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIONotificationPanel), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ItemRemove, "NotificationPanel item remove timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValidationReveal, "FormValidationSummary validation reveal timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOFormValidationSummary), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "FormValidationSummary selected message movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOExpander), DRAVOLIOMotionConsumerKind.DisclosureMotion, DRAVOLIOMotionTokenId.DisclosureOpen, "Expander disclosure open timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOExpander), DRAVOLIOMotionConsumerKind.DisclosureMotion, DRAVOLIOMotionTokenId.DisclosureClose, "Expander disclosure close timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAccordion), DRAVOLIOMotionConsumerKind.DisclosureMotion, DRAVOLIOMotionTokenId.DisclosureOpen, "Accordion section disclosure open timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAccordion), DRAVOLIOMotionConsumerKind.DisclosureMotion, DRAVOLIOMotionTokenId.DisclosureClose, "Accordion section disclosure close timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSplitView), DRAVOLIOMotionConsumerKind.LayoutTransition, DRAVOLIOMotionTokenId.PanelReveal, "SplitView pane reveal and keyboard resize polish timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOMasterDetailView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "MasterDetailView master selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODashboardGrid), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "DashboardGrid widget selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIONavigationRail), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.IndicatorMove, "NavigationRail selected indicator timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOPagination), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.IndicatorMove, "Pagination current page indicator timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOBreadcrumb), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.IndicatorMove, "Breadcrumb selected path chip timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOListBox), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "ListBox row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOListView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "ListView row/tile selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTreeView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "TreeView row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTileBox), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "TileBox tile selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSelectorItemControl), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "SelectorItem row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODataGrid), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "DataGrid cell and row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTreeGrid), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "TreeGrid row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOPropertyGrid), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "PropertyGrid property row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOPivotTable), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "PivotTable cell selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DropDownMenuFloatContent), DRAVOLIOMotionConsumerKind.HoverFeedback, DRAVOLIOMotionTokenId.HoverEnter, "DropDownMenu content hover/open pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOMenuBarDropDownFloatContent), DRAVOLIOMotionConsumerKind.HoverFeedback, DRAVOLIOMotionTokenId.HoverEnter, "MenuBar dropdown content hover/open pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionConsumerKind.HoverFeedback, DRAVOLIOMotionTokenId.HoverEnter, "ComboBox dropdown list item hover pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODatePickerCalendarView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "DatePicker calendar selected day movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTimePickerClockView), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueChange, "TimePicker clock value change pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOColorPicker), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "ColorPicker active slot selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOColorPicker), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueChange, "ColorPicker color/apply value feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOColorPicker), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueScrub, "ColorPicker live hue/SV scrub feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODateRangePicker), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.ValueChange, "DateRangePicker range endpoint feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOCalendarView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "CalendarView selected day movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTagInput), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "TagInput selected chip movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTransferList), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "TransferList row selection movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTransferList), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.DropFeedback, "TransferList transfer/drop feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOStepper), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.IndicatorMove, "Stepper current step indicator movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOCommandPalette), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "CommandPalette selected command row movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAgendaView), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "AgendaView selected event movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.RowSelectionMove, "KanbanBoard selected card movement timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.DragFeedback, "KanbanBoard drag target feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOKanbanBoard), DRAVOLIOMotionConsumerKind.ValueFeedback, DRAVOLIOMotionTokenId.DropFeedback, "KanbanBoard dropped card feedback timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSidePanel), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.PanelReveal, "SidePanel drawer content reveal polish timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOSidePanel), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressRelease, "SidePanel close action pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOCallout), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.PanelReveal, "Callout popover content reveal polish timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOAvatarOverflowFloatContent), DRAVOLIOMotionConsumerKind.HoverFeedback, DRAVOLIOMotionTokenId.HoverEnter, "Avatar overflow popup row hover/keyboard pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOComboBox), DRAVOLIOMotionConsumerKind.PressFeedback, DRAVOLIOMotionTokenId.PressDown, "ComboBox press pulse timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(SegmentedControlBox), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "Segmented control indicator timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTooltip), DRAVOLIOMotionConsumerKind.HoverFeedback, DRAVOLIOMotionTokenId.HoverEnter, "Tooltip reveal/hide frame-clock state-machine consumer", True, False, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOToastFloatContent), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "Toast stack open/close/lifetime frame-clock state-machine consumer", True, False, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTabControl), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "Tab strip scroll timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOTabControl), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.IndicatorMove, "Tab selected indicator timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.SelectionMove, "ContentCarousel selection transition timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(TopBarEngine), DRAVOLIOMotionConsumerKind.SelectionMovement, DRAVOLIOMotionTokenId.MenuButtonMorph, "TopBar menu button Lottie morph timeline-runner consumer", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOComboBox), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "Combo dropdown transition inherited from FloatRuntime", False, False, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "DropDownList transition inherited from FloatRuntime", False, False, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIODrawer), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "Drawer open/close transition inherited from FloatRuntime; side-panel content polish uses MotionSystem", False, False, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOPopover), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "Popover open/close transition inherited from FloatRuntime; callout content polish uses MotionSystem", False, False, DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited),
                New DRAVOLIOMotionConsumerBinding(GetType(DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionConsumerKind.FloatTransition, DRAVOLIOMotionTokenId.FloatOpen, "FloatRuntime open and close transition timeline-runner ownership", True, True, DRAVOLIOMotionConsumerProofKind.DeclaredContract)
            }
        End Function

    End Class

    ''' <summary>
    ''' Holds a set of bindings and findings and derives counts from them. Readiness depends on the
    ''' findings alone, never on the bindings.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationReport

        ''' <summary>
        ''' Never Nothing after construction, because the constructor substitutes an empty list.
        ''' </summary>
        Private _Bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding)
        ''' <summary>
        ''' Never Nothing after construction, because the constructor substitutes an empty list.
        ''' </summary>
        Private _Findings As IReadOnlyList(Of DRAVOLIOMotionIntegrationFinding)

        ''' <summary>
        ''' Either argument may be Nothing. The lists are stored as passed, not copied, so changes
        ''' the caller later makes to a mutable list behind them show up in the counts and in
        ''' IsReady.
        ''' </summary>
        Friend Sub New(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding),
                       findings As IReadOnlyList(Of DRAVOLIOMotionIntegrationFinding))
            ' A Nothing bindings argument gives a report with ConsumerCount 0 and all filtered
            ' counts 0.
            _Bindings = If(bindings, New List(Of DRAVOLIOMotionConsumerBinding)())
            ' A Nothing findings argument gives an empty list, so such a report is ready.
            _Findings = If(findings, New List(Of DRAVOLIOMotionIntegrationFinding)())
        End Sub

        ''' <summary>
        ''' Hands back the list the constructor stored: either the caller's own instance or the
        ''' empty list put in for Nothing. Every count and IsReady reads through this property
        ''' rather than the field. Because the same reference goes out that came in, two reports
        ''' built from one GetCurrentConsumers result share a single list. Two separate
        ''' GetCurrentConsumers calls give each report its own fresh list of 73 rows.
        ''' </summary>
        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding)
            Get
                ' Returns the field without copying, so repeated reads give the same instance and
                ' the result is never Nothing.
                Return _Bindings
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as Bindings. This list is the only input IsReady looks at, so a
        ''' caller who wants to know why a report is not ready reads the Code and Message of each
        ''' entry here. Entries are not checked for Nothing, and nothing removes duplicates.
        ''' </summary>
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOMotionIntegrationFinding)
            Get
                ' Returns the stored list as is: the caller's instance, or an empty list when the
                ' constructor got Nothing.
                Return _Findings
            End Get
        End Property

        ''' <summary>
        ''' Reads Count on the list, so the cost does not depend on length. It counts rows, not
        ''' distinct control types. The catalog's 73 rows give 73 even though DRAVOLIOColorPicker
        ''' and DRAVOLIOKanbanBoard take three rows each, and several other types take two, such as
        ''' DRAVOLIOComboBox, DRAVOLIOTabControl and DRAVOLIOSidePanel.
        ''' </summary>
        Friend ReadOnly Property ConsumerCount As Integer
            Get
                ' Counts every entry, including Nothing entries, while the counts below skip them.
                ' With the 73 catalog bindings plus one Nothing entry, ConsumerCount is 74, and
                ' the filtered counts see at most 73.
                Return Bindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Each filtered count scans the whole Bindings list again on every read and skips Nothing
        ''' entries. Nothing here makes the counts exclusive of one another or makes them add up to
        ''' ConsumerCount.
        ''' </summary>
        Friend ReadOnly Property DeclaredOnlyConsumerCount As Integer
            Get
                ' The predicate checks for Nothing before reading the member, because AndAlso
                ' short-circuits.
                Return Enumerable.Count(Bindings, Function(binding) binding IsNot Nothing AndAlso binding.IsDeclaredOnly)
            End Get
        End Property

        ''' <summary>
        ''' Uses the Enumerable.Count overload that takes a predicate. It walks every element and
        ''' builds no cache, so each read costs time in proportion to the list length. A caller that
        ''' reads it in a loop can keep the value in a local. For a list of five Nothing entries,
        ''' this gives 0 while ConsumerCount gives 5.
        ''' </summary>
        Friend ReadOnly Property RuntimeProvenConsumerCount As Integer
            Get
                ' Skips Nothing entries, like the other filtered counts.
                Return Enumerable.Count(Bindings, Function(binding) binding IsNot Nothing AndAlso binding.IsRuntimeProven)
            End Get
        End Property

        ''' <summary>
        ''' Only the UsesTimelineRunner value of each non-Nothing binding decides inclusion. Worked
        ''' example: for the list [a binding reporting True, Nothing, a binding reporting False],
        ''' this count is 1, ConsumerCount is 3, and the other filtered counts depend only on their
        ''' own flags.
        ''' </summary>
        Friend ReadOnly Property TimelineRunnerConsumerCount As Integer
            Get
                ' Skips Nothing entries, like the other filtered counts.
                Return Enumerable.Count(Bindings, Function(binding) binding IsNot Nothing AndAlso binding.UsesTimelineRunner)
            End Get
        End Property

        ''' <summary>
        ''' Counts rows, so a control type whose two rows both report ConsumesFrameClock adds 2, not
        ''' 1. The result tells how many bindings use the frame clock, not how many controls do, and
        ''' it can overlap with TimelineRunnerConsumerCount because both flags are read on their
        ''' own.
        ''' </summary>
        Friend ReadOnly Property FrameConsumerCount As Integer
            Get
                ' Skips Nothing entries, like the other filtered counts.
                Return Enumerable.Count(Bindings, Function(binding) binding IsNot Nothing AndAlso binding.ConsumesFrameClock)
            End Get
        End Property

        ''' <summary>
        ''' Inclusion depends only on the IsFloatRuntimeInherited value each binding reports; the
        ''' proof kind given to the constructor is not read here. In the catalog, four rows pass
        ''' FloatRuntimeInherited: DRAVOLIOComboBox, DRAVOLIODropDownListFloatContent,
        ''' DRAVOLIODrawer and DRAVOLIOPopover. DRAVOLIOComboBox and
        ''' DRAVOLIODropDownListFloatContent each also have a second, DeclaredContract row with a
        ''' different token.
        ''' </summary>
        Friend ReadOnly Property FloatRuntimeInheritedConsumerCount As Integer
            Get
                ' Skips Nothing entries, like the other filtered counts.
                Return Enumerable.Count(Bindings, Function(binding) binding IsNot Nothing AndAlso binding.IsFloatRuntimeInherited)
            End Get
        End Property

        ''' <summary>
        ''' True exactly when Findings is empty. A report with no bindings and no findings is ready,
        ''' and high declared-only counts do not make it not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Any without a predicate stops at the first element and never looks at its
                ' contents. So a Findings list holding a single Nothing entry makes the report not
                ' ready, and two findings with the same code count no differently from one.
                ' Findings carry no severity, so any entry blocks readiness.
                Return Not Findings.Any()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One integration finding, made of a code and a message. Both are never Nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationFinding

        ''' <summary>
        ''' Set only by the constructor. No member of this class assigns it afterward, so a
        ''' finding's code stays the same for the object's lifetime.
        ''' </summary>
        Private _Code As String
        ''' <summary>
        ''' Has the same lifetime as _Code. It holds the caller's text, or String.Empty when the
        ''' constructor received Nothing.
        ''' </summary>
        Private _Message As String

        ''' <summary>
        ''' Nothing for either argument becomes String.Empty, so readers of Code and Message need no
        ''' null checks.
        ''' </summary>
        Friend Sub New(code As String, message As String)
            ' The two-argument If evaluates code once and substitutes String.Empty only when it is
            ' Nothing. An empty or whitespace string passes through unchanged, so after
            ' construction a Nothing code and an empty code look the same.
            _Code = If(code, String.Empty)
            ' Applies the same coalescing to message, so a message of Nothing and a message of an
            ' empty string end up identical.
            _Message = If(message, String.Empty)
        End Sub

        ''' <summary>
        ''' Nothing checks codes for uniqueness or format. Two findings with the same code can sit
        ''' in one report's Findings list, and each is counted.
        ''' </summary>
        Friend ReadOnly Property Code As String
            Get
                ' Returns the stored value, which is never Nothing.
                Return _Code
            End Get
        End Property

        ''' <summary>
        ''' Holds String.Empty when the constructor was given Nothing.
        ''' </summary>
        Friend ReadOnly Property Message As String
            Get
                ' Returned as stored, with no trimming or formatting applied.
                Return _Message
            End Get
        End Property

    End Class

End Namespace
