' Lays out a multiline document as wrapped visual rows in pixel space and answers caret and
' hit-test queries over those rows. Create splits each logical line into wrap segments and gives
' each segment a row rectangle offset by the vertical scroll, plus an inline layout of its own.
' Documents of 2048 or more logical lines take a windowed path that realizes only rows around the
' viewport and the caret, at most 96 of them. A layout returned by Create always holds at least
' one row, and GetLineFromTextIndex returns Nothing only when Lines is empty.
Imports SkiaSharp

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.TextRendering

Namespace TextInput
    Friend NotInheritable Class DRAVOLIOTextParagraphLayout
        ''' <summary>
        ''' Logical line count at which Create switches to the windowed path.
        ''' </summary>
        Friend Const LargeDocumentWindowingThreshold As Integer = 2048
        ''' <summary>
        ''' Upper bound on the rows a windowed layout realizes, counting each wrap segment as its
        ''' own row.
        ''' </summary>
        Friend Const LargeDocumentMaxRealizedLines As Integer = 96
        ''' <summary>
        ''' Extra logical lines realized above and below the viewport in windowed layouts.
        ''' </summary>
        Private Const WindowOverscanLines As Integer = 8
        ''' <summary>
        ''' Logical lines realized on each side of the caret's line, so the caret's surroundings
        ''' have rows even when scrolled out of view.
        ''' </summary>
        Private Const CaretNeighborLines As Integer = 2

        Private Sub New(text As String,
                        contentRect As SKRect,
                        lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine),
                        lineHeight As Single,
                        totalHeight As Single,
                        wordWrap As Boolean,
                        firstRealizedLogicalLineIndex As Integer,
                        lastRealizedLogicalLineIndex As Integer,
                        totalLogicalLineCount As Integer,
                        isWindowed As Boolean)
            _Text = If(text, String.Empty)
            _ContentRect = contentRect
            _Lines = If(lines, New List(Of DRAVOLIOTextWrappedLine)())
            ' Line height is at least 1 px, total height is at least one line, and the realized
            ' range never inverts (last >= first).
            _LineHeight = Math.Max(1.0F, lineHeight)
            _TotalHeight = Math.Max(LineHeight, totalHeight)
            _WordWrap = wordWrap
            _FirstRealizedLogicalLineIndex = Math.Max(0, firstRealizedLogicalLineIndex)
            _LastRealizedLogicalLineIndex = Math.Max(FirstRealizedLogicalLineIndex, lastRealizedLogicalLineIndex)
            _TotalLogicalLineCount = Math.Max(0, totalLogicalLineCount)
            _IsWindowed = isWindowed
        End Sub

#Region "Properties"
        Friend ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property
        Private _Text As String
        Friend ReadOnly Property ContentRect As SKRect
            Get
                Return _ContentRect
            End Get
        End Property
        Private _ContentRect As SKRect
        Friend ReadOnly Property Lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine)
            Get
                Return _Lines
            End Get
        End Property
        Private _Lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine)
        Friend ReadOnly Property LineHeight As Single
            Get
                Return _LineHeight
            End Get
        End Property
        Private _LineHeight As Single
        Friend ReadOnly Property TotalHeight As Single
            Get
                Return _TotalHeight
            End Get
        End Property
        Private _TotalHeight As Single
        Friend ReadOnly Property WordWrap As Boolean
            Get
                Return _WordWrap
            End Get
        End Property
        Private _WordWrap As Boolean
        Friend ReadOnly Property FirstRealizedLogicalLineIndex As Integer
            Get
                Return _FirstRealizedLogicalLineIndex
            End Get
        End Property
        Private _FirstRealizedLogicalLineIndex As Integer
        Friend ReadOnly Property LastRealizedLogicalLineIndex As Integer
            Get
                Return _LastRealizedLogicalLineIndex
            End Get
        End Property
        Private _LastRealizedLogicalLineIndex As Integer
        Friend ReadOnly Property TotalLogicalLineCount As Integer
            Get
                Return _TotalLogicalLineCount
            End Get
        End Property
        Private _TotalLogicalLineCount As Integer
        Friend ReadOnly Property IsWindowed As Boolean
            Get
                Return _IsWindowed
            End Get
        End Property
        Private _IsWindowed As Boolean
