' Three route finding severities: Info 0, Warning 1 and Error 2.
Namespace Output

    Friend Enum DRAVOLIOOutputApplicationRouteFindingSeverity
        Info
        Warning
        [Error]
    End Enum

End Namespace
