' Declares layout result structures built from SkiaSharp rectangles and the interfaces a top bar
' uses to reach its host for dragging, repainting and motion timing. It also holds the mode and
' readiness enums for individual components. The structures carry only fields, so they are value
' types that are copied on assignment and start with every rectangle at zero and every flag False.
' Most readiness enums put Ready at 0, but a few do not, so what a default readiness value means
' must be read per enum. Some filter and file-explorer enums share names under different numbers,
' so conversions go by name.
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Holds one rectangle per file picker region. Because this is a Structure, a copy taken from
    ''' it does not follow later changes to the source, and a field never filled in is an all-zero
    ''' SKRect.
    ''' </summary>
    Friend Structure FilePickerLayoutInfo
        Friend ContentRect As SKRect
        Friend TitleBarRect As SKRect
        Friend NavigationBarRect As SKRect
        Friend BrowserRect As SKRect
        Friend FileNameLabelRect As SKRect
        Friend FileNameBoxRect As SKRect
        Friend FooterVisualRect As SKRect
        Friend ButtonsBarRect As SKRect
        Friend FooterLabelRect As SKRect
    End Structure

    ''' <summary>
    ''' BeginDrag and DragTo take a point while EndDrag takes none, so any position EndDrag needs
    ''' has to come from the earlier calls.
    ''' </summary>
    Friend Interface ITopBarHostActions
        Sub BeginDrag(ByVal screenPt As SKPoint)
        Sub DragTo(ByVal screenPt As SKPoint)
        Sub EndDrag()
    End Interface

    Friend Interface ITopBarInvalidator
        Sub Invalidate()
    End Interface

    Friend Interface ITopBarMotionFrameClockProvider
        Function TryGetMotionFrameClock() As Privarex.UI.Motion.DRAVOLIOMotionFrameClock
    End Interface

    ''' <summary>
    ''' Day is 0, so it is the default view mode.
    ''' </summary>
    Public Enum DRAVOLIOAgendaViewMode
        Day = 0
        Week = 1
        Month = 2
    End Enum

    Friend Enum DRAVOLIOAgendaViewReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByRecurrenceEngineLeak = 2
        BlockedByReminderTransportLeak = 3
        BlockedByExternalCalendarProviderLeak = 4
        BlockedByBookingStorageLeak = 5
        BlockedBySchedulerEngineLeak = 6
    End Enum

    Friend Enum DRAVOLIOAppLayoutReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByRouterLeak = 2
        BlockedByPageHostOwnershipLeak = 3
        BlockedByChildHostingLeak = 4
        BlockedByPersistenceLeak = 5
        BlockedByNativeShellLeak = 6
        BlockedByMouseFocusRingLeak = 7
    End Enum

    Friend Enum DRAVOLIOAppliedFiltersBarReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByQueryExecutionLeak = 2
        BlockedByProviderSyncLeak = 3
        BlockedBySavedViewStorageLeak = 4
        BlockedByDataGridOwnershipLeak = 5
        BlockedByMouseFocusRingLeak = 6
    End Enum

    Friend Enum DRAVOLIOAvatarGroupReadinessStatus
        Ready = 0
        MissingLayoutPolicy = 1
        MissingOverflowCounterPolicy = 2
        MissingRtlOrderingPolicy = 3
        MissingKeyboardSelectionPolicy = 4
        MissingDisplayFirstSelectionPolicy = 5
        MissingHoverTopLayerSuppressedPolicy = 6
        MissingCircularVisualHitTestingPolicy = 7
        MissingActionableOverflowPopoverPolicy = 8
        BlockedByProfileEditorRoute = 9
        BlockedByParallelPeopleDirectoryRoute = 10
    End Enum

    Friend Enum DRAVOLIOAvatarReadinessStatus
        Ready = 0
        MissingArchitectureRegistration = 1
        MissingPublicGateway = 2
        MissingIdentityPolicy = 3
        MissingDeterministicFallbackColor = 4
        MissingUnicodeInitialsPolicy = 5
        BlockedByParallelIdentitySystem = 6
    End Enum

    Friend Enum DRAVOLIOBackgroundPalette
        [Default] = 0
        Secondary = 1
    End Enum

    Friend Enum DRAVOLIOBreadcrumbReadinessStatus
        Ready = 0
        MissingPathPolicy = 1
        MissingOverflowPolicy = 2
        MissingRtlPolicy = 3
        BlockedByRouterOrHistoryPath = 4
        BlockedByMenuOrPopupPath = 5
    End Enum

    ''' <summary>
    ''' Passed around as a value. ShouldInvalidate and IsClick default to False, so a result built
    ''' without setting them reads as no repaint and no click.
    ''' </summary>
    Friend Structure DRAVOLIOButtonInteractionResult
        Friend State As DRAVOLIOButtonState
        Friend ShouldInvalidate As Boolean
        Friend IsClick As Boolean
    End Structure

    Public Enum DRAVOLIOButtonPersonality
        DRAVOLIO = 0
        Tal = 1
    End Enum

    Friend Enum DRAVOLIOCalendarViewReadinessStatus
        Ready = 0
        ReadyWithAgendaBoundary = 1
        BlockedBySchedulerEngine = 2
        BlockedByExternalProvider = 3
        IncompleteEvidence = 4
    End Enum

    ''' <summary>
    ''' Here Ready is 4 and MissingControl is 0, so a default value reads as MissingControl, unlike
    ''' the neighbouring readiness enums that start at Ready.
    ''' </summary>
    Friend Enum DRAVOLIOChartControlReadinessStatus
        MissingControl = 0
        MissingFoundation = 1
        MissingRenderer = 2
        MissingArchitectureRegistration = 3
        Ready = 4
    End Enum

    Friend Enum DRAVOLIOChartLegendReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByChartRendererLeak = 2
        BlockedByAnalyticsLeak = 3
        BlockedByProviderLeak = 4
        BlockedByStorageLeak = 5
        BlockedByMouseFocusRingLeak = 6
    End Enum

    ''' <summary>
    ''' IsValid is False in a default instance, so an unfilled value is marked invalid even though
    ''' its rectangles and GapPx are all zero.
    ''' </summary>
    Friend Structure DRAVOLIOColorPickerPremiumPreviewRects
        Friend PrimaryRect As SKRect
        Friend SecondaryRect As SKRect
        Friend GapPx As Single
        Friend IsValid As Boolean
    End Structure

    Friend Enum DRAVOLIOColorPickerPremiumReadinessStatus
        Ready = 0
        MissingCircularWheelComposition = 1
        MissingRoleArcIdentity = 2
        MissingApplyPreviewConnector = 3
        MissingPointerHoverPressedEvidence = 4
        BlockedByParallelColorRoute = 5
    End Enum

    Public Enum DRAVOLIOColorPickerSlot
        Primary = 0
        Secondary = 1
    End Enum

    Friend Enum DRAVOLIOComboBoxReadinessStatus
        Ready = 0
        MissingOfficialFloatDropdownRoute = 1
        MissingKeyboardSearchOrLifecyclePolicy = 2
        ParallelDropdownOrNativeWrapperPathDetected = 3
    End Enum

    ''' <summary>
    ''' Unknown is 0 and Ready is 1, so an unset status is told apart from a ready one.
    ''' </summary>
    Friend Enum DRAVOLIOCommandBarPremiumReadinessStatus
        Unknown = 0
        Ready = 1
        MissingToolbarOwner = 2
        MissingApplicationGateway = 3
        MissingPremiumProfile = 4
        ParallelCommandBarWrapperDetected = 5
    End Enum

    Friend Enum DRAVOLIOContentCarouselReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByGalleryOrImageViewerLeak = 2
        BlockedByImageLoadingLeak = 3
        BlockedBySlideDeckEngineLeak = 4
        BlockedByOnboardingFlowLeak = 5
        BlockedByContentProviderLeak = 6
        BlockedByAutoRotationClockLeak = 7
        BlockedByTransitionSchedulerLeak = 8
    End Enum

    ''' <summary>
    ''' Unknown is 0, so a default command reads as Unknown rather than as any resize step.
    ''' </summary>
    Friend Enum DRAVOLIODashboardGridKeyboardResizeCommand
        Unknown = 0
        IncreaseSpanColumns = 1
        DecreaseSpanColumns = 2
        IncreaseSpanRows = 3
        DecreaseSpanRows = 4
        ResetToSingleSpan = 5
    End Enum

    Friend Enum DRAVOLIODashboardGridProviderAdapterPolicyMode
        Unknown = 0
        InternalProjectionOnly = 1
        PublicAdapterDeferred = 2
    End Enum

    Friend Enum DRAVOLIODashboardGridReadinessStatus
        Ready = 0
        IncompleteEvidence = 1
        BlockedByDataRefreshLeak = 2
        BlockedByChartEngineLeak = 3
        BlockedByStorageLeak = 4
        BlockedByProviderLeak = 5
        BlockedByResponsiveShellLeak = 6
        BlockedByMouseFocusRingLeak = 7
    End Enum

    ''' <summary>
    ''' Ready is 0, so a widget with no refresh state set reads as ready, not loading or faulted.
    ''' </summary>
    Friend Enum DRAVOLIODashboardWidgetRefreshState
        Ready = 0
        Loading = 1
        Faulted = 2
    End Enum

    ''' <summary>
    ''' Custom is 99, leaving 7 through 98 unnamed, so an integer in that range converted to this
    ''' type is not a defined kind.
    ''' </summary>
    Public Enum DRAVOLIODataFormFieldKind
        Text = 0
        Number = 1
        Selection = 2
        Toggle = 3
        [Date] = 4
        DateRange = 5
        Tags = 6
        Custom = 99
    End Enum

    ''' <summary>
    ''' This is not a flags enum, so a field holds one state at a time; Required and Error, for
    ''' example, cannot both be set in one value.
    ''' </summary>
    Public Enum DRAVOLIODataFormFieldState
        Normal = 0
        Required = 1
        Success = 2
        Warning = 3
        [Error] = 4
        Disabled = 5
        [ReadOnly] = 6
    End Enum

    Friend Enum DRAVOLIODataFormReadinessStatus
        Ready = 0
        MissingVisualFormSurface = 1
        MissingBuilderRoute = 2
        ParallelBindingOrValidationPathDetected = 3
        MissingKeyboardFieldFocus = 4
        MissingSummaryEvidence = 5
    End Enum

    Friend Enum DRAVOLIODataGridAccessibilityRole
        Grid = 0
        Row = 1
        ColumnHeader = 2
        Cell = 3
    End Enum

    ''' <summary>
    ''' Uses the same numbers for the same names as DRAVOLIODataGridSortDirection. Keep the two aligned
    ''' if values are converted between them.
    ''' </summary>
    Friend Enum DRAVOLIODataGridAccessibilitySortState
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

    ''' <summary>
    ''' Tab is 0 here and Formatted is 0 in the value-mode enum below, so unset clipboard options
    ''' read as tab delimiter and formatted values.
    ''' </summary>
    Friend Enum DRAVOLIODataGridClipboardDelimiter
        Tab = 0
        Comma = 1
    End Enum

    Friend Enum DRAVOLIODataGridClipboardValueMode
        Formatted = 0
        Raw = 1
    End Enum

    Friend Enum DRAVOLIODataGridCommercialRuntimeClosureStatus
        Closed = 0
        BlockedByRuntimeReadiness = 1
        BlockedByVerificationCoverage = 2
        BlockedByVirtualizationOwnership = 3
        IncompleteGovernance = 4
    End Enum

    Friend Enum DRAVOLIODataGridFindingSeverity
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

    ''' <summary>
    ''' None is 0, so a grid with no selection mode set reads as selecting neither rows nor cells.
    ''' </summary>
    Public Enum DRAVOLIODataGridSelectionMode
        None = 0
        Row = 1
        Cell = 2
    End Enum

    Public Enum DRAVOLIODataGridSortDirection
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

    ''' <summary>
    ''' Automatic is 0, so it is the default footer mode.
    ''' </summary>
    Public Enum DRAVOLIODataGridSummaryFooterMode
        Automatic = 0
        Always = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' Shares names with DRAVOLIOFilterOperator but not numbers (Contains is 0 here and 2 there; Equals
    ''' is 1 here and 0 there), so convert by name. This enum has no StartsWith, EndsWith, IsEmpty
    ''' or IsNotEmpty.
    ''' </summary>
    Friend Enum DRAVOLIODataViewFilterOperator
        Contains = 0
        Equals = 1
        NotEquals = 2
        GreaterThan = 3
        GreaterThanOrEqual = 4
        LessThan = 5
        LessThanOrEqual = 6
    End Enum

    Friend Enum DRAVOLIODatePickerReadinessStatus
        Ready = 0
        MissingOfficialPopupRoute = 1
        MissingCultureOrKeyboardPolicy = 2
        MissingMonthYearSelectorPolicy = 3
        ParallelCalendarOrNativeWrapperPathDetected = 4
    End Enum

    Friend Enum DRAVOLIODateRangePickerReadinessStatus
        Ready = 0
        MissingEndpointDatePickerRoute = 1
        MissingRangeValidationOrKeyboardPolicy = 2
        ParallelCalendarOrNativeWrapperPathDetected = 3
    End Enum

    Friend Enum DRAVOLIOFileDropZoneReadinessStatus
        Ready = 0
        ReadyWithHostDragDropBoundary = 1
        BlockedByParallelUploader = 2
        BlockedByFilePickerWrapper = 3
        IncompleteEvidence = 4
    End Enum

    ''' <summary>
    ''' Numbers differ from DRAVOLIOFileExplorerLocationKind (Folder is 0 here and 4 there; FileItem is 1
    ''' here and 5 there), so do not cast between them.
    ''' </summary>
    Public Enum DRAVOLIOFileExplorerItemKind
        Folder = 0
        FileItem = 1
    End Enum

    ''' <summary>
    ''' Holds pixel rectangles for each file explorer region plus the splitter's center X as a
    ''' Single. As a Structure it is copied on assignment, so changes made to a copy do not reach
    ''' the original.
    ''' </summary>
    Friend Structure DRAVOLIOFileExplorerLayout
        Friend OuterRectPx As SKRect
        Friend HeaderRectPx As SKRect
        Friend ContentRectPx As SKRect
        Friend ToolbarRectPx As SKRect
        Friend PaneHostRectPx As SKRect
        Friend UsableRectPx As SKRect
        Friend TreeRectPx As SKRect
        Friend ListRectPx As SKRect
        Friend SplitterRectPx As SKRect
        Friend SplitterCenterXPx As Single
    End Structure

    ''' <summary>
    ''' Unknown is 0 here, unlike DRAVOLIOFileExplorerItemKind where 0 is Folder, so a default
    ''' location kind is unknown while a default item kind is a folder.
    ''' </summary>
    Public Enum DRAVOLIOFileExplorerLocationKind
        Unknown = 0
        VirtualRoot = 1
        DriveRoot = 2
        SpecialFolder = 3
        Folder = 4
        FileItem = 5
    End Enum

    Friend Enum DRAVOLIOFilterBuilderReadinessStatus
        Ready = 0
        BlockedByQueryExecutionLeak = 1
        BlockedBySqlOrLinqTranslatorLeak = 2
        BlockedByDataBindingEngineLeak = 3
        BlockedByProviderSyncLeak = 4
        BlockedByDataGridWrapperLeak = 5
        IncompleteEvidence = 6
    End Enum

    ''' <summary>
    ''' Besides the number differences noted on DRAVOLIODataViewFilterOperator, two names also
    ''' differ: GreaterOrEqual and LessOrEqual here versus GreaterThanOrEqual and LessThanOrEqual
    ''' there, so an exact name match fails for them. StartsWith, EndsWith, IsEmpty and IsNotEmpty
    ''' have no counterpart there at all.
    ''' </summary>
    Public Enum DRAVOLIOFilterOperator
        Equals = 0
        NotEquals = 1
        Contains = 2
        StartsWith = 3
        EndsWith = 4
        GreaterThan = 5
        GreaterOrEqual = 6
        LessThan = 7
        LessOrEqual = 8
        IsEmpty = 9
        IsNotEmpty = 10
    End Enum

    Friend Enum DRAVOLIOFormBuilderReadinessStatus
        Ready = 0
        MissingFieldPolicy = 1
        MissingRequiredSemantics = 2
        MissingValidationSignalSemantics = 3
        ParallelBuilderOrBindingPathDetected = 4
    End Enum

    ''' <summary>
    ''' Unknown is 0, so a slot with no kind set reads as Unknown. The other members each pair a
    ''' host (dashboard, master-detail, app layout, split view) with one of its regions.
    ''' </summary>
    Friend Enum DRAVOLIOHostedContentSlotKind
        Unknown = 0
        DashboardWidget = 1
        MasterDetailDetail = 2
        AppLayoutHeader = 3
        AppLayoutNavigation = 4
        AppLayoutContent = 5
        AppLayoutDetails = 6
        AppLayoutStatus = 7
        SplitViewLeftPane = 8
        SplitViewContentPane = 9
        SplitViewRightPane = 10
    End Enum

    ''' <summary>
    ''' Png is 0, so an unset export format reads as Png.
    ''' </summary>
    Public Enum DRAVOLIOImageExportFormat
        Png = 0
        Jpeg = 1
        Webp = 2
    End Enum

    ''' <summary>
    ''' AutoHide is 0 and so is the default chrome mode.
    ''' </summary>
    Public Enum DRAVOLIOImageViewerChromeMode
        AutoHide = 0
        Pinned = 1
        Hidden = 2
    End Enum

    ''' <summary>
    ''' Cover is 0, so an unset fit mode reads as Cover rather than Contain.
    ''' </summary>
    Friend Enum DRAVOLIOImageViewerImageFitMode
        Cover = 0
        Contain = 1
    End Enum

    Friend Enum DRAVOLIOImageViewerReadinessStatus
        Ready = 0
        MissingArchitectureRegistration = 1
        MissingTransformSurface = 2
        MissingExportBoundary = 3
        HasParallelImageServicePath = 4
        HasBroadMouseFocusRing = 5
        HasSelfOwnedSurfaceMaterial = 6
        MissingMediaLayoutArchitecture = 7
        MissingImageViewerSurfaceContract = 8
    End Enum
End Namespace
