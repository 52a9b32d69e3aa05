' Shared, stateless helpers for a dashboard grid: normalizing and clamping titles, values,
' captions and keys; index, span and scroll-window arithmetic; a summary string; right-to-left
' detection; and theme-based colors. Members are independent and can be called in any order, with
' the text normalizers built on NormalizeText and ClampText. Most Has... probes return a constant.
' The provider adapter probe instead derives its answer from a policy snapshot built on each call.
Imports System.Globalization
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIODashboardGridPolicy

        ''' <summary>
        ''' Private constructor; the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Blank input becomes the fixed Dashboard label, and longer titles are cut to 64
        ''' characters including the ellipsis.
        ''' </summary>
        Friend Shared Function NormalizeTitle(ByVal value As String) As String

            Dim result = NormalizeText(value)
            If result.Length = 0 Then Return "Dashboard"
            Return ClampText(result, 64)

        End Function

        Friend Shared Function NormalizeWidgetTitle(ByVal value As String) As String

            Dim result = NormalizeText(value)
            If result.Length = 0 Then Return "Widget"
            Return ClampText(result, 72)

        End Function

        ''' <summary>
        ''' Unlike the title normalizers, blank input stays empty rather than taking a default.
        ''' </summary>
        Friend Shared Function NormalizeValue(ByVal value As String) As String

            Return ClampText(NormalizeText(value), 48)

        End Function

        Friend Shared Function NormalizeCaption(ByVal value As String) As String

            Return ClampText(NormalizeText(value), 96)

        End Function

        ''' <summary>
        ''' Uses the text, or if it is blank, fallbackPrefix plus an ordinal floored at 1 in
        ''' invariant digits, so prefix w with ordinal 0 gives w1. Spaces become hyphens after runs
        ''' are collapsed, so two words separated by two spaces join with a single hyphen.
        ''' </summary>
        Friend Shared Function NormalizeKey(ByVal value As String, ByVal fallbackPrefix As String, ByVal ordinal As Integer) As String

            Dim result = NormalizeText(value)
            If result.Length = 0 Then
                result = fallbackPrefix & Math.Max(1, ordinal).ToString(CultureInfo.InvariantCulture)
            End If

            result = result.Replace(" "c, "-"c)
            Return ClampText(result, 64)

        End Function

        ''' <summary>
        ''' Trims both ends and collapses runs of the space character to one; tabs and other inner
        ''' whitespace are kept. Nothing and blank input return an empty string, so callers can test
        ''' Length directly.
        ''' </summary>
        Friend Shared Function NormalizeText(ByVal value As String) As String

            If value Is Nothing Then Return String.Empty

            Dim result = value.Trim()
            If result.Length = 0 Then Return String.Empty

            ' Loops because one Replace pass only shortens a run: four spaces become two, then
            ' one.
            Do While result.Contains("  ")
                result = result.Replace("  ", " ")
            Loop

            Return result

        End Function

        ''' <summary>
        ''' Cuts to maxLength characters with the last one replaced by an ellipsis, so a
        ''' 70-character value with maxLength 64 becomes 63 characters plus the ellipsis. A
        ''' maxLength of zero or less disables clamping, and Nothing becomes empty.
        ''' </summary>
        Friend Shared Function ClampText(ByVal value As String, ByVal maxLength As Integer) As String

            Dim result = If(value, String.Empty)
            If maxLength <= 0 OrElse result.Length <= maxLength Then Return result
            Return result.Substring(0, Math.Max(0, maxLength - 1)) & "…"

        End Function

        ''' <summary>
        ''' Clamps into 0..count-1, returning -1 for an empty collection to signal that no index is
        ''' valid.
        ''' </summary>
        Friend Shared Function ClampIndex(ByVal index As Integer, ByVal count As Integer) As Integer

            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index

        End Function

        ''' <summary>
        ''' The lower bound is checked first, so a value under 1 returns 1 even when maxValue is
        ''' below 1.
        ''' </summary>
        Friend Shared Function ClampSpan(ByVal value As Integer, ByVal maxValue As Integer) As Integer

            If value < 1 Then Return 1
            If value > maxValue Then Return maxValue
            Return value

        End Function

        ''' <summary>
        ''' Variant that needs no layout plan: one column per 160 logical units, always between 2
        ''' and 4. A dpi at or below 0.01 is treated as 1.0, so 1000 px at dpi 0 gives 6, clamped to
        ''' 4.
        ''' </summary>
        Friend Shared Function ResolveColumnCount(ByVal widthPx As Single, ByVal dpi As Single) As Integer

            Dim safeDpi = If(dpi <= 0.01F, 1.0F, dpi)
            Dim columns = CInt(Math.Floor(widthPx / safeDpi / 160.0F))
            If columns < 2 Then Return 2
            If columns > 4 Then Return 4
            Return columns

        End Function

        ''' <summary>
        ''' Returns the first index of a scrolling window that moves only as far as needed to show
        ''' index. Example: with 20 items, 5 visible and first 0, index 7 gives 3. Index 19 with
        ''' first 18 gives 15, because the window cannot start past count minus visibleCount.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(ByVal index As Integer, ByVal firstIndex As Integer, ByVal count As Integer, ByVal visibleCount As Integer) As Integer

            ' An empty collection or a zero-size window resets the window start to 0.
            If count <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim safeIndex = ClampIndex(index, count)
            Dim safeFirst = Math.Max(0, firstIndex)
            Dim maxFirst = Math.Max(0, count - visibleCount)

            If safeIndex < safeFirst Then safeFirst = safeIndex
            If safeIndex >= safeFirst + visibleCount Then safeFirst = safeIndex - visibleCount + 1
            ' Applied after the index adjustments, so the window never extends past the last item.
            If safeFirst > maxFirst Then safeFirst = maxFirst
            If safeFirst < 0 Then safeFirst = 0

            Return safeFirst

        End Function

        ''' <summary>
        ''' Any exception from the localization query goes to the exception silencer, and the grid
        ''' falls back to left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean

            Try
                Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()

            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex, "DRAVOLIODashboardGridPolicy.ResolveRightToLeft", "ResolveRightToLeft", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DashboardGrid\DRAVOLIODashboardGridPolicy.vb", 112)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Formats a one-based position and the total with the current culture, so widgetCount 3
        ''' and selectedIndex 0 give 1 / 3 widgets, and a count of 1 uses the singular. Negative
        ''' indexes display as 1, and the index is not capped at the count.
        ''' </summary>
        Friend Shared Function BuildSummary(ByVal widgetCount As Integer, ByVal selectedIndex As Integer) As String

            If widgetCount <= 0 Then Return "0 widgets"

            Dim selected = (Math.Max(0, selectedIndex) + 1).ToString(CultureInfo.CurrentCulture)
            Dim total = widgetCount.ToString(CultureInfo.CurrentCulture)
            Dim suffix = If(widgetCount = 1, "widget", "widgets")

            Return selected & " / " & total & " " & suffix

        End Function

        ''' <summary>
        ''' Tries brand primary, then the semantic info color, then a fixed RGB color, so a context
        ''' lacking both themes, or Nothing, still yields a color.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ByVal ctx As Theming.DRAVOLIOThemeContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SKColor(64, 132, 246)

        End Function

        ''' <summary>
        ''' Primary text uses alpha 232 of 255, from the theme or from the shared default palette.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ByVal ctx As Theming.DRAVOLIOThemeContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If

            Return Values.Color.Text.Primary.WithAlpha(232)

        End Function

        ''' <summary>
        ''' Muted text uses the secondary color at alpha 158, below the 232 used for primary text.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ByVal ctx As Theming.DRAVOLIOThemeContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(158)
            End If

            Return Values.Color.Text.Secondary.WithAlpha(158)

        End Function

        ''' <summary>
        ''' This and the following probes return a constant True, except
        ''' HasProviderAdapterPolicyPath.
        ''' </summary>
        Friend Shared Function HasNoDataRefreshPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChartEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoResponsiveShellOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasLayoutSnapshotPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasWidgetReorderResizePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasLargeLayoutWindowingProofPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasWidgetHostingContractPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasWidgetProviderRefreshContractPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The result comes from IsClosedPreviewPolicy on a snapshot built from fixed arguments on
        ''' every call, and its refresh flag is taken from HasWidgetProviderRefreshContractPath.
        ''' </summary>
        Friend Shared Function HasProviderAdapterPolicyPath() As Boolean
            Dim snapshot As New DRAVOLIODashboardGridProviderAdapterPolicySnapshot(
                1,
                "dashboardgrid",
                "DashboardGrid.PublicProviderAdapter",
                DRAVOLIODashboardGridProviderAdapterPolicyMode.InternalProjectionOnly,
                False,
                HasWidgetProviderRefreshContractPath(),
                False,
                False,
                True,
                True,
                "DashboardGrid provider adapter policy remains internal-only for the promoted visual dashboard boundary.")
            Return snapshot.IsClosedPreviewPolicy
        End Function

        Friend Shared Function HasKeyboardResizeThresholdPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
