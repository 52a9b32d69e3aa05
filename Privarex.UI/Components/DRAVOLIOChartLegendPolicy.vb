' Holds stateless rules for a chart legend: text normalization with length caps and fallback
' strings, index clamping and scroll-window positioning, a count summary, right-to-left detection,
' and color choice from the theme context with fixed fallbacks. Every member is shared, and the
' private constructor prevents instances. NormalizeText runs before ClampText in the text helpers,
' and ClampIndex feeds EnsureVisibleIndex.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOChartLegendPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Empty or whitespace-only titles become a fixed default, and other titles are capped at
        ''' 64 characters.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized As String = NormalizeText(value)
            If normalized.Length = 0 Then Return "Chart legend"
            Return ClampText(normalized, 64)
        End Function

        Friend Shared Function NormalizeLabel(value As String) As String
            Dim normalized As String = NormalizeText(value)
            If normalized.Length = 0 Then Return "Series"
            Return ClampText(normalized, 72)
        End Function

        ''' <summary>
        ''' Unlike titles and labels, an empty value stays empty instead of getting a default.
        ''' </summary>
        Friend Shared Function NormalizeValueText(value As String) As String
            Return ClampText(NormalizeText(value), 42)
        End Function

        ''' <summary>
        ''' A blank key becomes the prefix plus the ordinal, floored at 1, so prefix "s" with
        ''' ordinal 0 gives "s1". Spaces turn into hyphens after collapsing, so "net  sales" becomes
        ''' "net-sales".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
            Dim normalized As String = NormalizeText(value)
            If normalized.Length = 0 Then normalized = fallbackPrefix & Math.Max(1, ordinal).ToString(Globalization.CultureInfo.InvariantCulture)
            normalized = normalized.Replace(" "c, "-"c)
            Return ClampText(normalized, 64)
        End Function

        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim result As String = value.Trim()
            ' Replacement repeats because one pass only halves a run: four spaces become two, then
            ' one. Only the space character is collapsed, and tabs inside the text are kept.
            Do While result.Contains("  ")
                result = result.Replace("  ", " ")
            Loop
            Return result
        End Function

        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim result As String = If(value, String.Empty)
            ' Longer text is cut to maxLength - 1 characters plus an ellipsis, so the result is
            ' exactly maxLength long; for example, 70 characters capped at 64 give 63 plus "…". A
            ' non-positive maxLength disables the cap.
            If maxLength <= 0 OrElse result.Length <= maxLength Then Return result
            Return result.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            ' Returns -1 for an empty list; otherwise it clamps the index into 0..count-1.
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Returns the first visible row so that index falls inside a window of visibleCount rows,
        ''' moving the window as little as possible. For example, count 10, visibleCount 4,
        ''' firstIndex 0 and index 6 give 3, showing rows 3 to 6. The result never exceeds count -
        ''' visibleCount, so the window stays full at the end.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim normalized As Integer = ClampIndex(index, count)
            Dim first As Integer = Math.Max(0, firstIndex)
            Dim maxFirst As Integer = Math.Max(0, count - visibleCount)

            If normalized < first Then first = normalized
            If normalized >= first + visibleCount Then first = normalized - visibleCount + 1
            If first > maxFirst Then first = maxFirst
            If first < 0 Then first = 0

            Return first
        End Function

        Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
            ' selectedIndex is shown one-based, formatted with the current culture, so 5 items
            ' with index 2 reads "3 / 5 items". A negative index shows only the total.
            If itemCount <= 0 Then Return "0 items"
            Dim suffix As String = If(itemCount = 1, "item", "items")
            Dim total As String = itemCount.ToString(Globalization.CultureInfo.CurrentCulture)
            If selectedIndex < 0 Then Return total & " " & suffix
            Return (selectedIndex + 1).ToString(Globalization.CultureInfo.CurrentCulture) & " / " & total & " " & suffix
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Any exception from the localization lookup goes to the silencer, and the legend
            ' falls back to left-to-right.
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegendPolicy.ResolveRightToLeft")
                Return False
            End Try
        End Function

        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' The brand primary color wins over the semantic info color, and with neither theme a
            ' fixed RGB color is used.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            ElseIf ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            Else
                Return New SKColor(64, 132, 246)
            End If
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Primary and muted text differ by alpha, 232 versus 158 out of 255, applied to the
            ' theme color or the default palette color.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(158)
            Return Values.Color.Text.Secondary.WithAlpha(158)
        End Function

        Friend Shared Function ResolveSwatchColor(colorArgb As UInt32, index As Integer, accent As SKColor) As SKColor
            ' A zero ARGB means no color was given. The palette then cycles by index modulo 8,
            ' with Math.Abs mirroring negative indices, so 9 and -1 both map to slot 1, and slot 0
            ' reuses the accent.
            If colorArgb <> 0UI Then Return New SKColor(colorArgb)

            Select Case Math.Abs(index) Mod 8
                Case 0 : Return accent
                Case 1 : Return New SKColor(34, 197, 94)
                Case 2 : Return New SKColor(245, 158, 11)
                Case 3 : Return New SKColor(168, 85, 247)
                Case 4 : Return New SKColor(236, 72, 153)
                Case 5 : Return New SKColor(14, 165, 233)
                Case 6 : Return New SKColor(239, 68, 68)
                Case Else : Return New SKColor(100, 116, 139)
            End Select
        End Function

        ''' <summary>
        ''' This predicate and the four after it return a constant True and take no inputs.
        ''' </summary>
        Friend Shared Function HasNoChartRendererPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnalyticsPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
