' Steps of a text composition, from begin through update to commit or cancel; None is value zero.
Namespace TextInput
    Friend Enum DRAVOLIOTextCompositionAction
        None
        Begin
        Update
        Commit
        Cancel
    End Enum
End Namespace
