' Measures text widths and lays out single-line and wrapped text for a SkiaSharp paint, with every
' fit test allowing a half-pixel tolerance. MeasureShapedWidth is the single width primitive, and
' the other routines call it repeatedly. FitEllipsisShaped binary-searches the longest prefix that
' still fits once an ellipsis is appended. For wrapping, BuildWrapSegments binary-searches how
' many characters fit on each line through FindMaxFittingLength, then pulls the cut back to the
' last whitespace, hyphen or slash. MeasureParagraph normalizes line endings, wraps each logical
' line and turns the line count and widest line into a result object; the gateway class itself
' holds no state.
Imports SkiaSharp

Namespace TextRendering

    ''' <summary>
    ''' Immutable paragraph measurement; every float is forced to a finite non-negative value (NaN,
    ''' infinity or negative become 0) and the line count is floored at 0, so consumers never see
    ''' invalid layout numbers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextParagraphMeasureResult

        Friend ReadOnly Property Size As SKSize
        Friend ReadOnly Property Baseline As Single
        Friend ReadOnly Property LineCount As Integer
        Friend ReadOnly Property MaxLineWidth As Single

        Friend Sub New(size As SKSize,
                       baseline As Single,
                       lineCount As Integer,
                       maxLineWidth As Single)
            Me.Size = New SKSize(SanitizeNonNegative(size.Width), SanitizeNonNegative(size.Height))
            Me.Baseline = SanitizeNonNegative(baseline)
            Me.LineCount = Math.Max(0, lineCount)
            Me.MaxLineWidth = SanitizeNonNegative(maxLineWidth)
        End Sub

        Private Shared Function SanitizeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

    ''' <summary>
    ''' One wrapped line expressed as an offset and a length into its logical line; both are clamped
    ''' to at least 0, and MeasureParagraph reads them back through SafeSubstring.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextWrapSegment

        Friend ReadOnly Property Start As Integer
        Friend ReadOnly Property Length As Integer

        Friend Sub New(start As Integer,
                       length As Integer)
            Me.Start = Math.Max(0, start)
            Me.Length = Math.Max(0, length)
        End Sub

    End Class

    Friend NotInheritable Class DRAVOLIOTextLayoutMeasurementGateway

        ''' <summary>
        ''' Slack added to every width comparison, so a string measuring 100.4 px still counts as
        ''' fitting a 100 px box.
        ''' </summary>
        Private Const FitTolerancePx As Single = 0.5F

        ''' <summary>
        ''' Only shared members exist, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null or empty text, or a missing paint, returns 0 without calling the shaper; a negative
        ''' shaped width is clamped to 0.
        ''' </summary>
        Friend Shared Function MeasureShapedWidth(text As String,
                                                  paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                Return 0.0F
            End If

            Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, paint))
        End Function

        ''' <summary>
        ''' Returns the text unchanged if it fits; otherwise returns the longest prefix, with
        ''' trailing whitespace trimmed, followed by one ellipsis that fits. Without a paint nothing
        ''' can be measured, so the text comes back untouched.
        ''' </summary>
        Friend Shared Function FitEllipsisShaped(value As String,
                                                 maxWidthPx As Single,
                                                 paint As SKPaint) As String
            Dim text As String = If(value, String.Empty)
            If text.Length = 0 Then
                Return String.Empty
            End If

            If paint Is Nothing Then
                Return text
            End If

            ' A NaN or infinite width is treated as zero, which leads to the ellipsis-only result
            ' below.
            If Single.IsNaN(maxWidthPx) OrElse Single.IsInfinity(maxWidthPx) Then
                maxWidthPx = 0.0F
            End If

            If maxWidthPx <= 0.0F Then
                Return "…"
            End If

            If MeasureShapedWidth(text, paint) <= maxWidthPx + FitTolerancePx Then
                Return text
            End If

            ' If the ellipsis alone reaches the width, no prefix can be added to it.
            Dim ellipsisWidth As Single = MeasureShapedWidth("…", paint)
            If ellipsisWidth >= maxWidthPx Then
                Return "…"
            End If

            ' Binary search over prefix lengths from 0 to the full length, assuming width grows
            ' with length; for 10 characters the first probe is 5, and if that candidate fits the
            ' next probe is 8. bestLength ends as the longest fitting prefix.
            Dim low As Integer = 0
            Dim high As Integer = text.Length
            Dim bestLength As Integer = 0

            While low <= high
                Dim mid As Integer = low + (high - low) \ 2
                ' Trailing spaces are trimmed before the ellipsis is appended, so "Hello " gives
                ' "Hello…"; the trimmed string is exactly what gets measured.
                Dim candidate As String = text.Substring(0, mid).TrimEnd() & "…"
                If MeasureShapedWidth(candidate, paint) <= maxWidthPx + FitTolerancePx Then
                    bestLength = mid
                    low = mid + 1
                Else
                    high = mid - 1
                End If
            End While

            ' A bestLength of 0 means that no non-empty prefix fit beside the ellipsis.
            If bestLength <= 0 Then
                Return "…"
            End If

            Return text.Substring(0, bestLength).TrimEnd() & "…"
        End Function

        ''' <summary>
        ''' Returns segments that cover the text end to end without gaps. Empty text yields one
        ''' zero-length segment, so callers still count a line. With wrapping off, no paint, a width
        ''' of 4 px or less, or an infinite width, one segment spans the whole text.
        ''' </summary>
        Friend Shared Function BuildWrapSegments(text As String,
                                                 maxWidthPx As Single,
                                                 paint As SKPaint,
                                                 wordWrap As Boolean) As IReadOnlyList(Of DRAVOLIOTextWrapSegment)
            Dim value As String = If(text, String.Empty)
            Dim segments As New List(Of DRAVOLIOTextWrapSegment)()

            If value.Length = 0 Then
                segments.Add(New DRAVOLIOTextWrapSegment(0, 0))
                Return segments
            End If

            If Not wordWrap OrElse paint Is Nothing OrElse maxWidthPx <= 4.0F OrElse Single.IsInfinity(maxWidthPx) Then
                segments.Add(New DRAVOLIOTextWrapSegment(0, value.Length))
                Return segments
            End If

            Dim index As Integer = 0
            While index < value.Length
                Dim remaining As Integer = value.Length - index
                Dim maxLen As Integer = FindMaxFittingLength(value, index, remaining, maxWidthPx, paint)

                ' At least one character is taken per segment, so the loop always advances even
                ' when a single glyph is wider than the limit.
                If maxLen <= 0 Then
                    maxLen = 1
                End If

                ' A word break is only sought when the line is actually cut. For example, if
                ' "hello world" fits 8 characters, the first segment becomes "hello " (6) and the
                ' next is "world".
                If maxLen < remaining Then
                    Dim wordBoundaryLen As Integer = FindWordBreakLength(value, index, maxLen)
                    If wordBoundaryLen > 0 Then
                        maxLen = wordBoundaryLen
                    End If
                End If

                ' The break character stays at the end of the earlier segment and counts toward
                ' that segment's measured width.
                segments.Add(New DRAVOLIOTextWrapSegment(index, maxLen))
                index += maxLen
            End While

            Return segments
        End Function

        ''' <summary>
        ''' Each wrapped segment counts as one line. Height is the rounded-up line height times the
        ''' line count; width is the widest segment, capped at the limit. A NaN or non-positive
        ''' width means unbounded, which turns wrapping off through BuildWrapSegments' infinity
        ''' check.
        ''' </summary>
        Friend Shared Function MeasureParagraph(text As String,
                                                maxWidthPx As Single,
                                                paint As SKPaint,
                                                allowWrap As Boolean,
                                                Optional normalizeLineEndings As Boolean = True) As DRAVOLIOTextParagraphMeasureResult
            Dim value As String = If(text, String.Empty)
            If normalizeLineEndings Then
                ' CRLF must be replaced before lone CR; otherwise each CRLF would become two LFs
                ' and add a blank line.
                value = value.Replace(CStr(vbCrLf), CStr(vbLf)).
                              Replace(CStr(vbCr), CStr(vbLf))
            End If

            Dim measureWidth As Single = If(Single.IsNaN(maxWidthPx) OrElse maxWidthPx <= 0.0F,
                                            Single.PositiveInfinity,
                                            maxWidthPx)

            Dim lineHeight As Single = ComputeParagraphLineHeight(paint)
            Dim baseline As Single = ComputeParagraphBaseline(paint)
            Dim maxLineWidth As Single = 0.0F
            Dim lineCount As Integer = 0

            ' A trailing LF produces a final empty logical line, which BuildWrapSegments still
            ' counts as one line.
            Dim logicalLines() As String = value.Split({vbLf}, StringSplitOptions.None)
            If logicalLines.Length = 0 Then
                logicalLines = {String.Empty}
            End If

            For Each logicalLine In logicalLines
                Dim segments As IReadOnlyList(Of DRAVOLIOTextWrapSegment) =
                    BuildWrapSegments(logicalLine, measureWidth, paint, allowWrap)

                If segments Is Nothing OrElse segments.Count = 0 Then
                    lineCount += 1
                    Continue For
                End If

                For Each segment In segments
                    ' Each segment is measured again on its own shaped substring rather than by
                    ' summing pieces.
                    Dim width As Single = MeasureShapedWidth(SafeSubstring(logicalLine, segment.Start, segment.Length), paint)
                    If width > maxLineWidth Then
                        maxLineWidth = width
                    End If
                    lineCount += 1
                Next
            Next

            If lineCount <= 0 Then
                lineCount = 1
            End If

            ' Size.Width is capped at the limit, while MaxLineWidth keeps the raw widest line;
            ' with a 100 px limit and a 100.4 px line, the width is 100 and MaxLineWidth is 100.4.
            Dim measuredWidth As Single = Math.Max(0.0F, maxLineWidth)
            If Not Single.IsInfinity(measureWidth) Then
                measuredWidth = Math.Min(measureWidth, measuredWidth)
            End If

            ' For example, a line height of 19 over 3 lines gives 57.
            Dim measuredHeight As Single = lineHeight * lineCount
            Return New DRAVOLIOTextParagraphMeasureResult(New SKSize(measuredWidth, measuredHeight),
                                                     baseline,
                                                     lineCount,
                                                     maxLineWidth)
        End Function

        ''' <summary>
        ''' Clamps the arguments instead of throwing: a negative start becomes 0, a start past the
        ''' end or a non-positive length gives empty, and an overlong length stops at the end, so
        ''' ("abc", 1, 10) gives "bc".
        ''' </summary>
        Friend Shared Function SafeSubstring(text As String,
                                             start As Integer,
                                             length As Integer) As String
            Dim value As String = If(text, String.Empty)
            If start < 0 Then
                start = 0
            End If
            If start >= value.Length Then
                Return String.Empty
            End If

            If length < 0 Then
                length = 0
            End If

            If start + length > value.Length Then
                length = value.Length - start
            End If

            If length <= 0 Then
                Return String.Empty
            End If

            Return value.Substring(start, length)
        End Function

        ''' <summary>
        ''' Adds any positive leading to the resolved line height, falls back to 16 if that is 1 px
        ''' or less or there is no paint, and rounds up to whole pixels, so 18.2 becomes 19.
        ''' </summary>
        Friend Shared Function ComputeParagraphLineHeight(paint As SKPaint) As Single
            If paint Is Nothing Then
                Return 16.0F
            End If

            Dim metrics As SkiaSharp.SKFontMetrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
            Dim lineHeight As Single = DRAVOLIOTextMetrics.ResolveLineHeight(metrics, paint) +
                                       Math.Max(0.0F, metrics.Leading)
            If lineHeight <= 1.0F Then
                lineHeight = 16.0F
            End If

            Return CSng(Math.Ceiling(lineHeight))
        End Function

        ''' <summary>
        ''' Distance from the top of a line to its baseline, taken from the ascent, or 12 without a
        ''' paint.
        ''' </summary>
        Private Shared Function ComputeParagraphBaseline(paint As SKPaint) As Single
            If paint Is Nothing Then
                Return 12.0F
            End If

            Return DRAVOLIOTextMetrics.ResolveBaseline(DRAVOLIOTextMetrics.ResolveFontMetrics(paint))
        End Function

        ''' <summary>
        ''' Binary search for the longest run starting at start, of length 1 to maxLength, whose
        ''' shaped width fits within the tolerance; returns 0 when not even one character fits.
        ''' </summary>
        Private Shared Function FindMaxFittingLength(text As String,
                                                     start As Integer,
                                                     maxLength As Integer,
                                                     maxWidthPx As Single,
                                                     paint As SKPaint) As Integer
            Dim low As Integer = 1
            Dim high As Integer = maxLength
            Dim bestLength As Integer = 0

            While low <= high
                Dim mid As Integer = low + (high - low) \ 2
                Dim substring As String = SafeSubstring(text, start, mid)
                Dim width As Single = MeasureShapedWidth(substring, paint)

                If width <= maxWidthPx + FitTolerancePx Then
                    bestLength = mid
                    low = mid + 1
                Else
                    high = mid - 1
                End If
            End While

            Return bestLength
        End Function

        ''' <summary>
        ''' Returns the length up to and including the last whitespace, hyphen or slash in the
        ''' fitting window. It returns 0 when there is no break, or when the break is the window's
        ''' last character, since the cut is then already at that length.
        ''' </summary>
        Private Shared Function FindWordBreakLength(text As String,
                                                    start As Integer,
                                                    maxLen As Integer) As Integer
            Dim lastSpaceOffset As Integer = -1
            Dim scanEnd As Integer = Math.Min(text.Length, start + maxLen)

            For scan As Integer = start To scanEnd - 1
                Dim current As Char = text(scan)
                If Char.IsWhiteSpace(current) OrElse current = "-"c OrElse current = "/"c Then
                    lastSpaceOffset = scan - start + 1
                End If
            Next

            If lastSpaceOffset <= 0 OrElse lastSpaceOffset = maxLen Then
                Return 0
            End If

            Return lastSpaceOffset
        End Function

    End Class

End Namespace
