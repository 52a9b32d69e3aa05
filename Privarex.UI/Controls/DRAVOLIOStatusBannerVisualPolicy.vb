' Collects the static rules that turn raw status banner input into drawable values: text
' normalization and length limits, tone fallback, default titles, icon kinds, colors, accent
' widths, text direction and word wrapping. Title and message text pass through NormalizeText,
' which relies on CollapseSpaces. BuildWrappedLines normalizes again, fills lines greedily through
' AddWrappedLine and then fits the last line with FitLastLine. Color and direction lookups fall
' back step by step when theme parts are missing or shaping fails. The class holds no state and
' cannot be instantiated.
Imports System.Text
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Controls

    Friend NotInheritable Class DRAVOLIOStatusBannerVisualPolicy

        ''' <summary>
        ''' Limits count characters after normalization, including the line feeds between
        ''' paragraphs.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 120
        Friend Const MaxMessageLength As Integer = 320
        Friend Const MaxMessageLines As Integer = 2

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Line endings are unified to LF, and each line is whitespace-collapsed and trimmed. Blank
        ''' lines are dropped and the rest are rejoined with LF, and a maxLength of zero or less
        ''' means no cap. For example, two spaces, Hi, a space, CRLF, CRLF, there becomes Hi, LF,
        ''' there.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty)
            text = text.Replace(ChrW(&H0D) & ChrW(&H0A), ChrW(&H0A))
            text = text.Replace(ChrW(&H0D), ChrW(&H0A))

            Dim lines = text.Split(New String() {ChrW(&H0A)}, StringSplitOptions.None)
            Dim builder As New StringBuilder(text.Length)

            For Each lineText In lines
                Dim cleaned = CollapseSpaces(If(lineText, String.Empty)).Trim()
                If cleaned.Length = 0 Then Continue For

                If builder.Length > 0 Then builder.Append(ChrW(&H0A))
                builder.Append(cleaned)
            Next

            Dim result = builder.ToString()
            Dim limit = Math.Max(0, maxLength)
            If limit > 0 AndAlso result.Length > limit Then result = result.Substring(0, limit)
            Return result
        End Function

        Friend Shared Function NormalizeTitle(value As String) As String
            Return NormalizeText(value, MaxTitleLength)
        End Function

        Friend Shared Function NormalizeMessage(value As String) As String
            Return NormalizeText(value, MaxMessageLength)
        End Function

        ''' <summary>
        ''' Any value outside the five listed tones, such as an out-of-range enum number, falls back
        ''' to Info.
        ''' </summary>
        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Info,
                     DRAVOLIOToastTone.Success,
                     DRAVOLIOToastTone.Warning,
                     DRAVOLIOToastTone.Danger,
                     DRAVOLIOToastTone.Neutral
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function

        Friend Shared Function ResolveTitleText(title As String, tone As DRAVOLIOToastTone) As String
            Dim normalized = NormalizeTitle(title)
            If normalized.Length > 0 Then Return normalized
            Return ResolveDefaultTitle(tone)
        End Function

        ''' <summary>
        ''' Empty or whitespace-only input yields the fixed English fallback text, so callers never
        ''' receive an empty message.
        ''' </summary>
        Friend Shared Function ResolveMessageText(message As String) As String
            Dim normalized = NormalizeMessage(message)
            If normalized.Length > 0 Then Return normalized

            Return "Status information"
        End Function

        ''' <summary>
        ''' Neutral has no icon of its own and, like unknown tones, maps to Info.
        ''' </summary>
        Friend Shared Function ResolveIconKind(tone As DRAVOLIOToastTone) As DRAVOLIOIconKind
            Select Case NormalizeTone(tone)
                Case DRAVOLIOToastTone.Success
                    Return DRAVOLIOIconKind.Success
                Case DRAVOLIOToastTone.Warning
                    Return DRAVOLIOIconKind.Warning
                Case DRAVOLIOToastTone.Danger
                    Return DRAVOLIOIconKind.Failure
                Case Else
                    Return DRAVOLIOIconKind.Info
            End Select
        End Function

        ''' <summary>
        ''' Only two fixed widths exist: 74 with an icon and 10 without.
        ''' </summary>
        Friend Shared Function ResolveAccentSegmentWidth(showIcon As Boolean) As Single
            Return If(showIcon, 74.0F, 10.0F)
        End Function

        ''' <summary>
        ''' The fallback order is: the semantic color for Success, Warning, Danger or Info; then
        ''' brand primary for Info when no semantic theme exists; then the semantic Info color,
        ''' which covers Neutral; and finally gray. So Success without a semantic theme, or Neutral
        ''' without one, ends up gray.
        ''' </summary>
        Friend Shared Function ResolveToneColor(ctx As DRAVOLIOThemeContext, tone As DRAVOLIOToastTone) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case NormalizeTone(tone)
                    Case DRAVOLIOToastTone.Success
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIOToastTone.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOToastTone.Danger
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOToastTone.Info
                        Return ctx.SemanticTheme.Info
                End Select
            End If

            If NormalizeTone(tone) = DRAVOLIOToastTone.Info AndAlso ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' Both text colors keep the theme hue but fix the alpha, 245 for titles and 214 for
        ''' messages, and use static palette values when no text theme is set.
        ''' </summary>
        Friend Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(245)
            End If

            Return Privarex.UI.Values.Color.Text.Primary.WithAlpha(245)
        End Function

        Friend Shared Function ResolveMessageColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(214)
            End If

            Return Privarex.UI.Values.Color.Text.Secondary.WithAlpha(214)
        End Function

        Friend Shared Function BuildWrappedLines(text As String,
                                                 paint As SKPaint,
                                                 maxWidthPx As Single,
                                                 maxLines As Integer) As List(Of String)
            Dim result As New List(Of String)
            ' A maxLines of one or less is treated as a title and capped at the title length;
            ' anything more uses the message cap.
            Dim source = NormalizeText(text, If(maxLines <= 1, MaxTitleLength, MaxMessageLength))
            If source.Length = 0 OrElse paint Is Nothing Then Return result

            ' Width is floored at 12 and the line count at one, so zero or negative arguments
            ' still allow one line.
            Dim resolvedMaxWidth = Math.Max(12.0F, maxWidthPx)
            Dim lineLimit = Math.Max(1, maxLines)
            Dim lines = source.Split(New String() {ChrW(&H0A)}, StringSplitOptions.None)

            For Each lineText In lines
                AddWrappedLine(result, lineText, paint, resolvedMaxWidth, lineLimit)
                ' Stopping once the limit is reached leaves later paragraphs unread, which the
                ' truncation check below detects.
                If result.Count >= lineLimit Then Exit For
            Next

            If result.Count > lineLimit Then result.RemoveRange(lineLimit, result.Count - lineLimit)
            ' Only a full last line is fitted. It gets an ellipsis when words were dropped past the
            ' limit, and is shortened when wider than the box, as with a single overlong word.
            If result.Count = lineLimit AndAlso result.Count > 0 Then
                ' Truncation is detected by comparing non-whitespace character counts of the kept
                ' lines and the source. For example, a source of alpha beta gamma with one kept
                ' line of alpha beta gives 9 against 14, so an ellipsis is appended.
                Dim truncated = String.Concat(result).Count(Function(c) Not Char.IsWhiteSpace(c)) < source.Count(Function(c) Not Char.IsWhiteSpace(c))
                result(result.Count - 1) = FitLastLine(If(truncated, result(result.Count - 1) & ChrW(&H2026), result(result.Count - 1)), paint, resolvedMaxWidth)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Title and message are joined with a space before shaping. Empty text, or a shaping
        ''' exception handed to the silencer, falls back to the current localization direction.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(title As String, message As String) As Boolean
            Dim source = ((If(title, String.Empty) & " " & If(message, String.Empty)).Trim())
            If source.Length = 0 Then Return DRAVOLIOLocalization.IsCurrentRightToLeft()

            Try
                Return DRAVOLIOShapedText.IsRtl(source)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(ResolveTextIsRtl))
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            End Try
        End Function

        ''' <summary>
        ''' These capability checks return constant True and take no input.
        ''' </summary>
        Friend Shared Function HasSemanticTonePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialIconPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasWrappingPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasIntegratedAccentShapePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelNotificationRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Neutral gets its own title here even though it shares the Info icon.
        ''' </summary>
        Private Shared Function ResolveDefaultTitle(tone As DRAVOLIOToastTone) As String
            Select Case NormalizeTone(tone)
                Case DRAVOLIOToastTone.Success
                    Return "Success"
                Case DRAVOLIOToastTone.Warning
                    Return "Warning"
                Case DRAVOLIOToastTone.Danger
                    Return "Error"
                Case DRAVOLIOToastTone.Neutral
                    Return "Status"
                Case Else
                    Return "Information"
            End Select
        End Function

        ''' <summary>
        ''' Words join the current line while the measured width fits; otherwise the line is flushed
        ''' and the word starts a new one. A word is accepted onto an empty line whatever its width,
        ''' so an overlong word takes a line of its own and is shortened only if it ends up last.
        ''' For example, if a b fits but a b c does not, the lines are a b and c.
        ''' </summary>
        Private Shared Sub AddWrappedLine(result As List(Of String),
                                          line As String,
                                          paint As SKPaint,
                                          maxWidthPx As Single,
                                          maxLines As Integer)
            ' Returning once maxLines is reached lets the caller feed paragraphs without tracking
            ' the count.
            If result Is Nothing OrElse paint Is Nothing OrElse result.Count >= maxLines Then Return

            Dim cleaned = CollapseSpaces(If(line, String.Empty)).Trim()
            If cleaned.Length = 0 Then Return

            Dim words = cleaned.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim current = String.Empty

            For Each word In words
                Dim candidate = If(current.Length = 0, word, current & " " & word)
                If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse current.Length = 0 Then
                    current = candidate
                    Continue For
                End If

                result.Add(current)
                If result.Count >= maxLines Then Return
                current = word
            Next

            If current.Length > 0 AndAlso result.Count < maxLines Then result.Add(current)
        End Sub

        ''' <summary>
        ''' Text that already fits is returned unchanged; otherwise DRAVOLIOTextCore.FitEllipsis
        ''' shortens it to the width.
        ''' </summary>
        Private Shared Function FitLastLine(value As String, paint As SKPaint, maxWidthPx As Single) As String
            Dim text = If(value, String.Empty)
            If text.Length = 0 OrElse paint Is Nothing Then Return text
            If DRAVOLIOShapedText.MeasureWidth(text, paint) <= maxWidthPx Then Return text
            Return DRAVOLIOTextCore.FitEllipsis(text, maxWidthPx, paint)
        End Function

        ''' <summary>
        ''' Every run of whitespace other than LF becomes one space, while LF is kept and ends a
        ''' run, so paragraph breaks survive collapsing.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim builder As New StringBuilder(value.Length)
            Dim whitespaceRun = False

            For Each current In value
                If current = ChrW(&H0A) Then
                    builder.Append(current)
                    whitespaceRun = False
                    Continue For
                End If

                If Char.IsWhiteSpace(current) Then
                    If Not whitespaceRun Then builder.Append(" "c)
                    whitespaceRun = True
                    Continue For
                End If

                builder.Append(current)
                whitespaceRun = False
            Next

            Return builder.ToString()
        End Function

    End Class

End Namespace
