' Declares transfer list readiness outcomes, Ready at zero, and its layout kinds, where TwoPane is
' the zero default.
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Base
Imports Privarex.UI.Theming
Imports Privarex.UI.Updates

Namespace Components
    Friend Enum DRAVOLIOTransferListReadinessStatus
        Ready
        BlockedByParallelBinding
        BlockedByPermissionOwnershipLeak
        BlockedByDragDropRuntimeLeak
        IncompleteEvidence
    End Enum

    Friend Enum DRAVOLIOTransferListLayoutKind
        TwoPane
        Stacked
        Minimal
    End Enum
End Namespace
