Imports Privarex.UI.Diagnostics
Imports SkiaSharp
Imports SkiaSharp.HarfBuzz

Namespace TextRendering

    ''' <summary>
    ''' Measures and draws text shaped with HarfBuzz. Text is split into direction runs and into
    ''' pieces by typeface: characters the paint's typeface cannot show use a system fallback
    ''' typeface and are drawn from cached bitmaps. Shaped runs, fallback bitmaps and fallback widths
    ''' are kept in bounded caches whose counters CaptureCacheSnapshot reports.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOShapedText

        ''' <summary>
        ''' Capacity of each of the four shared caches.
        ''' </summary>
        Friend Const MaxCacheEntries As Integer = 256
        ''' <summary>
        ''' Transparent margin on every side of a fallback bitmap, so pixels just outside the
        ''' measured advance and the ascent–descent box are not clipped.
        ''' </summary>
        Private Const FallbackBitmapPadding As Integer = 2

        ''' <summary>
        ''' These caches own their values: run and bitmap entries are disposed when evicted or
        ''' cleared. All four are shared statics used by every caller; each cache locks internally.
        ''' </summary>
        Private Shared ReadOnly _runCache As New BoundedCache(Of ShapedRun)(MaxCacheEntries, True)
        Private Shared ReadOnly _fallbackBitmapCache As New BoundedCache(Of FallbackBitmap)(MaxCacheEntries, True)
        ''' <summary>
        ''' Holds boxed Single widths, so nothing needs disposing.
        ''' </summary>
        Private Shared ReadOnly _fallbackMeasureCache As New BoundedCache(Of Object)(MaxCacheEntries, False)
        ''' <summary>
        ''' Typefaces are dropped without being disposed. This cache is emptied by ClearCache but
        ''' not reported by CaptureCacheSnapshot.
        ''' </summary>
        Private Shared ReadOnly _fallbackTypefaces As New BoundedCache(Of SKTypeface)(MaxCacheEntries, False)

        Private Sub New()
        End Sub

#Region "Public surface"
        ''' <summary>
        ''' True when the first strong directional character of the text is right-to-left
        ''' (Hebrew, Arabic and related scripts). Text without strong characters is left-to-right.
        ''' </summary>
        Friend Shared Function IsRtl(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            ' Scans UTF-16 units. The right-to-left test comes before the letter test because
            ' right-to-left letters are letters too. Digits, spaces and punctuation are skipped,
            ' so "12 ab" returns False at 'a', and "!?" returns False after the loop.
            For Each ch As Char In text
                If IsRtlChar(ch) Then Return True
                If Char.IsLetter(ch) Then Return False
            Next
            Return False
        End Function

        ''' <summary>
        ''' Shaped advance width of the text with the paint; 0 for empty text or a missing paint.
        ''' </summary>
        Friend Shared Function MeasureWidth(text As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return 0.0F
            Try
                Dim width As Single = 0.0F
                ' Widths are summed in logical order; the sum does not depend on visual order.
                For Each piece As Piece In BuildPieces(text, paint)
                    width += MeasurePiece(piece, paint)
                Next
                ' A NaN, infinite or negative total is reported as 0.
                If Single.IsNaN(width) OrElse Single.IsInfinity(width) OrElse width < 0.0F Then Return 0.0F
                Return width
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(MeasureWidth))
                Return Math.Max(0.0F, paint.MeasureText(text))
            End Try
        End Function

        ''' <summary>
        ''' Draws the text with its baseline at y, in the paragraph direction the text itself
        ''' resolves to. x is the left edge, moved by the paint's TextAlign like SKCanvas.DrawText.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas, text As String, x As Single, y As Single, paint As SKPaint)
            DrawCore(canvas, text, x, y, paint, IsRtl(text))
        End Sub

        ''' <summary>
        ''' Draws the text with a left-to-right paragraph direction, whatever its first strong
        ''' character; right-to-left runs inside it are still ordered right to left.
        ''' </summary>
        Friend Shared Sub DrawLeftToRight(canvas As SKCanvas, text As String, x As Single, y As Single, paint As SKPaint)
            DrawCore(canvas, text, x, y, paint, False)
        End Sub

        ''' <summary>
        ''' Caret x for each of the text.Length + 1 caret stops, measured from startX as the left
        ''' edge of the laid-out text. A stop inside a shaped cluster (or a surrogate pair) takes the
        ''' x of the cluster's start; the last stop sits at the trailing edge of the last character.
        ''' </summary>
        Friend Shared Function BuildCaretXs(text As String, paint As SKPaint, startX As Single, isRtl As Boolean) As Single()
            ' Null counts as empty text, which still has one caret stop.
            Dim value As String = If(text, String.Empty)
            ' Length + 1 stops, all starting at startX, so empty text or a missing paint returns
            ' that array unchanged.
            Dim xs(value.Length) As Single
            For i As Integer = 0 To value.Length
                xs(i) = startX
            Next
            If value.Length = 0 OrElse paint Is Nothing Then Return xs

            Try
                ' Pieces are walked in visual order so that left grows left to right. Each piece's
                ' caret offsets are written back at logical positions through piece.Start.
                Dim visual As List(Of Piece) = OrderVisually(BuildPieces(value, paint), isRtl)
                Dim left As Single = startX
                Dim lastPiece As Piece = Nothing
                Dim lastLeft As Single = startX
                Dim lastWidth As Single = 0.0F
                For Each piece As Piece In visual
                    Dim width As Single = MeasurePiece(piece, paint)
                    Dim local As Single() = BuildPieceCaretOffsets(piece, paint, width)
                    For i As Integer = 0 To piece.Text.Length - 1
                        xs(piece.Start + i) = left + local(i)
                    Next
                    ' Keeps the piece with the greatest logical Start, the last piece in logical
                    ' order, wherever it sits visually. Its trailing edge is the end stop.
                    If lastPiece Is Nothing OrElse piece.Start > lastPiece.Start Then
                        lastPiece = piece
                        lastLeft = left
                        lastWidth = width
                    End If
                    left += width
                Next
                ' A right-to-left piece ends at its left edge, and a left-to-right piece at its
                ' right edge. For "abc" in one piece 30 wide at startX 0, xs(3) = 30. lastPiece is
                ' set because non-empty text always yields a piece.
                xs(value.Length) = If(lastPiece.IsRtl, lastLeft, lastLeft + lastWidth)
            Catch ex As Exception
                ' Fallback: each UTF-16 unit is measured alone and placed left to right from
                ' startX, whatever the direction.
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(BuildCaretXs))
                Dim advance As Single = startX
                For i As Integer = 0 To value.Length - 1
                    xs(i) = advance
                    advance += paint.MeasureText(value(i).ToString())
                Next
                xs(value.Length) = advance
            End Try
            Return xs
        End Function

        ''' <summary>
        ''' Empties every text cache and resets their hit and miss counters.
        ''' </summary>
        Friend Shared Sub ClearCache()
            ' Owned runs and bitmaps are disposed, and hit and miss counters return to 0.
            _runCache.Clear()
            _fallbackBitmapCache.Clear()
            _fallbackMeasureCache.Clear()
            _fallbackTypefaces.Clear()
        End Sub

        Friend Shared Function CaptureCacheSnapshot() As DRAVOLIOTextRenderingCacheSnapshot
            ' Reports count, hits and misses for the run, bitmap and measure caches.
            Return New DRAVOLIOTextRenderingCacheSnapshot(
                _runCache.Count, _runCache.Hits, _runCache.Misses,
                _fallbackBitmapCache.Count, _fallbackBitmapCache.Hits, _fallbackBitmapCache.Misses,
                _fallbackMeasureCache.Count, _fallbackMeasureCache.Hits, _fallbackMeasureCache.Misses)
        End Function
#End Region

#Region "Drawing"
        Private Shared Sub DrawCore(canvas As SKCanvas, text As String, x As Single, y As Single, paint As SKPaint, baseRtl As Boolean)
            If canvas Is Nothing OrElse String.IsNullOrEmpty(text) OrElse paint Is Nothing Then Return
            Try
                ' Every width is measured before anything is drawn, because the alignment shift
                ' needs the total.
                Dim visual As List(Of Piece) = OrderVisually(BuildPieces(text, paint), baseRtl)
                Dim widths(visual.Count - 1) As Single
                Dim total As Single = 0.0F
                For i As Integer = 0 To visual.Count - 1
                    widths(i) = MeasurePiece(visual(i), paint)
                    total += widths(i)
                Next

                Dim left As Single = x
                ' Alignment is applied once to the whole line. Each piece is then placed at the
                ' running left edge.
                If paint.TextAlign = SKTextAlign.Center Then
                    left -= total / 2.0F
                ElseIf paint.TextAlign = SKTextAlign.Right Then
                    left -= total
                End If

                For i As Integer = 0 To visual.Count - 1
                    ' Pieces in a fallback typeface are drawn from cached bitmaps, and the rest
                    ' from shaped glyph blobs.
                    If visual(i).IsFallback Then
                        DrawFallbackPiece(canvas, visual(i), left, y, paint)
                    Else
                        Dim run As ShapedRun = GetShapedRun(visual(i), paint)
                        Dim blob As SKTextBlob = run.GetBlob()
                        ' A run without glyphs has no blob. Nothing is drawn for it, but left
                        ' still advances by its width.
                        If blob IsNot Nothing Then canvas.DrawText(blob, left, y, paint)
                    End If
                    left += widths(i)
                Next
            Catch ex As Exception
                ' On failure the whole text is drawn unshaped with DrawText at the original x,
                ' where the paint's alignment applies.
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(Draw))
                canvas.DrawText(text, x, y, paint)
            End Try
        End Sub

        Private Shared Sub DrawFallbackPiece(canvas As SKCanvas, piece As Piece, left As Single, y As Single, paint As SKPaint)
            ' Colour and antialiasing are baked into the bitmap pixels, so they join the shaping
            ' key.
            Dim key As String = PieceKey(piece, paint) & "|" & paint.Color.ToString() & "|" & paint.IsAntialias.ToString()
            Dim bitmap As FallbackBitmap = Nothing
            ' Whatever RenderFallbackBitmap returns is cached, including an empty FallbackBitmap,
            ' so a failed render is not retried. Add keeps the first value stored for a key.
            If Not _fallbackBitmapCache.TryGet(key, bitmap) Then
                bitmap = RenderFallbackBitmap(piece, paint)
                _fallbackBitmapCache.Add(key, bitmap)
            End If
            If bitmap IsNot Nothing AndAlso bitmap.Image IsNot Nothing Then
                ' The offsets place the bitmap so that the baseline drawn inside it lands on y.
                canvas.DrawImage(bitmap.Image, left + bitmap.OffsetX, y + bitmap.OffsetY)
            End If
        End Sub

        Private Shared Function RenderFallbackBitmap(piece As Piece, paint As SKPaint) As FallbackBitmap
            Using fallbackPaint As SKPaint = CreatePiecePaint(piece, paint)
                ' The bitmap holds text drawn from the left edge in the paint's solid colour, with
                ' no shader.
                fallbackPaint.TextAlign = SKTextAlign.Left
                fallbackPaint.Shader = Nothing
                Dim metrics As SKFontMetrics = fallbackPaint.FontMetrics
                ' Width is ceil(advance) + 4 and height is ceil(descent − ascent) + 4; ascent is
                ' negative. With ascent −12.3 and descent 3.1, the height is 16 + 4 = 20.
                Dim width As Integer = CInt(Math.Ceiling(fallbackPaint.MeasureText(piece.Text))) + FallbackBitmapPadding * 2
                Dim height As Integer = CInt(Math.Ceiling(metrics.Descent - metrics.Ascent)) + FallbackBitmapPadding * 2
                If width <= 0 OrElse height <= 0 Then Return New FallbackBitmap(Nothing, 0.0F, 0.0F)

                Using surface As SKSurface = SKSurface.Create(New SKImageInfo(width, height, SKImageInfo.PlatformColorType, SKAlphaType.Premul))
                    If surface Is Nothing Then Return New FallbackBitmap(Nothing, 0.0F, 0.0F)
                    surface.Canvas.Clear(SKColors.Transparent)
                    ' The baseline sits at padding − ascent, so with ascent −12.3 it is at 14.3
                    ' and the ascent line meets the top padding.
                    surface.Canvas.DrawText(piece.Text, FallbackBitmapPadding, FallbackBitmapPadding - metrics.Ascent, fallbackPaint)
                    ' The image's top-left lands at (left − 2, y + ascent − 2). With ascent −12.3
                    ' that is y − 14.3, which puts the baseline inside the image back on y.
                    Return New FallbackBitmap(surface.Snapshot(), -FallbackBitmapPadding, metrics.Ascent - FallbackBitmapPadding)
                End Using
            End Using
        End Function
#End Region

#Region "Measuring"
        Private Shared Function MeasurePiece(piece As Piece, paint As SKPaint) As Single
            ' A shaped piece's width is the cached run's advance.
            If Not piece.IsFallback Then Return GetShapedRun(piece, paint).Width

            Dim key As String = PieceKey(piece, paint)
            Dim cached As Object = Nothing
            ' Widths are stored boxed in the Object cache and unboxed here.
            If _fallbackMeasureCache.TryGet(key, cached) Then Return CSng(cached)
            Dim width As Single
            Using fallbackPaint As SKPaint = CreatePiecePaint(piece, paint)
                ' Unshaped advance in the fallback typeface, clamped at 0 and cached under the
                ' shaping key.
                width = Math.Max(0.0F, fallbackPaint.MeasureText(piece.Text))
            End Using
            _fallbackMeasureCache.Add(key, width)
            Return width
        End Function

        ''' <summary>
        ''' Caret offsets of each character of the piece from the piece's left edge.
        ''' </summary>
        Private Shared Function BuildPieceCaretOffsets(piece As Piece, paint As SKPaint, width As Single) As Single()
            Dim length As Integer = piece.Text.Length
            ' BuildPieces never produces an empty piece, so length is at least 1.
            Dim offsets(length - 1) As Single
            Dim isStop(length - 1) As Boolean

            If piece.IsFallback Then
                Using fallbackPaint As SKPaint = CreatePiecePaint(piece, paint)
                    For i As Integer = 0 To length - 1
                        ' The low half of a surrogate pair is not a stop; the fill pass below
                        ' gives it the offset of the pair's start.
                        If i > 0 AndAlso Char.IsLowSurrogate(piece.Text(i)) Then Continue For
                        ' Measures the prefix before each character. A right-to-left piece mirrors
                        ' it: in a piece 20 wide, a 5-wide prefix puts the stop at 15.
                        Dim advance As Single = fallbackPaint.MeasureText(piece.Text.Substring(0, i))
                        offsets(i) = If(piece.IsRtl, width - advance, advance)
                        isStop(i) = True
                    Next
                End Using
            Else
                Dim run As ShapedRun = GetShapedRun(piece, paint)
                ' Each glyph spans from its x to the next glyph's x, or to the run width for the
                ' last glyph. Left-to-right text takes the smaller edge and right-to-left the
                ' larger, as the cluster's leading edge. When several glyphs share a cluster, the
                ' outermost leading edge is kept. Clusters of −1 (unmapped) are skipped.
                Dim count As Integer = run.Points.Length
                For g As Integer = 0 To count - 1
                    Dim cluster As Integer = run.Clusters(g)
                    If cluster < 0 OrElse cluster >= length Then Continue For
                    Dim glyphLeft As Single = run.Points(g).X
                    Dim glyphRight As Single = If(g + 1 < count, run.Points(g + 1).X, run.Width)
                    Dim edge As Single = If(piece.IsRtl, Math.Max(glyphLeft, glyphRight), Math.Min(glyphLeft, glyphRight))
                    If Not isStop(cluster) Then
                        offsets(cluster) = edge
                        isStop(cluster) = True
                    ElseIf piece.IsRtl Then
                        offsets(cluster) = Math.Max(offsets(cluster), edge)
                    Else
                        offsets(cluster) = Math.Min(offsets(cluster), edge)
                    End If
                Next
            End If

            ' A character that starts no cluster shares the caret stop of the cluster it belongs to.
            Dim current As Single = If(piece.IsRtl, width, 0.0F)
            ' Characters before the first stop take the piece's leading edge: 0 for left-to-right,
            ' width for right-to-left. For example, an "fi" ligature as one glyph gives both
            ' characters offset 0.
            For i As Integer = 0 To length - 1
                If isStop(i) Then
                    current = offsets(i)
                Else
                    offsets(i) = current
                End If
            Next
            Return offsets
        End Function

        ''' <summary>
        ''' The key covers the font settings and the text but not the colour, so one run serves
        ''' every colour.
        ''' </summary>
        Private Shared Function GetShapedRun(piece As Piece, paint As SKPaint) As ShapedRun
            Dim key As String = PieceKey(piece, paint)
            Dim run As ShapedRun = Nothing
            If _runCache.TryGet(key, run) Then Return run

            Using shapePaint As SKPaint = CreatePiecePaint(piece, paint)
                ' Left alignment makes glyph positions start at 0 from the piece's left edge.
                shapePaint.TextAlign = SKTextAlign.Left
                ' A shaper is built for each cache miss and disposed afterwards. ShapedRun copies
                ' the glyphs, positions and clusters it needs into its own arrays.
                Using shaper As New SKShaper(shapePaint.Typeface)
                    Dim result As SKShaper.Result = shaper.Shape(piece.Text, shapePaint)
                    run = New ShapedRun(result, shapePaint, piece.Text)
                End Using
            End Using
            _runCache.Add(key, run)
            Return run
        End Function
