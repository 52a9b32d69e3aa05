' Holds skeleton row rectangles with their row height and gap, normalizing inputs so later drawing
' never sees null rows, a sub-pixel height or a negative gap.
Imports SkiaSharp

Namespace Controls
    Friend NotInheritable Class DRAVOLIOLoadingSkeletonLayoutPlan
        Friend ReadOnly Property RowRects As SKRect()
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single

        Friend Sub New(rowRects As SKRect(), rowHeightPx As Single, rowGapPx As Single)
            Me.RowRects = If(rowRects Is Nothing, Array.Empty(Of SKRect)(), rowRects)
            ' For example, a height of 0.5 becomes 1 and a gap of -2 becomes 0.
            Me.RowHeightPx = Math.Max(1.0F, rowHeightPx)
            Me.RowGapPx = Math.Max(0.0F, rowGapPx)
        End Sub
    End Class
End Namespace
