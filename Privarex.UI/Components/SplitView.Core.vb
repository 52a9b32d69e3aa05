' Declares split view readiness outcomes and the keyboard splitter target and command codes; the
' two keyboard enums start at 1 rather than 0.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.Components.Governance
Imports Privarex.UI.Composition
Imports Privarex.UI.General

Namespace Components
#Region " CORE TYPES "

    Friend Enum DRAVOLIOSplitViewReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByDockEngineLeak
        BlockedByChildHostingLeak
        BlockedByShellRouterLeak
        BlockedByPersistenceLeak
        BlockedByNativePanelLeak
        BlockedByMouseFocusRingLeak
    End Enum

    ''' <summary>
    ''' With values starting at 1, a default instance is 0 and matches no target.
    ''' </summary>
    Friend Enum DRAVOLIOSplitViewKeyboardSplitterTarget
        LeftDivider = 1
        RightDivider = 2
    End Enum

    ''' <summary>
    ''' Commands run 1 to 9; 0, the default, names no command.
    ''' </summary>
    Friend Enum DRAVOLIOSplitViewKeyboardSplitterCommand
        FocusLeftDivider = 1
        FocusRightDivider = 2
        MoveNegativeSmall = 3
        MovePositiveSmall = 4
        MoveNegativeLarge = 5
        MovePositiveLarge = 6
        CollapseFocusedPane = 7
        ExpandFocusedPane = 8
        ResetLayout = 9
    End Enum


#End Region

End Namespace
