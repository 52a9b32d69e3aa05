Namespace Localization

    ''' <summary>
    ''' Info 0, Warning 1 and Error 2 rise with severity, so comparing values ranks findings.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationReadinessSeverity
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' Direction used by layout facts that must stay stable across cultures.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationTextDirection
        ''' <summary>
        ''' LeftToRight is 0, so a direction field that is never set reads LeftToRight.
        ''' </summary>
        LeftToRight
        RightToLeft
    End Enum

    ''' <summary>
    ''' Geometry flow used by faults, diagnostics, and deterministic paint tests.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationLayoutFlow
        ''' <summary>
        ''' Standard is 0, so an unassigned flow is not mirrored.
        ''' </summary>
        Standard
        Mirrored
    End Enum

    ''' <summary>
    ''' Logical keyboard movement intent emitted by runtime keyboard consumers.
    ''' Visual arrows are converted to logical intent before reaching a control.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationKeyboardNavigationIntent
        None
        PreviousLogicalItem
        NextLogicalItem
    End Enum

End Namespace
