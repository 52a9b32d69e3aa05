' Contract for one text input command: it reports its edit kind and whether it affects text, then
' runs against the shared state, editor and navigator and returns a Boolean.
Namespace TextInput

    Friend Interface IMASTextInputCommand

        ReadOnly Property Kind As DRAVOLIOTextEditKind
        ReadOnly Property AffectsText As Boolean

        Function Execute(ByVal state As DRAVOLIOTextInputState, ByVal editor As DRAVOLIOTextInputEditor, ByVal navigator As DRAVOLIOTextInputNavigator) As Boolean

    End Interface

End Namespace
