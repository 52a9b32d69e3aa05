Imports SkiaSharp
Imports Privarex.UI.RuntimeEnvironment

Namespace TextInput
    ''' <summary>
    ''' Everything the text renderers need for one frame of a text box: the shown text, its paint
    ''' and layout (inline for single-line, paragraph for multiline), caret and selection, plus the
    ''' inputs it was built from so a cache can tell whether it is still valid. Immutable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshot
        Friend Sub New(stateVersion As Integer,
                       displayText As String,
                       paint As SKPaint,
                       paintSignature As String,
                       contentRect As SKRect,
                       scrollOffsetPx As Single,
                       isMultiline As Boolean,
                       wordWrap As Boolean,
                       verticalScrollOffsetPx As Single,
                       crispRendering As Boolean,
                       environmentStamp As DRAVOLIORuntimeEnvironmentStamp,
                       isRtl As Boolean,
                       caretIndex As Integer,
                       selectionStart As Integer,
                       selectionLength As Integer,
                       inlineLayout As DRAVOLIOTextInlineLayout,
                       paragraphLayout As DRAVOLIOTextParagraphLayout)
            Me.StateVersion = stateVersion
            Me.DisplayText = If(displayText, String.Empty)
            Me.Paint = paint
            Me.PaintSignature = If(paintSignature, String.Empty)
            Me.ContentRect = contentRect
            Me.ScrollOffsetPx = scrollOffsetPx
            Me.IsMultiline = isMultiline
            Me.WordWrap = wordWrap
            Me.VerticalScrollOffsetPx = verticalScrollOffsetPx
            Me.CrispRendering = crispRendering
            Me.EnvironmentStamp = If(environmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty)
            Me.IsRtl = isRtl
            Me.CaretIndex = caretIndex
            Me.SelectionStart = selectionStart
            Me.SelectionLength = selectionLength
            Me.InlineLayout = inlineLayout
            Me.ParagraphLayout = paragraphLayout
        End Sub

        Friend ReadOnly Property StateVersion As Integer
        Friend ReadOnly Property DisplayText As String
        Friend ReadOnly Property Paint As SKPaint
        Friend ReadOnly Property PaintSignature As String
        Friend ReadOnly Property ContentRect As SKRect
        Friend ReadOnly Property ScrollOffsetPx As Single
        Friend ReadOnly Property IsMultiline As Boolean
        Friend ReadOnly Property WordWrap As Boolean
        Friend ReadOnly Property VerticalScrollOffsetPx As Single
        Friend ReadOnly Property CrispRendering As Boolean
        Friend ReadOnly Property EnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp
        Friend ReadOnly Property IsRtl As Boolean
        Friend ReadOnly Property CaretIndex As Integer
        Friend ReadOnly Property SelectionStart As Integer
        Friend ReadOnly Property SelectionLength As Integer
        ''' <summary>
        ''' The single-line layout; always built, also as the fallback in multiline mode.
        ''' </summary>
        Friend ReadOnly Property InlineLayout As DRAVOLIOTextInlineLayout
        ''' <summary>
        ''' Nothing in single-line mode.
        ''' </summary>
        Friend ReadOnly Property ParagraphLayout As DRAVOLIOTextParagraphLayout
    End Class
End Namespace
