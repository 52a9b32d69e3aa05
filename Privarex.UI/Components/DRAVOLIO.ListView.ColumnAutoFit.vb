' Sizes a list view column to its widest text. AutoFitColumn measures the header in the small text
' style and each item's cell in the body style, adds edge room for the icon and sort glyph, and
' stores the result on the column in DIP. It returns True only when the width changed. A missing
' context, typography or paint, or an out-of-range or hidden column, returns False and leaves the
' column untouched.
Imports Privarex.UI.General
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOListViewColumnAutoFitService

    Private Sub New()
    End Sub

    Friend Shared Function AutoFitColumn(columnIndex As Integer,
                                         columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                         items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                         ctx As DRAVOLIOThemeContext,
                                         itemIconSizeDip As Single,
                                         sortColumnIndex As Integer,
                                         sortDirection As DRAVOLIOListViewSortDirection) As Boolean
        If ctx Is Nothing Then Return False
        If columns Is Nothing Then Return False
        If columnIndex < 0 OrElse columnIndex >= columns.Count Then Return False

        Dim col = columns(columnIndex)
        If col Is Nothing OrElse Not col.Visible Then Return False

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        Dim typo = ctx.Typography
        If typo Is Nothing Then Return False

        Dim headerPaint As SKPaint = typo.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ctx.TextColorTheme.PrimaryText)
        Dim bodyPaint As SKPaint = typo.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ctx.TextColorTheme.PrimaryText)
        If headerPaint Is Nothing OrElse bodyPaint Is Nothing Then Return False

        ' Icon room depends on the column's position among visible columns, not its raw index, so
        ' when the first column is hidden the next visible column gets the icon padding.
        Dim visibleColumnIndex = DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(columns, columnIndex)
        If visibleColumnIndex < 0 Then Return False

        Dim maxTextWidth = 0F
        Dim headerText = If(col.Text, String.Empty)
        maxTextWidth = Math.Max(maxTextWidth, DRAVOLIOShapedText.MeasureWidth(headerText, headerPaint))

        If items IsNot Nothing Then
            For Each item In items
                If item Is Nothing Then Continue For
                Dim cellText = item.GetCellText(columnIndex)
                maxTextWidth = Math.Max(maxTextWidth, DRAVOLIOShapedText.MeasureWidth(If(cellText, String.Empty), bodyPaint))
            Next
        End If

        ' Padding is summed in pixels and the total is converted to DIP. At DPI 1.25, with 100 px
        ' of text and a 16 DIP icon on the first visible column, 25 + 28.75 px gives 153.75 px,
        ' which is 123 DIP; a sort glyph adds 17.5 px, making 137 DIP.
        Dim edgePaddingPx = 20F * dpi
        If visibleColumnIndex = 0 Then
            edgePaddingPx += (itemIconSizeDip + 7F) * dpi
        End If
        If sortColumnIndex = columnIndex AndAlso sortDirection <> DRAVOLIOListViewSortDirection.None Then
            edgePaddingPx += 14F * dpi
        End If

        Dim newWidthDip = (maxTextWidth + edgePaddingPx) / dpi
        If newWidthDip < col.MinWidthDip Then newWidthDip = col.MinWidthDip
        ' Differences under 0.0001 DIP count as unchanged, so float rounding alone does not report
        ' a change.
        If Math.Abs(col.WidthDip - newWidthDip) < 0.0001F Then Return False

        col.WidthDip = newWidthDip
        Return True
    End Function
End Class
End Namespace
