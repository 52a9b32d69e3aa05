' Declares toolbar item alignment, kind and sizing; Left, Control and Fixed are the zero defaults.
Namespace Components
    Public Enum DRAVOLIOToolbarItemAlignment
        Left
        Right
    End Enum

    Friend Enum DRAVOLIOToolbarItemKind
        Control
        Separator
        FlexibleSpace
    End Enum

    Public Enum DRAVOLIOToolbarItemSizing
        Fixed
        Fill
    End Enum
End Namespace
