Imports System.Collections.Generic
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Result of one column layout pass. Every list is indexed by model column; a column that was
    ''' not placed (hidden, or outside the window) holds an empty rect and -1 logical edges.
    ''' Logical edges run from 0 across pinned and scrollable columns alike.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnLayout
        Private ReadOnly _columnRects As IReadOnlyList(Of SKRect)
        Private ReadOnly _logicalLeftPx As IReadOnlyList(Of Single)
        Private ReadOnly _logicalRightPx As IReadOnlyList(Of Single)
        Private ReadOnly _realizationPlan As DRAVOLIODataGridColumnRealizationPlan

        Friend Sub New(columnRects As List(Of SKRect),
                       logicalLeftPx As List(Of Single),
                       logicalRightPx As List(Of Single),
                       totalWidthPx As Single,
                       viewportRectPx As SKRect,
                       pinnedLeadingColumnCount As Integer,
                       pinnedWidthPx As Single,
                       realizationPlan As DRAVOLIODataGridColumnRealizationPlan)
            _columnRects = If(columnRects, New List(Of SKRect)()).AsReadOnly()
            _logicalLeftPx = If(logicalLeftPx, New List(Of Single)()).AsReadOnly()
            _logicalRightPx = If(logicalRightPx, New List(Of Single)()).AsReadOnly()
            _realizationPlan = If(realizationPlan, DRAVOLIODataGridColumnRealizationPlan.Empty)
            Me.ViewportRectPx = viewportRectPx
            Me.PinnedLeadingColumnCount = Math.Max(0, pinnedLeadingColumnCount)
            Me.PinnedWidthPx = Math.Max(0F, pinnedWidthPx)
        End Sub

        ''' <summary>
        ''' Horizontal extent of each column in pixels; the vertical extent is the viewport's.
        ''' </summary>
        Friend ReadOnly Property ColumnRects As IReadOnlyList(Of SKRect)
            Get
                Return _columnRects
            End Get
        End Property

        Friend ReadOnly Property RealizedColumnIndexes As IReadOnlyList(Of Integer)
            Get
                Return _realizationPlan.RealizedColumnIndexes
            End Get
        End Property

        Friend ReadOnly Property ViewportRectPx As SKRect
        Friend ReadOnly Property PinnedLeadingColumnCount As Integer
        Friend ReadOnly Property PinnedWidthPx As Single

        Friend ReadOnly Property HasPinnedColumns As Boolean
            Get
                Return PinnedLeadingColumnCount > 0 AndAlso PinnedWidthPx > 0F
            End Get
        End Property

        Friend Function IsPinnedColumn(columnIndex As Integer) As Boolean
            Return columnIndex >= 0 AndAlso columnIndex < PinnedLeadingColumnCount
        End Function

        ''' <summary>
        ''' Edges of a placed scrollable column in the horizontal viewport's space (logical edges
        ''' minus the pinned band). False for pinned, hidden or unplaced columns.
        ''' </summary>
        Friend Function TryGetScrollableLogicalBounds(columnIndex As Integer, ByRef leftPx As Single, ByRef rightPx As Single) As Boolean
            leftPx = 0F
            rightPx = 0F
            If columnIndex < 0 OrElse columnIndex >= _logicalLeftPx.Count OrElse columnIndex >= _logicalRightPx.Count Then Return False
            If IsPinnedColumn(columnIndex) Then Return False
            If _logicalLeftPx(columnIndex) < 0F OrElse _logicalRightPx(columnIndex) < _logicalLeftPx(columnIndex) Then Return False

            leftPx = Math.Max(0F, _logicalLeftPx(columnIndex) - PinnedWidthPx)
            rightPx = Math.Max(leftPx, _logicalRightPx(columnIndex) - PinnedWidthPx)
            Return True
        End Function

        ''' <summary>
        ''' Clips rect horizontally to the part of reference where the column shows: all of it for
        ''' a pinned column, right of the pinned band for a scrollable one. The vertical extent is
        ''' kept. A column fully out of view gives a width of zero.
        ''' </summary>
        Friend Function ResolveViewportClippedRect(columnIndex As Integer, rect As SKRect, reference As SKRect) As SKRect
            Dim clipLeft As Single = reference.Left
            If Not IsPinnedColumn(columnIndex) Then clipLeft += PinnedWidthPx
            Dim clipRight As Single = reference.Right

            Dim left As Single = Math.Max(rect.Left, clipLeft)
            Dim right As Single = Math.Max(left, Math.Min(rect.Right, clipRight))
            Return New SKRect(left, rect.Top, right, rect.Bottom)
        End Function

        ''' <summary>
        ''' Model index of the placed column under x, or -1. Pinned columns win over scrollable
        ''' columns passing beneath them.
        ''' </summary>
        Friend Function HitTestColumn(xPx As Single) As Integer
            For Each columnIndex As Integer In RealizedColumnIndexes
                If columnIndex < 0 OrElse columnIndex >= _columnRects.Count Then Continue For

                Dim visible As SKRect = ResolveViewportClippedRect(columnIndex, _columnRects(columnIndex), ViewportRectPx)
                If visible.Width > 0F AndAlso xPx >= visible.Left AndAlso xPx < visible.Right Then
                    Return columnIndex
                End If
            Next

            Return -1
        End Function
    End Class

End Namespace
