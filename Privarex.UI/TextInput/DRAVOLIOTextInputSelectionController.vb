' Tracks a text input's pointer flags (hover, pressed, drag-selecting) and recognizes double
' clicks against the last remembered click. The flag functions return whether anything changed.
' IsDoubleClick can only return True after RememberClick has stored a prior click, because the
' stored index starts at -1.
Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputSelectionController

        Private _lastClickTick As Integer
        ''' <summary>
        ''' -1 means no click has been recorded, so a first click is never a double click.
        ''' </summary>
        Private _lastClickIndex As Integer = -1
        Private _lastClickPoint As SkiaSharp.SKPoint
        Friend Property Hover As Boolean
        Friend Property Pressed As Boolean
        Friend Property DragSelecting As Boolean

        Friend Function SetHover(value As Boolean) As Boolean
            If Hover = value Then Return False
            Hover = value
            Return True
        End Function

        Friend Function ClearHoverAndPressIfIdle() As Boolean
            Dim changed As Boolean = False
            If Hover Then
                Hover = False
                changed = True
            End If
            ' Pressed is left alone while a drag selection is running; hover is cleared either
            ' way.
            If Not DragSelecting AndAlso Pressed Then
                Pressed = False
                changed = True
            End If
            Return changed
        End Function

        Friend Sub BeginTextSelectionGesture()
            ' Starting a drag moves the interaction from pressed to drag-selecting, so the two
            ' flags do not overlap here.
            Pressed = False
            DragSelecting = True
        End Sub

        Friend Function EndPointerGesture() As Boolean
            ' Reports True if either flag was set before both are cleared. Hover is untouched.
            Dim changed As Boolean = Pressed OrElse DragSelecting
            Pressed = False
            DragSelecting = False
            Return changed
        End Function

        Friend Function CancelPointerState() As Boolean
            Dim changed As Boolean = False
            If Hover Then
                Hover = False
                changed = True
            End If
            If Pressed Then
                Pressed = False
                changed = True
            End If
            If DragSelecting Then
                DragSelecting = False
                changed = True
            End If
            Return changed
        End Function

        ''' <summary>
        ''' Unlike CancelPointerState, hover is kept and nothing is reported.
        ''' </summary>
        Friend Sub ClearFocusGestureState()
            Pressed = False
            DragSelecting = False
        End Sub

        Friend Function IsDoubleClick(pointPx As SkiaSharp.SKPoint, textIndex As Integer) As Boolean
            Dim elapsed As Integer = Timing.DRAVOLIOInteractionClock.TickCount() - _lastClickTick
            ' A negative difference, as when the tick counter wraps, is treated as a very long
            ' gap, so no double click.
            If elapsed < 0 Then elapsed = Integer.MaxValue

            Dim dx As Single = pointPx.X - _lastClickPoint.X
            Dim dy As Single = pointPx.Y - _lastClickPoint.Y
            Dim distanceSquared As Single = dx * dx + dy * dy

            ' All four must hold: a prior click exists, the system double-click time has not
            ' passed, the pointer is within 6 px (36 squared), and the index is at most one
            ' character away. For example, a last click at (10,10) index 4 and a new one at
            ' (14,13) index 5 gives 16 + 9 = 25, which passes.
            Return _lastClickIndex >= 0 AndAlso
                   elapsed <= SystemInformation.DoubleClickTime AndAlso
                   distanceSquared <= 36.0F AndAlso
                   Math.Abs(textIndex - _lastClickIndex) <= 1
        End Function

        Friend Sub RememberClick(pointPx As SkiaSharp.SKPoint, textIndex As Integer)
            _lastClickTick = Timing.DRAVOLIOInteractionClock.TickCount()
            _lastClickIndex = textIndex
            _lastClickPoint = pointPx
        End Sub
    End Class
End Namespace
