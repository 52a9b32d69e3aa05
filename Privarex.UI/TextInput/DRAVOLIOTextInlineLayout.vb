Imports SkiaSharp
Imports Privarex.UI.TextRendering

Namespace TextInput
    ''' <summary>
    ''' Placement of one line of text inside its bounds: where the text starts, its baseline and
    ''' the x of every caret stop. Left-to-right text starts at the left edge and right-to-left
    ''' text ends at the right edge; the horizontal scroll offset moves the text towards its
    ''' hidden part. Immutable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInlineLayout
        Private ReadOnly _caretXs As Single()

        Private Sub New(text As String, bounds As SKRect, isRtl As Boolean, textX As Single, textWidth As Single, baselineY As Single, caretXs As Single())
            Me.Text = text
            Me.Bounds = bounds
            Me.IsRtl = isRtl
            Me.TextX = textX
            Me.BaselineY = baselineY
            _caretXs = caretXs
        End Sub

        Friend ReadOnly Property Text As String
        Friend ReadOnly Property Bounds As SKRect
        Friend ReadOnly Property IsRtl As Boolean
        ''' <summary>
        ''' Left edge of the drawn text.
        ''' </summary>
        Friend ReadOnly Property TextX As Single
        Friend ReadOnly Property BaselineY As Single

        ''' <summary>
        ''' With crisp rendering the text origin and caret stops snap to whole pixels. A missing
        ''' paint gives a zero-width layout.
        ''' </summary>
        Friend Shared Function Create(bounds As SKRect,
                                      paint As SKPaint,
                                      scrollOffsetPx As Single,
                                      text As String,
                                      isRtl As Boolean,
                                      crispRendering As Boolean) As DRAVOLIOTextInlineLayout
            Dim value As String = If(text, String.Empty)
            Dim scroll As Single = If(Single.IsNaN(scrollOffsetPx) OrElse Single.IsInfinity(scrollOffsetPx), 0.0F, scrollOffsetPx)
            Dim width As Single = If(paint Is Nothing, 0.0F, DRAVOLIOShapedText.MeasureWidth(value, paint))
            Dim textX As Single = If(isRtl, bounds.Right - width + scroll, bounds.Left - scroll)
            If crispRendering Then textX = DRAVOLIOTextCrispRendering.SnapTextX(textX)

            Dim xs As Single()
            If paint Is Nothing Then
                xs = New Single(value.Length) {}
                For i As Integer = 0 To value.Length
                    xs(i) = textX
                Next
            Else
                xs = DRAVOLIOShapedText.BuildCaretXs(value, paint, textX, isRtl)
                If crispRendering Then
                    For i As Integer = 0 To xs.Length - 1
                        xs(i) = DRAVOLIOTextCrispRendering.SnapTextX(xs(i))
                    Next
                End If
            End If

            Dim baselineY As Single = If(paint Is Nothing, bounds.MidY, DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint))
            If crispRendering Then baselineY = DRAVOLIOTextCrispRendering.SnapBaseline(baselineY)
            Return New DRAVOLIOTextInlineLayout(value, bounds, isRtl, textX, width, baselineY, xs)
        End Function

        ''' <summary>
        ''' Caret x for an index, clamped into the text.
        ''' </summary>
        Friend Function GetCaretX(index As Integer) As Single
            Return _caretXs(ClampIndex(index))
        End Function

        ''' <summary>
        ''' The caret stop nearest to x; stops inside a surrogate pair are never returned.
        ''' </summary>
        Friend Function GetIndexFromX(x As Single) As Integer
            Dim best As Integer = 0
            Dim bestDistance As Single = Single.MaxValue
            For i As Integer = 0 To Text.Length
                If Not IsCaretStop(i) Then Continue For
                Dim distance As Single = Math.Abs(_caretXs(i) - x)
                If distance < bestDistance Then
                    bestDistance = distance
                    best = i
                End If
            Next
            Return best
        End Function

        ''' <summary>
        ''' The caret stop next to caretIndex on screen: the nearest stop to the right for a
        ''' positive direction, to the left for a negative one. At the visual end the caret stays.
        ''' </summary>
        Friend Function GetNextVisualCaretIndex(caretIndex As Integer, direction As Integer) As Integer
            Dim current As Integer = ClampIndex(caretIndex)
            If direction = 0 OrElse Text.Length = 0 Then Return current
            Dim currentX As Single = _caretXs(current)
            Dim best As Integer = current
            Dim bestDistance As Single = Single.MaxValue
            For i As Integer = 0 To Text.Length
                If i = current OrElse Not IsCaretStop(i) Then Continue For
                Dim delta As Single = (_caretXs(i) - currentX) * Math.Sign(direction)
                If delta <= 0.01F Then Continue For
                ' Equal distances prefer the logically nearer index.
                If delta < bestDistance - 0.01F OrElse
                   (Math.Abs(delta - bestDistance) <= 0.01F AndAlso Math.Abs(i - current) < Math.Abs(best - current)) Then
                    bestDistance = delta
                    best = i
                End If
            Next
            Return best
        End Function

        ''' <summary>
        ''' Rectangles (between top and bottom) covering the characters from start to finish,
        ''' adjacent ones merged.
        ''' </summary>
        Friend Function GetRangeRects(start As Integer, finish As Integer, top As Single, bottom As Single) As List(Of SKRect)
            Dim rects As New List(Of SKRect)()
            Dim first As Integer = ClampIndex(Math.Min(start, finish))
            Dim last As Integer = ClampIndex(Math.Max(start, finish))
            Dim i As Integer = first
            While i < last
                Dim nextStop As Integer = i + 1
                While nextStop < Text.Length AndAlso Math.Abs(_caretXs(nextStop) - _caretXs(i)) <= 0.01F
                    nextStop += 1
                End While
                Dim left As Single = Math.Min(_caretXs(i), _caretXs(nextStop))
                Dim right As Single = Math.Max(_caretXs(i), _caretXs(nextStop))
                If right > left Then
                    Dim merged As Boolean = False
                    If rects.Count > 0 Then
                        Dim previous As SKRect = rects(rects.Count - 1)
                        If Math.Abs(previous.Right - left) <= 0.5F OrElse Math.Abs(previous.Left - right) <= 0.5F Then
                            rects(rects.Count - 1) = New SKRect(Math.Min(previous.Left, left), top, Math.Max(previous.Right, right), bottom)
                            merged = True
                        End If
                    End If
                    If Not merged Then rects.Add(New SKRect(left, top, right, bottom))
                End If
                i = Math.Min(nextStop, last)
            End While
            Return rects
        End Function

        Private Function IsCaretStop(index As Integer) As Boolean
            Return index = 0 OrElse index = Text.Length OrElse
                   Not (Char.IsLowSurrogate(Text(index)) AndAlso Char.IsHighSurrogate(Text(index - 1)))
        End Function

        Private Function ClampIndex(index As Integer) As Integer
            If index < 0 Then Return 0
            If index > Text.Length Then Return Text.Length
            Return index
        End Function
    End Class
End Namespace
