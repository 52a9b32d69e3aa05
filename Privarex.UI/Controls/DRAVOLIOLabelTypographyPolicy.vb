' Static helpers that turn raw label settings into values a renderer can draw with. Text is
' cleaned of line-ending variants and control characters, and enum and numeric settings are
' clamped or given defaults. Color and alignment are resolved from the theme context and the text
' direction. BuildWrappedLines cleans the text with ResolveRenderableText, measures candidate
' lines with DRAVOLIOShapedText and shortens overlong pieces with DRAVOLIOTextCore.FitEllipsis.
' ApplyFinalEllipsisIfNeeded then caps the list, calling BuildWrappedLines again without a limit
' to decide whether the last line gets an ellipsis. The class holds no state, so its methods need
' no particular call order.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Controls
    Friend NotInheritable Class DRAVOLIOLabelTypographyPolicy

        ''' <summary>
        ''' The private constructor blocks instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeLabelText(value As String) As String
            ' Null becomes empty. CRLF is replaced before a lone CR, so "a\r\nb" becomes "a\nb"
            ' and not "a\n\nb".
            Dim normalizedText As String = If(value, String.Empty).Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
            If normalizedText.Length = 0 Then Return String.Empty
            Dim sanitized As New StringBuilder(normalizedText.Length)

            For Each ch As Char In normalizedText
                ' Newlines and tabs are kept so wrapping can still see paragraph and word breaks.
                ' Every other control character becomes one space, so "a\0b" yields "a b" and the
                ' length is unchanged.
                If ch = ChrW(10) OrElse ch = ChrW(9) Then
                    sanitized.Append(ch)
                ElseIf Char.IsControl(ch) Then
                    sanitized.Append(ChrW(32))
                Else
                    sanitized.Append(ch)
                End If
            Next

            Return sanitized.ToString()
        End Function

        ''' <summary>
        ''' With allowMultiline False, newlines and tabs turn into spaces, runs of spaces collapse
        ''' and the ends are trimmed, so " a\n\tb " gives "a b".
        ''' </summary>
        Friend Shared Function ResolveRenderableText(value As String, allowMultiline As Boolean) As String
            Dim normalizedText As String = NormalizeLabelText(value)
            If allowMultiline Then Return normalizedText
            If normalizedText.Length = 0 Then Return String.Empty

            normalizedText = normalizedText.Replace(ChrW(10), ChrW(32)).Replace(ChrW(9), ChrW(32))
            ' One Replace pass only halves a run of spaces, so the loop repeats until no double
            ' space remains; a run of four spaces needs two passes.
            Do While normalizedText.Contains("  ")
                normalizedText = normalizedText.Replace("  ", " ")
            Loop

            Return normalizedText.Trim()
        End Function

        Friend Shared Function NormalizeVariant(value As DRAVOLIOLabelVariant) As DRAVOLIOLabelVariant
            ' A value outside the enum, such as a cast integer, falls back to a default; the other
            ' enum Normalize helpers below follow the same pattern with their own defaults.
            If System.Enum.IsDefined(GetType(DRAVOLIOLabelVariant), value) Then Return value
            Return DRAVOLIOLabelVariant.Body
        End Function

        Friend Shared Function NormalizeTextRole(value As DRAVOLIOLabelTextRole) As DRAVOLIOLabelTextRole
            If System.Enum.IsDefined(GetType(DRAVOLIOLabelTextRole), value) Then Return value
            Return DRAVOLIOLabelTextRole.Primary
        End Function

        Friend Shared Function NormalizeHorizontalAlignment(value As DRAVOLIOHorizontalAlignment) As DRAVOLIOHorizontalAlignment
            If System.Enum.IsDefined(GetType(DRAVOLIOHorizontalAlignment), value) Then Return value
            Return DRAVOLIOHorizontalAlignment.Left
        End Function

        Friend Shared Function NormalizeVerticalAlignment(value As DRAVOLIOVerticalAlignment) As DRAVOLIOVerticalAlignment
            If System.Enum.IsDefined(GetType(DRAVOLIOVerticalAlignment), value) Then Return value
            Return DRAVOLIOVerticalAlignment.Center
        End Function

        Friend Shared Function NormalizeMaxLines(value As Integer) As Integer
            ' Negative counts become 0, which BuildWrappedLines and ApplyFinalEllipsisIfNeeded
            ' read as no line limit.
            Return Math.Max(0, value)
        End Function

        Friend Shared Function NormalizeFontSize(value As Single) As Single
            ' NaN, infinity and negative sizes give 0; larger sizes are capped, so 120 becomes 96.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return Math.Min(96.0F, value)
        End Function

        Friend Shared Function NormalizeFontWeight(value As Integer) As Integer
            ' A weight of zero or less gives 0; other weights are clamped to 100..900, so 50
            ' becomes 100 and 1000 becomes 900.
            If value <= 0 Then Return 0
            Return Math.Min(900, Math.Max(100, value))
        End Function

        Friend Shared Function NormalizeLineHeightMultiplier(value As Single) As Single
            ' Invalid or non-positive multipliers fall back to 1.25; others are clamped to
            ' 0.9..2.5, so 3 becomes 2.5 and 0.5 becomes 0.9.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.25F
            Return Math.Max(0.9F, Math.Min(2.5F, value))
        End Function

        Friend Shared Function ResolveTextStyleFromVariant(value As DRAVOLIOLabelVariant) As DRAVOLIOTextStyle
            ' Some variants share a style: Title and Heading map to Title, and Subtitle and Body
            ' map to Body. Case Else catches any other defined variant.
            Select Case NormalizeVariant(value)
                Case DRAVOLIOLabelVariant.Title : Return DRAVOLIOTextStyle.Title
                Case DRAVOLIOLabelVariant.Heading : Return DRAVOLIOTextStyle.Title
                Case DRAVOLIOLabelVariant.Subtitle : Return DRAVOLIOTextStyle.Body
                Case DRAVOLIOLabelVariant.Body : Return DRAVOLIOTextStyle.Body
                Case DRAVOLIOLabelVariant.Caption : Return DRAVOLIOTextStyle.Small
                Case DRAVOLIOLabelVariant.Micro : Return DRAVOLIOTextStyle.Micro
                Case DRAVOLIOLabelVariant.Button : Return DRAVOLIOTextStyle.Button
                Case DRAVOLIOLabelVariant.TopBarTitle : Return DRAVOLIOTextStyle.TopBarTitle
                Case Else : Return DRAVOLIOTextStyle.Body
            End Select
        End Function

        ''' <summary>
        ''' Center is never mirrored. For text that DRAVOLIOShapedText.IsRtl reports as
        ''' right-to-left, Left and Right swap, so a Left label holding RTL text is drawn
        ''' right-aligned.
        ''' </summary>
        Friend Shared Function ResolveEffectiveHorizontalAlignment(value As DRAVOLIOHorizontalAlignment, text As String, ctx As DRAVOLIOThemeContext) As DRAVOLIOHorizontalAlignment
            Dim normalizedAlignment As DRAVOLIOHorizontalAlignment = NormalizeHorizontalAlignment(value)
            If normalizedAlignment = DRAVOLIOHorizontalAlignment.Center Then Return normalizedAlignment
            If Not DRAVOLIOShapedText.IsRtl(If(text, String.Empty)) Then Return normalizedAlignment

            If normalizedAlignment = DRAVOLIOHorizontalAlignment.Left Then
                Return DRAVOLIOHorizontalAlignment.Right
            ElseIf normalizedAlignment = DRAVOLIOHorizontalAlignment.Right Then
                Return DRAVOLIOHorizontalAlignment.Left
            End If

            Return normalizedAlignment
        End Function

        ''' <summary>
        ''' Precedence: an explicit color wins first; a missing theme gives black; a disabled label
        ''' uses DisabledText whatever its role. Only after these checks is the role looked up.
        ''' </summary>
        Friend Shared Function ResolveTextColor(enabled As Boolean, role As DRAVOLIOLabelTextRole, hasExplicitColor As Boolean, explicitColor As SKColor, ctx As DRAVOLIOThemeContext) As SKColor
            If hasExplicitColor Then Return explicitColor

            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then
                Return SKColors.Black
            End If

            Dim textTheme As IMASTextColorTheme = ctx.TextColorTheme
            If Not enabled Then Return textTheme.DisabledText

            Select Case NormalizeTextRole(role)
                Case DRAVOLIOLabelTextRole.Primary : Return textTheme.PrimaryText
                Case DRAVOLIOLabelTextRole.Secondary : Return textTheme.SecondaryText
                Case DRAVOLIOLabelTextRole.Muted : Return textTheme.MutedText
                Case DRAVOLIOLabelTextRole.Disabled : Return textTheme.DisabledText
                Case DRAVOLIOLabelTextRole.Inverse : Return textTheme.InverseText
                Case DRAVOLIOLabelTextRole.OnBrandPrimary : Return textTheme.OnBrandPrimaryText
                Case DRAVOLIOLabelTextRole.OnBrandPrimaryStrong : Return textTheme.OnBrandPrimaryStrongText
            End Select

            ' Reached only when the normalized role matches no case above.
            Return textTheme.PrimaryText
        End Function

        Friend Shared Function BuildWrappedLines(text As String, paint As SKPaint, maxWidth As Single, wordWrap As Boolean, maxLines As Integer) As List(Of String)
            Dim lines As New List(Of String)
            Dim renderableText As String = ResolveRenderableText(text, allowMultiline:=True)
            ' Empty text, a null paint or a width of 1 or less gives an empty list.
            If renderableText.Length = 0 OrElse paint Is Nothing OrElse maxWidth <= 1.0F Then Return lines
            ' A maxLines of 0 or less becomes Integer.MaxValue, so the count checks below never
            ' stop early.
            Dim effectiveMaxLines As Integer = If(maxLines <= 0, Integer.MaxValue, maxLines)

            ' Without word wrap, each source line becomes one output line. Its trailing spaces are
            ' dropped, and FitEllipsis shortens it when it is wider than maxWidth.
            If Not wordWrap Then
                Dim rawLines() As String = renderableText.Split(ChrW(10))

                For Each rawLine As String In rawLines
                    If lines.Count >= effectiveMaxLines Then Exit For
                    lines.Add(DRAVOLIOTextCore.FitEllipsis(rawLine.TrimEnd(), maxWidth, paint))
                Next

                ApplyFinalEllipsisIfNeeded(lines, maxWidth, paint, maxLines, text, wordWrap)
                Return lines
            End If

            Dim paragraphs() As String = renderableText.Split(ChrW(10))

            For Each paragraph As String In paragraphs
                If lines.Count >= effectiveMaxLines Then Exit For

                ' An empty paragraph, from two newlines in a row, keeps a blank line so the
                ' vertical spacing survives.
                If paragraph.Length = 0 Then
                    lines.Add(String.Empty)
                    Continue For
                End If

                ' RemoveEmptyEntries drops runs of spaces and tabs, and words are rejoined with
                ' single spaces.
                Dim words() As String = paragraph.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
                Dim currentLine As String = String.Empty

                For wordIndex As Integer = 0 To words.Length - 1
                    If lines.Count >= effectiveMaxLines Then Exit For
                    Dim word As String = words(wordIndex)
                    Dim candidate As String = If(currentLine.Length = 0, word, currentLine & " " & word)

                    ' Greedy wrap: a word joins the current line while the measured width fits;
                    ' otherwise the line is emitted and the word starts a new one. With maxWidth
                    ' 100 and "aa bb" measuring 120, "aa" is emitted and "bb" begins the next
                    ' line.
                    If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidth Then
                        currentLine = candidate
                    Else
                        If currentLine.Length > 0 Then
                            lines.Add(currentLine)
                            currentLine = String.Empty
                        End If

                        If lines.Count >= effectiveMaxLines Then Exit For

                        ' A single word wider than maxWidth cannot be split, so it becomes its own
                        ' line, shortened by FitEllipsis, and currentLine stays empty.
                        If DRAVOLIOShapedText.MeasureWidth(word, paint) > maxWidth Then
                            lines.Add(DRAVOLIOTextCore.FitEllipsis(word, maxWidth, paint))
                        Else
                            currentLine = word
                        End If
                    End If
                Next

                ' This check stops the leftover line from pushing a full list past the limit.
                If lines.Count >= effectiveMaxLines Then Exit For
                If currentLine.Length > 0 Then lines.Add(currentLine)
            Next

            ApplyFinalEllipsisIfNeeded(lines, maxWidth, paint, maxLines, text, wordWrap)
            Return lines
        End Function

        Friend Shared Function ResolveBaseline(bounds As SKRect, paint As SKPaint, verticalAlignment As DRAVOLIOVerticalAlignment) As Single
            If paint Is Nothing Then Return bounds.MidY

            Dim fontMetrics As SKFontMetrics = paint.FontMetrics
            Select Case NormalizeVerticalAlignment(verticalAlignment)
                ' Skia ascent is negative and descent is positive. Top puts the ascent at
                ' bounds.Top, and Bottom puts the descent at bounds.Bottom. Center example: midY
                ' 20, ascent -12, descent 4 gives 20 - (-8)*0.5 = 24, so the glyph box spans
                ' 12..28 around 20.
                Case DRAVOLIOVerticalAlignment.Top : Return bounds.Top - fontMetrics.Ascent
                Case DRAVOLIOVerticalAlignment.Bottom : Return bounds.Bottom - fontMetrics.Descent
                Case Else : Return bounds.MidY - (fontMetrics.Ascent + fontMetrics.Descent) * 0.5F
            End Select
        End Function

        ''' <summary>
        ''' Trims the list to maxLines. Only when the list is exactly full is the last line passed
        ''' through FitEllipsis again, with an ellipsis added first when the text without a limit
        ''' wraps to more lines; shorter lists are left as they are.
        ''' </summary>
        Private Shared Sub ApplyFinalEllipsisIfNeeded(lines As List(Of String), maxWidth As Single, paint As SKPaint, maxLines As Integer, text As String, wordWrap As Boolean)
            ' A maxLines of zero or less means no limit, so nothing is trimmed or refitted.
            If lines Is Nothing OrElse lines.Count = 0 OrElse maxLines <= 0 Then Return
            If lines.Count > maxLines Then lines.RemoveRange(maxLines, lines.Count - maxLines)
            If lines.Count <> maxLines Then Return
            Dim truncated As Boolean = BuildWrappedLines(text, paint, maxWidth, wordWrap, 0).Count > maxLines
            lines(lines.Count - 1) = DRAVOLIOTextCore.FitEllipsis(If(truncated, lines(lines.Count - 1) & ChrW(8230), lines(lines.Count - 1)), maxWidth, paint)
        End Sub

    End Class
End Namespace
