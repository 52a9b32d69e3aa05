' Declares the contract a menu-opening control implements, plus enums for menu node kind, item
' intent and alignment status outcomes.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.Host
Imports Privarex.UI.Theming
Imports Privarex.UI.Updates

Namespace Components.DropDownMenu
    Friend Interface IMASMenuTrigger
        Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder)
        Property CommandHandler As Action(Of String)
        Sub ShowMenu()
        Sub CloseMenu()
        Function GetMenuAnchorRectPx() As SKRect
    End Interface

    Public Enum DRAVOLIODropDownMenuNodeKind
        Root
        ActionItem
        SubMenu
        Separator
    End Enum

    ''' <summary>
    ''' Default is bracketed because it is a Visual Basic keyword; as the zero value it is what an
    ''' unset intent holds.
    ''' </summary>
    Public Enum DRAVOLIODropDownMenuItemIntent
        [Default]
        Danger
    End Enum

    Friend Enum DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus
        PremiumAligned
        BlockedByPublicApiBreak
        BlockedByParallelMenuPath
        BlockedByMissingFloatRuntimeRoute
        BlockedByLegacyVisualTrigger
        IncompleteEvidence
    End Enum
End Namespace
