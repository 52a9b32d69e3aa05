' Declares the option and status enumerations used by the application layer: dialog show and close
' handling, surface placement and lifecycle, gallery and filter-bar layout, settings pages and
' window presentation. There is no behavior here, only numbered lists. The member numbered 0 is
' the value an unset field or default instance carries. Some enums reuse names across types with
' different numbers, so values must be converted by name rather than by cast.
Namespace Application
    Public Enum DRAVOLIOApplicationActionGroupAlignment
        Start = 0
        Center = 1
        [End] = 2
    End Enum

    ''' <summary>
    ''' Accepted and Cancelled have the same numbers as in DRAVOLIOApplicationResultStatus (1 and
    ''' 2), but Failed is 9 here and 4 there. A direct cast from a close reason to a result status
    ''' therefore turns Failed into 9, which is not a defined result status.
    ''' </summary>
    Public Enum DRAVOLIOApplicationCloseReason
        Programmatic = 0
        Accepted = 1
        Cancelled = 2
        EscapeKey = 3
        OutsidePointer = 4
        Replaced = 5
        OwnerDisposed = 6
        CloseAll = 7
        SystemShutdown = 8
        Failed = 9
    End Enum

    ''' <summary>
    ''' No member has the value 5: TileGallery is 4 and DataGrid is 6, so an integer converted to
    ''' this type may not be a named kind. DRAVOLIOPresentationPageMetrics maps presentation kinds
    ''' onto these members by name, not by number.
    ''' </summary>
    Friend Enum DRAVOLIOApplicationControlSurfaceSizeKind
        Standard = 0
        SelectionList = 1
        CollectionPair = 2
        TreeSurface = 3
        TileGallery = 4
        DataGrid = 6
        Document = 7
        Inspector = 8
        VisualProof = 9
    End Enum

    Friend Enum DRAVOLIOApplicationDialogResult
        None = 0
        OK = 1
        Cancel = 2
        Yes = 3
        No = 4
        Retry = 5
        Abort = 6
        Ignore = 7
        Close = 8
    End Enum

    Public Enum DRAVOLIOApplicationDialogShieldMode
        None = 0
        Soft = 1
        DecisionRequired = 2
        SystemLocked = 3
    End Enum

    Public Enum DRAVOLIOApplicationDialogShieldReason
        None = 0
        RequiresUserDecision = 1
        CriticalConfirmation = 2
        InProgressOperation = 3
        PreventDataLoss = 4
        OwnedModalFlow = 5
    End Enum

    ''' <summary>
    ''' FailIfOccupied is 0, so a policy field left unset reads as FailIfOccupied.
    ''' </summary>
    Public Enum DRAVOLIOApplicationDialogShowPolicy
        FailIfOccupied = 0
        ReplaceCurrent = 1
        QueueAfterCurrentClosed = 2
        CloseSameOwnerThenShow = 3
        ReuseIfSameOwner = 4
    End Enum

    Public Enum DRAVOLIOApplicationFilterBarAlignment
        Start = 0
        Center = 1
        [End] = 2
    End Enum

    Public Enum DRAVOLIOApplicationFilterBarDirection
        Wrap = 0
        Horizontal = 1
        Vertical = 2
    End Enum

    Public Enum DRAVOLIOApplicationGalleryAlignment
        Start = 0
        Center = 1
        [End] = 2
    End Enum

    Public Enum DRAVOLIOApplicationGalleryTileSize
        Compact = 0
        [Default] = 1
        Large = 2
        Preview = 3
        Hero = 4
    End Enum

    Friend Enum DRAVOLIOApplicationOwnershipClosureFindingSeverity
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

    Public Enum DRAVOLIOApplicationPageLayoutKind
        Standard = 0
        Dashboard = 1
        DenseData = 2
        Editor = 3
        Surface = 4
    End Enum

    ''' <summary>
    ''' Left shares 0 with Start and Right shares 2 with End, so they are aliases. Converting 0 or 2
    ''' back to a name may give either alias, because .NET does not define which name is returned
    ''' for duplicate values.
    ''' </summary>
    Friend Enum DRAVOLIOApplicationPanelShellAlignment
        Start = 0
        Left = 0
        Center = 1
        [End] = 2
        Right = 2
    End Enum

    Public Enum DRAVOLIOApplicationResultStatus
        None = 0
        Accepted = 1
        Cancelled = 2
        Dismissed = 3
        Failed = 4
    End Enum

    Friend Enum DRAVOLIOApplicationSettingsCloseReason
        None = 0
        Cancel = 1
        Applied = 2
    End Enum

    Friend Enum DRAVOLIOApplicationSettingsPageResultStatus
        Shown = 0
        WindowUnavailable = 1
        NoSections = 2
        LayoutFailed = 3
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceBarSize
        Compact = 0
        [Default] = 1
        Large = 2
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceCommandBarPlacement
        Auto = 0
        FullApplicationSurfaceTop = 1
        MainAreaTop = 2
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceFooterPlacement
        FullApplicationSurfaceBottom = 0
        MainAreaBottom = 1
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceRhythm
        Compact = 0
        Comfortable = 1
        Spacious = 2
    End Enum

    ''' <summary>
    ''' Rejected is 0, so a default or unset show status reads as rejected rather than opened.
    ''' </summary>
    Public Enum DRAVOLIOApplicationSurfaceShowStatus
        Rejected = 0
        Opened = 1
        Queued = 2
        Reused = 3
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceSideSize
        Compact = 0
        [Default] = 1
        Wide = 2
    End Enum

    Public Enum DRAVOLIOApplicationSurfaceState
        Requested = 0
        Opening = 1
        Open = 2
        Closing = 3
        Closed = 4
        Disposed = 5
    End Enum

    ''' <summary>
    ''' With a single member, every in-range value of this type is GlobalApplication, which is also
    ''' its default.
    ''' </summary>
    Public Enum DRAVOLIOApplicationThemeScope
        GlobalApplication = 0
    End Enum

    Friend Enum DRAVOLIOSelectionPanelLayoutKind
        Auto = 0
        List = 1
        Grid = 2
    End Enum

    ''' <summary>
    ''' Multiple is 0, so an unset selection mode reads as multiple selection, not single.
    ''' </summary>
    Friend Enum DRAVOLIOSelectionPanelSelectionMode
        Multiple = 0
        [Single] = 1
    End Enum

    Friend Enum DRAVOLIOSelectionPanelSizePreset
        [Default] = 0
        Compact = 1
        DialogLarge = 2
        Wide = 3
    End Enum

    Public Enum DRAVOLIOWindowPresentationProfileKind
        Compact = 0
        Standard = 1
        Spacious = 2
        Productive = 3
        Immersive = 4
        Utility = 5
    End Enum

    Public Enum DRAVOLIOWindowShadowMode
        SystemDwm = 0
        Classic = 1
        PopupSafe = 2
    End Enum

    Public Enum DRAVOLIOWindowStartupPlacement
        Auto = 0
        CenterOnScreen = 1
        RestoreUserChoice = 2
        PreserveCurrent = 3
        Maximized = 4
    End Enum
End Namespace
