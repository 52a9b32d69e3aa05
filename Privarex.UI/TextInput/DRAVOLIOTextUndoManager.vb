Namespace TextInput
    ''' <summary>
    ''' Undo and redo history of text edits. Consecutive typing merges into one step until the merge
    ''' is broken (a caret move, another kind of edit, a composition or an explicit break).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextUndoManager
        Private Const MaxEntries As Integer = 200

        Private ReadOnly _undo As New List(Of Entry)()
        Private ReadOnly _redo As New Stack(Of Entry)()
        Private _mergeOpen As Boolean

        Friend ReadOnly Property CanUndo As Boolean
            Get
                Return _undo.Count > 0
            End Get
        End Property

        Friend ReadOnly Property CanRedo As Boolean
            Get
                Return _redo.Count > 0
            End Get
        End Property

        Friend ReadOnly Property UndoCount As Integer
            Get
                Return _undo.Count
            End Get
        End Property

        Friend ReadOnly Property RedoCount As Integer
            Get
                Return _redo.Count
            End Get
        End Property

        ''' <summary>
        ''' The next recorded edit starts a new step.
        ''' </summary>
        Friend Sub BreakMerge()
            _mergeOpen = False
        End Sub

        ''' <summary>
        ''' Runs a programmatic change and, when it reports a change that altered the text, records
        ''' it as its own step.
        ''' </summary>
        Friend Function ExecuteProgrammatic(state As DRAVOLIOTextInputState, change As Func(Of Boolean)) As Boolean
            If state Is Nothing OrElse change Is Nothing Then Return False
            Dim before As DRAVOLIOTextInputState.Snapshot = state.CaptureSnapshot()
            Dim changed As Boolean = change()
            If changed Then
                BreakMerge()
                Record(before, state.CaptureSnapshot(), DRAVOLIOTextEditKind.Programmatic)
                BreakMerge()
            End If
            Return changed
        End Function

        ''' <summary>
        ''' Records an edit from before to after. Nothing is recorded when the text did not change.
        ''' Typing merges into the previous typing step while the merge is open.
        ''' </summary>
        Friend Sub Record(before As DRAVOLIOTextInputState.Snapshot, after As DRAVOLIOTextInputState.Snapshot, kind As DRAVOLIOTextEditKind)
            If before Is Nothing OrElse after Is Nothing Then Return
            If String.Equals(before.Text, after.Text, StringComparison.Ordinal) Then Return

            _redo.Clear()
            If kind = DRAVOLIOTextEditKind.Typing AndAlso _mergeOpen AndAlso _undo.Count > 0 AndAlso
               _undo(_undo.Count - 1).Kind = DRAVOLIOTextEditKind.Typing Then
                Dim last As Entry = _undo(_undo.Count - 1)
                _undo(_undo.Count - 1) = New Entry(last.Before, after, kind)
            Else
                _undo.Add(New Entry(before, after, kind))
                If _undo.Count > MaxEntries Then _undo.RemoveAt(0)
            End If
            _mergeOpen = (kind = DRAVOLIOTextEditKind.Typing)
        End Sub

        Friend Function Undo(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing OrElse _undo.Count = 0 Then Return False
            Dim entry As Entry = _undo(_undo.Count - 1)
            _undo.RemoveAt(_undo.Count - 1)
            _redo.Push(entry)
            BreakMerge()
            state.Restore(entry.Before)
            Return True
        End Function

        Friend Function Redo(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing OrElse _redo.Count = 0 Then Return False
            Dim entry As Entry = _redo.Pop()
            _undo.Add(entry)
            BreakMerge()
            state.Restore(entry.After)
            Return True
        End Function

        Friend Sub Clear()
            _undo.Clear()
            _redo.Clear()
            BreakMerge()
        End Sub

        Private NotInheritable Class Entry
            Friend Sub New(before As DRAVOLIOTextInputState.Snapshot, after As DRAVOLIOTextInputState.Snapshot, kind As DRAVOLIOTextEditKind)
                Me.Before = before
                Me.After = after
                Me.Kind = kind
            End Sub

            Friend ReadOnly Property Before As DRAVOLIOTextInputState.Snapshot
            Friend ReadOnly Property After As DRAVOLIOTextInputState.Snapshot
            Friend ReadOnly Property Kind As DRAVOLIOTextEditKind
        End Class
    End Class
End Namespace
