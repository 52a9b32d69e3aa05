Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.TextRendering

Namespace TextInput
    ''' <summary>
    ''' Builds text box layout snapshots and the paint signatures that tell paints apart.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshotBuilder
        ''' <summary>
        ''' The constructor is private because the class only holds shared functions and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every paint setting that changes how text measures or looks, as one string.
        ''' </summary>
        Friend Shared Function CreatePaintSignature(paint As SKPaint) As String
            ' A missing paint gives an empty signature, which is the same value the snapshot
            ' constructor stores for a Nothing signature.
            If paint Is Nothing Then Return String.Empty
            Dim typeface As SKTypeface = paint.Typeface
            ' The invariant culture keeps numbers culture-independent, so a size of 12.5 is
            ' written "12.5" and never "12,5". The "R" round-trip format keeps every bit of each
            ' Single, so two sizes that differ only slightly still give different strings.
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            ' The fields are joined by "|" in a fixed order. The typeface fields become empty
            ' strings when no typeface is set, so every signature has the same 13 slots in the
            ' same positions.
            Return String.Join("|",
                If(typeface Is Nothing, String.Empty, typeface.FamilyName),
                If(typeface Is Nothing, String.Empty, typeface.FontWeight.ToString(inv)),
                If(typeface Is Nothing, String.Empty, typeface.FontSlant.ToString()),
                paint.TextSize.ToString("R", inv),
                paint.TextScaleX.ToString("R", inv),
                paint.TextSkewX.ToString("R", inv),
                paint.Color.ToString(),
                paint.IsAntialias.ToString(),
                paint.SubpixelText.ToString(),
                paint.LcdRenderText.ToString(),
                paint.HintingLevel.ToString(),
                paint.FakeBoldText.ToString(),
                paint.TextAlign.ToString())
        End Function

        ''' <summary>
        ''' The inline layout is always built. The paragraph layout is built only in multiline mode.
        ''' All layout inputs and a snapshot of caret and selection are kept alongside the layouts.
        ''' </summary>
        Friend Shared Function Build(state As DRAVOLIOTextInputState,
                                     engine As DRAVOLIOTextInputLayoutEngine,
                                     paint As SKPaint,
                                     contentR As SKRect,
                                     scrollOffsetPx As Single,
                                     isMultiline As Boolean,
                                     wordWrap As Boolean,
                                     verticalScrollOffsetPx As Single,
                                     crispRendering As Boolean,
                                     environmentStamp As DRAVOLIORuntimeEnvironmentStamp) As DRAVOLIOTextInputLayoutSnapshot
            ' A Nothing state or engine is replaced by a fresh default instance, so Build does not
            ' fail on missing arguments.
            Dim safeState As DRAVOLIOTextInputState = If(state, New DRAVOLIOTextInputState())
            Dim safeEngine As DRAVOLIOTextInputLayoutEngine = If(engine, New DRAVOLIOTextInputLayoutEngine())
            Dim displayText As String = safeState.DisplayText
            ' Text direction is computed once from the display text. It goes into the inline
            ' layout and the snapshot, but it is not passed to the paragraph layout.
            Dim isRtl As Boolean = DRAVOLIOShapedText.IsRtl(displayText)

            Dim inline As DRAVOLIOTextInlineLayout = safeEngine.BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, displayText, crispRendering)
            Dim paragraph As DRAVOLIOTextParagraphLayout = Nothing
            ' The paragraph layout also receives the state's caret index. In wrap mode its
            ' horizontal offset is forced to 0, while the caller's scrollOffsetPx is still stored
            ' on the snapshot.
            If isMultiline Then
                ' Without word wrap the single-line horizontal scroll also moves multiline text.
                paragraph = safeEngine.BuildParagraphLayout(contentR, paint, displayText, wordWrap, verticalScrollOffsetPx,
                                                            If(wordWrap, 0.0F, scrollOffsetPx), True, crispRendering, safeState.CaretIndex)
            End If

            ' The snapshot holds the same SKPaint object, but the signature is computed now. If
            ' the paint is changed later, the stored signature still reflects its settings at
            ' build time.
            Return New DRAVOLIOTextInputLayoutSnapshot(safeState.Version, displayText, paint, CreatePaintSignature(paint),
                                                       contentR, scrollOffsetPx, isMultiline, wordWrap, verticalScrollOffsetPx,
                                                       crispRendering, environmentStamp, isRtl, safeState.CaretIndex,
                                                       safeState.SelectionStart, safeState.SelectionLength, inline, paragraph)
        End Function
    End Class
End Namespace
