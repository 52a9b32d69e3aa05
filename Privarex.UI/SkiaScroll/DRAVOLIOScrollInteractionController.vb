' Tracks hover and drag state for a scrollbar rail and passes pointer events on to a
' SkiaScrollAdapter. A mouse down on the rail starts a drag only when the adapter accepts it.
' While dragging, moves are forwarded even off the rail, and mouse leave is ignored until
' HandleMouseUp or Cancel ends the drag. Each Boolean result reports whether the event was taken
' or whether state changed.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.SkiaScroll

Namespace SkiaScroll
Friend NotInheritable Class DRAVOLIOScrollInteractionController

    Public Sub New()
    End Sub

    Private _isHover As Boolean = False
    Private _isDragging As Boolean = False

    Friend ReadOnly Property IsHover As Boolean
        Get
            Return _isHover
        End Get
    End Property

    Friend ReadOnly Property IsDragging As Boolean
        Get
            Return _isDragging
        End Get
    End Property

    Friend Function HandleMove(
        ByVal scroll As SkiaScrollAdapter,
        ByVal railRectPx As SkiaSharp.SKRect,
        ByVal ptPx As SkiaSharp.SKPoint) As Boolean

        If scroll Is Nothing Then
            Return False
        End If

        ' A rail 1 px wide or narrower counts as hidden, so it gets no hover; for example, a width
        ' of 0.5 makes overRail False wherever the pointer is.
        Dim overRail As Boolean =
            (railRectPx.Width > 1.0F AndAlso
             railRectPx.Contains(ptPx.X, ptPx.Y))

        ' During a drag, moves off the rail still go to the adapter so the scroll keeps following
        ' the pointer.
        If overRail OrElse _isDragging Then
            _isHover = True
            scroll.MouseMove(ptPx)
            Return True
        End If

        ' When the pointer leaves the rail, hover is cleared and the result is False, the same as
        ' when nothing changed.
        If _isHover Then
            _isHover = False
            Return False
        End If

        Return False
    End Function

    Friend Function HandleMouseDown(
        ByVal scroll As SkiaScrollAdapter,
        ByVal railRectPx As SkiaSharp.SKRect,
        ByVal ptPx As SkiaSharp.SKPoint,
        ByVal stepPx As Single,
        ByVal friction As Single) As Boolean

        If scroll Is Nothing Then
            Return False
        End If

        ' Here both width and height must be over 1 px, which is stricter than the width-only test
        ' in HandleMove.
        If railRectPx.Width <= 1.0F OrElse railRectPx.Height <= 1.0F Then
            Return False
        End If

        If Not railRectPx.Contains(ptPx.X, ptPx.Y) Then
            Return False
        End If

        ' A click on the rail always sets hover and returns True, but a drag starts only if the
        ' adapter's MouseDown returns True.
        _isDragging = scroll.MouseDown(ptPx, stepPx, friction)
        _isHover = True
        Return True
    End Function

    Friend Function HandleMouseUp(ByVal scroll As SkiaScrollAdapter) As Boolean
        If Not _isDragging Then Return False
        _isDragging = False
        ' The drag flag is already cleared, so with no adapter the release still counts as
        ' handled.
        If scroll Is Nothing Then Return True
        Return scroll.MouseUp()
    End Function

    Friend Function HandleMouseLeave(ByVal scroll As SkiaScrollAdapter) As Boolean
        ' A leave during a drag is ignored, so the hover and drag flags stay set.
        If _isDragging Then Return False

        Dim hoverChanged As Boolean = False

        If _isHover Then
            _isHover = False
            hoverChanged = True
        End If

        ' The adapter is told of the leave even when hover was already off; its exceptions are
        ' swallowed so the hover result is still returned.
        If scroll IsNot Nothing Then
            Try
                scroll.MouseLeave()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
        End If

        Return hoverChanged
    End Function

    Friend Function Cancel(ByVal scroll As SkiaScrollAdapter) As Boolean
        ' This is captured before the reset, so the result tells whether anything was active.
        Dim hadState As Boolean = (_isDragging OrElse _isHover)

        If scroll IsNot Nothing Then
            Try
                scroll.CancelInteraction()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
        End If

        ' Both flags are cleared after the adapter call, even if that call threw.
        _isDragging = False
        _isHover = False
        Return hadState
    End Function

End Class
End Namespace
