' Declares the tab strip's navigation button kind and the render environment bundle of theme
' context, DPI, ring metrics and theme interfaces.
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Namespace Components
    ''' <summary>
    ''' None is zero, the default.
    ''' </summary>
    Friend Enum DRAVOLIOTabNavButtonKind
        None
        LeftButton
        RightButton
    End Enum

    Friend Structure DRAVOLIOTabRenderEnv
        Friend ThemeContext As DRAVOLIOThemeContext
        Friend Dpi As Single
        Friend RingMetrics As DRAVOLIOSurfaceInteractionRing.Metrics
        Friend AppTheme As IMASAppTheme
        Friend Foundation As IMASThemeFoundation
        Friend Surface As IMASFoundationSurfaceTheme
        Friend Tabs As IMASTabTheme
    End Structure
End Namespace
