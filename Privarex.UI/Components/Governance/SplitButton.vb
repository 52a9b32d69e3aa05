' Declares the split button's readiness outcomes in Components.Governance, and in Components the
' segment identifier and the pair of rectangles for its main and menu segments.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Controls.DropDownMenu
Imports Privarex.UI.Graphics
Imports Privarex.UI.Theming
Imports Privarex.UI.Updates

Namespace Components.Governance
    Friend Enum DRAVOLIOSplitButtonReadinessStatus
        Ready
        BlockedByMissingArchitectureRegistration
        BlockedByMissingSegmentPolicy
        BlockedByMissingKeyboardSemantics
        BlockedByMissingMenuLifecycle
        BlockedByParallelMenuPath
    End Enum
End Namespace

Namespace Components
#Region " CORE TYPES "

    ''' <summary>
    ''' None is zero, so a default segment value means neither part.
    ''' </summary>
    Friend Enum DRAVOLIOSplitButtonSegment
        None
        Main
        Menu
    End Enum

    ''' <summary>
    ''' A default instance holds two all-zero rectangles.
    ''' </summary>
    Friend Structure DRAVOLIOSplitButtonSegmentRects
        Friend Main As SKRect
        Friend Menu As SKRect
    End Structure


#End Region

End Namespace
