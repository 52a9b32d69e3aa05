' Draws repeated text onto an offscreen canvas, then reads the shaped-text cache statistics to
' confirm that repeated draws are served from cache. One probe uses Arabic and Latin text for the
' HarfBuzz drawable run cache. The other uses CJK and emoji text for the system fallback bitmap
' and measure caches. Failures and exceptions both yield False.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Quality

    Friend NotInheritable Class DRAVOLIODpiTextShapingFallbackPerformanceGate

        Friend Const HarfBuzzCacheRecipeName As String = "DPI-03.HarfBuzzDrawableRunCache"
        Friend Const SystemFallbackCacheRecipeName As String = "DPI-04.SystemFallbackBitmapCache"
        ''' <summary>
        ''' Draws per probe. The hit threshold is two less, so 32 draws need at least 30 hits.
        ''' </summary>
        Friend Const RepeatedDrawCount As Integer = 32

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return ProbeHarfBuzzDrawableRunCache() AndAlso
                   ProbeSystemFallbackBitmapCache()
        End Function

        Private Shared Function ProbeHarfBuzzDrawableRunCache() As Boolean
            Try
                ' Starts from a cleared cache so that the first draw of this text has to miss and
                ' the later identical draws can hit.
                DRAVOLIOShapedText.ClearCache()

                Using paint As SKPaint = CreateProofPaint()
                    Using bitmap As New SKBitmap(320, 96, False)
                        Using canvas As New SKCanvas(bitmap)
                            Dim text As String = "مرحبا بالعالم HarfBuzz repeated text 123"
                            ' Text, position and paint are identical on every draw, so the repeats
                            ' can only be served from cache.
                            For i As Integer = 0 To RepeatedDrawCount - 1
                                DRAVOLIOShapedText.Draw(canvas, text, 8.0F, 48.0F, paint)
                            Next
                        End Using
                    End Using
                End Using

                Dim snapshot As DRAVOLIOTextRenderingCacheSnapshot =
                    DRAVOLIOShapedText.CaptureCacheSnapshot()
                If snapshot Is Nothing Then Return False
                ' Needs at least one entry and at least one miss, and allows no more than two of
                ' the 32 draws without a hit.
                If snapshot.HarfBuzzDrawCacheEntries <= 0 Then Return False
                If snapshot.HarfBuzzDrawCacheMisses <= 0 Then Return False
                If snapshot.HarfBuzzDrawCacheHits < (RepeatedDrawCount - 2) Then Return False

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIODpiTextShapingFallbackPerformanceGate.HarfBuzzDrawableRunCache",
                    "ProbeHarfBuzzDrawableRunCache")
                Return False
            End Try
        End Function

        Private Shared Function ProbeSystemFallbackBitmapCache() As Boolean
            Try
                ' Same pattern on a wider bitmap, with text drawn through the fallback path.
                DRAVOLIOShapedText.ClearCache()

                Using paint As SKPaint = CreateProofPaint()
                    Using bitmap As New SKBitmap(420, 110, False)
                        Using canvas As New SKCanvas(bitmap)
                            Dim fallbackText As String = "CJK 漢字かなカナ emoji 😀🚀 fallback repeated"
                            For i As Integer = 0 To RepeatedDrawCount - 1
                                DRAVOLIOShapedText.Draw(canvas, fallbackText, 8.0F, 58.0F, paint)
                            Next
                        End Using
                    End Using
                End Using

                Dim snapshot As DRAVOLIOTextRenderingCacheSnapshot =
                    DRAVOLIOShapedText.CaptureCacheSnapshot()
                If snapshot Is Nothing Then Return False
                If snapshot.SystemFallbackBitmapCacheEntries <= 0 Then Return False
                If snapshot.SystemFallbackBitmapCacheMisses <= 0 Then Return False
                If snapshot.SystemFallbackBitmapCacheHits < (RepeatedDrawCount - 2) Then Return False
                ' Beyond the bitmap cache figures, the fallback measure cache must also hold an
                ' entry.
                If snapshot.SystemFallbackMeasureCacheEntries <= 0 Then Return False

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIODpiTextShapingFallbackPerformanceGate.SystemFallbackBitmapCache",
                    "ProbeSystemFallbackBitmapCache")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same recipe as the measurement gate: 16 px default typeface, antialiased, subpixel and
        ''' black; the caller disposes the paint.
        ''' </summary>
        Private Shared Function CreateProofPaint() As SKPaint
            Return New SKPaint() With {
                .IsAntialias = True,
                .SubpixelText = True,
                .Typeface = SKTypeface.Default,
                .TextSize = 16.0F,
                .Color = SKColors.Black
            }
        End Function

    End Class

End Namespace
