Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Geometry of the selector item list: items are full-width rows stacked with a fixed gap,
    ''' scrolled vertically, with an optional scroll strip at the left that shifts them right.
    ''' All results are device pixels; the row bounds are DIP.
    ''' </summary>
    Friend NotInheritable Class SelectorItemLayout

        ''' <summary>
        ''' One frame's layout. A default value has an empty list rect, which every caller treats
        ''' as "nothing laid out yet".
        ''' </summary>
        Friend Structure Metrics
            ''' <summary>The list viewport.</summary>
            Friend ListR As SKRect
            ''' <summary>Height of one item.</summary>
            Friend RowH As Single
            ''' <summary>Row height plus the gap to the next row.</summary>
            Friend Stride As Single
            ''' <summary>Height of all rows and gaps together.</summary>
            Friend ContentH As Single
            Friend ScrollStripW As Single
            Friend ScrollStripGap As Single
            ''' <summary>Icon offset from an item's leading edge.</summary>
            Friend XPad As Single
            Friend IconBox As Single
            Friend IconInset As Single
            Friend TextGap As Single
            ''' <summary>Hairline stroke width.</summary>
            Friend HairW As Single
        End Structure

        Private Const RowGapDip As Single = 8.0F
        Private Const ScrollStripWidthDip As Single = 10.0F
        Private Const ScrollStripGapDip As Single = 6.0F
        Private Const TextGapDip As Single = 8.0F

        Friend Property PrefRowDp As Single = 42.0F
        Friend Property MinRowDp As Single = 36.0F
        Friend Property MaxRowDp As Single = 50.0F

        ''' <summary>
        ''' The row height is the preferred height kept inside [MinRowDp, MaxRowDp]. The icon sits
        ''' half of contentPadX from the item edge, never closer than 8 DIP.
        ''' </summary>
        Friend Function Compute(inner As SKRect, dpi As Single, count As Integer, contentPadX As Single) As Metrics
            Dim scale As Single = If(dpi > 0.0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi), dpi, 1.0F)
            Dim rowDip As Single = Math.Max(Math.Min(MinRowDp, MaxRowDp), Math.Min(Math.Max(MinRowDp, MaxRowDp), PrefRowDp))
            Dim rowH As Single = rowDip * scale
            Dim gap As Single = RowGapDip * scale
            Dim itemCount As Integer = Math.Max(0, count)

            Dim m As New Metrics()
            m.ListR = If(inner.Width > 0.0F AndAlso inner.Height > 0.0F, inner, SKRect.Empty)
            m.RowH = rowH
            m.Stride = rowH + gap
            m.ContentH = If(itemCount = 0, 0.0F, itemCount * rowH + (itemCount - 1) * gap)
            m.ScrollStripW = ScrollStripWidthDip * scale
            m.ScrollStripGap = ScrollStripGapDip * scale
            m.XPad = Math.Max(8.0F, Math.Max(0.0F, contentPadX) * 0.5F) * scale
            m.IconBox = rowH * 0.62F
            m.IconInset = m.IconBox * 0.12F
            m.TextGap = TextGapDip * scale
            m.HairW = Math.Max(1.0F, scale)
            Return m
        End Function

        ''' <summary>
        ''' Rows touching the viewport at the given offset (the offset counts only while
        ''' scrolling). False when nothing is visible.
        ''' </summary>
        Friend Shared Function TryComputeVisibleIndexRange(lay As Metrics, scrollOffset As Single, count As Integer, needScroll As Boolean,
                                                           ByRef firstIndex As Integer, ByRef lastIndex As Integer) As Boolean
            firstIndex = -1
            lastIndex = -1
            If count <= 0 OrElse lay.ListR.IsEmpty OrElse lay.Stride <= 0.0F Then Return False

            Dim offset As Single = If(needScroll, Math.Max(0.0F, scrollOffset), 0.0F)
            firstIndex = Math.Max(0, CInt(Math.Floor(offset / lay.Stride)))
            lastIndex = Math.Min(count - 1, CInt(Math.Floor((offset + lay.ListR.Height) / lay.Stride)))
            Return firstIndex <= lastIndex
        End Function

        ''' <summary>
        ''' The row rect of an item at the current scroll, right of the scroll strip (contentShiftX).
        ''' A negative index or a row with no width gives SKRect.Empty.
        ''' </summary>
        Friend Shared Function ComputeCategoryRawRect(lay As Metrics, index As Integer, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean) As SKRect
            If index < 0 OrElse lay.ListR.IsEmpty Then Return SKRect.Empty

            Dim offset As Single = If(needScroll, Math.Max(0.0F, scrollOffset), 0.0F)
            Dim left As Single = lay.ListR.Left + Math.Max(0.0F, contentShiftX)
            If lay.ListR.Right - left <= 0.0F Then Return SKRect.Empty

            Dim top As Single = lay.ListR.Top + index * lay.Stride - offset
            Return New SKRect(left, top, lay.ListR.Right, top + lay.RowH)
        End Function

        ''' <summary>
        ''' Index of the item under the point, or -1 for the gaps, the scroll strip and anything
        ''' outside the viewport.
        ''' </summary>
        Friend Shared Function HitCategoryIndex(lay As Metrics, ptPx As SKPoint, scrollOffset As Single, count As Integer, needScroll As Boolean, contentShiftX As Single) As Integer
            If count <= 0 OrElse lay.ListR.IsEmpty OrElse lay.Stride <= 0.0F Then Return -1
            If Not lay.ListR.Contains(ptPx) OrElse ptPx.X < lay.ListR.Left + Math.Max(0.0F, contentShiftX) Then Return -1

            Dim offset As Single = If(needScroll, Math.Max(0.0F, scrollOffset), 0.0F)
            Dim y As Single = ptPx.Y - lay.ListR.Top + offset
            Dim index As Integer = CInt(Math.Floor(y / lay.Stride))
            If index < 0 OrElse index >= count Then Return -1
            If y - index * lay.Stride >= lay.RowH Then Return -1
            Return index
        End Function

    End Class
End Namespace
