' Caches shaped widths by exact string for a single paint, so repeated measurements during one
' pass call the gateway only once per distinct string. Keys compare ordinally, and the paint is
' held by reference, so changing its typeface or size after creation leaves earlier entries stale.
Namespace TextRendering

    ''' <summary>
    ''' Lightweight per-operation measurement cache.
    ''' Should be created per vector render or layout pass.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextWidthMeasureSession

        Private ReadOnly _paint As SkiaSharp.SKPaint
        Private ReadOnly _cache As Dictionary(Of String, Single)

        Private Sub New(paint As SkiaSharp.SKPaint)
            _paint = paint
            _cache = New Dictionary(Of String, Single)(StringComparer.Ordinal)
        End Sub

        Friend Shared Function ForPaint(paint As SkiaSharp.SKPaint) As DRAVOLIOTextWidthMeasureSession
            Return New DRAVOLIOTextWidthMeasureSession(paint)
        End Function

        ''' <summary>
        ''' Null or empty text returns 0 without a cache entry; with no paint, every width computed
        ''' and cached is 0.
        ''' </summary>
        Friend Function Measure(text As String) As Single
            Dim value As String = If(text, String.Empty)
            If value.Length = 0 Then
                Return 0.0F
            End If

            Dim cachedWidth As Single
            If _cache.TryGetValue(value, cachedWidth) Then
                Return cachedWidth
            End If

            Dim measuredWidth As Single = DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(value, _paint)
            _cache(value) = measuredWidth
            Return measuredWidth
        End Function

    End Class

End Namespace
