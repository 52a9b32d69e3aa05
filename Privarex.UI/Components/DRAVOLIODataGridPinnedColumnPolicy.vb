' Decides from the raw column list how many leading columns stay fixed and how wide they are,
' recomputing widths on every call instead of caching them. The layout engine uses the width
' calculation here to place its scrollable columns. A visible column counts as wide as the larger
' of MinWidthDip and WidthDip, times the DPI scale. Unusable scales fall back to 1.
Imports System.Collections.Generic

Namespace Components

    ''' <summary>
    ''' Applies the same rules as DRAVOLIODataGridColumnViewportCache.ResolvePinnedLeadingColumnCount,
    ''' but reads the columns directly instead of from cached metrics.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridPinnedColumnPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns 0 unless content overflows by more than half a pixel and the first visible
        ''' column is wide but not too wide. Example at scale 2: a 100 DIP first column is 200 px,
        ''' which fits under the 252 px limit of a 600 px viewport. It is pinned only if the
        ''' remaining 400 px reaches the 160 DIP minimum after DataGridTokens.ToPx.
        ''' </summary>
        Friend Shared Function ResolvePinnedLeadingColumnCount(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), totalContentWidthPx As Single, viewportWidthPx As Single, dpi As Single) As Integer
            If columns Is Nothing OrElse columns.Count = 0 Then Return 0
            If totalContentWidthPx <= viewportWidthPx + 0.5F Then Return 0

            Dim firstVisibleIndex As Integer = -1
            Dim firstVisibleWidthBase As Single = 0F
            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            For i As Integer = 0 To columns.Count - 1
                Dim column As DRAVOLIODataGridColumn = columns(i)
                If column IsNot Nothing AndAlso column.IsVisible Then
                    firstVisibleIndex = i
                    ' Must match the width formula in DRAVOLIODataGridColumnLayoutEngine and
                    ' DRAVOLIODataGridColumnViewportCache.
                    firstVisibleWidthBase = Math.Max(column.MinWidthDip, column.WidthDip) * dpiSafe
                    Exit For
                End If
            Next
            ' Nothing is pinned if every column is hidden or the first visible one has no width.
            If firstVisibleIndex < 0 OrElse firstVisibleWidthBase <= 0F Then Return 0

            Dim maxPinWidth As Single = viewportWidthPx * 0.42F
            If firstVisibleWidthBase > maxPinWidth Then Return 0

            Dim minScrollableWidth As Single = Privarex.UI.Values.DataGridTokens.ToPx(160F, dpiSafe)
            If viewportWidthPx - firstVisibleWidthBase < minScrollableWidth Then Return 0

            ' Index plus one, so hidden columns before the first visible one are pinned as well.
            Return firstVisibleIndex + 1
        End Function

        ''' <summary>
        ''' Sums visible widths among the first pinned columns; hidden or null columns add nothing,
        ''' and an oversized count is clamped to the list length.
        ''' </summary>
        Friend Shared Function ResolvePinnedWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), pinnedLeadingColumnCount As Integer, dpi As Single) As Single
            If columns Is Nothing OrElse pinnedLeadingColumnCount <= 0 Then Return 0F
            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            Dim total As Single = 0F
            For i As Integer = 0 To Math.Min(columns.Count, pinnedLeadingColumnCount) - 1
                Dim column As DRAVOLIODataGridColumn = columns(i)
                If column Is Nothing OrElse Not column.IsVisible Then Continue For
                total += Math.Max(column.MinWidthDip, column.WidthDip) * dpiSafe
            Next
            Return Math.Max(0F, total)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1F
            Return dpi
        End Function
    End Class

End Namespace
