' Handles pointer interaction with the column dividers in a list view header. HitTest finds the
' column whose right-edge grip is under the pointer, and UpdateHover records it for hover
' feedback. BeginDrag, UpdateDrag and EndDrag run a width drag through the shared drag-resize
' helper. Only BeginDrag sets the dragging state that UpdateDrag and EndDrag require, and hover
' changes are ignored while a drag is active. Each state-changing method returns True only when
' something changed.
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOListViewColumnResizeController

    Private ReadOnly _resize As New DRAVOLIODragResizeController()

    ''' <summary>
    ''' These are raw positions in the columns list, and -1 means none.
    ''' </summary>
    Private _hoverColumnIndex As Integer = -1
    Private _dragColumnIndex As Integer = -1
    Private _isDragging As Boolean = False

    Friend Const ResizeGripHalfWidthDip As Single = 4F

    Friend ReadOnly Property HoverColumnIndex As Integer
        Get
            Return _hoverColumnIndex
        End Get
    End Property

    Friend ReadOnly Property DragColumnIndex As Integer
        Get
            Return _dragColumnIndex
        End Get
    End Property

    Friend ReadOnly Property IsDragging As Boolean
        Get
            Return _isDragging
        End Get
    End Property

    ''' <summary>
    ''' This also cancels the helper's drag, so a reset mid-drag abandons it without going through
    ''' EndDrag.
    ''' </summary>
    Friend Sub Reset()
        _hoverColumnIndex = -1
        _dragColumnIndex = -1
        _isDragging = False
        _resize.Cancel()
    End Sub

    Friend Sub CancelInteraction()
        Reset()
    End Sub

    Friend Function UpdateHover(headerRectPx As SKRect,
                                columnRectsPx As List(Of SKRect),
                                columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                dpi As Single,
                                ptPx As SKPoint) As Boolean
        If _isDragging Then Return False
        Dim hit = HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)
        Dim nextIdx = If(hit.IsValid, hit.ColumnIndex, -1)
        If nextIdx = _hoverColumnIndex Then Return False
        _hoverColumnIndex = nextIdx
        Return True
    End Function

    Friend Function BeginDrag(headerRectPx As SKRect,
                              columnRectsPx As List(Of SKRect),
                              columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                              dpi As Single,
                              ptPx As SKPoint) As Boolean
        Dim hit = HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)
        If Not hit.IsValid Then Return False
        If hit.ColumnIndex < 0 OrElse hit.ColumnIndex >= columns.Count Then Return False

        Dim col = columns(hit.ColumnIndex)
        If col Is Nothing OrElse Not col.Visible Then Return False
        ' A column sized by fill weight has its weight cleared to 0 before the drag, which turns
        ' it into a fixed-width column.
        If col.FillWeight > 0F Then
            col.SetFillWeightFromResize(0F)
        End If

        Dim startMinWidthDip = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(col.MinWidthDip, 24F)
        Dim startWidthDip = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(col.WidthDip, startMinWidthDip, 120F)
        If Not _resize.Begin(hit.ColumnIndex, ptPx.X, startWidthDip, startMinWidthDip, 32768F, 1F) Then Return False

        _isDragging = True
        _dragColumnIndex = hit.ColumnIndex
        ' Hover follows the dragged column, so its grip stays highlighted while dragging.
        _hoverColumnIndex = hit.ColumnIndex
        Return True
    End Function

    Friend Function UpdateDrag(columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                               dpi As Single,
                               ptPx As SKPoint) As Boolean
        If Not _isDragging Then Return False
        If _dragColumnIndex < 0 OrElse _dragColumnIndex >= columns.Count Then Return False
        Dim col = columns(_dragColumnIndex)
        If col Is Nothing Then Return False

        ' nextWidth starts at the current width; the helper's result is applied only when Update
        ' reports a change, and the return value says whether the column accepted it.
        Dim nextWidth = col.WidthDip
        If Not _resize.Update(ptPx.X, PixelSnap.SafeDpi(dpi), nextWidth) Then Return False
        Return col.SetWidthDipFromResize(nextWidth)
    End Function

    Friend Function EndDrag() As Boolean
        If Not _isDragging Then Return False
        _resize.EndDrag()
        _isDragging = False
        ' The hover index is kept, so the grip stays highlighted until the next UpdateHover.
        _dragColumnIndex = -1
        Return True
    End Function

    Friend Function HitTest(headerRectPx As SKRect,
                            columnRectsPx As List(Of SKRect),
                            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                            dpi As Single,
                            ptPx As SKPoint) As DRAVOLIOListViewColumnResizeHit
        Dim miss As New DRAVOLIOListViewColumnResizeHit With {
            .ColumnIndex = -1,
            .GripRectPx = SKRect.Empty,
            .IsValid = False
        }

        If headerRectPx.Width <= 1F OrElse headerRectPx.Height <= 1F Then Return miss
        If Not headerRectPx.Contains(ptPx.X, ptPx.Y) Then Return miss
        ' At least two column rects are needed, because the last visible column has no grip.
        If columnRectsPx Is Nothing OrElse columnRectsPx.Count <= 1 Then Return miss
        If columns Is Nothing OrElse columns.Count <= 0 Then Return miss

        Dim safeDpi = PixelSnap.SafeDpi(dpi)
        Dim visibleIndex = -1
        ' columnRectsPx is indexed by visible position while the hit reports the raw column index,
        ' so hidden columns are skipped before counting.
        For i As Integer = 0 To columns.Count - 1
            Dim col = columns(i)
            If col Is Nothing OrElse Not col.Visible Then Continue For

            visibleIndex += 1
            ' The loop stops at the last visible rect, so with three visible columns only the
            ' first two have grips.
            If visibleIndex < 0 OrElse visibleIndex >= columnRectsPx.Count OrElse visibleIndex >= columnRectsPx.Count - 1 Then
                Exit For
            End If

            Dim rect = columnRectsPx(visibleIndex)
            Dim gripRect = DRAVOLIOResizeInteractionPolicy.ResolveVerticalGripRect(rect.Right, headerRectPx.Top, headerRectPx.Bottom, safeDpi, ResizeGripHalfWidthDip)
            If gripRect.Contains(ptPx.X, ptPx.Y) Then
                miss.ColumnIndex = i
                miss.GripRectPx = gripRect
                miss.IsValid = True
                Return miss
            End If
        Next

        Return miss
    End Function

    Friend Function ClearHoverOnly() As Boolean
        If _isDragging Then Return False
        If _hoverColumnIndex = -1 Then Return False
        _hoverColumnIndex = -1
        Return True
    End Function
End Class
End Namespace
