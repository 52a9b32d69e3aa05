Imports Privarex.UI.Controls
Namespace Layout

#Region "LAYOUT"

    ''' <summary>
    '''<para>Defines the orientation in which child nodes are arranged.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutOrientation
        '#<explain-tag>
        ''' <summary>
        '''<para>Items are stacked from top to bottom.</para>
        ''' </summary>
        '#</explain-tag>
        Vertical

        '#<explain-tag>
        ''' <summary>
        '''<para>Items are arranged from left to right.</para>
        ''' </summary>
        '#</explain-tag>
        Horizontal
    End Enum

    ''' <summary>
    '''<para>Defines alignment along the stacking axis, such as after all children have been measured.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutMainAlignment
        '#<explain-tag>
        ''' <summary>
        '''<para>Aligns items to the start of the arrangement axis (Left or Top).</para>
        ''' </summary>
        '#</explain-tag>
        Start

        '#<explain-tag>
        ''' <summary>
        '''<para>Centers the entire group of arranged items along the main axis.</para>
        ''' </summary>
        '#</explain-tag>
        Center

        '#<explain-tag>
        ''' <summary>
        '''<para>Aligns items to the end of the axis (Right or Bottom).</para>
        ''' </summary>
        '#</explain-tag>
        [End]
    End Enum

    ''' <summary>
    '''<para>Defines alignment along the orthogonal (cross) axis before final arrangement.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutCrossAlignment
        '#<explain-tag>
        ''' <summary>
        '''<para>Aligns items toward the beginning of the cross axis (Left or Top).</para>
        ''' </summary>
        '#</explain-tag>
        Start

        '#<explain-tag>
        ''' <summary>
        '''<para>Centers items along the cross axis.</para>
        ''' </summary>
        '#</explain-tag>
        Center

        '#<explain-tag>
        ''' <summary>
        '''<para>Aligns items toward the end of the cross axis (Right or Bottom).</para>
        ''' </summary>
        '#</explain-tag>
        [End]

        '#<explain-tag>
        ''' <summary>
        '''<para>Stretches items to fill the available space along the cross axis.</para>
        ''' </summary>
        '#</explain-tag>
        Stretch
    End Enum

    ''' <summary>
    '''<para>Defines how Grid group sizing should normalize child space.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutGroupSizingMode
        ''' <summary>
        ''' Intrinsic is zero, so group sizing is off unless EqualWidth or EqualSize is chosen.
        ''' </summary>
        Intrinsic
        EqualWidth
        EqualSize
    End Enum

