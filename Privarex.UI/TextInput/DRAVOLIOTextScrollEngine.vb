' Stores a single horizontal offset and hands the caret-visibility and range math to
' DRAVOLIOTextInputLayoutEngine, normalizing whatever comes back. Both Ensure methods pass in the
' current offset. They return True only when the stored value moved by at least 0.01 px.
Namespace TextInput
    ''' <summary>
    ''' Owns the horizontal scroll offset for single-line text once the
    ''' text extends beyond the visible area. Encapsulates the rules
    ''' for keeping the caret in view.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextScrollEngine

        Private _offsetPx As Single

        Friend Property OffsetPx As Single
            Get
                Return _offsetPx
            End Get
            Set(value As Single)
                ' Direct writes are normalized too, so the field never holds NaN, infinity or a
                ' near-zero residue.
                _offsetPx = Normalize(value)
            End Set
        End Property

        Friend Sub Reset()
            _offsetPx = 0.0F
        End Sub

        Friend Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                           contentR As SkiaSharp.SKRect,
                                           paint As SkiaSharp.SKPaint,
                                           caretIndex As Integer,
                                           isRtl As Boolean,
                                           displayText As String,
                                           Optional crispRendering As Boolean = True) As Boolean
            ' Without a layout engine the offset is unchanged and False is returned; EnsureInRange
            ' behaves the same way.
            If layoutEngine Is Nothing Then Return False
            Dim before As Single = _offsetPx
            _offsetPx = layoutEngine.EnsureCaretVisible(contentR, paint, _offsetPx, caretIndex, isRtl, displayText, crispRendering)
            _offsetPx = Normalize(_offsetPx)
            ' A move smaller than 0.01 px, such as 12.000 to 12.005, reports False.
            Return Math.Abs(before - _offsetPx) >= 0.01F
        End Function

        Friend Function EnsureInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                      contentR As SkiaSharp.SKRect,
                                      paint As SkiaSharp.SKPaint,
                                      isRtl As Boolean,
                                      displayText As String) As Boolean
            If layoutEngine Is Nothing Then Return False
            Dim before As Single = _offsetPx
            _offsetPx = layoutEngine.EnsureScrollInRange(contentR, paint, _offsetPx, isRtl, displayText)
            _offsetPx = Normalize(_offsetPx)
            Return Math.Abs(before - _offsetPx) >= 0.01F
        End Function

        ''' <summary>
        ''' NaN and infinities become 0, and magnitudes under 0.01 snap to 0. For example, -0.004
        ''' becomes 0, while -3.5 is kept because negative offsets pass through.
        ''' </summary>
        Private Shared Function Normalize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function
    End Class
End Namespace
