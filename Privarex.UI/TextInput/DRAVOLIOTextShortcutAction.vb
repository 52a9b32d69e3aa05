' Editing and caret actions a text shortcut can map to. Every member has an explicit value, so
' reordering the list does not change the stored numbers; None is zero.
Namespace TextInput
Friend Enum DRAVOLIOTextShortcutAction
    None = 0
    Copy = 1
    Cut = 2
    Paste = 3
    Undo = 4
    Redo = 5
    SelectAll = 6
    MovePreviousWord = 7
    MoveNextWord = 8
    MoveVisualLeft = 9
    MoveVisualRight = 10
    Home = 11
    EndKey = 12
    Backspace = 13
    DeleteForward = 14
End Enum
End Namespace
