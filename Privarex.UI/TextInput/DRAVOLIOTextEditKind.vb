' Classifies where a text edit came from, from typing to programmatic changes and selection-only
' moves.
Namespace TextInput
    Friend Enum DRAVOLIOTextEditKind
        Typing
        Paste
        Cut
        Delete
        Backspace
        Programmatic
        SelectionOnly
    End Enum
End Namespace
