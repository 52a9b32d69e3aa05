' Pure geometry and index rules for the avatar group: how many avatars fit, where each avatar and
' the +N chip go, how wide the group wants to be, which avatar a point hits, and which one is
' drawn on top. Nothing is stored, and each function works only on its arguments. The control
' therefore caches the results it needs between frames.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Layout

Namespace Components

    Friend Module DRAVOLIOAvatarGroupLayoutPolicy
        Public Const DefaultMaxVisible As Integer = 5

        Public Function NormalizeMaxVisible(value As Integer) As Integer
            ' Clamps only from below. There is no upper limit, so large values are kept.
            Return If(value < 1, 1, value)
        End Function

        Public Function NormalizeSelectionIndex(value As Integer, itemCount As Integer) As Integer
            ' Any index outside 0..itemCount-1 becomes -1, and so does every index when the list
            ' is empty.
            If itemCount <= 0 OrElse value < 0 OrElse value >= itemCount Then Return -1
            Return value
        End Function

        Public Function NormalizeSelectionAfterCollectionChange(current As Integer,
                                                                itemCount As Integer) As Integer
            ' Only clamps down. Negative values, including -1, pass through unchanged.
            If itemCount <= 0 Then Return -1
            If current >= itemCount Then Return itemCount - 1
            Return current
        End Function

        Public Function BuildLayoutPlan(bounds As SKRect,
                                        itemCount As Integer,
                                        maxVisible As Integer,
                                        dpiScale As Single,
                                        rightToLeft As Boolean) As DRAVOLIOAvatarGroupLayoutPlan
            Dim dpi As Single = DRAVOLIODpiMath.CleanRatio(dpiScale, 1.0F)
            Dim safeBounds As SKRect = DRAVOLIOGeometry.Clean(bounds)
            ' Avatars are 24 units wide on a 30-unit step, leaving a 6-unit gap between them.
            Dim avatarStep As Single = Math.Max(1.0F, 30.0F * dpi)
            ' Before mirroring, the chip takes the rightmost 30 units of the bounds at full
            ' height.
            Dim overflowRect As SKRect = If(safeBounds.IsEmpty, SKRect.Empty, New SKRect(safeBounds.Right - (30.0F * dpi), safeBounds.Top, safeBounds.Right, safeBounds.Bottom))
            ' Keeps 4 units between the avatar area and the chip. The chip's space is reserved
            ' even when nothing overflows.
            Dim avatarAreaWidth As Single = If(safeBounds.IsEmpty, 0.0F, Math.Max(0.0F, overflowRect.Left - (safeBounds.Left + (4.0F * dpi))))
            ' The first avatar sits at the left edge and each further one needs a whole step, and
            ' the last one must still fit its own width. Example at dpi 1 and width 200:
            ' 200 - 30 - 4 = 166, then 1 + floor((166 - 24) / 30) = 5 slots.
            Dim availableSlots As Integer = If(avatarStep <= 0.0F OrElse avatarAreaWidth <= 0.0F OrElse avatarAreaWidth < (24.0F * dpi), 0, 1 + CInt(Math.Floor((avatarAreaWidth - (24.0F * dpi)) / avatarStep)))
            ' The smallest of item count, normalized MaxVisible and available slots. With width
            ' 200 at DPI 1, 9 items and MaxVisible 5, that gives 5 visible and 4 hidden.
            Dim visibleCount As Integer = Math.Max(0, Math.Min(itemCount, Math.Min(NormalizeMaxVisible(maxVisible), availableSlots)))
            Dim hiddenCount As Integer = Math.Max(0, itemCount - visibleCount)
            ' When visibleCount is 0 this declares an empty array.
            Dim avatarRects(visibleCount - 1) As SKRect
            For index As Integer = 0 To visibleCount - 1
                Dim left As Single = safeBounds.Left + (CSng(index) * avatarStep)
                avatarRects(index) = New SKRect(left, safeBounds.Top, left + (24.0F * dpi), safeBounds.Bottom)
            Next
            If rightToLeft Then
                ' Avatars and chip are reflected across the bounds, so the chip ends up on the
                ' left.
                mirrorRectangles(avatarRects, safeBounds)
                If Not overflowRect.IsEmpty Then
                    overflowRect = mirrorRectangle(overflowRect, safeBounds)
                End If
            End If
            Return New DRAVOLIOAvatarGroupLayoutPlan(avatarRects, overflowRect, visibleCount, hiddenCount)
        End Function

        Public Function MeasureDesiredWidth(itemCount As Integer,
                                            maxVisible As Integer) As Single
            Dim visibleCount As Integer = Math.Max(0, Math.Min(itemCount, NormalizeMaxVisible(maxVisible)))
            Dim showsOverflow As Boolean = itemCount > visibleCount
            ' For 3 avatars and MaxVisible 5 there is no chip, so the width is 12 + 30 × 2 + 24 =
            ' 96. An empty group gets 12, which the floor raises to 48.
            Dim chipCount As Integer = If(visibleCount <= 0 AndAlso showsOverflow, 1, visibleCount + If(showsOverflow, 1, 0))
            Dim width As Single = 12.0F
            If chipCount > 0 Then width += (30.0F * CSng(chipCount - 1)) + 24.0F
            Return Math.Max(48.0F, width)
        End Function

        Public Function ResolveHitIndex(avatarRects() As SKRect,
                                        point As SKPoint,
                                        pressedIndex As Integer,
                                        dpiScale As Single) As Integer
            If avatarRects Is Nothing Then Return -1
            ' The hit slack is 6 logical units around each rectangle.
            Dim tolerance As Single = 6.0F * DRAVOLIODpiMath.CleanRatio(dpiScale, 1.0F)
            ' The pressed avatar is tested first, so it keeps the pointer even where another
            ' rectangle's slack also matches.
            If pressedIndex >= 0 AndAlso pressedIndex < avatarRects.Length Then
                Dim pressedRect As SKRect = avatarRects(pressedIndex)
                If pressedRect.Contains(point.X, point.Y) OrElse DRAVOLIOGeometry.SafeContainsWithTolerance(pressedRect, point, tolerance) Then Return pressedIndex
            End If

            ' Scans from the last rectangle down, so later avatars win where tolerance zones meet.
            For index As Integer = avatarRects.Length - 1 To 0 Step -1
                Dim rect As SKRect = avatarRects(index)
                If rect.Contains(point.X, point.Y) OrElse DRAVOLIOGeometry.SafeContainsWithTolerance(rect, point, tolerance) Then Return index
            Next
            Return -1
        End Function

        Public Function ResolvePreferredPointerTopLayerIndex(hoverIndex As Integer,
                                                             pressedIndex As Integer,
                                                             selectedIndex As Integer,
                                                             visibleCount As Integer) As Integer
            ' The top layer is pressed first, then hovered, then selected. An index outside the
            ' visible range is skipped.
            If pressedIndex >= 0 AndAlso pressedIndex < visibleCount Then Return pressedIndex
            If hoverIndex >= 0 AndAlso hoverIndex < visibleCount Then Return hoverIndex
            If selectedIndex >= 0 AndAlso selectedIndex < visibleCount Then Return selectedIndex
            Return -1
        End Function

        Public Function ResolveOverflowText(extraCount As Integer) As String
            ' Negative counts show as "+0".
            Return "+" & Math.Max(0, extraCount).ToString()
        End Function

        Private Sub mirrorRectangles(rects() As SKRect, bounds As SKRect)
            If rects Is Nothing OrElse bounds.IsEmpty Then Return
            For index As Integer = 0 To rects.Length - 1
                rects(index) = mirrorRectangle(rects(index), bounds)
            Next
        End Sub

        Private Function mirrorRectangle(rect As SKRect, bounds As SKRect) As SKRect
            Dim safeRect As SKRect = DRAVOLIOGeometry.Clean(rect)
            Dim safeBounds As SKRect = DRAVOLIOGeometry.Clean(bounds)
            If safeRect.IsEmpty OrElse safeBounds.IsEmpty Then Return safeRect

            ' Reflects across the bounds. With bounds 0..200 and a rectangle 0..24, the result is
            ' 176..200.
            Dim left As Single = safeBounds.Right - (safeRect.Right - safeBounds.Left)
            Dim right As Single = safeBounds.Right - (safeRect.Left - safeBounds.Left)
            Return New SKRect(left, safeRect.Top, right, safeRect.Bottom)
        End Function
    End Module
End Namespace
