' Computes every column's rectangle in one uncached pass. A visible column is as wide as the
' larger of MinWidthDip and WidthDip, times the DPI scale. The leading pinned columns stack from
' the content's left edge. The remaining columns start just after the pinned width and shift left
' by the horizontal offset. Hidden or null columns get an empty rectangle and -1 edges, so every
' output list stays index-aligned with the input columns. The realization plan lists every visible
' column with no culling, unlike the viewport cache.
Imports System.Collections.Generic

Namespace Components

    ''' <summary>
    ''' Shared helpers only; the private constructor keeps the class from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnLayoutEngine
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Example: widths of 100, 150 and 200 DIP at scale 1.5 give 150, 225 and 300 px. With one
        ''' pinned column, offset 50 and content left 10, the pinned width is 150. Column 0 spans
        ''' 10..160. Column 1 starts at 10+150-50=110 and spans 110..335, then column 2 spans
        ''' 335..635. The logical edges are 0-150, 150-375 and 375-675, and the total width is 675.
        ''' </summary>
        Friend Shared Function Resolve(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), contentRectPx As SkiaSharp.SKRect, dpi As Single, Optional horizontalOffsetPx As Single = 0F, Optional pinnedLeadingColumnCount As Integer = 0) As DRAVOLIODataGridColumnLayout
            Dim layoutRectsPx As New List(Of SkiaSharp.SKRect)()
            Dim logicalLeftPx As New List(Of Single)()
            Dim logicalRightPx As New List(Of Single)()
            Dim visibleColumnIndexes As New List(Of Integer)()
            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            ' Negative offsets are treated as zero, so scrolling cannot move columns right of
            ' their resting place.
            Dim safeHorizontalOffsetPx As Single = Math.Max(0F, horizontalOffsetPx)
            ' Clamped to the range 0 to columns.Count, so an oversized pin count pins everything
            ' and a negative one pins nothing.
            Dim safePinnedLeadingColumnCount As Integer = If(columns Is Nothing, 0, Math.Min(Math.Max(0, pinnedLeadingColumnCount), columns.Count))
            Dim pinnedWidthPx As Single = DRAVOLIODataGridPinnedColumnPolicy.ResolvePinnedWidthPx(columns, safePinnedLeadingColumnCount, dpiSafe)
            Dim visualLeftFixedPx As Single = contentRectPx.Left
            ' Scrollable columns begin right after the pinned block, then slide left by the
            ' offset.
            Dim visualLeftScrollPx As Single = contentRectPx.Left + pinnedWidthPx - safeHorizontalOffsetPx
            Dim totalWidthPx As Single = 0F

            If columns IsNot Nothing Then
                For i As Integer = 0 To columns.Count - 1
                    Dim column = columns(i)
                    If column Is Nothing OrElse Not column.IsVisible Then
                        ' Placeholders keep index i of each output list matching column i.
                        layoutRectsPx.Add(SkiaSharp.SKRect.Empty)
                        logicalLeftPx.Add(-1F)
                        logicalRightPx.Add(-1F)
                        Continue For
                    End If

                    Dim widthPx As Single = ResolveColumnWidthPx(column, dpiSafe)
                    ' Logical edges run from 0 across pinned and scrollable columns alike, as in
                    ' DRAVOLIODataGridColumnViewportCache.
                    Dim currentLogicalLeftPx As Single = totalWidthPx
                    Dim currentLogicalRightPx As Single = currentLogicalLeftPx + widthPx
                    totalWidthPx = currentLogicalRightPx
                    visibleColumnIndexes.Add(i)
                    ' The pin test uses the column index, not a count of visible columns, so
                    ' hidden columns inside the pinned range take no space.
                    If i < safePinnedLeadingColumnCount Then
                        Dim pinnedRect As New SkiaSharp.SKRect(visualLeftFixedPx, contentRectPx.Top, visualLeftFixedPx + widthPx, contentRectPx.Bottom)
                        layoutRectsPx.Add(pinnedRect)
                        visualLeftFixedPx += widthPx
                    Else
                        Dim scrollableRect As New SkiaSharp.SKRect(visualLeftScrollPx, contentRectPx.Top, visualLeftScrollPx + widthPx, contentRectPx.Bottom)
                        layoutRectsPx.Add(scrollableRect)
                        visualLeftScrollPx += widthPx
                    End If
                    logicalLeftPx.Add(currentLogicalLeftPx)
                    logicalRightPx.Add(currentLogicalRightPx)
                Next
            End If

            ' Covers the whole index range with zero overscan; a null column list yields a last
            ' index of -1.
            Dim realizationPlan As New DRAVOLIODataGridColumnRealizationPlan(visibleColumnIndexes, 0, If(columns Is Nothing, -1, columns.Count - 1), 0F)
            Return New DRAVOLIODataGridColumnLayout(layoutRectsPx, logicalLeftPx, logicalRightPx, totalWidthPx, contentRectPx, safePinnedLeadingColumnCount, pinnedWidthPx, realizationPlan)
        End Function

        Friend Shared Function ResolveTotalWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), dpi As Single) As Single
            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            Dim totalWidth As Single = 0F
            If columns IsNot Nothing Then
                For Each column As DRAVOLIODataGridColumn In columns
                    If column Is Nothing OrElse Not column.IsVisible Then Continue For
                    totalWidth += ResolveColumnWidthPx(column, dpiSafe)
                Next
            End If
            ' The result is clamped at zero so that negative column widths cannot produce a
            ' negative total.
            Return Math.Max(0F, totalWidth)
        End Function

        Private Shared Function ResolveColumnWidthPx(column As DRAVOLIODataGridColumn, dpi As Single) As Single
            If column Is Nothing Then Return 0F
            ' MinWidthDip is a floor: a 40 DIP width with a 60 DIP minimum gives 60 times the
            ' scale.
            Return Math.Max(column.MinWidthDip, column.WidthDip) * ResolveSafeDpi(dpi)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            ' Zero, negative, NaN or infinite scales fall back to 1, so widths are then used
            ' unscaled.
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1F
            Return dpi
        End Function
    End Class

End Namespace
