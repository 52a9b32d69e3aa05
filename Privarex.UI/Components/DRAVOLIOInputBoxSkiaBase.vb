' Implements a reusable Skia-drawn text input whose text, caret and selection live in a text input
' controller, while this class routes mouse, wheel, keyboard, text and Win32 IME input to helper
' controllers and then runs a shared refresh step. That step invalidates the layout cache, scrolls
' the caret into view, restarts the caret blink, repaints and, for edits, raises TextChanged. A
' multiline flag switches between two models. In single-line mode, inline layouts use a horizontal
' offset owned by the text controller. In multiline mode, paragraph layouts, vertical navigation
' and a vertical scroll offset come from the multiline controller. Rendering draws the shadow,
' surface, validation bar, icon slots and a clipped text layer built from a cached layout
' snapshot. Subclasses customise the control by overriding the icon, right-reserve, read-only,
' filtering and validation members.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.TextRendering
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.Services
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.RuntimeEnvironment
Imports SkiaSharp

Namespace Components
''' <summary>
''' Reusable single-line input-box foundation.
''' Owns text state, editing controller, clipboard, caret movement,
''' selection interaction, render resources, icon slots, and right-side controls.
''' </summary>
Public MustInherit Class DRAVOLIOInputBoxSkiaBase
    Inherits DRAVOLIOControlBase
    Implements IMASTextInputControl
    Implements IMASDefaultFocusProvider
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutParticipant

#Region "State"

    ''' <summary>
    ''' Central owner of text, caret, selection and horizontal scroll; the private _state property
    ''' reads its State, so every getter in this class reads through it. Its mutators return a
    ''' changed flag that decides whether the refresh sequence and TextChanged run.
    ''' </summary>
    Private ReadOnly _controller As New DRAVOLIOTextInputController()
    ''' <summary>
    ''' Shared by hit testing, caret navigation, scroll clamping, IME placement and snapshot
    ''' building, so each of them measures text with the same inline or paragraph layout logic.
    ''' </summary>
    Private ReadOnly _layoutEngine As New DRAVOLIOTextInputLayoutEngine()
    ''' <summary>
    ''' Computes vertical scroll offsets for multiline mode that either bring the caret into view or
    ''' clamp the offset to the content height; the results are written back through
    ''' _multilineController.SetVerticalScrollOffset.
    ''' </summary>
    Private ReadOnly _multilineViewport As New DRAVOLIOTextMultilineViewport()
    ''' <summary>
    ''' Holds the caret blink state, shadow and surface drawers, the four text renderers and the
    ''' text paint cache; Dispose releases it when disposing is true.
    ''' </summary>
    Private ReadOnly _renderResources As New DRAVOLIOTextInputRenderResources()
    ''' <summary>
    ''' Its Service is also handed to _controller.Clipboard in the constructor and in the
    ''' ClipboardService setter, so both keep pointing at the same clipboard service.
    ''' </summary>
    Private ReadOnly _clipboardController As New DRAVOLIOTextInputClipboardController()
    ''' <summary>
    ''' Tracks hover, pressed, drag-selecting and last-click data for double-click detection; its
    ''' SetHover, ClearHoverAndPressIfIdle and CancelPointerState calls return whether the visuals
    ''' changed, and that result gates repaints.
    ''' </summary>
    Private ReadOnly _selectionController As New DRAVOLIOTextInputSelectionController()
    ''' <summary>
    ''' Turns key presses, committed text and IME composition commands into a pipeline result;
    ''' ApplyInputPipelineResult maps that result onto the refresh handlers below.
    ''' </summary>
    Private ReadOnly _editingController As New DRAVOLIOTextInputEditingController()
    Private ReadOnly _imeController As New DRAVOLIOTextInputImeController()

    ''' <summary>
    ''' Default hint text, drawn only while the display text is empty and the control has no
    ''' keyboard focus.
    ''' </summary>
    Private _placeholder As String = "Search icons..."
    Private ReadOnly _validationVisuals As New DRAVOLIOTextInputValidationVisualState()

    ''' <summary>
    ''' Caches the text layout snapshot used by DrawTextLayer; InvalidateTextLayout drops layout
    ''' data after text, caret or scroll changes, and InvalidateTheme drops data after font or
    ''' rendering changes.
    ''' </summary>
    Private ReadOnly _layoutCache As New DRAVOLIOTextInputLayoutCache()
    ''' <summary>
    ''' Its Enabled flag selects multiline mode everywhere in this class; it also holds the word
    ''' wrap flag and the vertical scroll offset used by the paragraph layouts.
    ''' </summary>
    Private ReadOnly _multilineController As New DRAVOLIOTextInputMultilineController()

    ''' <summary>
    ''' The FontProfile setter replaces Nothing with a default profile, and EnsureFontProfile
    ''' repeats that guard before any family setter writes into it.
    ''' </summary>
    Private _fontProfile As DRAVOLIOTextInputFontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
    ''' <summary>
    ''' Zero keeps the typography size. Otherwise CreateTextPaint multiplies it by the DPI, so 12
    ''' DIP at DPI 1.5 gives an 18 px paint size before crisp snapping.
    ''' </summary>
    Private _textFontSizeDip As Single
    Private _textCrispRendering As Boolean = True

    ''' <summary>
    ''' Styled rendering is used only when SyntaxHighlightingEnabled is True and this provider is
    ''' set; either one alone leaves the plain renderers in use.
    ''' </summary>
    Private _syntaxHighlighter As IMASTextSyntaxHighlighter
    Private _syntaxHighlightingEnabled As Boolean

    ' Pointer maintenance is delegated to DRAVOLIOTextInputSelectionController.

#End Region

#Region "Mouse Interaction"

    ''' <summary>
    ''' Hover is updated on every move, but a repaint happens only when the hover flag actually
    ''' flips. Drag extension runs only while a drag gesture is active and this control holds
    ''' keyboard focus.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Dim isInsideContent As Boolean = HitTestPx(ctx, ptPx)

        If _selectionController.SetHover(isInsideContent) Then
            InvalidateVisual()
        End If

        If _selectionController.DragSelecting AndAlso HasKeyboardFocus Then
            HandleDragSelectionMove(ctx, ptPx)
        End If
    End Sub

    ''' <summary>
    ''' Clears hover and press only when no gesture is in progress, so leaving the bounds during a
    ''' drag keeps the selection gesture alive.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        If _selectionController.ClearHoverAndPressIfIdle() Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Handles pointer down for text selection and caret placement.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext,
                                             ptPx As SKPoint,
                                             button As Integer) As Boolean
        ' Disabled controls and non-left buttons return False, so the press stays unhandled and
        ' can be routed elsewhere.
        If Not Enabled Then Return False
        If button <> CInt(MouseButtons.Left) Then Return False

        ' Focus is requested before the caret is placed so the caret and focus visuals appear on
        ' the same click; resetting the blink shows the caret solid right away.
        If Not HasKeyboardFocus Then RequestFocus()
        ResetCaretBlink()

        ' The hit-tested index is computed first because IsDoubleClick compares both the point and
        ' the index with the remembered click.
        Dim idx As Integer = GetIndexFromPoint(ctx, ptPx)

        ' Check double click
        If IsDoubleClick(ptPx, idx) Then
            ' Ending the pointer gesture stops a following mouse move from turning the word
            ' selection into a drag selection.
            _selectionController.EndPointerGesture()
            Dim changed As Boolean = _controller.SelectWordAt(idx)
            ' The double click is recorded as the latest click, so the next click is compared
            ' against it.
            RememberClick(ptPx, idx)

            ' With no state change, the caret blink is still restarted and the control repainted,
            ' so the click always gives visible feedback.
            If changed Then
                AfterCaretMove(ctx)
            Else
                ResetCaretBlink()
                InvalidateVisual()
            End If

            Return True
        End If

        ' Starting the gesture sets DragSelecting, which OnMouseMove checks before extending the
        ' selection.
        _selectionController.BeginTextSelectionGesture()

        Dim startChanged As Boolean = _controller.BeginSelection(idx)
        RememberClick(ptPx, idx)

        If startChanged Then
            AfterCaretMove(ctx)
        Else
            ResetCaretBlink()
            InvalidateVisual()
        End If

        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext,
                                           ptPx As SKPoint,
                                           button As Integer) As Boolean
        ' Only the left button ends a gesture. When EndPointerGesture reports that no gesture was
        ' active, the release returns False.
        If button <> CInt(MouseButtons.Left) Then Return False

        'End Selection Gesture
        Dim wasDragSelecting As Boolean = _selectionController.DragSelecting
        ' DragSelecting is read first because EndPointerGesture ends the gesture that flag
        ' describes.
        If Not _selectionController.EndPointerGesture() Then
            Return False
        End If

        If wasDragSelecting Then
            Dim idx As Integer = GetIndexFromPoint(ctx, ptPx)
            Dim changed As Boolean

            ' If the controller's selection gesture has already ended, for example after a
            ' double-click word selection, the release only places the caret instead of extending
            ' a selection.
            If _controller.HasActiveSelectionGesture Then
                changed = _controller.ExtendSelectionTo(idx)
            Else
                changed = _controller.SetCaret(idx)
            End If

            ' EndSelectionGesture is placed first in the OrElse so that it is called even when the
            ' position already changed, and its own change flag is merged in.
            changed = _controller.EndSelectionGesture() OrElse changed

            If changed Then
                AfterCaretMove(ctx)
            Else
                ResetCaretBlink()
                InvalidateVisual()
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only multiline mode claims the wheel, so a single-line box leaves wheel input to its parent.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing Then Return False
        If Not Enabled Then Return False
        Return _multilineController.Enabled
    End Function

    ''' <summary>
    ''' Computes, without changing anything, the offset OnMouseWheel would reach after clamping, and
    ''' returns True only if that moves by more than 0.01 px. With TotalHeight 300 and content
    ''' height 100, maxScroll is 200; at offset 200 a downward wheel wants 248, which clamps to 200,
    ''' so the call returns False and the wheel can go to an outer scroller.
    ''' </summary>
    Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then Return False
        If delta = 0 Then Return False

        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F OrElse contentR.Height <= 2F Then Return False

        Dim layout As DRAVOLIOTextParagraphLayout = BuildCurrentParagraphLayout(ctx)
        If layout Is Nothing Then Return False

        Dim maxScroll As Single = Math.Max(0F, layout.TotalHeight - contentR.Height)
        If maxScroll <= 0.01F Then Return False

        Dim [step] As Single = ResolveMultilineWheelStepPx(ctx)
        Dim desired As Single = _multilineController.VerticalScrollOffsetPx
        ' A positive wheel delta scrolls toward the top by lowering the offset, and a negative
        ' delta scrolls down.
        If delta > 0 Then
            desired -= [step]
        ElseIf delta < 0 Then
            desired += [step]
        Else
            Return False
        End If

        If desired < 0F Then desired = 0F
        If desired > maxScroll Then desired = maxScroll

        Return Math.Abs(desired - _multilineController.VerticalScrollOffsetPx) > 0.01F
    End Function

    ''' <summary>
    ''' The offset is not clamped to the content here; DrawTextLayer calls EnsureScrollInRange on
    ''' the next render, which brings it back into range. Focus is requested even in single-line
    ''' mode.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
        If Not HasKeyboardFocus Then RequestFocus()

        If _multilineController.Enabled Then
            Dim [step] As Single = ResolveMultilineWheelStepPx(ctx)

            If delta > 0 Then
                _multilineController.ScrollVerticalBy(-[step])
            ElseIf delta < 0 Then
                _multilineController.ScrollVerticalBy([step])
            End If

            InvalidateTextLayout()
            InvalidateVisual()
        End If

        ResetCaretBlink()
    End Sub

    ''' <summary>
    ''' Uses 48 px when no context or paint exists; otherwise three line heights with a 16 px floor.
    ''' A 20 px line gives 60 px, and a 4 px line gives 12, which is raised to 16.
    ''' </summary>
    Private Function ResolveMultilineWheelStepPx(ctx As DRAVOLIOThemeContext) As Single
        Dim [step] As Single = 48F
        If ctx Is Nothing Then Return [step]

        Dim paint As SKPaint = CreateTextPaint(ctx)
        If paint Is Nothing Then Return [step]

        Dim metrics As SKFontMetrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
        [step] = Math.Max(16F, DRAVOLIOTextMetrics.ResolveLineHeight(metrics, paint) * 3F)
        Return [step]
    End Function

    ''' <summary>
    ''' Records the four state values first, so that a change ExtendSelectionTo does not report can
    ''' still be caught by comparison.
    ''' </summary>
    Private Sub HandleDragSelectionMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        If ctx Is Nothing Then Return

        Dim previousCaret As Integer = _state.CaretIndex
        Dim previousStart As Integer = _state.SelectionStart
        Dim previousLength As Integer = _state.SelectionLength
        Dim previousAnchor As Integer = _state.SelectionAnchor

        Dim idx As Integer = GetIndexFromPoint(ctx, ptPx)
        ' A pointer past the left or right edge forces AfterCaretMove even when the index is
        ' unchanged, so EnsureCaretVisible keeps scrolling the text while the user drags beyond
        ' the box.
        If _controller.ExtendSelectionTo(idx) OrElse IsPointerOutsideContentHorizontally(ctx, ptPx) Then
            AfterCaretMove(ctx)
            Return
        End If

        If previousCaret <> _state.CaretIndex OrElse
           previousStart <> _state.SelectionStart OrElse
           previousLength <> _state.SelectionLength OrElse
           previousAnchor <> _state.SelectionAnchor Then
            AfterCaretMove(ctx)
        End If
    End Sub

    ''' <summary>
    ''' Very narrow content, 2 px or less, counts as inside, which stops edge-driven scrolling on a
    ''' collapsed box.
    ''' </summary>
    Private Function IsPointerOutsideContentHorizontally(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing Then Return False

        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F Then Return False

        Return ptPx.X < contentR.Left OrElse ptPx.X > contentR.Right
    End Function

#End Region

#Region "Keyboard Input"

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean

        ' Multiline mode handles Enter, Up, Down, Home and End itself. Ctrl+Enter, Ctrl+Home and
        ' Ctrl+End fall through to the editing controller along with every other key.
        If _multilineController.Enabled Then
            ' Modifiers are read from the live keyboard state at handling time, not from keyCode.
            Dim shift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
            Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control

            ' Enter inserts a single LF, which matches NormalizeLineEndings storing line breaks as
            ' LF only. A read-only box consumes the key without editing.
            If keyCode = Keys.Enter AndAlso Not ctrl Then
                If IsReadOnlyBox Then
                    HandleConsumedInput()
                    Return True
                End If

                HandleTextMutationResult(ctx, _controller.InsertText(Chr(10)))
                Return True
            ElseIf keyCode = Keys.Up Then
                HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, -1, shift))
                Return True
            ElseIf keyCode = Keys.Down Then
                HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, 1, shift))
                Return True
            ElseIf keyCode = Keys.Home AndAlso Not ctrl Then
                HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, moveToEnd:=False, extendSelection:=shift))
                Return True
            ElseIf keyCode = Keys.End AndAlso Not ctrl Then
                HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, moveToEnd:=True, extendSelection:=shift))
                Return True
            End If
        End If

        ' The editing controller receives a fresh input context plus the current modifier keys,
        ' and its result both drives the refresh and tells the caller whether the key was handled.
        Dim result As DRAVOLIOTextInputPipelineResult =
        _editingController.ProcessKey(CreateTextInputContext(ctx), keyCode, Control.ModifierKeys)
        ApplyInputPipelineResult(ctx, result)

        Return result.Handled
    End Function

    Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        Dim result As DRAVOLIOTextInputPipelineResult =
        Me._editingController.ProcessTextInput(CreateTextInputContext(ctx),
                                               text)
        Me.ApplyInputPipelineResult(ctx, result)

        Return result.Handled
    End Function

    ''' <summary>
    ''' A new context is built per call. It captures the current enabled, focus and read-only flags
    ''' as values and exposes callbacks into this control. The caret-move callback closes over ctx
    ''' so visual navigation uses the same theme context.
    ''' </summary>
    Private Function CreateTextInputContext(ctx As DRAVOLIOThemeContext) As DRAVOLIOTextInputContext
        Return New DRAVOLIOTextInputContext() With {
            .Controller = _controller,
            .IsEnabled = Enabled,
            .HasKeyboardFocus = HasKeyboardFocus,
            .IsReadOnly = IsReadOnlyBox,
            .RequestFocus = Sub()
                                ' Focus is requested only when missing, so the editing controller
                                ' can call this freely.
                                If Not HasKeyboardFocus Then
                                    RequestFocus()
                                End If
                            End Sub,
            .GetRemainingCapacity = Function() GetRemainingCapacity(),
            .NormalizeIncomingText = Function(value As String, allowedSpace As Integer) NormalizeIncomingText(value, allowedSpace),
            .CopySelection = Function() CopySelection(),
            .CutSelection = Function() CutSelection(),
            .PasteClipboard = Function() PasteClipboard(),
            .MoveVisualCaret = Function(direction As Integer, extendSelection As Boolean) MoveCaretVisual(ctx, direction, extendSelection),
            .BeginComposition = Function(value As String, selectionStart As Integer, selectionLength As Integer) _controller.BeginComposition(value, selectionStart, selectionLength),
            .UpdateComposition = Function(value As String, selectionStart As Integer, selectionLength As Integer) _controller.UpdateComposition(value, selectionStart, selectionLength),
            .CommitComposition = Function(value As String) _controller.CommitComposition(value),
            .CancelComposition = Function() _controller.CancelComposition()
        }
    End Function

    ''' <summary>
    ''' Nothing or an unhandled result is ignored. Caret, text, consumed and composition kinds each
    ''' go to their own refresh handler, and only TextChanged results end in RaiseTextChanged.
    ''' </summary>
    Private Sub ApplyInputPipelineResult(ctx As DRAVOLIOThemeContext, result As DRAVOLIOTextInputPipelineResult)
        If result Is Nothing OrElse Not result.Handled Then Return

        Select Case result.Kind
            Case DRAVOLIOTextInputPipelineResultKind.CaretChanged
                HandleCaretMutationResult(ctx, result.Changed)

            Case DRAVOLIOTextInputPipelineResultKind.TextChanged
                HandleTextMutationResult(ctx, result.Changed)

            Case DRAVOLIOTextInputPipelineResultKind.Consumed
                HandleConsumedInput()

            Case DRAVOLIOTextInputPipelineResultKind.VisualChanged
                HandleCompositionVisualResult(ctx, result.Changed)
        End Select
    End Sub

    ''' <summary>
    ''' Requires an enabled control and an available theme context. The composition callback and the
    ''' candidate-point callback both capture that context for the lifetime of the message.
    ''' </summary>
    Public Function ProcessWin32ImeMessage(hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASTextInputControl.ProcessWin32ImeMessage
        If Not Enabled Then Return False

        Dim ctx As DRAVOLIOThemeContext = TryGetContext()
        If ctx Is Nothing Then Return False

        Return _imeController.ProcessWin32Message(
            hwnd,
            message,
            wParam,
            lParam,
            Enabled,
            Function(command As DRAVOLIOTextCompositionCommand) ProcessImeCompositionCommand(ctx, command),
            Function() GetImeCandidatePointPx(ctx))
    End Function

    Private Function ProcessImeCompositionCommand(ctx As DRAVOLIOThemeContext,
                                                  command As DRAVOLIOTextCompositionCommand) As Boolean
        ' The result is checked for Nothing again before reading Handled because
        ' ApplyInputPipelineResult tolerates a missing result.
        If command Is Nothing Then Return False

        Dim result As DRAVOLIOTextInputPipelineResult =
            _editingController.ProcessComposition(CreateTextInputContext(ctx), command)
        ApplyInputPipelineResult(ctx, result)

        Return result IsNot Nothing AndAlso result.Handled
    End Function

    ''' <summary>
    ''' Places the IME candidate window with the inline layout and the controller's horizontal
    ''' scroll offset; without a context it falls back to the origin.
    ''' </summary>
    Private Function GetImeCandidatePointPx(ctx As DRAVOLIOThemeContext) As SKPoint
        If ctx Is Nothing Then Return New SKPoint(0F, 0F)

        Dim contentR As SKRect = GetContentRectPx(ctx)
        Dim paint As SKPaint = CreateTextPaint(ctx)
        Dim drawText As String = GetDisplayText()
        Dim isRtl As Boolean = ResolveIsRtl(drawText)

        Return _imeController.ResolveCandidatePoint(
            ctx,
            contentR,
            paint,
            _layoutEngine,
            _state,
            _controller.ScrollOffsetPx,
            drawText,
            isRtl)
    End Function

    Private Function GetSelectedText() As String
        Return _state.SelectedText
    End Function

    Private Function CopySelection() As Boolean
        Return _clipboardController.CopySelection(_state)
    End Function

    Private Function CutSelection() As Boolean
        ' Cutting receives the read-only flag so the clipboard controller can copy without
        ' removing text from a read-only box.
        Return _clipboardController.CutSelection(_state, _controller, IsReadOnlyBox)
    End Function

    Private Function PasteClipboard() As Boolean
        ' Pasted text goes through the same capacity limit and normalisation as typed text, so
        ' filtering, line-break handling and MaxLength truncation stay consistent.
        Return _clipboardController.PasteClipboard(
            _controller,
            IsReadOnlyBox,
            Function() GetRemainingCapacity(),
            Function(value As String, allowedSpace As Integer) NormalizeIncomingText(value, allowedSpace))
    End Function

    ''' <summary>
    ''' Moves in visual order, which matters for right-to-left text where the next index on screen
    ''' is not the next index in the string. The result compares the four state values before and
    ''' after, instead of relying on the controller's return values.
    ''' </summary>
    Private Function MoveCaretVisual(ctx As DRAVOLIOThemeContext, direction As Integer, extendSelection As Boolean) As Boolean
        If ctx Is Nothing Then Return False

        Dim oldCaret As Integer = _state.CaretIndex
        Dim oldSelStart As Integer = _state.SelectionStart
        Dim oldSelLen As Integer = _state.SelectionLength
        Dim oldSelAnchor As Integer = _state.SelectionAnchor

        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F Then
            Return False
        End If

        Dim paint As SKPaint = CreateTextPaint(ctx)
        If paint Is Nothing Then
            Return False
        End If

        Dim drawText As String = GetDisplayText()
        Dim isRtl As Boolean = ResolveIsRtl(drawText)
        Dim inlineLayout As DRAVOLIOTextInlineLayout = _layoutEngine.BuildInlineLayout(
            contentR,
            paint,
            _controller.ScrollOffsetPx,
            isRtl,
            drawText,
            _textCrispRendering)
        ' The inline layout is rebuilt with the current scroll offset and direction so the
        ' navigation sees the text as it is drawn.
        Dim nextCaret As Integer = inlineLayout.GetNextVisualCaretIndex(_state.CaretIndex, direction)
        If extendSelection Then
            _controller.ExtendSelectionTo(nextCaret)
        Else
            _controller.SetCaret(nextCaret)
        End If

        Return oldCaret <> _state.CaretIndex OrElse
               oldSelStart <> _state.SelectionStart OrElse
               oldSelLen <> _state.SelectionLength OrElse
               oldSelAnchor <> _state.SelectionAnchor
    End Function

    ''' <summary>
    ''' The preferred X is computed fresh from the current caret on each press, since the navigation
    ''' object is created per call, and is then used to pick the index on the line above or below.
    ''' </summary>
    Private Function MoveCaretMultilineVertical(ctx As DRAVOLIOThemeContext, direction As Integer, extendSelection As Boolean) As Boolean
        If ctx Is Nothing Then Return False

        Dim layout As DRAVOLIOTextParagraphLayout = BuildCurrentParagraphLayout(ctx)
        If layout Is Nothing Then Return False

        Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
        Dim caretIndex As Integer = _state.CaretIndex
        Dim preferredX As Single? = navigation.GetPreferredX(layout, caretIndex)
        Dim nextCaret As Integer = If(
            direction < 0,
            navigation.MoveVisualLineUp(layout, caretIndex, preferredX),
            navigation.MoveVisualLineDown(layout, caretIndex, preferredX))
        If extendSelection Then
            Return _controller.ExtendSelectionTo(nextCaret)
        End If

        Return _controller.SetCaret(nextCaret)
    End Function

    Private Function MoveCaretMultilineLineEdge(ctx As DRAVOLIOThemeContext,
                                                moveToEnd As Boolean,
                                                extendSelection As Boolean) As Boolean
        If ctx Is Nothing Then Return False

        Dim layout As DRAVOLIOTextParagraphLayout = BuildCurrentParagraphLayout(ctx)
        If layout Is Nothing Then Return False

        Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
        ' Targets the start or end of the visual line, which with word wrap can differ from the
        ' next LF in the text.
        Dim nextCaret As Integer = If(
            moveToEnd,
            navigation.MoveToVisualLineEnd(layout, _state.CaretIndex),
            navigation.MoveToVisualLineStart(layout, _state.CaretIndex))

        If extendSelection Then
            Return _controller.ExtendSelectionTo(nextCaret)
        End If

        Return _controller.SetCaret(nextCaret)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no context, when the content is 2 px or less in either
    ''' dimension, or when no paint can be made; callers treat Nothing as no movement. It uses the
    ''' same arguments as the layouts built in EnsureCaretVisible and EnsureScrollInRange.
    ''' </summary>
    Private Function BuildCurrentParagraphLayout(ctx As DRAVOLIOThemeContext) As DRAVOLIOTextParagraphLayout
        If ctx Is Nothing Then Return Nothing

        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F OrElse contentR.Height <= 2F Then Return Nothing

        Dim paint As SKPaint = CreateTextPaint(ctx)
        If paint Is Nothing Then Return Nothing

        Dim drawText As String = GetDisplayText()
        Return _layoutEngine.BuildParagraphLayout(
            contentR,
            paint,
            drawText,
            _multilineController.WordWrap,
            _multilineController.VerticalScrollOffsetPx,
            _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
            True,
            _textCrispRendering,
            _state.CaretIndex)
    End Function

    ''' <summary>
    ''' A caret key that changed nothing still restarts the blink and repaints, through
    ''' HandleConsumedInput.
    ''' </summary>
    Private Sub HandleCaretMutationResult(ctx As DRAVOLIOThemeContext, changed As Boolean)
        If changed Then
            AfterCaretMove(ctx)
        Else
            HandleConsumedInput()
        End If
    End Sub

    ''' <summary>
    ''' True is passed to AfterTextEdit because the change has already been checked here.
    ''' </summary>
    Private Sub HandleTextMutationResult(ctx As DRAVOLIOThemeContext, changed As Boolean)
        If changed Then
            AfterTextEdit(ctx, True)
        Else
            HandleConsumedInput()
        End If
    End Sub

    Private Sub HandleConsumedInput()
        ResetCaretBlink()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' The composition string is drawn as part of the text, so a changed composition drops the
    ''' cached layout; the control repaints in either case.
    ''' </summary>
    Private Sub HandleCompositionVisualResult(ctx As DRAVOLIOThemeContext, changed As Boolean)
        ResetCaretBlink()
        If changed Then
            InvalidateTextLayout()
        End If
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Caret moves invalidate the layout, scroll the caret into view, restart the blink and
    ''' repaint, but never raise TextChanged.
    ''' </summary>
    Private Sub AfterCaretMove(ctx As DRAVOLIOThemeContext)
        InvalidateTextLayout()
        EnsureCaretVisible(ctx)
        ResetCaretBlink()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' TextChanged is raised last, so handlers see the already scrolled and repainted state.
    ''' </summary>
    Private Sub AfterTextEdit(ctx As DRAVOLIOThemeContext, changed As Boolean)
        If changed Then
            InvalidateTextLayout()
            EnsureCaretVisible(ctx)
            ResetCaretBlink()
            InvalidateVisual()
            RaiseTextChanged()
        End If
    End Sub

#End Region

#Region "State Mutations"

    <System.ComponentModel.Browsable(True)>
    Public Overridable Property Text As String
        Get
            Return _state.Text
        End Get
        Set(value As String)
            ' Filtering, line-break handling for the current mode and MaxLength truncation run
            ' before the ordinal comparison. With single-line mode and MaxLength 5, "ab" CRLF
            ' "cdefg" becomes "abcdefg" and then "abcde".
            Dim clean As String = NormalizeAssignedText(value)
            If String.Equals(_state.Text, clean, StringComparison.Ordinal) Then
                Return
            End If

            ' The refresh runs only when the controller reports a change. TryGetContext may return
            ' Nothing before hosting, and EnsureCaretVisible then does nothing.
            If _controller.SetText(clean) Then
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
                RaiseTextChanged()
            End If
        End Set
    End Property

    Friend Property ClipboardService As IMASClipboardService
        Get
            Return _clipboardController.Service
        End Get
        Set(value As IMASClipboardService)
            ' The controller's reference is read back from _clipboardController.Service instead of
            ' from value, so both always hold the same service.
            _clipboardController.Service = value
            _controller.Clipboard = _clipboardController.Service
        End Set
    End Property

    Public Overridable Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, which DrawPlaceholderIfNeeded treats as no
            ' placeholder.
            Dim newValue As String = If(value, "")
            If Not String.Equals(_placeholder, newValue, StringComparison.Ordinal) Then
                _placeholder = newValue
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Validation state displayed by the input control.
    ''' This layer owns only validation visuals.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property ValidationState As DRAVOLIOTextValidationState
        Get
            Return _validationVisuals.State
        End Get
        Set(value As DRAVOLIOTextValidationState)
            ' Only a real change repaints. Rendering reads EffectiveValidationState, which a
            ' disabled control reports as None.
            If _validationVisuals.State <> value Then
                _validationVisuals.State = value
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Optional validation message for host feedback.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property ValidationMessage As String
        Get
            Return _validationVisuals.Message
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so the ordinal comparison and readers never
            ' see Nothing.
            Dim normalized As String = If(value, String.Empty)
            If Not String.Equals(_validationVisuals.Message, normalized, StringComparison.Ordinal) Then
                _validationVisuals.Message = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Overridable Property ShowValidationIndicator As Boolean
        Get
            Return _validationVisuals.ShowIndicator
        End Get
        Set(value As Boolean)
            If _validationVisuals.ShowIndicator <> value Then
                _validationVisuals.ShowIndicator = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Sub ClearValidation()
        ' Clear and SetValidation return whether anything changed, which keeps repeated calls from
        ' repainting.
        If _validationVisuals.Clear() Then
            InvalidateVisual()
        End If
    End Sub

    Public Sub SetValidation(state As DRAVOLIOTextValidationState,
                             Optional message As String = Nothing)
        If _validationVisuals.SetValidation(state, message) Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Multiline state of the text-box.
    ''' False keeps the normal single-line behaviour.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property Multiline As Boolean
        Get
            Return _multilineController.Enabled
        End Get
        Set(value As Boolean)
            ' A mode switch changes how text is laid out and scrolled, so the cached layout is
            ' dropped and the caret is scrolled into view in the new mode.
            If _multilineController.SetEnabled(value) Then
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Overridable Property MultilineWordWrap As Boolean
        Get
            Return _multilineController.WordWrap
        End Get
        Set(value As Boolean)
            ' Wrapping changes the visual lines, so the layout cache is dropped and the caret is
            ' brought back into view.
            If _multilineController.SetWordWrap(value) Then
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Advanced font profile used to resolve default/Latin/Arabic/Monospace text families.
    ''' Prefer the high-level UseArabicModernFontProfile/UseLatinModernFontProfile helpers in design-time.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Friend Overridable Property FontProfile As DRAVOLIOTextInputFontProfile
        Get
            Return _fontProfile
        End Get
        Set(value As DRAVOLIOTextInputFontProfile)
            ' Identity, not equality, decides whether anything changed. A Nothing value becomes
            ' the default profile, and the theme part of the cache is invalidated because fonts
            ' change how text is measured.
            If Not Object.ReferenceEquals(_fontProfile, value) Then
                _fontProfile = If(value, DRAVOLIOTextInputFontProfile.CreateDefault())
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Preferred text size in DIP. Zero keeps the current DRAVOLIOTypography size.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property TextFontSizeDip As Single
        Get
            Return _textFontSizeDip
        End Get
        Set(value As Single)
            ' NaN, infinities and negative values become 0, which means keep the typography size.
            ' Changes smaller than 0.01 DIP are ignored to avoid pointless cache invalidation.
            Dim clean As Single = If(Single.IsNaN(value) OrElse Single.IsInfinity(value), 0F, value)
            If clean < 0F Then clean = 0F

            If Math.Abs(_textFontSizeDip - clean) < 0.01F Then Return
            _textFontSizeDip = clean
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Enables pixel-safe text placement and text-size snapping in the shared text pipeline.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property TextCrispRendering As Boolean
        Get
            Return _textCrispRendering
        End Get
        Set(value As Boolean)
            ' Crisp rendering changes text size snapping and paint setup in CreateTextPaint, so
            ' the theme part of the cache is dropped.
            If _textCrispRendering = value Then Return
            _textCrispRendering = value
            InvalidateTextTheme()
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Simple default typeface family. Setting this also makes it the Latin and Arabic family.
    ''' </summary>
    Public Overridable Property TextFontFamily As String
        Get
            ' The getters tolerate a Nothing profile and return an empty string or False.
            Return If(_fontProfile?.DefaultFamily, String.Empty)
        End Get
        Set(value As String)
            EnsureFontProfile()
            ' The value is trimmed, and Nothing becomes empty; an empty family is still written to
            ' the profile.
            Dim clean As String = If(value, String.Empty).Trim()
            If String.Equals(_fontProfile.DefaultFamily, clean, StringComparison.Ordinal) Then Return

            ' One family is applied to the default, Latin and Arabic slots, monospace preference
            ' is switched off, and the fallback list is rebuilt with the chosen family first and a
            ' fixed list of common families after it.
            _fontProfile.DefaultFamily = clean
            _fontProfile.LatinFamily = clean
            _fontProfile.ArabicFamily = clean
            _fontProfile.PreferMonospace = False
            _fontProfile.ResetFallbacks({clean, "Segoe UI", "Tahoma", "Arial", "Noto Sans", "Noto Sans Arabic"})
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Font family used directly for Latin / ordinary UI text.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property LatinFontFamily As String
        Get
            Return If(_fontProfile?.LatinFamily, String.Empty)
        End Get
        Set(value As String)
            EnsureFontProfile()
            Dim clean As String = If(value, String.Empty).Trim()
            If String.Equals(_fontProfile.LatinFamily, clean, StringComparison.Ordinal) Then Return

            ' Unlike TextFontFamily, this adds the family to the existing fallbacks instead of
            ' rebuilding the list.
            _fontProfile.LatinFamily = clean
            _fontProfile.AddFallbacks({clean})
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Font family used directly for Arabic text.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property ArabicFontFamily As String
        Get
            Return If(_fontProfile?.ArabicFamily, String.Empty)
        End Get
        Set(value As String)
            EnsureFontProfile()
            Dim clean As String = If(value, String.Empty).Trim()
            If String.Equals(_fontProfile.ArabicFamily, clean, StringComparison.Ordinal) Then Return

            _fontProfile.ArabicFamily = clean
            _fontProfile.AddFallbacks({clean})
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Optional monospace family used by code/display editor experiences.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property MonospaceFontFamily As String
        Get
            Return If(_fontProfile?.MonospaceFamily, String.Empty)
        End Get
        Set(value As String)
            EnsureFontProfile()
            Dim clean As String = If(value, String.Empty).Trim()
            If String.Equals(_fontProfile.MonospaceFamily, clean, StringComparison.Ordinal) Then Return

            _fontProfile.MonospaceFamily = clean
            _fontProfile.AddFallbacks({clean})
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' When true, the font profile prefers the monospace family.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property PreferMonospaceFont As Boolean
        Get
            Return _fontProfile IsNot Nothing AndAlso _fontProfile.PreferMonospace
        End Get
        Set(value As Boolean)
            EnsureFontProfile()
            If _fontProfile.PreferMonospace = value Then Return
            _fontProfile.PreferMonospace = value
            InvalidateTextTheme()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Simple typography helper: set the main font family and an optional DIP size.
    ''' </summary>
    Public Sub SetTextFont(family As String, Optional sizeDip As Single = 0F)
        ' A size of 0 or less leaves the current text size unchanged; the same rule applies to
        ' every helper below that takes sizeDip.
        Me.TextFontFamily = family
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    ''' <summary>
    ''' Simple typography helper: configure the full font profile using plain font names.
    ''' </summary>
    Public Sub SetTextFontFamilies(defaultFamily As String,
                                   Optional latinFamily As String = Nothing,
                                   Optional arabicFamily As String = Nothing,
                                   Optional monospaceFamily As String = Nothing,
                                   Optional sizeDip As Single = 0F)
        ' A new profile object is built each time, so the identity check in the FontProfile setter
        ' always sees a change and invalidates.
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateCustom(defaultFamily, latinFamily, arabicFamily, monospaceFamily, False)
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    ''' <summary>
    ''' Simple Arabic setup using the Arabic modern font profile.
    ''' </summary>
    Public Sub UseArabicModernFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicModern()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Public Sub UseArabicReadingFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicReading()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Public Sub UseArabicClassicFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicClassic()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Public Sub UseLatinModernFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinModern()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Public Sub UseLatinSerifFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinSerif()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Public Sub UseLatinCodeFontProfile(Optional sizeDip As Single = 0F)
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinCode()
        If sizeDip > 0F Then Me.TextFontSizeDip = sizeDip
    End Sub

    Private Sub EnsureFontProfile()
        ' Guards the family setters, which write into the profile directly.
        If _fontProfile Is Nothing Then _fontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
    End Sub

    ''' <summary>
    ''' Internal syntax-highlighting provider used when the concrete input is configured as a code editor.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Friend Overridable Property SyntaxHighlighter As IMASTextSyntaxHighlighter
        Get
            Return _syntaxHighlighter
        End Get
        Set(value As IMASTextSyntaxHighlighter)
            ' A highlighter change only repaints, because highlighting is applied at draw time and
            ' the layout cache is left as it is.
            If Object.ReferenceEquals(_syntaxHighlighter, value) Then Return
            _syntaxHighlighter = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Enables syntax highlighting through the shared text render pipeline.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overridable Property SyntaxHighlightingEnabled As Boolean
        Get
            Return _syntaxHighlightingEnabled
        End Get
        Set(value As Boolean)
            If _syntaxHighlightingEnabled = value Then Return
            _syntaxHighlightingEnabled = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Restores the default font profile.
    ''' </summary>
    Public Sub UseDefaultFontProfile()
        Me.FontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
    End Sub

    ''' <summary>
    ''' Backward-compatible alias for Arabic-friendly setup.
    ''' </summary>
    Public Sub UseArabicFriendlyFontProfile()
        UseArabicModernFontProfile()
    End Sub

    ''' <summary>
    ''' Backward-compatible alias for code/display editor setup.
    ''' </summary>
    Public Sub UseCodeFontProfile()
        UseLatinCodeFontProfile()
    End Sub

    ''' <summary>
    ''' Read-only state of the input-box.
    ''' </summary>
    Public Overridable Property [ReadOnly] As Boolean
        Get
            Return _state.ReadOnly
        End Get
        Set(value As Boolean)
            ' Only repaints. The editing paths read the overridable IsReadOnlyBox, which by
            ' default returns this same state.
            If _controller.SetReadOnly(value) Then
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the system password character to mask the text.
    ''' </summary>
    Public Overridable Property UseSystemPasswordChar As Boolean
        Get
            Return _state.UseSystemPasswordChar
        End Get
        Set(value As Boolean)
            ' Masking changes the display text used for measuring, so the layout cache is dropped
            ' and the caret is re-scrolled.
            If _controller.SetUseSystemPasswordChar(value) Then
                InvalidateTextLayout()
                ResetCaretBlink()
                EnsureCaretVisible(TryGetContext())
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Native password mask character.
    ''' </summary>
    Public Overridable Property PasswordChar As Char
        Get
            Return _state.PasswordChar
        End Get
        Set(value As Char)
            If _controller.SetPasswordChar(value) Then
                InvalidateTextLayout()
                ResetCaretBlink()
                EnsureCaretVisible(TryGetContext())
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maximum allowed text length.
    ''' </summary>
    Public Overridable Property MaxLength As Integer
        Get
            Return _state.MaxLength
        End Get
        Set(value As Integer)
            ' The old text is captured because lowering the limit can shorten the text inside the
            ' controller. TextChanged is raised only when the text really differs, for example
            ' "abcdef" becoming "abcd" with a limit of 4.
            Dim oldText As String = _state.Text
            If _controller.SetMaxLength(value) Then
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()

                If Not String.Equals(oldText, _state.Text, StringComparison.Ordinal) Then
                    RaiseTextChanged()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CaretIndex As Integer
        Get
            Return _state.CaretIndex
        End Get
    End Property

    Public Property SelectionStart As Integer
        Get
            Return _state.SelectionStart
        End Get
        Set(value As Integer)
            ' Each setter keeps the other half of the selection and goes through SetSelection,
            ' which refreshes even when nothing changed.
            SetSelection(value, _state.SelectionLength)
        End Set
    End Property

    Public Property SelectionLength As Integer
        Get
            Return _state.SelectionLength
        End Get
        Set(value As Integer)
            SetSelection(_state.SelectionStart, value)
        End Set
    End Property

    Public ReadOnly Property SelectedText As String
        Get
            Return GetSelectedText()
        End Get
    End Property

    Public Sub FocusText()
        ' A disabled control neither takes focus nor repaints.
        If Not Enabled Then Return

        If Not HasKeyboardFocus Then RequestFocus()
        ResetCaretBlink()
        InvalidateVisual()
    End Sub

    Public Sub SelectAll()
        ' Always refreshes, whether or not the selection moved, and never raises TextChanged.
        _controller.SelectAll()
        EnsureCaretVisible(TryGetContext())
        ResetCaretBlink()
        InvalidateTextLayout()
        InvalidateVisual()
    End Sub

    Public Sub Clear()
        ' The scroll reset and TextChanged happen only when the controller actually cleared
        ' something.
        If _controller.Clear() Then
            _controller.ResetScroll()
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
            RaiseTextChanged()
        End If
    End Sub

    Public Sub AppendText(value As String)
        ' The caret moves to the end and the selection is cleared before the early return, so an
        ' append that adds nothing still leaves the caret at the end.
        _controller.MoveCaretTo(_state.Text.Length, False)
        _controller.ClearSelection()

        ' Truncated to the remaining capacity; with MaxLength 10 and 8 characters present,
        ' appending "hello" inserts "he".
        Dim addText As String = NormalizeIncomingText(value, GetRemainingCapacity())
        If addText.Length = 0 Then Return

        Dim ctx As DRAVOLIOThemeContext = TryGetContext()

        If _controller.InsertText(addText) Then
            EnsureCaretVisible(ctx)
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
            RaiseTextChanged()
        End If
    End Sub

    Public Sub SetSelection(start As Integer, length As Integer)
        _controller.SetSelection(start, length)
        EnsureCaretVisible(TryGetContext())
        ResetCaretBlink()
        InvalidateTextLayout()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        MyBase.OnMouseCancel(ctx)

        ' The controller's selection gesture is ended whether or not the pointer flags changed,
        ' and a repaint follows only when those flags did change.
        Dim changed As Boolean = _selectionController.CancelPointerState()
        _controller.EndSelectionGesture()
        If changed Then
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        MyBase.OnHostLostFocus(ctx)

        Dim changed As Boolean = _selectionController.CancelPointerState()
        _controller.EndSelectionGesture()
        ' Hides the caret immediately so a blink phase is not left drawn after the host window
        ' loses focus.
        _renderResources.Caret.Hide()
        If changed Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Returning True lets this control take keyboard focus from clicks and from focus navigation.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return False
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        MyBase.OnGotKeyboardFocus()
        ResetCaretBlink()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        MyBase.OnLostKeyboardFocus()
        ' Ends gestures on both controllers and always repaints so the caret and focus styling go
        ' away together.
        _selectionController.ClearFocusGestureState()
        _controller.EndSelectionGesture()
        _renderResources.Caret.Hide()
        InvalidateVisual()
    End Sub

    Public ReadOnly Property PreferredFocusControl As DRAVOLIOControlBase Implements IMASDefaultFocusProvider.PreferredFocusControl
        Get
            ' The box names itself as the default focus target, and FocusDefaultInput routes
            ' through FocusText, which respects Enabled.
            Return Me
        End Get
    End Property

    Public Function FocusDefaultInput() As Boolean Implements IMASDefaultFocusProvider.FocusDefaultInput
        FocusText()
        Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Render resources are released only on explicit disposal; the base class is disposed
            ' in either case.
            _renderResources.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Layout / Render"

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout queries run the full intrinsic measure with the current SizeIntent and take
        ' one field of the result.
        Return MeasureIntrinsicSize(CreateSizeContextFromLayoutContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContextFromLayoutContext(context), SizeIntent).MinSize
    End Function

    Private Shared Function CreateSizeContextFromLayoutContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' Without a layout context a default context is used; otherwise the available size is kept
        ' with default density and a scale of 1.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return New DRAVOLIOSizeContext(context.AvailableSize, DRAVOLIOControlDensity.Default, 1F, Nothing)
    End Function

    ''' <summary>
    ''' The desired and minimum sizes depend only on the available size, the multiline flag, the
    ''' left icon and the right reserve, not on the text. The maximum size is unbounded.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                         intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim isMultiline As Boolean = _multilineController.Enabled
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTextInputDesiredSize(measureContext.AvailableSize, isMultiline)
        Dim min As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTextInputMinimumSize(isMultiline)
        Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTextInputContentInset(HasLeftIcon, RightReservedWidthDip)

        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            min,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            measureContext,
            False,
            False,
            contentInset,
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateVerticalTouchHitOverflowInset(desired, measureContext.Density),
            False)
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   pixelBounds As SKRect)
        ' Nothing is drawn for a missing canvas or context, or for bounds 1 px or smaller.
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If pixelBounds.Width <= 1F OrElse pixelBounds.Height <= 1F Then Return

        ' The contract is resolved through ResolveContractOrThrow, and the render scope then
        ' requires at least one of the listed layers.
        Dim resolvedContract As DRAVOLIOResolvedComponentContract = ResolveInputContract()
        If resolvedContract Is Nothing Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
            "DRAVOLIOInputBoxSkiaBase",
            resolvedContract,
            Me.GetType(),
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Focus,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Focus,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Border)

        ' Advancing the blink before drawing lets the caret visibility match this frame;
        ' UpdateCaretBlink repaints when the blink phase changes.
        UpdateCaretBlink()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim th As IMASInputTheme = ctx.InputTheme
        If th Is Nothing Then Return

        Dim hasFocus As Boolean = HasKeyboardFocus
        Dim isDisabled As Boolean = Not Enabled

        Dim inputResolvedMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
        Dim baseRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, inputResolvedMetrics)
        ' The snapped surface rectangle can collapse at tiny sizes, and in that case nothing
        ' further is drawn.
        If baseRect.Width <= 1F OrElse baseRect.Height <= 1F Then Return

        ' The shadow is skipped for disabled controls and when the app theme has no foundation
        ' surface.
        If Not isDisabled Then
            Dim appTheme = ctx.Theme
            If appTheme IsNot Nothing AndAlso DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface IsNot Nothing Then
                _renderResources.Shadow.DrawLayeredShadow(
                    canvas,
                    baseRect,
                    resolvedContract,
                    dpi,
                    DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface)
            End If
        End If

        _renderResources.Surface.DrawInputSurface_SSOT(
            canvas,
            ctx,
            baseRect,
            dpi,
            _selectionController.Hover,
            _selectionController.Pressed,
            hasFocus,
            isDisabled,
            resolvedContract,
            IsReadOnlyBox)

        DrawValidationIndicator(canvas, ctx, baseRect, dpi, hasFocus, isDisabled)

        If HasLeftIcon Then
            Dim leftIconR As SKRect = InputLayoutPrimitives.ComputeInputIconSlotRect(baseRect, dpi)
            DrawLeftIcon(canvas, leftIconR, dpi)
        End If

        ' The right accessory is drawn only when some width is reserved and the computed slot is
        ' larger than 1 px.
        If RightReservedWidthDip > 0F Then
            Dim rightR As SKRect = InputLayoutPrimitives.ComputeInputRightAccessoryRect(baseRect, dpi, RightReservedWidthDip)
            If rightR.Width > 1F AndAlso rightR.Height > 1F Then
                DrawRightAdornment(canvas, ctx, rightR, dpi)
            End If
        End If

        ' The text area comes from GetContentRectPx, not from baseRect, so layout slot bounds can
        ' override the fallback geometry.
        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F OrElse contentR.Height <= 2F Then Return

        DrawTextLayer(canvas, ctx, th, contentR, dpi, hasFocus, isDisabled)
    End Sub

    Private Function ResolveInputContract() As DRAVOLIOResolvedComponentContract
        Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(Me.GetType())
    End Function

    Private Sub DrawTextLayer(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              th As IMASInputTheme,
                              contentR As SKRect,
                              dpi As Single,
                              hasFocus As Boolean,
                              isDisabled As Boolean)
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If th Is Nothing Then Return
        If contentR.Width <= 2F OrElse contentR.Height <= 2F Then Return

        Dim paint As SKPaint = CreateTextPaint(ctx)
        If paint Is Nothing Then Return

        Dim drawText As String = GetDisplayText()
        Dim isRtl As Boolean = ResolveIsRtl(drawText)
        Dim runtimeStamp = DRAVOLIORuntimeEnvironmentStampBuilder.FromThemeContextAndTextDirection(ctx, isRtl).Build()
        ' Scroll offsets are clamped before the snapshot is requested, so the cached layout is
        ' built from in-range offsets.
        EnsureScrollInRange(contentR, paint, drawText, isRtl)

        ' The clip is restored in Finally, so an exception in a renderer cannot leave the canvas
        ' clipped to the text area.
        Dim save As Integer = canvas.Save()
        Try
            canvas.ClipRect(contentR, SKClipOperation.Intersect, False)

            Dim snapshot As DRAVOLIOTextInputLayoutSnapshot =
                GetOrBuildTextSnapshot(_state, _layoutEngine, paint, contentR, _controller.ScrollOffsetPx, runtimeStamp)

            ' The placeholder is drawn when the snapshot's display text is empty;
            ' DrawPlaceholderIfNeeded still hides it while focused.
            If String.IsNullOrEmpty(snapshot.DisplayText) Then
                DrawPlaceholderIfNeeded(canvas, ctx, th, contentR, dpi, hasFocus)
            End If

            ' Four renderers cover multiline or single-line crossed with styled or plain text. The
            ' caret is drawn only when focused and in the visible blink phase.
            If _multilineController.Enabled AndAlso snapshot.ParagraphLayout IsNot Nothing Then
                If _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                    _renderResources.MultilineStyledRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _renderResources.Caret.IsVisible,
                        _syntaxHighlighter,
                        _fontProfile)
                Else
                    _renderResources.MultilineRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _renderResources.Caret.IsVisible)
                End If
            Else
                If _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                    _renderResources.StyledRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _renderResources.Caret.IsVisible,
                        _syntaxHighlighter,
                        _fontProfile)
                Else
                    _renderResources.SingleLineRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _renderResources.Caret.IsVisible)
                End If
            End If
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    Private Sub DrawPlaceholderIfNeeded(canvas As SKCanvas,
                                        ctx As DRAVOLIOThemeContext,
                                        th As IMASInputTheme,
                                        contentR As SKRect,
                                        dpi As Single,
                                        hasFocus As Boolean)
        ' Hidden while focused, so the hint disappears as soon as the user can type.
        If hasFocus Then Return
        If String.IsNullOrEmpty(_placeholder) Then Return

        Dim placeholderIsRtl As Boolean
        ' Direction detection failures are swallowed, and the placeholder is then drawn
        ' left-aligned.
        Try
            placeholderIsRtl = DRAVOLIOShapedText.IsRtl(_placeholder)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            placeholderIsRtl = False
        End Try

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _placeholder,
            contentR,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.FieldPlaceholder,
            th.Text.Placeholder,
            If(placeholderIsRtl,
               TypographyTextPrimitives.TextAlign.Right,
               TypographyTextPrimitives.TextAlign.Left),
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
    End Sub

    ''' <summary>
    ''' Draws the validation state as a compact vector feedback indicator.
    ''' </summary>
    Private Sub DrawValidationIndicator(canvas As SKCanvas,
                                        ctx As DRAVOLIOThemeContext,
                                        bounds As SKRect,
                                        dpi As Single,
                                        hasFocus As Boolean,
                                        isDisabled As Boolean)
        ' Draws a rounded bar along the bottom edge, inset by 6 px times DPI on each side. Its
        ' thickness is 2.25 focused or 1.65 unfocused times the safe DPI, with a 1 px minimum; at
        ' DPI 2 and focused it is 4.5 px.
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If isDisabled Then Return
        If Not _validationVisuals.ShowIndicator Then Return

        Dim state As DRAVOLIOTextValidationState = EffectiveValidationState
        If state = DRAVOLIOTextValidationState.None Then Return
        If bounds.Width <= 2F OrElse bounds.Height <= 2F Then Return

        Dim accent As SKColor = ResolveValidationColor(ctx, state)
        Dim thickness As Single = If(hasFocus, 2.25F, 1.65F) * PixelSnap.SafeDpi(dpi)
        thickness = Math.Max(1F, thickness)

        Dim r As New SKRect(bounds.Left + 6F * dpi, bounds.Bottom - thickness,
                            bounds.Right - 6F * dpi, bounds.Bottom)
        ' A box narrower than twice the inset gives no bar.
        If r.Right <= r.Left Then Return

        Using pen As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent}
            canvas.DrawRoundRect(r, thickness, thickness, pen)
        End Using

        ' Only Error and Warning add the corner dot; Success and Information show just the bar.
        If state = DRAVOLIOTextValidationState.Error OrElse state = DRAVOLIOTextValidationState.Warning Then
            DrawValidationDot(canvas, bounds, dpi, accent)
        End If
    End Sub

    ''' <summary>
    ''' Centres the dot 10 px times DPI in from the top-right corner with a radius of at least 2 px;
    ''' at DPI 1 that is radius 2.4 at Right minus 10 and Top plus 10.
    ''' </summary>
    Private Shared Sub DrawValidationDot(canvas As SKCanvas,
                                         bounds As SKRect,
                                         dpi As Single,
                                         color As SKColor)
        Dim s As Single = PixelSnap.SafeDpi(dpi)
        Dim radius As Single = Math.Max(2F, 2.4F * s)
        Dim cx As Single = bounds.Right - 10F * s
        Dim cy As Single = bounds.Top + 10F * s

        If cx <= bounds.Left OrElse cy >= bounds.Bottom Then Return

        Using pen As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color}
            canvas.DrawCircle(cx, cy, radius, pen)
        End Using
    End Sub

    Private Shared Function ResolveValidationColor(ctx As DRAVOLIOThemeContext,
                                                   state As DRAVOLIOTextValidationState) As SKColor
        ' A missing semantic theme, None, or any other state gives Transparent, so nothing visible
        ' is painted.
        If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing Then Return SKColors.Transparent

        Select Case state
            Case DRAVOLIOTextValidationState.Success
                Return ctx.SemanticTheme.Success.WithAlpha(230)
            Case DRAVOLIOTextValidationState.Warning
                Return ctx.SemanticTheme.Warning.WithAlpha(235)
            Case DRAVOLIOTextValidationState.Error
                Return ctx.SemanticTheme.Danger.WithAlpha(235)
            Case DRAVOLIOTextValidationState.Information
                Return ctx.SemanticTheme.Info.WithAlpha(220)
            Case Else
                Return SKColors.Transparent
        End Select
    End Function

#End Region

#Region "Text Layout / Metrics"

    ''' <summary>
    ''' Returns 0 without a context or paint. Multiline mode hit-tests the paragraph layout with
    ''' both scroll offsets, and single-line mode also needs the text direction for right-to-left
    ''' layout.
    ''' </summary>
    Private Function GetIndexFromPoint(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Integer
        If ctx Is Nothing Then Return 0

        Dim contentR As SKRect = GetContentRectPx(ctx)
        Dim textPaint As SKPaint = CreateTextPaint(ctx)
        If textPaint Is Nothing Then Return 0

        Dim drawText As String = GetDisplayText()

        If _multilineController.Enabled Then
            Return _layoutEngine.GetMultilineIndexFromPoint(
                contentR,
                textPaint,
                ptPx,
                drawText,
                _multilineController.WordWrap,
                _multilineController.VerticalScrollOffsetPx,
                _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                _textCrispRendering)
        End If

        Dim isRtl As Boolean = ResolveIsRtl(drawText)
        Return _layoutEngine.GetIndexFromPoint(contentR, textPaint, _controller.ScrollOffsetPx, ptPx, isRtl, drawText, _textCrispRendering)
    End Function

    Private Function GetCaretX(contentR As SKRect, pText As SKPaint, isRtl As Boolean, drawText As String) As Single
        Return _layoutEngine.GetCaretX(contentR, pText, _controller.ScrollOffsetPx, _state.CaretIndex, isRtl, drawText, _textCrispRendering)
    End Function

    Private Function GetCaretXForIndex(contentR As SKRect, pText As SKPaint, index As Integer, isRtl As Boolean, drawText As String) As Single
        Return _layoutEngine.GetCaretXForIndex(contentR, pText, _controller.ScrollOffsetPx, index, isRtl, drawText, _textCrispRendering)
    End Function

#End Region

#Region "Scroll / Selection Helpers"

    ''' <summary>
    ''' Content 2 px wide or less resets scrolling. Multiline mode only changes the vertical offset
    ''' and drops the layout when it moves; single-line mode lets the controller adjust its own
    ''' horizontal offset.
    ''' </summary>
    Private Sub EnsureCaretVisible(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing Then Return

        Dim contentR As SKRect = GetContentRectPx(ctx)
        If contentR.Width <= 2F Then
            _controller.ResetScroll()
            Return
        End If

        Dim paint As SKPaint = CreateTextPaint(ctx)
        If paint Is Nothing Then Return

        Dim drawText As String = GetDisplayText()
        If _multilineController.Enabled Then
            Dim layout As DRAVOLIOTextParagraphLayout = _layoutEngine.BuildParagraphLayout(
                contentR,
                paint,
                drawText,
                _multilineController.WordWrap,
                _multilineController.VerticalScrollOffsetPx,
                _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                True,
                _textCrispRendering,
                _state.CaretIndex)
            Dim newVerticalOffset As Single = _multilineViewport.EnsureCaretVisible(contentR, layout, _state.CaretIndex, _multilineController.VerticalScrollOffsetPx)
            If _multilineController.SetVerticalScrollOffset(newVerticalOffset) Then
                InvalidateTextLayout()
            End If
            Return
        End If

        Dim isRtl As Boolean = ResolveIsRtl(drawText)
        _controller.EnsureCaretVisible(_layoutEngine, contentR, paint, isRtl, drawText, _textCrispRendering)
    End Sub

    ''' <summary>
    ''' Runs during rendering. Like EnsureCaretVisible it builds the same paragraph layout in
    ''' multiline mode, but it only clamps the offset to the content instead of following the caret.
    ''' </summary>
    Private Sub EnsureScrollInRange(contentR As SKRect,
                                    pText As SKPaint,
                                    drawText As String,
                                    isRtl As Boolean)
        If _multilineController.Enabled Then
            Dim layout As DRAVOLIOTextParagraphLayout = _layoutEngine.BuildParagraphLayout(
                contentR,
                pText,
                drawText,
                _multilineController.WordWrap,
                _multilineController.VerticalScrollOffsetPx,
                _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                True,
                _textCrispRendering,
                _state.CaretIndex)
            Dim newVerticalOffset As Single = _multilineViewport.EnsureScrollInRange(contentR, layout, _multilineController.VerticalScrollOffsetPx)
            If _multilineController.SetVerticalScrollOffset(newVerticalOffset) Then
                InvalidateTextLayout()
            End If
            Return
        End If

        _controller.EnsureScrollInRange(_layoutEngine, contentR, pText, isRtl, drawText)
    End Sub

    ''' <summary>
    ''' Both click helpers delegate to the selection controller, which keeps the last click position
    ''' and index.
    ''' </summary>
    Private Function IsDoubleClick(ptPx As SKPoint, idx As Integer) As Boolean
        Return _selectionController.IsDoubleClick(ptPx, idx)
    End Function

    Private Sub RememberClick(ptPx As SKPoint, idx As Integer)
        _selectionController.RememberClick(ptPx, idx)
    End Sub

#End Region

#Region "Helpers / Debug"

    Private Function NormalizeAssignedText(value As String) As String
        ' A MaxLength of 0 or less means no length limit for assigned text.
        Dim clean As String = NormalizeTextForInputMode(FilterIncomingText(If(value, String.Empty)))
        If _state.MaxLength > 0 AndAlso clean.Length > _state.MaxLength Then
            clean = clean.Substring(0, _state.MaxLength)
        End If

        Return clean
    End Function

    Private Function NormalizeIncomingText(value As String,
                                           allowedSpace As Integer) As String
        ' The subclass filter runs before line-break handling, so FilterIncomingText sees the raw
        ' line breaks.
        Dim clean As String = NormalizeTextForInputMode(FilterIncomingText(If(value, String.Empty)))

        ' No remaining space yields an empty string, which AppendText treats as nothing to do.
        If allowedSpace <= 0 Then Return ""
        If clean.Length > allowedSpace Then clean = clean.Substring(0, allowedSpace)

        Return clean
    End Function

    Private Function GetRemainingCapacity() As Integer
        Return _state.GetRemainingCapacity()
    End Function

    Private Function GetDisplayText() As String
        Return _state.DisplayText
    End Function

    ''' <summary>
    ''' Prefers the layout slot bounds, converted to pixels, inset by the interaction ring and
    ''' half-pixel snapped. When that rectangle is 1 px or smaller it falls back to the pixel
    ''' bounds, which also subtract the left icon and the right reserved width.
    ''' </summary>
    Private Function GetContentRectPx(ctx As DRAVOLIOThemeContext) As SKRect
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim slotRect As SKRect = ResolveSlotContentRectPx(ctx, dpi)
        If slotRect.Width > 1F AndAlso slotRect.Height > 1F Then
            Return slotRect
        End If

        Return ResolveLegacyContentRectPx(ctx, dpi)
    End Function

    Private Function ResolveSlotContentRectPx(ctx As DRAVOLIOThemeContext,
                                              dpi As Single) As SKRect
        Dim logicalSlotBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
        If logicalSlotBounds.IsEmpty OrElse
           logicalSlotBounds.Width <= 1F OrElse
           logicalSlotBounds.Height <= 1F Then
            Return SKRect.Empty
        End If

        ' Logical bounds become pixels by multiplying each edge by DPI; 10, 5, 210, 37 at DPI 1.5
        ' become 15, 7.5, 315, 55.5.
        Dim slotBoundsPx As New SKRect(
            logicalSlotBounds.Left * dpi,
            logicalSlotBounds.Top * dpi,
            logicalSlotBounds.Right * dpi,
            logicalSlotBounds.Bottom * dpi)
        Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
        Dim visualInset As Single = Math.Max(0F, metrics.RingPathInsetPx)
        Dim surfaceRect As New SKRect(
            slotBoundsPx.Left + visualInset,
            slotBoundsPx.Top + visualInset,
            slotBoundsPx.Right - visualInset,
            slotBoundsPx.Bottom - visualInset)
        If surfaceRect.Width <= 1F OrElse surfaceRect.Height <= 1F Then
            Return SKRect.Empty
        End If

        Return PixelSnap.SnapRectHalf(surfaceRect)
    End Function

    Private Function ResolveLegacyContentRectPx(ctx As DRAVOLIOThemeContext,
                                                dpi As Single) As SKRect
        Dim pixelBounds As SKRect = GetPixelBounds(ctx)
        Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
        Dim baseRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, metrics)

        Return InputLayoutPrimitives.ComputeInputContentRect(baseRect, dpi, HasLeftIcon, RightReservedWidthDip)
    End Function

    ''' <summary>
    ''' Builds a field-text paint in the state colour, applies the font profile against the current
    ''' text, the optional DIP size and crisp snapping, then returns the cache's instance. The
    ''' locally built paint is always disposed in Finally.
    ''' </summary>
    Private Function CreateTextPaint(ctx As DRAVOLIOThemeContext) As SKPaint
        If ctx Is Nothing Then Return Nothing
        If ctx.Typography Is Nothing Then Return Nothing
        If ctx.InputTheme Is Nothing Then Return Nothing

        Dim textColor As SKColor = ResolveTextColor(
            ctx.InputTheme, Not Enabled, IsReadOnlyBox, _state.Text)

        Dim paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, textColor)
        If paint Is Nothing Then Return Nothing

        Try
            If _fontProfile IsNot Nothing Then _fontProfile.ApplyToPaint(paint, _state.Text)

            If _textFontSizeDip > 0F Then
                Dim slotDpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
                paint.TextSize = Math.Max(1F, _textFontSizeDip * slotDpi)
            End If

            If _textCrispRendering Then
                paint.TextSize = DRAVOLIOTextCrispRendering.SnapTextSize(paint.TextSize)
                DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
            End If

            Return _renderResources.TextPaintCache.AdoptOrReuse(paint)
        Finally
            paint.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Any shaping failure is swallowed and treated as left-to-right, so layout and rendering still
    ''' proceed.
    ''' </summary>
    Private Shared Function ResolveIsRtl(value As String) As Boolean
        Try
            Return DRAVOLIOShapedText.IsRtl(value)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
            Return False
        End Try
    End Function

    Private Function NormalizeTextForInputMode(value As String) As String
        If _multilineController.Enabled Then
            Return NormalizeLineEndings(value)
        Else
            Return NormalizeSingleLine(value)
        End If
    End Function

    Private Shared Function NormalizeLineEndings(value As String) As String
        ' CRLF is replaced before lone CR, so "a" CRLF "b" becomes one LF instead of two.
        Return (If(value, String.Empty)).Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(13), Chr(10))
    End Function

    Private Shared Function NormalizeSingleLine(value As String) As String
        ' Single-line mode removes every CR and LF outright, so pasted multi-line text joins into
        ' one line.
        Return (If(value, "")).Replace(Chr(13) & Chr(10), "").Replace(Chr(13), "").Replace(Chr(10), "")
    End Function

    Private Sub ClampCaretAndSelection()
        _controller.ClampState()
    End Sub

    Private Function ResolveTextColor(th As IMASInputTheme,
                                      isDisabled As Boolean,
                                      isReadOnly As Boolean,
                                      rawText As String) As SKColor
        ' Disabled takes precedence over read-only, which takes precedence over normal; without a
        ' theme the colour is black.
        If th Is Nothing Then Return SKColors.Black

        If isDisabled Then Return th.Text.Disabled
        If isReadOnly Then Return th.Text.ReadOnlyText

        Return th.Text.Normal
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no host or the host lookup throws; callers treat Nothing as a
    ''' reason to skip scrolling or layout work.
    ''' </summary>
    Protected Function TryGetContext() As DRAVOLIOThemeContext
        If Not HasHost OrElse Me.Host Is Nothing Then Return Nothing

        Try
            Return Me.Host.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
            Return Nothing
        End Try
    End Function

    Private Sub ResetCaretBlink()
        _renderResources.Caret.Reset()
    End Sub

    Private Sub UpdateCaretBlink()
        If _renderResources.Caret.Update(HasKeyboardFocus) Then
            InvalidateVisual()
        End If
    End Sub

    <System.Diagnostics.Conditional("DEBUG")>
    Private Sub ValidateUIContract()
        Dim ctrl = _controller
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Every state read goes through the controller, so this class holds no separate copy of text
    ''' or selection.
    ''' </summary>
    Private ReadOnly Property _state As DRAVOLIOTextInputState
        Get
            Return _controller.State
        End Get
    End Property

    Protected Sub New()
        ' Connects the controller to the clipboard controller's initial service.
        _controller.Clipboard = _clipboardController.Service
    End Sub

    Private Sub InvalidateTextLayout()
        ' Layout invalidation follows text, caret and scroll changes, while theme invalidation
        ' follows font and rendering-mode changes.
        _layoutCache.InvalidateLayout()
    End Sub

    Private Sub InvalidateTextTheme()
        _layoutCache.InvalidateTheme()
    End Sub

    Private Function GetOrBuildTextSnapshot(state As DRAVOLIOTextInputState,
                                      layout As DRAVOLIOTextInputLayoutEngine,
                                      paint As SKPaint,
                                      contentR As SKRect,
                                      scrollOffsetPx As Single,
                                      environmentStamp As DRAVOLIORuntimeEnvironmentStamp) As DRAVOLIOTextInputLayoutSnapshot
        ' Passes the multiline flag, word wrap, vertical offset, crisp flag and environment stamp
        ' together with the single-line scroll offset, so the cache receives every input the
        ' layout depends on.
        Return _layoutCache.GetOrBuild(
            state,
            layout,
            paint,
            contentR,
            scrollOffsetPx,
            _multilineController.Enabled,
            _multilineController.WordWrap,
            _multilineController.VerticalScrollOffsetPx,
            _textCrispRendering,
            environmentStamp)
    End Function

#End Region

    ''' <summary>
    ''' Override to show an icon in the left slot.
    ''' </summary>
    Protected Overridable ReadOnly Property HasLeftIcon As Boolean
        Get
            ' Overriding this to True reserves the left icon slot in the fallback content
            ' rectangle and in the measured inset, and makes Render call DrawLeftIcon.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Override to reserve right-side space and draw control glyphs.
    ''' </summary>
    Protected Overridable ReadOnly Property RightReservedWidthDip As Single
        Get
            ' The reserved width is used by rendering, the fallback content rectangle and
            ' intrinsic measurement, so an override affects all three together.
            Return 0F
        End Get
    End Property

    Protected Overridable Sub DrawLeftIcon(canvas As SKCanvas,
                                           iconRect As SKRect,
                                           dpi As Single)
    End Sub

    Protected Overridable Sub DrawRightAdornment(canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 rightRect As SKRect,
                                                 dpi As Single)
    End Sub

    Protected Overridable ReadOnly Property InteractionKindValue As Integer
        Get
            Return 16
        End Get
    End Property

    Protected Overridable ReadOnly Property IsReadOnlyBox As Boolean
        Get
            ' Enter handling, cut, paste, the editing context and surface drawing all use this
            ' value, so an override can lock editing without changing the ReadOnly property.
            Return _state.ReadOnly
        End Get
    End Property

    Protected Overridable Function FilterIncomingText(value As String) As String
        ' Runs for assigned, typed, pasted and appended text, before line-break handling and
        ' length truncation.
        Return If(value, String.Empty)
    End Function

    Protected Overridable ReadOnly Property EffectiveValidationState As DRAVOLIOTextValidationState
        Get
            ' Disabled controls report None, which suppresses the validation bar and dot.
            If Not Enabled Then Return DRAVOLIOTextValidationState.None
            Return _validationVisuals.State
        End Get
    End Property

    ''' <summary>
    ''' Fluent sizing helper: applies the size intent and returns this control.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOInputBoxSkiaBase
        ' Returns the same instance so sizing can be chained in fluent setup code.
        SetSize(sizeIntent)
        Return Me
    End Function

End Class

End Namespace
