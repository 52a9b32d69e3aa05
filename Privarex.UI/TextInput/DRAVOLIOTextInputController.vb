' Coordinates one text input's state, editing, navigation, undo history, horizontal scroll and IME
' composition. Each user or programmatic operation is a method that returns whether anything
' changed. Most operations first cancel an active composition and break undo merging. They then
' either run an IMASTextInputCommand through the command runner, which shares the undo manager, or
' apply a programmatic change through ExecuteProgrammatic. A change is detected by comparing the
' state's Version before and after, and the result also counts a cancelled composition as a
' change. Text-replacing edits, undo and redo reset the scroll offset, and EnsureCaretVisible or
' EnsureScrollInRange later settle it against the layout.
Imports Privarex.UI.Services

Namespace TextInput
    ''' <summary>
    ''' Internal base behavior coordinator for text-input controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputController

        Private ReadOnly _state As New DRAVOLIOTextInputState
        Private ReadOnly _editor As New DRAVOLIOTextInputEditor
        Private ReadOnly _nav As New DRAVOLIOTextInputNavigator
        Private ReadOnly _undo As New DRAVOLIOTextUndoManager
        Private ReadOnly _scroll As New DRAVOLIOTextScrollEngine
        Private ReadOnly _composition As New DRAVOLIOTextCompositionState
        ''' <summary>
        ''' The runner is built on the same undo manager that Undo, Redo and ExecuteProgrammatic
        ''' use, so commands and programmatic edits share one history.
        ''' </summary>
        Private ReadOnly _commands As New DRAVOLIOTextCommandRunner(_undo)
        Private _clipboard As IMASClipboardService

        Friend Sub New()
        End Sub

        Friend ReadOnly Property State As DRAVOLIOTextInputState
            Get
                Return _state
            End Get
        End Property

        Friend ReadOnly Property Editor As DRAVOLIOTextInputEditor
            Get
                Return _editor
            End Get
        End Property

        Friend Property Clipboard As IMASClipboardService
            Get
                Return _clipboard
            End Get
            Set(value As IMASClipboardService)
                _clipboard = value
            End Set
        End Property

        ''' <summary>
        ''' Writes go through the scroll engine, which turns NaN, infinities and values within 0.01
        ''' of zero into 0.
        ''' </summary>
        Friend Property ScrollOffsetPx As Single
            Get
                Return _scroll.OffsetPx
            End Get
            Set(value As Single)
                _scroll.OffsetPx = value
            End Set
        End Property

        Friend ReadOnly Property CanUndo As Boolean
            Get
                Return _undo.CanUndo
            End Get
        End Property

        Friend ReadOnly Property CanRedo As Boolean
            Get
                Return _undo.CanRedo
            End Get
        End Property

        Friend ReadOnly Property UndoCount As Integer
            Get
                Return _undo.UndoCount
            End Get
        End Property

        Friend ReadOnly Property RedoCount As Integer
            Get
                Return _undo.RedoCount
            End Get
        End Property

        ''' <summary>
        ''' An anchor of -1 means no gesture is open. Any non-negative anchor counts as an open
        ''' gesture that EndSelectionGesture can close.
        ''' </summary>
        Friend ReadOnly Property HasActiveSelectionGesture As Boolean
            Get
                Return _state.SelectionAnchor >= 0
            End Get
        End Property

        Friend ReadOnly Property TextLength As Integer
            Get
                Return _state.Text.Length
            End Get
        End Property

        Friend ReadOnly Property Composition As DRAVOLIOTextCompositionState
            Get
                Return _composition
            End Get
        End Property

        ''' <summary>
        ''' An active composition is dropped before an external operation touches state. The merge
        ''' break stops the next edit from joining the preceding undo group. Returns False when
        ''' nothing was composing, so callers can fold this result into their own change flag.
        ''' </summary>
        Private Function CancelCompositionForExternalOperation() As Boolean
            If _composition Is Nothing OrElse Not _composition.IsActive Then Return False

            _undo.BreakMerge()
            Return _composition.CancelComposition()
        End Function

        ''' <summary>
        ''' Nothing is treated as empty text. The assignment runs through the undo manager's
        ''' ExecuteProgrammatic. Because the Text setter returns nothing, the lambda reports a
        ''' change by watching Version.
        ''' </summary>
        Friend Function SetText(value As String) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Dim normalized As String = If(value, String.Empty)
            ' Identical text is a no-op apart from the composition. With a composition open this
            ' returns True; with none it returns False.
            If String.Equals(_state.Text, normalized, StringComparison.Ordinal) Then Return cancelledComposition
            Dim changed As Boolean = _undo.ExecuteProgrammatic(_state, Function()
                                                                           Dim beforeVersion As Integer = _state.Version
                                                                           _state.Text = normalized
                                                                           Return beforeVersion <> _state.Version
                                                                       End Function)
            ' The old offset was measured against the previous text, so a real change starts the
            ' view from 0 again.
            If changed Then _scroll.Reset()
            Return If(changed, True, cancelledComposition)
        End Function

        ''' <summary>
        ''' ReadOnly is set directly on the state, not through undo. The merge break keeps edits
        ''' made before and after the toggle in separate undo groups.
        ''' </summary>
        Friend Function SetReadOnly(value As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            If _state.ReadOnly = value Then Return cancelledComposition
            _state.ReadOnly = value
            _undo.BreakMerge()
            Return True
        End Function

        ''' <summary>
        ''' Switching masking changes the drawn text, so the scroll offset is reset along with
        ''' breaking the undo merge.
        ''' </summary>
        Friend Function SetUseSystemPasswordChar(value As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            If _state.UseSystemPasswordChar = value Then Return cancelledComposition
            _state.UseSystemPasswordChar = value
            _undo.BreakMerge()
            _scroll.Reset()
            Return True
        End Function

        Friend Function SetPasswordChar(value As Char) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' ChrW(0) is rejected and the current mask character stays, so only the composition
            ' flag is returned.
            If value = ChrW(0) OrElse _state.PasswordChar = value Then Return cancelledComposition
            _state.PasswordChar = value
            _undo.BreakMerge()
            _scroll.Reset()
            Return True
        End Function

        Friend Function SetMaxLength(value As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' Negative limits are clamped, so -5 becomes 0.
            Dim normalized As Integer = Math.Max(0, value)
            If _state.MaxLength = normalized Then Return cancelledComposition
            ' As in SetText, the change runs through ExecuteProgrammatic. The Version comparison
            ' decides whether anything happened, and only then is scroll reset.
            Dim changed As Boolean = _undo.ExecuteProgrammatic(_state, Function()
                                                                           Dim beforeVersion As Integer = _state.Version
                                                                           _state.MaxLength = normalized
                                                                           Return beforeVersion <> _state.Version
                                                                       End Function)
            If changed Then _scroll.Reset()
            Return If(changed, True, cancelledComposition)
        End Function

        Friend Function Clear() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' Empty text skips history entirely. Otherwise ClearAll runs as a programmatic edit.
            If _state.Text.Length = 0 Then Return cancelledComposition
            Dim changed As Boolean = _undo.ExecuteProgrammatic(_state, Function()
                                                                           Dim beforeVersion As Integer = _state.Version
                                                                           _state.ClearAll()
                                                                           Return beforeVersion <> _state.Version
                                                                       End Function)
            If changed Then _scroll.Reset()
            Return If(changed, True, cancelledComposition)
        End Function

        ''' <summary>
        ''' The selection, caret and edit methods below share one shape: cancel the composition, run
        ''' one command object, and report True if the command changed state or a composition was
        ''' cancelled.
        ''' </summary>
        Friend Function SelectAll() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextSelectAllCommand()), True, cancelledComposition)
        End Function

        Friend Function SetSelection(start As Integer, length As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextSetSelectionCommand(start, length)), True, cancelledComposition)
        End Function

        Friend Function ClearSelection() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextClearSelectionCommand()), True, cancelledComposition)
        End Function

        Friend Function EndSelectionGesture() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' With no open gesture, the end-gesture command is not run at all.
            If _state.SelectionAnchor = -1 Then Return cancelledComposition
            Return If(RunCommand(New DRAVOLIOTextEndSelectionGestureCommand()), True, cancelledComposition)
        End Function

        ''' <summary>
        ''' Runs the state's own Clamp without cancelling the composition or touching history.
        ''' Returns True only when Clamp moved Version.
        ''' </summary>
        Friend Function ClampState() As Boolean
            Dim beforeVersion As Integer = _state.Version
            _state.Clamp()
            Return beforeVersion <> _state.Version
        End Function

        Friend Function SetCaret(index As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextSetCaretCommand(index)), True, cancelledComposition)
        End Function

        Friend Function BeginSelection(index As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextBeginSelectionCommand(index)), True, cancelledComposition)
        End Function

        Friend Function ExtendSelectionTo(index As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextExtendSelectionCommand(index)), True, cancelledComposition)
        End Function

        Friend Function SelectWordAt(index As Integer) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextSelectWordCommand(index)), True, cancelledComposition)
        End Function

        Friend Function MoveCaretHorizontal(delta As Integer, extendSelection As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextMoveCaretHorizontalCommand(delta, extendSelection)), True, cancelledComposition)
        End Function

        Friend Function MoveCaretToPreviousWord(extendSelection As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextMovePreviousWordCommand(extendSelection)), True, cancelledComposition)
        End Function

        Friend Function MoveCaretToNextWord(extendSelection As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextMoveNextWordCommand(extendSelection)), True, cancelledComposition)
        End Function

        Friend Function MoveCaretTo(target As Integer, extendSelection As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextMoveCaretToCommand(target, extendSelection)), True, cancelledComposition)
        End Function

        Friend Function InsertText(value As String) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' The insertion is tagged as Typing. PasteText runs a separate paste command instead.
            ' CommitComposition also arrives here, so committed IME text enters as typing.
            Return If(RunCommand(New DRAVOLIOTextInsertCommand(value, DRAVOLIOTextEditKind.Typing)), True, cancelledComposition)
        End Function

        Friend Function PasteText(value As String) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextPasteCommand(value)), True, cancelledComposition)
        End Function

        Friend Function Backspace(ctrl As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextBackspaceCommand(ctrl)), True, cancelledComposition)
        End Function

        Friend Function DeleteForward(ctrl As Boolean) As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextDeleteForwardCommand(ctrl)), True, cancelledComposition)
        End Function

        ''' <summary>
        ''' CutSelection in the clipboard controller returns this result as its own, so it reports
        ''' whether the cut removed text.
        ''' </summary>
        Friend Function DeleteSelection() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Return If(RunCommand(New DRAVOLIOTextDeleteSelectionCommand()), True, cancelledComposition)
        End Function

        ''' <summary>
        ''' Does not cancel composition itself; callers that skip the wrapper methods keep any
        ''' active composition. Version and text are captured before the run for the debug check.
        ''' </summary>
        Friend Function RunCommand(command As IMASTextInputCommand) As Boolean
            Dim beforeVersion As Integer = _state.Version
            Dim beforeText As String = _state.Text
            Dim changed As Boolean = _commands.Run(_state, _editor, _nav, command)
#If DEBUG Then
            ValidateControllerCommandResult(command, beforeVersion, beforeText, changed)
#End If
            Return changed
        End Function

        ''' <summary>
        ''' Compiled only in DEBUG builds. Asserts that any text change is accounted for: the
        ''' command declares AffectsText, reports changed, or bumped Version. For example, "ab"
        ''' becoming "a" fails the assertion when AffectsText is False, the result is False and
        ''' Version is unchanged.
        ''' </summary>
        <System.Diagnostics.Conditional("DEBUG")>
        Private Sub ValidateControllerCommandResult(command As IMASTextInputCommand,
                                                    beforeVersion As Integer,
                                                    beforeText As String,
                                                    changed As Boolean)
            If command Is Nothing Then Return
            Dim textChanged As Boolean = Not String.Equals(beforeText, _state.Text, StringComparison.Ordinal)
            Dim affectsText As Boolean = command.AffectsText
            System.Diagnostics.Debug.Assert(Not textChanged OrElse affectsText OrElse changed OrElse beforeVersion <> _state.Version)
        End Sub

        Friend Function Undo() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            ' Composition is cancelled first. Scroll is reset only when history actually changed
            ' the state; Redo below follows the same order.
            Dim changed As Boolean = _undo.Undo(_state)
            If changed Then _scroll.Reset()
            Return If(changed, True, cancelledComposition)
        End Function

        Friend Function Redo() As Boolean
            Dim cancelledComposition As Boolean = CancelCompositionForExternalOperation()
            Dim changed As Boolean = _undo.Redo(_state)
            If changed Then _scroll.Reset()
            Return If(changed, True, cancelledComposition)
        End Function

        ''' <summary>
        ''' Empties the undo and redo history without touching text, selection or composition.
        ''' </summary>
        Friend Sub ClearHistory()
            _undo.Clear()
        End Sub

        ''' <summary>
        ''' Each composition step breaks undo merging. The composing text is held by the composition
        ''' state, and only CommitComposition inserts it into the document here.
        ''' </summary>
        Friend Function BeginComposition(Optional value As String = "", Optional selectionStart As Integer = 0, Optional selectionLength As Integer = 0) As Boolean
            _undo.BreakMerge()
            Return _composition.BeginComposition(value, selectionStart, selectionLength)
        End Function

        Friend Function UpdateComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            _undo.BreakMerge()
            Return _composition.UpdateComposition(value, selectionStart, selectionLength)
        End Function

        Friend Function CancelComposition() As Boolean
            _undo.BreakMerge()
            Return _composition.CancelComposition()
        End Function

        Friend Function CommitComposition(Optional committedText As String = Nothing) As Boolean
            ' The order matters: take the commit text, read IsActive, cancel, then insert. Because
            ' the composition is already inactive when InsertText runs, its own cancellation
            ' returns False. Empty commit text returns whether a composition was ended.
            Dim finalText As String = _composition.TakeCommitText(committedText)
            Dim wasComposing As Boolean = _composition.IsActive
            If wasComposing Then _composition.CancelComposition()
            _undo.BreakMerge()
            If String.IsNullOrEmpty(finalText) Then Return wasComposing
            Return InsertText(finalText)
        End Function

        ''' <summary>
        ''' Maps IME commands onto the methods above. Nothing or an unknown action returns False.
        ''' </summary>
        Friend Function ProcessComposition(command As DRAVOLIOTextCompositionCommand) As Boolean
            If command Is Nothing Then Return False
            Select Case command.Action
                Case DRAVOLIOTextCompositionAction.Begin
                    Return BeginComposition(command.Text, command.SelectionStart, command.SelectionLength)
                Case DRAVOLIOTextCompositionAction.Update
                    Return UpdateComposition(command.Text, command.SelectionStart, command.SelectionLength)
                Case DRAVOLIOTextCompositionAction.Commit
                    Return CommitComposition(command.Text)
                Case DRAVOLIOTextCompositionAction.Cancel
                    Return CancelComposition()
                Case Else
                    Return False
            End Select
        End Function

        Friend Sub ResetScroll()
            _scroll.Reset()
        End Sub

        Friend Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                           contentR As SkiaSharp.SKRect,
                                           paint As SkiaSharp.SKPaint,
                                           isRtl As Boolean,
                                           displayText As String,
                                           Optional crispRendering As Boolean = True) As Boolean
            ' Passes the state's current caret index together with the caller's displayText to the
            ' scroll engine. The result is whether the offset moved.
            Return _scroll.EnsureCaretVisible(layoutEngine, contentR, paint, _state.CaretIndex, isRtl, displayText, crispRendering)
        End Function

        Friend Function EnsureScrollInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                            contentR As SkiaSharp.SKRect,
                                            paint As SkiaSharp.SKPaint,
                                            isRtl As Boolean,
                                            displayText As String) As Boolean
            Return _scroll.EnsureInRange(layoutEngine, contentR, paint, isRtl, displayText)
        End Function

    End Class
End Namespace
