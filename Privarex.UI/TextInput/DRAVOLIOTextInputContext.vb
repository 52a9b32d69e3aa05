Namespace TextInput
    ''' <summary>
    ''' What the input pipeline may use of the text box for one event: its controller, its flags
    ''' at the time of the event and callbacks into the box for clipboard, visual caret moves and
    ''' IME composition.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputContext
        Friend Property Controller As DRAVOLIOTextInputController
        Friend Property IsEnabled As Boolean
        Friend Property HasKeyboardFocus As Boolean
        Friend Property IsReadOnly As Boolean
        Friend Property RequestFocus As Action
        Friend Property GetRemainingCapacity As Func(Of Integer)
        Friend Property NormalizeIncomingText As Func(Of String, Integer, String)
        Friend Property CopySelection As Func(Of Boolean)
        Friend Property CutSelection As Func(Of Boolean)
        Friend Property PasteClipboard As Func(Of Boolean)
        ''' <summary>
        ''' Moves the caret one step left (-1) or right (+1) on screen, optionally extending the
        ''' selection; returns True when caret or selection changed.
        ''' </summary>
        Friend Property MoveVisualCaret As Func(Of Integer, Boolean, Boolean)
        Friend Property BeginComposition As Func(Of String, Integer, Integer, Boolean)
        Friend Property UpdateComposition As Func(Of String, Integer, Integer, Boolean)
        Friend Property CommitComposition As Func(Of String, Boolean)
        Friend Property CancelComposition As Func(Of Boolean)
    End Class
End Namespace
