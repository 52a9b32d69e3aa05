Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.SkiaScroll

Namespace Components
    ''' <summary>
    ''' Point-to-index lookups for DRAVOLIOListView, using the same column and row geometry the
    ''' view paints with. Every miss gives -1.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewHitTestService

        ''' <summary>
        ''' The class holds only shared functions, so it cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Model index of the column whose header cell holds the point.
        ''' </summary>
        Friend Shared Function HitTestHeaderColumnIndex(ptPx As SKPoint,
                                                        headerRectPx As SKRect,
                                                        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                        dpi As Single) As Integer
            ' Null or empty columns give -1 before any layout work is done.
            If columns Is Nothing OrElse columns.Count = 0 Then Return -1
            ' A header of 1 px or less in either dimension counts as no header, and a point
            ' outside it skips building the column rects.
            If headerRectPx.Width <= 1.0F OrElse headerRectPx.Height <= 1.0F OrElse Not headerRectPx.Contains(ptPx) Then Return -1

            Dim rects As List(Of SKRect) = DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(headerRectPx, columns, dpi)
            ' The loop position is passed on as a visible index and converted to a model index on
            ' a hit. If rects overlap, the first one that holds the point wins.
            For visibleIndex As Integer = 0 To rects.Count - 1
                If rects(visibleIndex).Contains(ptPx) Then
                    Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(columns, visibleIndex)
                End If
            Next

            ' The point is inside the header but inside no column rect, for example past the last
            ' column.
            Return -1
        End Function

        ''' <summary>
        ''' Index of the selectable item under the point. Rows stack from the viewport top minus
        ''' the scroll offset; LargeIcon lays tiles in a grid of equal cells.
        ''' </summary>
        Friend Shared Function HitTestItemIndex(ptPx As SKPoint,
                                                viewMode As DRAVOLIOListViewMode,
                                                viewportPx As SKRect,
                                                items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                                scroll As SkiaScrollAdapter,
                                                dpi As Single,
                                                rowHeightPx As Func(Of Integer, Single, Single),
                                                tileRowHeightPx As Func(Of Single, Single),
                                                largeIconTileSizePx As Func(Of Single, SKSize),
                                                largeIconColumnCount As Func(Of Single, Integer)) As Integer
            If items Is Nothing OrElse items.Count = 0 Then Return -1
            If viewportPx.Width <= 1.0F OrElse viewportPx.Height <= 1.0F OrElse Not viewportPx.Contains(ptPx) Then Return -1

            ' Without a scroll adapter the content is treated as unscrolled.
            Dim offsetPx As Single = If(scroll Is Nothing, 0.0F, scroll.Offset)
            ' Example: viewport top 40, pointer Y 100 and offset 200 give content Y 260.
            Dim contentY As Single = ptPx.Y - viewportPx.Top + offsetPx
            Dim hitIndex As Integer = -1

            If viewMode = DRAVOLIOListViewMode.LargeIcon Then
                Dim tileSize As SKSize = largeIconTileSizePx(dpi)
                If tileSize.Width <= 1.0F OrElse tileSize.Height <= 1.0F Then Return -1

                ' The count is clamped to at least 1, so the column bound and the row stride below
                ' are never zero.
                Dim columnCount As Integer = Math.Max(1, largeIconColumnCount(tileSize.Width))
                ' Example: tile width 100 and pointer X 250 from the viewport's left edge give
                ' column 2, which misses if only two columns fit.
                Dim column As Integer = CInt(Math.Floor((ptPx.X - viewportPx.Left) / tileSize.Width))
                Dim row As Integer = CInt(Math.Floor(contentY / tileSize.Height))
                If column < 0 OrElse column >= columnCount OrElse row < 0 Then Return -1

                ' The product is computed as a Long so it cannot overflow. A cell past the last
                ' item, such as the tail of a partial final row, leaves hitIndex at -1.
                Dim index As Long = CLng(row) * columnCount + column
                If index < items.Count Then hitIndex = CInt(index)
            Else
                Dim top As Single = 0.0F
                ' Rows are summed top-down for every hit, so the cost grows with the item count.
                ' Each height is clamped to at least 1, so top always advances.
                For index As Integer = 0 To items.Count - 1
                    ' The row resolver already gives tile rows and group headers their heights.
                    Dim height As Single = Math.Max(1.0F, rowHeightPx(index, dpi))
                    ' Example: heights 20 and 30 with content Y 35 skip row 0 (which ends at 20)
                    ' and hit row 1 (which ends at 50). A negative content Y stops at row 0
                    ' without a hit.
                    If contentY < top + height Then
                        If contentY >= top Then hitIndex = index
                        Exit For
                    End If
                    top += height
                Next
            End If

            ' Null entries, disabled items and group headers give -1 instead of their index.
            If hitIndex < 0 OrElse items(hitIndex) Is Nothing OrElse Not items(hitIndex).IsSelectable Then Return -1
            Return hitIndex
        End Function

    End Class
End Namespace
