' Severity of a theme studio readiness finding; Info is zero, the default.
Namespace ThemeStudio
    Friend Enum DRAVOLIOThemeStudioReadinessSeverity
        Info
        Warning
        [Error]
    End Enum
End Namespace
