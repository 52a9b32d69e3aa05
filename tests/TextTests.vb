Imports SkiaSharp
Imports Privarex.UI.FormValidation
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering

Namespace Tests

    Public Class TextTests

        ''' <summary>
        ''' Every shaping and layout test gets the same font settings from this helper: the default
        ''' typeface at size 16 with antialiasing. The caller owns the returned paint and disposes
        ''' it through Using.
        ''' </summary>
        Private Shared Function CreatePaint() As SKPaint
            Return New SKPaint() With {.Typeface = SKTypeface.Default, .TextSize = 16.0F, .IsAntialias = True}
        End Function

        ''' <summary>
        ''' Two inserts with no caret move between them are expected to merge, so UndoCount is 1 and
        ''' one Undo clears both characters. Redo restores "ab" and puts the caret after the last
        ''' inserted character, at index 2.
        ''' </summary>
        <Fact>
        Public Sub TypingMergesIntoOneUndoStepThatUndoAndRedoRestore()
            Dim controller As New DRAVOLIOTextInputController()
            controller.InsertText("a")
            controller.InsertText("b")
            Assert.Equal("ab", controller.State.Text)
            Assert.Equal(1, controller.UndoCount)

            Assert.True(controller.Undo())
            Assert.Equal(String.Empty, controller.State.Text)
            Assert.True(controller.Redo())
            Assert.Equal("ab", controller.State.Text)
            Assert.Equal(2, controller.State.CaretIndex)
        End Sub

        <Fact>
        Public Sub CaretMoveBetweenTypingStartsANewUndoStep()
            Dim controller As New DRAVOLIOTextInputController()
            controller.InsertText("a")
            ' Moving the caret left by one, without extending the selection, ends the typing run.
            ' "b" then goes in at index 0, giving "ba", a second undo step is recorded, and one
            ' Undo removes only "b".
            controller.MoveCaretHorizontal(-1, False)
            controller.InsertText("b")
            Assert.Equal("ba", controller.State.Text)
            Assert.Equal(2, controller.UndoCount)

            controller.Undo()
            Assert.Equal("a", controller.State.Text)
        End Sub

        <Fact>
        Public Sub InsertIsCutToMaxLengthWithoutSplittingASurrogatePair()
            Dim controller As New DRAVOLIOTextInputController()
            ' With a limit of 3, the 4-unit insert fits "ab" and leaves one unit free. The
            ' surrogate pair needs two units, so the whole pair is dropped rather than keeping a
            ' lone high surrogate, leaving "ab" with capacity 1.
            controller.SetMaxLength(3)
            controller.InsertText("ab" & ChrW(&HD83D) & ChrW(&HDE00))
            Assert.Equal("ab", controller.State.Text)
            Assert.Equal(1, controller.State.GetRemainingCapacity())
        End Sub

        <Fact>
        Public Sub BackspaceRemovesAWholeSurrogatePair()
            Dim controller As New DRAVOLIOTextInputController()
            controller.SetText("a" & ChrW(&HD83D) & ChrW(&HDE00))
            ' Caret index 3 sits after the low surrogate, so a single plain Backspace must remove
            ' both UTF-16 units of the pair and leave only "a".
            controller.MoveCaretTo(3, False)
            Assert.True(controller.Backspace(False))
            Assert.Equal("a", controller.State.Text)
        End Sub

        <Fact>
        Public Sub CtrlBackspaceDeletesThePreviousWord()
            Dim controller As New DRAVOLIOTextInputController()
            controller.SetText("hello world")
            ' Backspace(True) is the word-wise form: from the end of "hello world" it removes
            ' "world" but keeps the separating space.
            controller.MoveCaretTo(11, False)
            Assert.True(controller.Backspace(True))
            Assert.Equal("hello ", controller.State.Text)
        End Sub

        <Fact>
        Public Sub ShiftExtendedSelectionIsReplacedByTyping()
            Dim controller As New DRAVOLIOTextInputController()
            controller.SetText("abcd")
            controller.MoveCaretTo(1, False)
            ' The caret at 1, extended by two with shift, selects indices 1 to 3 ("bc").
            ' InsertText then replaces the selection instead of inserting beside it.
            controller.MoveCaretHorizontal(2, True)
            Assert.Equal("bc", controller.State.SelectedText)
            controller.InsertText("X")
            Assert.Equal("aXd", controller.State.Text)
        End Sub

        <Fact>
        Public Sub ReadOnlyBoxConsumesEditKeysWithoutChangingText()
            Dim controller As New DRAVOLIOTextInputController()
            controller.SetText("abc")
            controller.MoveCaretTo(3, False)
            Dim pipeline As New DRAVOLIOTextInputPipeline()
            ' A read-only box still reports Back as Handled with Kind Consumed, so the key does
            ' not fall through to other handlers, yet the text stays "abc".
            Dim ctx As New DRAVOLIOTextInputContext() With {.Controller = controller, .IsEnabled = True, .IsReadOnly = True}

            Dim result As DRAVOLIOTextInputPipelineResult = pipeline.ProcessKey(ctx, Keys.Back, Keys.None)
            Assert.True(result.Handled)
            Assert.Equal(DRAVOLIOTextInputPipelineResultKind.Consumed, result.Kind)
            Assert.Equal("abc", controller.State.Text)
        End Sub

        <Fact>
        Public Sub TypedTextIsInsertedAndCtrlZUndoesIt()
            Dim controller As New DRAVOLIOTextInputController()
            Dim pipeline As New DRAVOLIOTextInputPipeline()
            Dim ctx As New DRAVOLIOTextInputContext() With {.Controller = controller, .IsEnabled = True}

            Dim typed As DRAVOLIOTextInputPipelineResult = pipeline.ProcessTextInput(ctx, "hi")
            Assert.Equal(DRAVOLIOTextInputPipelineResultKind.TextChanged, typed.Kind)
            Assert.True(typed.Changed)
            ' ChrW(8) is the backspace control character arriving as text input. The pipeline
            ' leaves it unhandled rather than inserting it into the text.
            Assert.False(pipeline.ProcessTextInput(ctx, ChrW(8)).Handled)

            ' Ctrl+Z routed through ProcessKey reaches the controller's undo. Because "hi" was one
            ' merged step, the text returns to empty.
            Dim undone As DRAVOLIOTextInputPipelineResult = pipeline.ProcessKey(ctx, Keys.Z, Keys.Control)
            Assert.True(undone.Changed)
            Assert.Equal(String.Empty, controller.State.Text)
        End Sub

        <Fact>
        Public Sub RightToLeftCaretStopsRunFromRightToLeft()
            Using paint As SKPaint = CreatePaint()
                Dim text As String = "مرحبا"
                ' BuildCaretXs returns one x per caret stop, so text of length N gives N+1 values.
                ' For right-to-left text, the stop before the first character lies to the right of
                ' the stop after the last. The mixed string starting with digits and Latin letters
                ' is expected not to count as RTL.
                Dim xs() As Single = DRAVOLIOShapedText.BuildCaretXs(text, paint, 0.0F, True)
                Assert.Equal(text.Length + 1, xs.Length)
                Assert.True(xs(0) > xs(text.Length))
                Assert.True(DRAVOLIOShapedText.IsRtl(text))
                Assert.False(DRAVOLIOShapedText.IsRtl("123 abc مرحبا"))
            End Using
        End Sub

        <Fact>
        Public Sub RightArrowInRightToLeftTextMovesToTheLowerIndex()
            Using paint As SKPaint = CreatePaint()
                Dim layout As DRAVOLIOTextInlineLayout =
                    DRAVOLIOTextInlineLayout.Create(New SKRect(0, 0, 300, 30), paint, 0.0F, "مرحبا", True, False)
                ' In right-to-left text, direction +1 moves from index 2 to the lower index 1, and
                ' -1 moves to 3. At index 0, the visual right edge, moving right stays at 0.
                Assert.Equal(1, layout.GetNextVisualCaretIndex(2, 1))
                Assert.Equal(3, layout.GetNextVisualCaretIndex(2, -1))
                Assert.Equal(0, layout.GetNextVisualCaretIndex(0, 1))
            End Using
        End Sub

        <Fact>
        Public Sub RepeatedDrawIsServedFromTheShapedRunCache()
            ' Clearing first resets entries and counters, so the snapshot reflects only the two
            ' identical draws. The first is a miss that adds one entry, and the second is served
            ' as a hit.
            DRAVOLIOShapedText.ClearCache()
            Using paint As SKPaint = CreatePaint(), bitmap As New SKBitmap(200, 40), canvas As New SKCanvas(bitmap)
                DRAVOLIOShapedText.Draw(canvas, "cache me", 2.0F, 20.0F, paint)
                DRAVOLIOShapedText.Draw(canvas, "cache me", 2.0F, 20.0F, paint)
            End Using
            Dim snapshot As DRAVOLIOTextRenderingCacheSnapshot = DRAVOLIOShapedText.CaptureCacheSnapshot()
            Assert.Equal(1, snapshot.HarfBuzzDrawCacheEntries)
            Assert.Equal(1, snapshot.HarfBuzzDrawCacheMisses)
            Assert.True(snapshot.HarfBuzzDrawCacheHits >= 1)
        End Sub

        <Fact>
        Public Sub DocumentMapsTextIndicesToLogicalLines()
            Dim document As DRAVOLIOTextMultilineDocument = DRAVOLIOTextMultilineDocument.FromText("ab" & vbCrLf & "cd" & vbLf, True)
            Assert.Equal(3, document.LineCount)
            Assert.Equal(0, document.GetLineIndexFromTextIndex(2))
            Assert.Equal(1, document.GetLineIndexFromTextIndex(3))
            Assert.Equal(5, document.GetTextIndexFromLineColumn(1, 99))
            Assert.Equal("cd", document.GetLine(1).GetText(document.Text))
        End Sub

        <Fact>
        Public Sub WrappedLineOfALargeDocumentStacksItsSegmentsInOrder()
            Dim lines As New List(Of String)(Enumerable.Repeat("x", DRAVOLIOTextParagraphLayout.LargeDocumentWindowingThreshold))
            lines(3) = "alpha beta gamma delta epsilon zeta eta theta iota kappa"
            Dim document As DRAVOLIOTextMultilineDocument = DRAVOLIOTextMultilineDocument.FromText(String.Join(vbLf, lines), True)
            Using paint As SKPaint = CreatePaint()
                Dim layout As DRAVOLIOTextParagraphLayout = DRAVOLIOTextParagraphLayout.Create(document, New SKRect(0, 0, 120, 300), paint, 0, True, 0)
                Dim tops As List(Of Single) = layout.Lines.Where(Function(line) line.LogicalLineIndex = 3).Select(Function(line) line.Bounds.Top).ToList()
                Assert.True(tops.Count > 2)
                For index As Integer = 1 To tops.Count - 1
                    Assert.Equal(tops(0) + index * layout.LineHeight, tops(index), 2)
                Next
            End Using
        End Sub

        <Fact>
        Public Sub RequiredRuleRejectsBlankValues()
            ' Required treats Nothing and whitespace-only strings as missing. Non-string values
            ' pass, so 0 counts as present.
            Dim rule As DRAVOLIOFormValidationRule = DRAVOLIOFormValidationRule.Required("Needed")
            Assert.False(rule.Validate(Nothing))
            Assert.False(rule.Validate("   "))
            Assert.True(rule.Validate("x"))
            Assert.True(rule.Validate(0))
        End Sub

    End Class

End Namespace
