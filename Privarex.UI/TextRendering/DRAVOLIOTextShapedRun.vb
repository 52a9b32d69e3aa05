' Shapes a string with HarfBuzz through SkiaSharp's SKShaper and keeps each glyph's X position and
' its cluster value from the shaping result. The constructor is private, so runs come only from
' Empty or Shape. Shape returns Empty for empty text, a missing paint, an incomplete shaping
' result, or an exception, which it reports to DRAVOLIOExceptionSilencer. An empty run still
' carries its text.
Imports Privarex.UI.Diagnostics

Namespace TextRendering
Friend NotInheritable Class DRAVOLIOTextShapedRun

    ''' <summary>
    ''' Nothing arguments become empty values, so Text, GlyphXs and Clusters never return Nothing.
    ''' </summary>
    Private Sub New(text As String, glyphXs As Single(), clusters As Integer())
        _text = If(text, String.Empty)
        _glyphXs = If(glyphXs, Array.Empty(Of Single)())
        _clusters = If(clusters, Array.Empty(Of Integer)())
    End Sub

    Friend ReadOnly Property Text As String
        Get
            Return _text
        End Get
    End Property
    Private ReadOnly _text As String

    Friend ReadOnly Property GlyphXs As Single()
        Get
            Return _glyphXs
        End Get
    End Property
    Private ReadOnly _glyphXs As Single()

    Friend ReadOnly Property Clusters As Integer()
        Get
            Return _clusters
        End Get
    End Property
    Private ReadOnly _clusters As Integer()

    ''' <summary>
    ''' GlyphCount and IsEmpty depend only on GlyphXs; Clusters takes its own length from the
    ''' shaping result.
    ''' </summary>
    Friend ReadOnly Property GlyphCount As Integer
        Get
            Return If(_glyphXs Is Nothing, 0, _glyphXs.Length)
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return Me.GlyphCount = 0
        End Get
    End Property

    Friend Shared Function Empty(text As String) As DRAVOLIOTextShapedRun
        Return New DRAVOLIOTextShapedRun(If(text, String.Empty), Array.Empty(Of Single)(), Array.Empty(Of Integer)())
    End Function

    Friend Shared Function Shape(text As String, paint As SkiaSharp.SKPaint) As DRAVOLIOTextShapedRun
        If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
            Return Empty(text)
        End If

        Try
            ' A paint without a typeface is shaped with SKTypeface.Default, and the shaper is
            ' built for that same typeface.
            Dim typeface As SkiaSharp.SKTypeface = If(paint.Typeface, SkiaSharp.SKTypeface.Default)
            ' The temporary paint copies only the typeface and text size and resets TextScaleX to
            ' 1 and TextSkewX to 0, so the caller's scale and skew do not change the positions.
            ' Using disposes the paint and the shaper on every path, including the early return.
            Using font As New SkiaSharp.SKPaint() With {.Typeface = typeface, .TextSize = paint.TextSize, .TextScaleX = 1.0F, .TextSkewX = 0.0F}
                Using shaper As New SkiaSharp.HarfBuzz.SKShaper(typeface)
                    Dim shapingResult As SkiaSharp.HarfBuzz.SKShaper.Result = shaper.Shape(text, font)
                    If shapingResult Is Nothing OrElse shapingResult.Points Is Nothing OrElse shapingResult.Clusters Is Nothing Then
                        Return Empty(text)
                    End If

                    Dim glyphXs As Single() = New Single(shapingResult.Points.Length - 1) {}
                    Dim index As Integer
                    For index = 0 To shapingResult.Points.Length - 1
                        ' Only the X part of each shaped point is kept; the Y part is dropped.
                        glyphXs(index) = shapingResult.Points(index).X
                    Next

                    Dim clusters As UInteger() = shapingResult.Clusters
                    Dim clusterIndices As Integer() = New Integer(clusters.Length - 1) {}
                    Dim clusterIndex As Integer
                    For clusterIndex = 0 To clusters.Length - 1
                        ' HarfBuzz clusters are UInteger; values above Integer.MaxValue are
                        ' clamped so that CInt cannot overflow, e.g. 3,000,000,000 becomes
                        ' 2,147,483,647.
                        If clusters(clusterIndex) > Integer.MaxValue Then
                            clusterIndices(clusterIndex) = Integer.MaxValue
                        Else
                            clusterIndices(clusterIndex) = CInt(clusters(clusterIndex))
                        End If
                    Next

                    Return New DRAVOLIOTextShapedRun(text, glyphXs, clusterIndices)
                End Using
            End Using
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                ex,
                Nothing,
                "Shape",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Interaction\TextInput\Rendering\DRAVOLIOTextShapedRun.vb",
                107)
            ' On any shaping failure the run has no glyphs but keeps the text.
            Return Empty(text)
        End Try

    End Function

End Class
End Namespace