#End Region

#Region "ComputedProperties"
        ''' <summary>
        ''' Both counts equal Lines.Count. In a windowed layout that counts realized rows only;
        ''' TotalLogicalLineCount gives the document's line count.
        ''' </summary>
        Friend ReadOnly Property RealizedLineCount As Integer
            Get
                Return Lines.Count
            End Get
        End Property
        Friend ReadOnly Property LineCount As Integer
            Get
                Return Lines.Count
            End Get
        End Property
#End Region

#Region "Geometry Queries"
        ''' <summary>
        ''' Builds the layout for the given scroll state, and a null document is treated as empty
        ''' text. A non-negative caretIndex is used only by the windowed path, to keep the caret's
        ''' surroundings realized. horizontalScrollOffsetPx only affects rows when wordWrap is
        ''' False.
        ''' </summary>
        Friend Shared Function Create(document As DRAVOLIOTextMultilineDocument,
                                      contentR As SKRect,
                                      paint As SKPaint,
                                      verticalScrollOffsetPx As Single,
                                      wordWrap As Boolean,
                                      horizontalScrollOffsetPx As Single,
                                      Optional crispRendering As Boolean = True,
                                      Optional caretIndex As Integer = -1) As DRAVOLIOTextParagraphLayout
            Dim safeDocument As DRAVOLIOTextMultilineDocument = document
            If safeDocument Is Nothing Then
                safeDocument = DRAVOLIOTextMultilineDocument.FromText(String.Empty, True)
            End If

            Dim wrappedLines As New List(Of DRAVOLIOTextWrappedLine)()
            Dim lineHeight As Single = ComputeLineHeight(paint)
            Dim normalizedVerticalScroll As Single = NormalizeScroll(verticalScrollOffsetPx)

            If ShouldUseWindowedLayout(safeDocument, contentR, lineHeight) Then
                Return CreateWindowedLayout(safeDocument, contentR, paint, lineHeight,
                                            normalizedVerticalScroll, wordWrap,
                                            horizontalScrollOffsetPx, crispRendering, caretIndex)
            End If

            ' visualIndex counts rows across all logical lines, so the wrapped segments of one
            ' line push every later line down.
            Dim visualIndex As Integer = 0
            For lineIndex As Integer = 0 To safeDocument.LineCount - 1
                Dim logicalLine As DRAVOLIOTextLineRange = safeDocument.GetLine(lineIndex)
                Dim logicalText As String = logicalLine.GetText(safeDocument.Text)
                Dim segments As IReadOnlyList(Of DRAVOLIOTextWrapSegment) = DRAVOLIOTextLayoutMeasurementGateway.BuildWrapSegments(logicalText, contentR.Width, paint, wordWrap)

                For Each segment As DRAVOLIOTextWrapSegment In segments
                    Dim segmentStart As Integer = logicalLine.StartIndex + segment.Start
                    Dim segmentText As String = DRAVOLIOTextLayoutMeasurementGateway.SafeSubstring(logicalText, segment.Start, segment.Length)
                    ' Row top is the content top plus the row's stacking offset minus the scroll.
                    ' Example: Top 10, lineHeight 20, scroll 45 and visualIndex 3 give 10 + 60 -
                    ' 45 = 25, so the bounds run from 25 to 45.
                    Dim lineTop As Single = contentR.Top + (visualIndex * lineHeight) - normalizedVerticalScroll
                    Dim lineBounds As New SKRect(contentR.Left, lineTop, contentR.Right, lineTop + lineHeight)
                    Dim baselineY As Single = ComputeBaseline(lineBounds, paint)
                    Dim isRtl As Boolean = ResolveIsRtl(segmentText)
                    ' With wrapping, the inline origin is 0. Without it, the origin carries the
                    ' horizontal scroll offset.
                    Dim inlineOriginX As Single = If(wordWrap, 0.0F, horizontalScrollOffsetPx)
                    Dim inlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(lineBounds, paint, inlineOriginX,
                                                                                         segmentText, isRtl, crispRendering)
                    wrappedLines.Add(New DRAVOLIOTextWrappedLine(visualIndex,
                                                            lineIndex,
                                                            segmentStart,
                                                            segment.Length,
                                                            segmentText,
                                                            lineBounds,
                                                            baselineY,
                                                            isRtl,
                                                            inlineLayout))
                    visualIndex += 1
                Next
            Next

            ' A document that yields no rows still gets one empty row at the content top, so
            ' LineCount is never zero and caret queries always have a row to use.
            If wrappedLines.Count = 0 Then
                Dim emptyBounds As New SKRect(contentR.Left, contentR.Top - normalizedVerticalScroll, contentR.Right, contentR.Top + lineHeight - normalizedVerticalScroll)
                Dim emptyInlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(emptyBounds, paint, 0.0F,
                                                                                          String.Empty, False, crispRendering)
                wrappedLines.Add(New DRAVOLIOTextWrappedLine(0, 0, 0, 0, String.Empty, emptyBounds,
                                                        ComputeBaseline(emptyBounds, paint),
                                                        False, emptyInlineLayout))
            End If

            ' Total height counts wrapped rows, so it grows with wrapping and not only with the
            ' number of logical lines.
            Dim totalHeight As Single = Math.Max(lineHeight, wrappedLines.Count * lineHeight)
            ' Every logical line is realized here, so the realized range spans 0 to LineCount - 1.
            Return New DRAVOLIOTextParagraphLayout(safeDocument.Text,
                                             contentR,
                                             wrappedLines,
                                             lineHeight,
                                             totalHeight,
                                             wordWrap,
                                             0,
                                             Math.Max(0, safeDocument.LineCount - 1),
                                             safeDocument.LineCount,
                                             False)
        End Function

        ''' <summary>
        ''' Windowing applies only to large documents with a positive viewport height and line
        ''' height. Otherwise everything is laid out.
        ''' </summary>
        Private Shared Function ShouldUseWindowedLayout(document As DRAVOLIOTextMultilineDocument, contentR As SKRect, lineHeight As Single) As Boolean
            If document Is Nothing Then Return False
            If document.LineCount < LargeDocumentWindowingThreshold Then Return False
            If contentR.Height <= 0.0F OrElse lineHeight <= 0.0F Then Return False
            Return True
        End Function

        Private Shared Function CreateWindowedLayout(safeDocument As DRAVOLIOTextMultilineDocument,
                                                     contentR As SKRect,
                                                     paint As SKPaint,
                                                     lineHeight As Single,
                                                     normalizedVerticalScroll As Single,
                                                     wordWrap As Boolean,
                                                     horizontalScrollOffsetPx As Single,
                                                     crispRendering As Boolean,
                                                     caretIndex As Integer) As DRAVOLIOTextParagraphLayout
            Dim logicalLineCount As Integer = Math.Max(1, safeDocument.LineCount)
            ' The first realized line is the line at the scroll top minus the overscan. Example:
            ' scroll 4000 and lineHeight 20 give 200 - 8 = 192.
            Dim firstVisibleLogical As Integer = CInt(Math.Floor(normalizedVerticalScroll / Math.Max(1.0F, lineHeight))) - WindowOverscanLines
            Dim visibleLineCount As Integer = CInt(Math.Ceiling(Math.Max(1.0F, contentR.Height) / Math.Max(1.0F, lineHeight))) + (WindowOverscanLines * 2)

            ' The start is clamped into the document, so a scroll past the end still realizes the
            ' final line.
            If firstVisibleLogical < 0 Then firstVisibleLogical = 0
            If firstVisibleLogical >= logicalLineCount Then firstVisibleLogical = logicalLineCount - 1

            Dim lastVisibleLogical As Integer = Math.Min(logicalLineCount - 1, firstVisibleLogical + Math.Max(1, visibleLineCount) - 1)

            ' The caret line stays -1 when no caret index is given, which skips the caret
            ' neighborhood.
            Dim caretLogicalLine As Integer = -1
            If caretIndex >= 0 Then
                caretLogicalLine = safeDocument.GetLineIndexFromTextIndex(caretIndex)
            End If

            Dim selectedLogicalLines As List(Of Integer) = BuildWindowLogicalLineSet(firstVisibleLogical,
                                                                                    lastVisibleLogical,
                                                                                    caretLogicalLine,
                                                                                    logicalLineCount)
            Dim wrappedLines As New List(Of DRAVOLIOTextWrappedLine)(Math.Min(LargeDocumentMaxRealizedLines, selectedLogicalLines.Count + 4))
            ' The realized range starts at the first selected line even if that line turns out to
            ' yield no rows.
            Dim firstRealizedLogicalLine As Integer = If(selectedLogicalLines.Count = 0, 0, selectedLogicalLines(0))
            Dim lastRealizedLogicalLine As Integer = firstRealizedLogicalLine

            For Each logicalLineIndex As Integer In selectedLogicalLines
                ' The 96-row cap is checked per logical line and per segment. Lines are processed
                ' in ascending order, so lines later in the set, such as a caret neighborhood
                ' below the viewport, are dropped once the cap is reached.
                If wrappedLines.Count >= LargeDocumentMaxRealizedLines Then Exit For

                Dim logicalLine As DRAVOLIOTextLineRange = safeDocument.GetLine(logicalLineIndex)
                Dim logicalText As String = logicalLine.GetText(safeDocument.Text)
                Dim segments As IReadOnlyList(Of DRAVOLIOTextWrapSegment) = DRAVOLIOTextLayoutMeasurementGateway.BuildWrapSegments(logicalText, contentR.Width, paint, wordWrap)

                ' A line that produces no segments gets no row.
                If segments Is Nothing OrElse segments.Count = 0 Then Continue For

                Dim segmentOrdinal As Integer = 0
                For Each segment As DRAVOLIOTextWrapSegment In segments
                    If wrappedLines.Count >= LargeDocumentMaxRealizedLines Then Exit For

                    Dim segmentStart As Integer = logicalLine.StartIndex + segment.Start
                    Dim segmentText As String = DRAVOLIOTextLayoutMeasurementGateway.SafeSubstring(logicalText, segment.Start, segment.Length)

                    Dim visualIndex As Integer = logicalLineIndex
                    Dim lineTop As Single = contentR.Top + (visualIndex * lineHeight) - normalizedVerticalScroll + (segmentOrdinal * lineHeight)
                    Dim lineBounds As New SKRect(contentR.Left, lineTop, contentR.Right, lineTop + lineHeight)
                    Dim baselineY As Single = ComputeBaseline(lineBounds, paint)
                    Dim isRtl As Boolean = ResolveIsRtl(segmentText)
                    Dim inlineOriginX As Single = If(wordWrap, 0.0F, horizontalScrollOffsetPx)
                    Dim inlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(lineBounds, paint, inlineOriginX,
                                                                                        segmentText, isRtl, crispRendering)

                    ' WrappedLineIndex here is the row's position in this list, not a
                    ' document-wide row number, so row-to-row navigation stays within the realized
                    ' window.
                    wrappedLines.Add(New DRAVOLIOTextWrappedLine(wrappedLines.Count,
                                                            logicalLineIndex,
                                                            segmentStart,
                                                            segment.Length,
                                                            segmentText,
                                                            lineBounds,
                                                            baselineY,
                                                            isRtl,
                                                            inlineLayout))
                    ' This tracks the last logical line that actually produced a row. It can come
                    ' before the end of the set when the cap cut the loop short.
                    lastRealizedLogicalLine = logicalLineIndex
                    segmentOrdinal += 1
                Next
            Next

            If wrappedLines.Count = 0 Then
                Dim emptyBounds As New SKRect(contentR.Left, contentR.Top - normalizedVerticalScroll, contentR.Right, contentR.Top + lineHeight - normalizedVerticalScroll)
                Dim emptyInlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(emptyBounds, paint, 0.0F,
                                                                                          String.Empty, False, crispRendering)
                wrappedLines.Add(New DRAVOLIOTextWrappedLine(0, 0, 0, 0, String.Empty, emptyBounds,
                                                        ComputeBaseline(emptyBounds, paint),
                                                        False, emptyInlineLayout))
                firstRealizedLogicalLine = 0
                lastRealizedLogicalLine = 0
            End If

            ' Total height assumes one row per logical line, since only realized lines are
            ' measured for wrapping.
            Dim totalHeight As Single = Math.Max(lineHeight, logicalLineCount * lineHeight)
            Return New DRAVOLIOTextParagraphLayout(safeDocument.Text,
                                             contentR,
                                             wrappedLines,
                                             lineHeight,
                                             totalHeight,
                                             wordWrap,
                                             firstRealizedLogicalLine,
                                             lastRealizedLogicalLine,
                                             logicalLineCount,
                                             True)
        End Function

        Private Shared Function BuildWindowLogicalLineSet(firstVisibleLogical As Integer,
                                                          lastVisibleLogical As Integer,
                                                          caretLogical As Integer,
                                                          logicalCount As Integer) As List(Of Integer)
            ' The SortedSet merges the visible range and the caret neighborhood into one ascending
            ' list without duplicates.
            Dim selected As New SortedSet(Of Integer)()
            AddLogicalRange(selected, firstVisibleLogical, lastVisibleLogical, logicalCount)

            If caretLogical >= 0 Then
                AddLogicalRange(selected, caretLogical - CaretNeighborLines, caretLogical + CaretNeighborLines, logicalCount)
            End If

            Return New List(Of Integer)(selected)
        End Function

        Private Shared Sub AddLogicalRange(selected As SortedSet(Of Integer), first As Integer, last As Integer, logicalCount As Integer)
            If selected Is Nothing OrElse logicalCount <= 0 Then Return
            If first < 0 Then first = 0
            If last >= logicalCount Then last = logicalCount - 1
            If last < first Then Return

            For i As Integer = first To last
                selected.Add(i)
            Next
        End Sub
        ''' <summary>
        ''' A linear scan returns the first row whose inclusive range holds the clamped index, so an
        ''' index shared by the end of one row and the start of the next resolves to the upper row.
        ''' An index that no row covers, such as one outside a windowed layout's realized rows, maps
        ''' to the first row if it clamps to 0 and to the last row otherwise.
        ''' </summary>
        Friend Function GetLineFromTextIndex(textIndex As Integer) As DRAVOLIOTextWrappedLine
            If Lines.Count = 0 Then Return Nothing

            Dim index As Integer = ClampTextIndex(textIndex)

            For i As Integer = 0 To Lines.Count - 1
                Dim line As DRAVOLIOTextWrappedLine = Lines(i)
                If line IsNot Nothing AndAlso line.ContainsTextIndex(index) Then Return line
            Next

            If index <= 0 Then Return Lines(0)
            Return Lines(Lines.Count - 1)
        End Function
        ''' <summary>
        ''' Hit-testing uses Y only. A row after the first whose bounds contain Y is returned at
        ''' once. Otherwise the result is the row whose vertical middle is nearest, starting with
        ''' the first row as the candidate, so a point outside every row still gets a row.
        ''' </summary>
        Friend Function GetLineFromPoint(ptPx As SKPoint) As DRAVOLIOTextWrappedLine
            If Lines.Count = 0 Then Return Nothing

            Dim bestLine As DRAVOLIOTextWrappedLine = Lines(0)
            Dim bestDistance As Single = Math.Abs(ptPx.Y - bestLine.Bounds.MidY)

            For i As Integer = 1 To Lines.Count - 1
                Dim line As DRAVOLIOTextWrappedLine = Lines(i)
                If line Is Nothing Then Continue For

                If ptPx.Y >= line.Bounds.Top AndAlso ptPx.Y <= line.Bounds.Bottom Then Return line

                Dim distance As Single = Math.Abs(ptPx.Y - line.Bounds.MidY)
                If distance < bestDistance Then
                    bestDistance = distance
                    bestLine = line
                End If
            Next

            Return bestLine
        End Function
        ''' <summary>
        ''' X comes from the row's inline layout and Y is the row's baseline, not its top. If there
        ''' is no row or no inline layout, the result is the content's top-left corner.
        ''' </summary>
        Friend Function GetCaretPoint(textIndex As Integer) As SKPoint
            Dim line As DRAVOLIOTextWrappedLine = GetLineFromTextIndex(textIndex)

            If line Is Nothing OrElse line.InlineLayout Is Nothing Then
                Return New SKPoint(ContentRect.Left, ContentRect.Top)
            End If

            Dim localIndex As Integer = line.ToLocalIndex(textIndex)
            Dim xPx As Single = line.InlineLayout.GetCaretX(localIndex)
            Return New SKPoint(xPx, line.BaselineY)
        End Function
        ''' <summary>
        ''' Resolves a pixel point in two steps: the nearest row by Y, then the inline layout's
        ''' index for X. The result is mapped back to a document index and clamped to that row.
        ''' </summary>
        Friend Function GetIndexFromPoint(ptPx As SKPoint) As Integer
            Dim line As DRAVOLIOTextWrappedLine = GetLineFromPoint(ptPx)

            If line Is Nothing OrElse line.InlineLayout Is Nothing Then Return 0

            Dim localIndex As Integer = line.InlineLayout.GetIndexFromX(ptPx.X)
            Return line.ToGlobalIndex(localIndex)
        End Function
        ''' <summary>
        ''' Clamps to [0, Text.Length]; Text.Length itself is valid as the position after the last
        ''' character.
        ''' </summary>
        Friend Function ClampTextIndex(index As Integer) As Integer
            If index < 0 Then Return 0
            If index > Me.Text.Length Then Return Me.Text.Length
            Return index
        End Function
#End Region

#Region "Private"
        Private Shared Function ComputeLineHeight(paint As SKPaint) As Single
            Return DRAVOLIOTextLayoutMeasurementGateway.ComputeParagraphLineHeight(paint)
        End Function
        ''' <summary>
        ''' A null paint places the baseline at the row's vertical middle instead of consulting the
        ''' text metrics.
        ''' </summary>
        Private Shared Function ComputeBaseline(bounds As SKRect, paint As SKPaint) As Single
            If paint Is Nothing Then Return bounds.MidY

            Return DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint)
        End Function
        ''' <summary>
        ''' Direction is decided per row from that row's own text. A shaping exception is passed to
        ''' the silencer and the row is treated as left-to-right.
        ''' </summary>
        Private Shared Function ResolveIsRtl(text As String) As Boolean
            Try
                Return DRAVOLIOShapedText.IsRtl(If(text, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, "ResolveIsRtl")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' NaN and infinities become 0, as do offsets under 0.01 px in magnitude, such as 0.004 or
        ''' -0.009. Every other value, negative ones included, passes unchanged.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function
        <Conditional("DEBUG")>
        Private Sub Validate()
            If Lines Is Nothing Then Return
            For i As Integer = 0 To Lines.Count - 1
                Dim line As DRAVOLIOTextWrappedLine = Lines(i)
            Next
        End Sub
#End Region
    End Class
End Namespace
