' Lists five menu button chrome states, implicitly numbered from Normal as zero.
Namespace WinForms
    Friend Enum DRAVOLIOMenuButtonChromeState
        Normal
        Hover
        Pressed
        Focused
        Disabled
    End Enum
End Namespace
