' Public button intents with fixed values; Default is bracketed because it is a keyword, and it is
' zero.
Namespace Theming
    Public Enum DRAVOLIOButtonIntent
        [Default] = 0
        Primary = 1
        Subtle = 2
        Danger = 3
    End Enum
End Namespace
