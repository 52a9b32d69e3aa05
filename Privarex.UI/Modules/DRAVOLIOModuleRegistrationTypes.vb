' Lists module registration outcomes and the kinds of contribution a module can register, each
' numbered from 0.
Namespace Modules

    Friend Enum DRAVOLIOModuleRegistrationStatus
        Empty
        InvalidModule
        InvalidContribution
        DuplicateContribution
        Ready
    End Enum

    Friend Enum DRAVOLIOModuleContributionKind
        Page
        Command
        SettingsSection
        Theme
        Tool
    End Enum

End Namespace