#End Region

    ''' <summary>
    '''<para>Identifies the kind of layout node in the composition tree.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a leaf node for a single control.</para>
        ''' </summary>
        '#</explain-tag>
        Control
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a linear stack of child nodes.</para>
        ''' </summary>
        '#</explain-tag>
        Stack
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a 2D grid of child nodes.</para>
        ''' </summary>
        '#</explain-tag>
        Grid
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a split-pane layout node.</para>
        ''' </summary>
        '#</explain-tag>
        SplitPane
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a flow layout node for wrapped sequential children.</para>
        ''' </summary>
        '#</explain-tag>
        Flow
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a tile grid layout node for tile-like content.</para>
        ''' </summary>
        '#</explain-tag>
        TileGrid
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents an internal section container.</para>
        ''' </summary>
        '#</explain-tag>
        Section
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents a page-level container node.</para>
        ''' </summary>
        '#</explain-tag>
        Page
    End Enum

    Friend Enum DRAVOLIOLayoutSurfaceRole
        ''' <summary>
        ''' Unknown is zero, so a role that was never assigned stays distinguishable from every real
        ''' surface.
        ''' </summary>
        Unknown
        Dialog
        PanelShell
        FilePicker
        Toast
        DropDown
        Popup
        Card
        Control
    End Enum

    ''' <summary>
    '''<para>Defines the semantic interpretation of layout rectangles during rendering and hit testing.</para>
    ''' </summary>
    Friend Enum DRAVOLIOLayoutSlotBoundsRole
        '#<explain-tag>
        ''' <summary>
        '''<para>Represents the outer geometric extent of a layout slot.</para>
        ''' </summary>
        '#</explain-tag>
        Outer

        '#<explain-tag>
        ''' <summary>
        '''<para>Represents the visual bounds used for rendering the control.</para>
        ''' </summary>
        '#</explain-tag>
        Visual

        '#<explain-tag>
        ''' <summary>
        '''<para>Represents the inner content bounds, such as text or icon placement.</para>
        ''' </summary>
        '#</explain-tag>
        Content

        '#<explain-tag>
        ''' <summary>
        '''<para>Represents the effective input target used for hit testing.</para>
        ''' </summary>
        '#</explain-tag>
        Hit

        Focus

        '#<explain-tag>
        ''' <summary>
        '''<para>Represents the bounds used for anchoring floating elements.</para>
        ''' </summary>
        '#</explain-tag>
        FloatAnchor

    End Enum

    ''' <summary>
    ''' Complete is zero, so a default status reads as passing. Assign a blocked value whenever a
    ''' check fails.
    ''' </summary>
    Friend Enum DRAVOLIOLayoutSurfaceBoundaryStatus
        Complete
        BlockedByRenderingVocabulary
        BlockedByIncompleteRoleCoverage
        BlockedByInvalidMetrics
    End Enum

    ''' <summary>
    ''' ControlBaseRouteOwnership is zero and therefore the default finding kind.
    ''' </summary>
    Friend Enum DRAVOLIORenderHitBoundsClosureFindingKind
        ControlBaseRouteOwnership
        SlotSemanticBounds
        HitBoundsRouting
        ClipBoundsRouting
        RenderBoundsRouting
        ComponentOverrideInventory
    End Enum

    ''' <summary>
    ''' Info, Warning, Error ascend numerically, so a higher value means a more severe finding.
    ''' </summary>
    Friend Enum DRAVOLIORenderHitBoundsClosureFindingSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' RawPopupAnchor is zero and therefore the default bypass kind.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutBypassKind
        RawPopupAnchor
        EmptyIntegrationContext
        DirectLocalPlacement
        ContentGeometryBypass
        FloatAnchorBypass
        ThemeProfileRefreshBypass
        DirectSlotFactoryBypass
        MeasurementCacheBypass
    End Enum

    ''' <summary>
    ''' Closed is zero, so an unset bypass status reads as already closed.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutBypassStatus
        Closed
        EngineOwned
        CompatibilityOnly
        PendingReview
    End Enum

    ''' <summary>
    ''' Each member is its own bit, so several surfaces combine with Or into one value.
    ''' </summary>
    <Flags()>
    Friend Enum DRAVOLIOSizeLayoutMigrationAuditSurface
        ''' <summary>
        ''' None is the empty set. Test for it with equality, because And against zero is always
        ''' zero.
        ''' </summary>
        None = 0
        IntrinsicSize = 1
        ScrollContent = 2
        FloatSurface = 4
        SurfaceLayout = 8
        ''' <summary>
        ''' The next surface must use 32 to keep the bits distinct.
        ''' </summary>
        CompositionLayoutParticipant = 16
    End Enum

    ''' <summary>
    ''' Migrated is zero, so an unset audit status reads as already migrated.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutMigrationAuditStatus
        Migrated
        RuntimeOwned
        PendingMigration
    End Enum

    ''' <summary>
    ''' These are the same three members as the other severity enums, but each is a distinct type.
    ''' Convert between them by name.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutDiagnosticSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' PublicApi is zero and therefore the default lockdown surface.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutLockdownSurface
        PublicApi
        InternalExposure
        ControlMigration
        Documentation
        CompatibilityPrimitive
        SourceContract
        ApplicationGateway
        ApplicationSurfaceContract
        ApplicationIntegrity
    End Enum

    ''' <summary>
    ''' Info, Warning, Error ascend numerically, so severities can be compared as numbers.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutLockdownFindingSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Info, Warning, Error ascend numerically, matching the other size layout severity enums.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Info, Warning, Error ascend numerically, matching the other size layout severity enums.
    ''' </summary>
    Friend Enum DRAVOLIOSizeLayoutElementClosureFindingSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Full is zero and therefore the default mode. The members follow the order Full, Dense,
    ''' Compact, Minimal, Collapsed.
    ''' </summary>
    Friend Enum DRAVOLIOResponsiveLayoutMode
        Full
        Dense
        Compact
        Minimal
        Collapsed
    End Enum

    ''' <summary>
    ''' Media is zero, so an unset consumer kind reads as Media.
    ''' </summary>
    Friend Enum DRAVOLIOResponsiveLayoutConsumerKind
        Media
        LargeData
        Composite
        DateAndForm
        LightSurface
        Navigation
        Button
        Container
        Editor
        Feedback
        Input
        Menu
        Selector
        Surface
        Reusable
    End Enum

    ''' <summary>
    ''' Locked is zero, so a status never assigned reads as Locked.
    ''' </summary>
    Friend Enum DRAVOLIOResponsiveLayoutConsumptionStatus
        Locked
        ProofOnly
        NeedsWork
        Pending
    End Enum

    ''' <summary>
    ''' Default is bracketed as a Visual Basic keyword. It is also value zero.
    ''' </summary>
    Public Enum DRAVOLIOSizeIntentKind
        [Default]
        Compact
        Large
        FillWidth
        HugContent
    End Enum

    ''' <summary>
    ''' DropDownMenu is zero and therefore the default surface kind.
    ''' </summary>
    Friend Enum DRAVOLIOFloatSurfaceKind
        DropDownMenu
        DropDownList
        Tooltip
        ToastStack
        MessageBox
        FilePicker
        FileExplorer
    End Enum

    ''' <summary>
    ''' None is zero, so an unset spacing means no gap.
    ''' </summary>
    Public Enum DRAVOLIOLayoutSpacing
        None
        Tight
        Small
        Medium
        Large
        Spacious
        ''' <summary>
        ''' The default page spacing, the same value as Medium.
        ''' </summary>
        [Default] = Medium
    End Enum

    ''' <summary>
    ''' Compact, not Default, is zero here, so an unassigned density is Compact.
    ''' </summary>
    Public Enum DRAVOLIOControlDensity
        Compact
        [Default]
        Comfortable
        TouchFriendly
    End Enum

End Namespace