#End Region

#Region "Pieces"
        ''' <summary>
        ''' Splits the text, in logical order, into pieces of one direction and one typeface.
        ''' </summary>
        Private Shared Function BuildPieces(text As String, paint As SKPaint) As List(Of Piece)
            ' A paint without a typeface shapes with SKTypeface.Default.
            Dim primary As SKTypeface = If(paint.Typeface, SKTypeface.Default)
            Dim pieces As New List(Of Piece)()
            Dim direction As Boolean() = ResolveDirections(text)
            ' When the primary typeface covers the whole text, the per-character lookup is skipped
            ' and every piece uses the primary.
            Dim allCovered As Boolean = primary.ContainsGlyphs(text)

            Dim start As Integer = 0
            Dim currentFace As SKTypeface = Nothing
            Dim i As Integer = 0
            While i < text.Length
                ' A surrogate pair is one unit, so the lookup sees its full code point.
                Dim unitLength As Integer = If(Char.IsHighSurrogate(text(i)) AndAlso i + 1 < text.Length AndAlso Char.IsLowSurrogate(text(i + 1)), 2, 1)
                Dim face As SKTypeface = currentFace
                ' Characters that inherit keep the current face. The first character always
                ' resolves because currentFace is still Nothing.
                If face Is Nothing OrElse Not InheritsTypeface(text, i) Then
                    face = If(allCovered, primary, ResolveTypeface(primary, Char.ConvertToUtf32(text, i), currentFace))
                End If
                ' A new piece starts whenever the typeface instance or the resolved direction
                ' changes.
                If i > start AndAlso (face IsNot currentFace OrElse direction(i) <> direction(start)) Then
                    ' A piece is a fallback whenever its typeface is not the primary instance.
                    pieces.Add(New Piece(text.Substring(start, i - start), start, currentFace, currentFace IsNot primary, direction(start)))
                    start = i
                End If
                currentFace = face
                i += unitLength
            End While
            ' The final piece always exists because the text is non-empty.
            pieces.Add(New Piece(text.Substring(start), start, currentFace, currentFace IsNot primary, direction(start)))
            Return pieces
        End Function

        ''' <summary>
        ''' Logical pieces to visual order: pieces inside a right-to-left run are reversed, and the
        ''' runs themselves are reversed for a right-to-left paragraph.
        ''' </summary>
        Private Shared Function OrderVisually(pieces As List(Of Piece), baseRtl As Boolean) As List(Of Piece)
            ' Groups consecutive pieces of the same direction into runs.
            Dim runs As New List(Of List(Of Piece))()
            For Each piece As Piece In pieces
                If runs.Count = 0 OrElse runs(runs.Count - 1)(0).IsRtl <> piece.IsRtl Then runs.Add(New List(Of Piece)())
                runs(runs.Count - 1).Add(piece)
            Next
            ' For a right-to-left paragraph the order of the runs is reversed. Pieces A(L) B(R)
            ' C(R) D(L) give A C B D on a left-to-right paragraph and D C B A on a right-to-left
            ' one.
            If baseRtl Then runs.Reverse()
            Dim visual As New List(Of Piece)(pieces.Count)
            For Each run As List(Of Piece) In runs
                ' Only the piece order inside a right-to-left run is reversed; each piece's text
                ' stays in logical order.
                If run(0).IsRtl Then run.Reverse()
                visual.AddRange(run)
            Next
            Return visual
        End Function

        ''' <summary>
        ''' Direction of each character: strong characters keep theirs, digits are left-to-right,
        ''' and neutrals take the direction of the strong characters around them when both sides
        ''' agree, otherwise the paragraph direction.
        ''' </summary>
        Private Shared Function ResolveDirections(text As String) As Boolean()
            Dim baseRtl As Boolean = IsRtl(text)
            Dim result(text.Length - 1) As Boolean
            Dim strong(text.Length - 1) As Integer ' 1 = RTL, -1 = LTR, 0 = neutral
            For i As Integer = 0 To text.Length - 1
                If IsRtlChar(text(i)) Then
                    strong(i) = 1
                ElseIf Char.IsLetterOrDigit(text(i)) OrElse Char.IsSurrogate(text(i)) Then
                    strong(i) = -1
                End If
            Next

            Dim i2 As Integer = 0
            While i2 < text.Length
                ' Strong characters keep their own direction.
                If strong(i2) <> 0 Then
                    result(i2) = strong(i2) = 1
                    i2 += 1
                    Continue While
                End If
                ' Finds the stretch of neutrals from i2 up to j.
                Dim j As Integer = i2
                While j < text.Length AndAlso strong(j) = 0
                    j += 1
                End While
                Dim before As Integer = If(i2 > 0, strong(i2 - 1), 0)
                Dim after As Integer = If(j < text.Length, strong(j), 0)
                ' Neutrals take the direction of both neighbours when those are strong and agree.
                ' When they disagree, or the stretch touches either end of the text, they take the
                ' paragraph direction. In "ab - cd" the " - " is left-to-right.
                Dim isRtlNeutral As Boolean = If(before <> 0 AndAlso before = after, before = 1, baseRtl)
                For k As Integer = i2 To j - 1
                    result(k) = isRtlNeutral
                Next
                i2 = j
            End While
            Return result
        End Function

        Private Shared Function IsRtlChar(ch As Char) As Boolean
            ' Tests one UTF-16 unit against three ranges; surrogate halves fall outside all of
            ' them.
            Dim code As Integer = AscW(ch) And &HFFFF
            Return (code >= &H590 AndAlso code <= &H8FF) OrElse
                   (code >= &HFB1D AndAlso code <= &HFDFF) OrElse
                   (code >= &HFE70 AndAlso code < &HFEFF)
        End Function

        ''' <summary>
        ''' Combining marks, joiners, variation selectors and whitespace stay with the typeface of
        ''' the character before them.
        ''' </summary>
        Private Shared Function InheritsTypeface(text As String, index As Integer) As Boolean
            Dim ch As Char = text(index)
            ' Whitespace and control characters inherit, so a space between two fallback
            ' characters does not split the piece.
            If Char.IsWhiteSpace(ch) OrElse Char.IsControl(ch) Then Return True
            ' Variation selectors U+FE00 to U+FE0F inherit.
            If (AscW(ch) And &HFFFF) >= &HFE00 AndAlso (AscW(ch) And &HFFFF) <= &HFE0F Then Return True
            ' The (String, Integer) overload reads a full surrogate pair, so marks outside the BMP
            ' are classified correctly.
            Select Case Char.GetUnicodeCategory(text, index)
                Case Globalization.UnicodeCategory.NonSpacingMark,
                     Globalization.UnicodeCategory.EnclosingMark,
                     Globalization.UnicodeCategory.SpacingCombiningMark,
                     Globalization.UnicodeCategory.Format
                    Return True
            End Select
            Return False
        End Function

        Private Shared Function ResolveTypeface(primary As SKTypeface, codepoint As Integer, current As SKTypeface) As SKTypeface
            ' Order of preference: primary, then the current fallback face, then the font manager.
            ' This keeps consecutive fallback characters in one face.
            If primary.ContainsGlyph(codepoint) Then Return primary
            If current IsNot Nothing AndAlso current IsNot primary AndAlso current.ContainsGlyph(codepoint) Then Return current

            ' Keyed by family, weight and code point. A Nothing match is cached too, so a failed
            ' lookup is not repeated.
            Dim key As String = primary.FamilyName & "|" & primary.FontWeight.ToString() & "|" & codepoint.ToString()
            Dim face As SKTypeface = Nothing
            If Not _fallbackTypefaces.TryGet(key, face) Then
                ' Matches in the primary's family and style without language hints.
                face = SKFontManager.Default.MatchCharacter(primary.FamilyName, primary.FontStyle, Nothing, codepoint)
                _fallbackTypefaces.Add(key, face)
            End If
            ' With no system typeface for the character, the primary typeface draws its missing glyph.
            Return If(face, primary)
        End Function

        Private Shared Function PieceKey(piece As Piece, paint As SKPaint) As String
            Dim face As SKTypeface = piece.Typeface
            ' Typefaces are identified by family, weight and slant rather than by instance. Floats
            ' use invariant round-trip formatting, so equal sizes give equal keys under any
            ' culture.
            Return face.FamilyName & "|" & face.FontWeight.ToString() & "|" & face.FontSlant.ToString() & "|" &
                   paint.TextSize.ToString("R", Globalization.CultureInfo.InvariantCulture) & "|" &
                   paint.TextScaleX.ToString("R", Globalization.CultureInfo.InvariantCulture) & "|" &
                   paint.FakeBoldText.ToString() & "|" & piece.Text
        End Function

        Private Shared Function CreatePiecePaint(piece As Piece, paint As SKPaint) As SKPaint
            ' A clone of the caller's paint with the piece's typeface. Every caller shown disposes
            ' it through Using.
            Dim piecePaint As SKPaint = paint.Clone()
            piecePaint.Typeface = piece.Typeface
            Return piecePaint
        End Function
