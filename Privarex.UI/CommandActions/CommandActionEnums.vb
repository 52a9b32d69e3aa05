' Declares the status and surface-kind enums for command bindings, command invocation and command
' palette readiness.
Namespace CommandActions
    Friend Enum DRAVOLIOCommandBindingLifecycleStatus
        Active = 0
        Released = 1
        TargetUnavailable = 2
        EvidenceOnly = 3
    End Enum

    Friend Enum DRAVOLIOCommandBindingSurfaceKind
        Programmatic = 0
        Button = 1
        Menu = 2
        Shortcut = 3
        Toolbar = 4
        CommandBar = 5
        CommandPalette = 6
        MenuBar = 7
    End Enum

    ''' <summary>
    ''' Executed is 0, so a default invocation status reads as executed rather than as failed or
    ''' missing.
    ''' </summary>
    Friend Enum DRAVOLIOCommandInvocationStatus
        Executed = 0
        Disabled = 1
        Missing = 2
        NoShortcutMatch = 3
        Failed = 4
    End Enum

    Friend Enum DRAVOLIOCommandPaletteReadinessStatus
        Ready = 0
        MissingRegistryRoute = 1
        MissingPublicSurface = 2
        ParallelCommandCatalogDetected = 3
        IncompleteEvidence = 4
    End Enum
End Namespace
