' Declares the selector item's public glyph categories and a Friend render environment structure
' that bundles the theme context, DPI, ring metrics and the theme objects it draws from.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Updates

Namespace Components
#Region " CORE TYPES "

    Public Enum DRAVOLIOSelectorItemGlyphKind
        All
        UI
        Files
        Media
        Communication
        Security
        Network
        Devices
        System
        Unsorted
    End Enum

    ''' <summary>
    ''' The three interface-typed fields, Surface, Foundation and AppTheme, are Nothing in a default
    ''' instance, so each must be assigned before any member is read through it.
    ''' </summary>
    Friend Structure SelectorItemRenderEnv
        Friend ThemeContext As DRAVOLIOThemeContext
        Friend Dpi As Single
        Friend RingMetrics As DRAVOLIOSurfaceInteractionRing.Metrics
        Friend Core As DRAVOLIOSelectorItemCoreTheme
        Friend Chip As DRAVOLIOSelectorItemChipTheme
        Friend Badge As DRAVOLIOSelectorItemBadgeTheme
        Friend Surface As IMASFoundationSurfaceTheme
        Friend Foundation As IMASThemeFoundation
        Friend AppTheme As IMASAppTheme
    End Structure

#End Region

End Namespace