#End Region

#Region "Nested types"
        ''' <summary>
        ''' Start is the piece's index in the whole text, not in its direction run.
        ''' </summary>
        Private NotInheritable Class Piece
            Friend Sub New(text As String, start As Integer, typeface As SKTypeface, isFallback As Boolean, isRtl As Boolean)
                Me.Text = text
                Me.Start = start
                Me.Typeface = typeface
                Me.IsFallback = isFallback
                Me.IsRtl = isRtl
            End Sub

            Friend ReadOnly Property Text As String
            Friend ReadOnly Property Start As Integer
            Friend ReadOnly Property Typeface As SKTypeface
            Friend ReadOnly Property IsFallback As Boolean
            Friend ReadOnly Property IsRtl As Boolean
        End Class

        ''' <summary>
        ''' Glyphs and positions of one shaped piece, with the text blob built from them on first
        ''' draw.
        ''' </summary>
        Private NotInheritable Class ShapedRun
            Implements IDisposable

            ''' <summary>
            ''' A separate paint with GlyphId encoding, so the blob builder reads glyph ids; it
            ''' copies only the font settings.
            ''' </summary>
            Private ReadOnly _fontPaint As SKPaint
            Private _blob As SKTextBlob

            ''' <summary>
            ''' The shaper reports clusters as UTF-8 byte offsets into text; they are stored as
            ''' character indices.
            ''' </summary>
            Friend Sub New(result As SKShaper.Result, shapePaint As SKPaint, text As String)
                ' A missing result leaves zero glyphs, and GetBlob then returns Nothing.
                Dim count As Integer = If(result Is Nothing OrElse result.Codepoints Is Nothing, 0, result.Codepoints.Length)
                ' Maps the UTF-8 byte offset at the start of each unit to its character index. In
                ' "aé", 'a' is at byte 0 and 'é' at byte 1; a surrogate pair takes 4 bytes and one
                ' entry.
                Dim charIndexByByteOffset As New Dictionary(Of Long, Integer)()
                Dim byteOffset As Long = 0
                Dim index As Integer = 0
                While index < text.Length
                    charIndexByByteOffset(byteOffset) = index
                    Dim unitLength As Integer = If(Char.IsHighSurrogate(text(index)) AndAlso index + 1 < text.Length AndAlso Char.IsLowSurrogate(text(index + 1)), 2, 1)
                    byteOffset += System.Text.Encoding.UTF8.GetByteCount(text.ToCharArray(index, unitLength))
                    index += unitLength
                End While

                Glyphs = New UShort(count - 1) {}
                Points = New SKPoint(count - 1) {}
                Clusters = New Integer(count - 1) {}
                For i As Integer = 0 To count - 1
                    ' After shaping, the Codepoints array holds glyph ids, narrowed to 16 bits.
                    Glyphs(i) = CUShort(result.Codepoints(i) And &HFFFFUI)
                    Points(i) = result.Points(i)
                    Dim charIndex As Integer
                    ' A cluster offset that does not begin a unit becomes −1, which caret building
                    ' skips.
                    Clusters(i) = If(charIndexByByteOffset.TryGetValue(CLng(result.Clusters(i)), charIndex), charIndex, -1)
                Next
                Width = If(result Is Nothing, 0.0F, Math.Max(0.0F, result.Width))
                _fontPaint = New SKPaint() With {
                    .Typeface = shapePaint.Typeface,
                    .TextSize = shapePaint.TextSize,
                    .TextScaleX = shapePaint.TextScaleX,
                    .TextSkewX = shapePaint.TextSkewX,
                    .FakeBoldText = shapePaint.FakeBoldText,
                    .TextEncoding = SKTextEncoding.GlyphId
                }
            End Sub

            Friend ReadOnly Property Glyphs As UShort()
            Friend ReadOnly Property Points As SKPoint()
            Friend ReadOnly Property Clusters As Integer()
            Friend ReadOnly Property Width As Single

            Friend Function GetBlob() As SKTextBlob
                ' Built on the first call and reused afterwards. Without glyphs it stays Nothing.
                If _blob Is Nothing AndAlso Glyphs.Length > 0 Then
                    Using builder As New SKTextBlobBuilder()
                        builder.AddPositionedRun(_fontPaint, Glyphs, Points)
                        _blob = builder.Build()
                    End Using
                End If
                Return _blob
            End Function

            ''' <summary>
            ''' Called by the owning cache when the run is evicted or cleared; disposes the blob and
            ''' the private paint.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                _blob?.Dispose()
                _blob = Nothing
                _fontPaint.Dispose()
            End Sub
        End Class

        Private NotInheritable Class FallbackBitmap
            Implements IDisposable

            ''' <summary>
            ''' Image is Nothing when rendering produced nothing. The offsets are relative to the
            ''' piece's left edge and baseline.
            ''' </summary>
            Friend Sub New(image As SKImage, offsetX As Single, offsetY As Single)
                Me.Image = image
                Me.OffsetX = offsetX
                Me.OffsetY = offsetY
            End Sub

            Friend ReadOnly Property Image As SKImage
            Friend ReadOnly Property OffsetX As Single
            Friend ReadOnly Property OffsetY As Single

            Public Sub Dispose() Implements IDisposable.Dispose
                Image?.Dispose()
            End Sub
        End Class

        ''' <summary>
        ''' String-keyed cache that drops its oldest entry once full and counts hits and misses.
        ''' Owned disposable values are disposed when they leave the cache; shared ones (typefaces)
        ''' are only dropped.
        ''' </summary>
        Private NotInheritable Class BoundedCache(Of TValue)
            ''' <summary>
            ''' Guards the items, the order queue and the counter updates. Hits and Misses are read
            ''' without it.
            ''' </summary>
            Private ReadOnly _gate As New Object()
            Private ReadOnly _capacity As Integer
            Private ReadOnly _ownsValues As Boolean
            Private ReadOnly _items As New Dictionary(Of String, TValue)(StringComparer.Ordinal)
            ''' <summary>
            ''' Keys in insertion order. TryGet does not refresh them, so eviction removes the
            ''' first-added entry, not the least-used one.
            ''' </summary>
            Private ReadOnly _order As New Queue(Of String)()
            Private _hits As Integer
            Private _misses As Integer

            Friend Sub New(capacity As Integer, ownsValues As Boolean)
                _capacity = capacity
                _ownsValues = ownsValues
            End Sub

            Friend ReadOnly Property Count As Integer
                Get
                    SyncLock _gate
                        Return _items.Count
                    End SyncLock
                End Get
            End Property

            Friend ReadOnly Property Hits As Integer
                Get
                    Return _hits
                End Get
            End Property

            Friend ReadOnly Property Misses As Integer
                Get
                    Return _misses
                End Get
            End Property

            Friend Function TryGet(key As String, ByRef value As TValue) As Boolean
                SyncLock _gate
                    If _items.TryGetValue(key, value) Then
                        _hits += 1
                        Return True
                    End If
                    _misses += 1
                    Return False
                End SyncLock
            End Function

            Friend Sub Add(key As String, value As TValue)
                SyncLock _gate
                    ' An existing key keeps its stored value; the new value is neither stored nor
                    ' disposed here.
                    If _items.ContainsKey(key) Then Return
                    ' Evicts until there is room. At capacity 256 with 256 entries, one is removed
                    ' and the new one added, leaving 256.
                    While _items.Count >= _capacity AndAlso _order.Count > 0
                        Dim oldest As String = _order.Dequeue()
                        Dim evicted As TValue = Nothing
                        If _items.TryGetValue(oldest, evicted) Then
                            _items.Remove(oldest)
                            ' Only owned values are disposed; typefaces are merely dropped.
                            If _ownsValues Then TryCast(evicted, IDisposable)?.Dispose()
                        End If
                    End While
                    _items(key) = value
                    _order.Enqueue(key)
                End SyncLock
            End Sub

            Friend Sub Clear()
                SyncLock _gate
                    ' Owned disposable values are disposed before the entries and the counters are
                    ' reset.
                    If _ownsValues Then
                        For Each value As TValue In _items.Values
                            TryCast(value, IDisposable)?.Dispose()
                        Next
                    End If
                    _items.Clear()
                    _order.Clear()
                    _hits = 0
                    _misses = 0
                End SyncLock
            End Sub
        End Class
#End Region

    End Class

End Namespace
