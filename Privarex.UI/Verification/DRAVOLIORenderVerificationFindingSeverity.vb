' Render verification finding severity; Information is zero, the unassigned default.
Namespace Verification
    Friend Enum DRAVOLIORenderVerificationFindingSeverity
        Information
        Warning
        [Error]
    End Enum
End Namespace
