' Compares text measurement paths at a 148 px width with a 0.75 px tolerance, using mixed Arabic,
' CJK, emoji and Latin samples. The first probe matches the paragraph layout used for rendering
' against the gateway's paragraph measurement. The second checks that ellipsis fitting never
' leaves text wider than the limit. The third checks that a width session and wrap segments agree
' with the gateway's shaped width. All three use one paint recipe, so their widths are comparable.
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Quality

    Friend NotInheritable Class DRAVOLIODpiTextMeasurementParityGate

        Friend Const WrapParityRecipeName As String = "DPI-05.ParagraphWrapRenderMeasurementParity"
        Friend Const EllipsisParityRecipeName As String = "DPI-06.ShapedEllipsisMeasurementParity"
        Friend Const GatewayRecipeName As String = "DPI-06.OfficialShapedMeasurementGateway"

        Private Const MaxWidthPx As Single = 148.0F
        ''' <summary>
        ''' Slack allowed in every width and height comparison, so widths up to 148.75 px pass.
        ''' </summary>
        Private Const TolerancePx As Single = 0.75F

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return ProbeParagraphWrapRenderMeasurementParity() AndAlso
                   ProbeShapedEllipsisMeasurementParity() AndAlso
                   ProbeOfficialGatewayForRepeatedMeasurements()
        End Function

        Private Shared Function ProbeParagraphWrapRenderMeasurementParity() As Boolean
            Using paint As SKPaint = CreateProofPaint()
                ' Mixes scripts with a line feed and one long hyphenated word. The wrap then has
                ' to handle both a hard break and a long unbroken run.
                Dim text As String = "Arabic مرحبا بالعالم English CJK 漢字かな emoji 😀🚀" & vbLf &
                                     "longword-supercalifragilistic-expialidocious"
                Dim document As DRAVOLIOTextMultilineDocument =
                    DRAVOLIOTextMultilineDocument.FromText(text, True)
                Dim viewportBounds As New SKRect(0.0F, 0.0F, MaxWidthPx, 240.0F)
                Dim viewLayout As DRAVOLIOTextParagraphLayout =
                    DRAVOLIOTextParagraphLayout.Create(document, viewportBounds, paint, 0.0F, True, 0.0F, False, -1)
                Dim measured As DRAVOLIOTextParagraphMeasureResult =
                    DRAVOLIOTextLayoutMeasurementGateway.MeasureParagraph(text, MaxWidthPx, paint, True, True)

                If viewLayout Is Nothing OrElse measured Is Nothing Then Return False
                ' Both paths must agree on line count and on total height within tolerance. Each
                ' laid-out line must also fit within 148.75 px by shaped width.
                If viewLayout.LineCount <> measured.LineCount Then Return False
                If Math.Abs(viewLayout.TotalHeight - measured.Size.Height) > TolerancePx Then Return False

                For Each line As DRAVOLIOTextWrappedLine In viewLayout.Lines
                    If line Is Nothing Then Continue For
                    If DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(line.Text, paint) > MaxWidthPx + TolerancePx Then
                        Return False
                    End If
                Next
            End Using

            Return True
        End Function

        Private Shared Function ProbeShapedEllipsisMeasurementParity() As Boolean
            Using paint As SKPaint = CreateProofPaint()
                Dim samples As String() = {
                    "مرحبا بالعالم داخل واجهة عربية طويلة",
                    "CJK 漢字かなカナ very long label",
                    "emoji 😀🚀😃 mixed text sample",
                    "Latin office text with complex suffix"
                }

                For Each sample As String In samples
                    Dim clipped As String = DRAVOLIOTextCore.FitEllipsis(sample, MaxWidthPx, paint)
                    If String.IsNullOrEmpty(clipped) Then Return False
                    ' A result without a trailing ellipsis is accepted only when the full sample
                    ' already fits.
                    If Not clipped.EndsWith("…", StringComparison.Ordinal) Then
                        If DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(sample, paint) > MaxWidthPx + TolerancePx Then
                            Return False
                        End If
                    End If

                    Dim clippedWidth As Single = DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(clipped, paint)
                    Dim ellipsisWidth As Single = DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth("…", paint)
                    ' An over-wide result is tolerated only when the ellipsis alone is wider than
                    ' 148 px. For example, a 150 px result with a 10 px ellipsis fails.
                    If clippedWidth > (MaxWidthPx + TolerancePx) AndAlso ellipsisWidth <= MaxWidthPx Then
                        Return False
                    End If
                Next
            End Using

            Return True
        End Function

        Private Shared Function ProbeOfficialGatewayForRepeatedMeasurements() As Boolean
            Using paint As SKPaint = CreateProofPaint()
                Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(paint)
                Dim sample As String = "مرحبا CJK 漢字 emoji 😀 repeated"

                Dim firstWidth As Single = measureSession.Measure(sample)
                Dim secondWidth As Single = DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(sample, paint)
                ' The session and the gateway must give the same width for the same text, within
                ' 0.75 px.
                If Math.Abs(firstWidth - secondWidth) > TolerancePx Then Return False

                Dim segments As IReadOnlyList(Of DRAVOLIOTextWrapSegment) =
                    DRAVOLIOTextLayoutMeasurementGateway.BuildWrapSegments(sample, MaxWidthPx, paint, True)
                ' An empty segment list fails. Each segment, cut with SafeSubstring from its Start
                ' and Length, must fit within the limit by shaped width.
                If segments Is Nothing OrElse segments.Count = 0 Then Return False

                For Each segment As DRAVOLIOTextWrapSegment In segments
                    Dim segmentWidth As Single = DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(
                        DRAVOLIOTextLayoutMeasurementGateway.SafeSubstring(sample, segment.Start, segment.Length),
                        paint)
                    If segmentWidth > MaxWidthPx + TolerancePx Then Return False
                Next
            End Using

            Return True
        End Function

        ''' <summary>
        ''' Antialiased, subpixel, default typeface at 16 px in black; the caller owns and disposes
        ''' the returned paint.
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
