' Keeps drag state between mouse events for a panel drawn in immediate mode. BeginDrag starts a
' drag only for a left-button press over the header, recording where the pointer sits relative to
' the panel's top-left. DragTo then rebuilds the bounds from each new pointer position, keeping
' the size and clamping into an allowed rectangle when one is given. EndDrag or Cancel stops it.
' The caller must apply the bounds DragTo returns.
Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>Owns mouse-coordinate drag state for immediate-mode panel hosts.</summary>
    Friend NotInheritable Class DRAVOLIOPanelShellDragController



        Private _isDragging As Boolean
        Private _dragOffsetPx As SkiaSharp.SKPoint
        Private _dragBoundsPx As SkiaSharp.SKRect

        Public Sub New()
        End Sub

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        ''' <summary>
        ''' Any non-left button, missing shell result, empty bounds or hit other than Header returns
        ''' False and leaves the state unchanged.
        ''' </summary>
        Friend Function BeginDrag(
            pointerPx As SkiaSharp.SKPoint,
            shellResult As DRAVOLIOPanelShellResult,
            currentBoundsPx As SkiaSharp.SKRect,
            button As System.Windows.Forms.MouseButtons) As Boolean

            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            If shellResult Is Nothing Then Return False
            If currentBoundsPx.IsEmpty Then Return False
            If shellResult.HitTest(pointerPx) <> DRAVOLIOPanelShellHitTarget.Header Then Return False

            _isDragging = True
            _dragBoundsPx = currentBoundsPx
            ' Example: pointer (120, 40) over bounds with left 100 and top 30 gives offset (20,
            ' 10), so the grabbed point stays under the cursor.
            _dragOffsetPx = New SkiaSharp.SKPoint(
                pointerPx.X - currentBoundsPx.Left,
                pointerPx.Y - currentBoundsPx.Top)
            Return True
        End Function

        Friend Function DragTo(
            pointerPx As SkiaSharp.SKPoint,
            allowedBoundsPx As SkiaSharp.SKRect) As SkiaSharp.SKRect

            ' When no drag is active, the last computed bounds are returned. Before any drag these
            ' are the default, empty rectangle.
            If Not _isDragging Then Return _dragBoundsPx

            Dim width As Single = _dragBoundsPx.Width
            Dim height As Single = _dragBoundsPx.Height
            Dim left As Single = pointerPx.X - _dragOffsetPx.X
            Dim top As Single = pointerPx.Y - _dragOffsetPx.Y

            If Not allowedBoundsPx.IsEmpty Then
                ' Example: allowed 0–800, width 300, proposed left 600 gives Min(600, 500) = 500
                ' and Max(0, 500) = 500. If the panel is wider than the allowed area, Max wins and
                ' the panel pins to the allowed left edge.
                left = System.Math.Max(allowedBoundsPx.Left, System.Math.Min(left, allowedBoundsPx.Right - width))
                top = System.Math.Max(allowedBoundsPx.Top, System.Math.Min(top, allowedBoundsPx.Bottom - height))
            End If

            _dragBoundsPx = New SkiaSharp.SKRect(left, top, left + width, top + height)
            Return _dragBoundsPx
        End Function

        ''' <summary>
        ''' Only the flag is cleared. The last bounds are kept, so DragTo afterwards returns the
        ''' final position.
        ''' </summary>
        Friend Sub EndDrag()
            _isDragging = False
        End Sub

        Friend Sub Cancel()
            _isDragging = False
        End Sub

    End Class

End Namespace
