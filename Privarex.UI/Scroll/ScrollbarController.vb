' Turns pointer and wheel input on a vertical scrollbar into ScrollModel position changes, and
' keeps hover, press, thumb-drag and arrow auto-repeat state between calls. The owner must call
' Update with the host rectangle and heights first, because every hit test recomputes geometry
' from those stored values through ScrollbarLayout.Compute. An arrow press scrolls one row at once
' and arms auto-repeat. While RequiresPump is true the owner calls Tick, and
' ProcessArrowAutoRepeat turns elapsed clock time into eased pixel steps. MouseUp clears press
' state, MouseLeave clears everything only when no press is held, and wheel and EnsureVisible move
' the position without touching press state.
Imports SkiaSharp

Imports Privarex.UI.General
Imports Privarex.UI.Timing

Namespace Scroll

    ''' <summary>
    ''' Pure interaction state machine for ScrollHost.
    '''
    ''' PURPOSE
    ''' - All mutable interaction state lives here.
    ''' - Uses ScrollModel and ScrollbarLayout as the single source of truth.
    ''' - Stateless with respect to geometry caching (always recomputes via ScrollbarLayout.Compute when needed).
    ''' - Performs *no* repaint/invalidate requests.
    '''
    ''' RETURN CONTRACT
    ''' - Mouse handlers return True if the visual state changed and the owner should repaint.
    ''' - Wheel is handled separately and may manage its own invalidate scheduling in the owner.
    '''
    ''' THREADING CONTRACT
    ''' - UI-thread-only.
    ''' </summary>
    Friend NotInheritable Class ScrollbarController

        ''' <summary>
        ''' Hit region under the pointer; None means outside all four geometry rectangles.
        ''' </summary>
        Friend Enum Part As Integer
            None = 0
            UpArrow = 1
            DownArrow = 2
            Track = 3
            Thumb = 4
        End Enum

        ''' <summary>
        ''' Copy of the visual state for painting; changing it does not affect the controller.
        ''' </summary>
        Friend Structure State
            Friend HoverPart As Part
            Friend DownPart As Part
            Friend Dragging As Boolean
        End Structure

        Private ReadOnly _model As ScrollModel
        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _layout As ScrollbarLayout

        ''' <summary>
        ''' Snapped inputs stored by Update; while the host rect is empty CanScroll is False and
        ''' every mouse handler does nothing.
        ''' </summary>
        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single

        Private _hover As Part = Part.None
        Private _down As Part = Part.None

        Private _dragging As Boolean
        ''' <summary>
        ''' Distance from the thumb top to the grab point, so the thumb does not jump to the pointer
        ''' when a drag starts.
        ''' </summary>
        Private _dragOffsetY As Single

        ''' <summary>
        ''' True from a press that hit an arrow, the thumb or a track click that moved the position,
        ''' until MouseUp or a reset.
        ''' </summary>
        Private _mouseDown As Boolean
        ''' <summary>
        ''' Arrow the press started on, so MouseMove can stop the repeat when the pointer leaves it
        ''' and restart it when the pointer returns.
        ''' </summary>
        Private _pressedArrowPart As Part = Part.None

        ''' <summary>
        ''' Auto-repeat state: _repeatLastTickMs is the elapsed time since _repeatStartedTick at
        ''' which the last step was taken, and _repeatCarryPx holds fractional pixels between ticks.
        ''' </summary>
        Private _repeatPart As Part = Part.None
        Private _repeatRowStepPx As Single
        Private _repeatDirection As Integer
        Private _repeatLastTickMs As Long
        Private _repeatCarryPx As Single
        Private _repeatStartedTick As Integer
        Private _repeatClockActive As Boolean

        ''' <summary>
        ''' Repeat starts after 170 ms; at full speed it moves one reference step per 92 ms, ramping
        ''' up from 28% of that speed over 240 ms; steps above 64 px are capped, and a late tick
        ''' counts as at most 34 ms so it cannot jump.
        ''' </summary>
        Private Const REPEAT_INITIAL_DELAY_MS As Integer = 170
        Private Const REPEAT_TARGET_INTERVAL_MS As Single = 92.0F
        Private Const REPEAT_RAMP_DURATION_MS As Single = 240.0F
        Private Const REPEAT_MIN_VELOCITY_FACTOR As Single = 0.28F
        Private Const REPEAT_MAX_REFERENCE_STEP_PX As Single = 64.0F
        Private Const REPEAT_MIN_STEP_PX As Single = 1.0F
        Private Const REPEAT_MAX_TICK_MS As Long = 34

        Friend Sub New(model As ScrollModel, metrics As ScrollMetrics, layout As ScrollbarLayout)
            If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))

            _model = model
            _metrics = metrics
            _layout = layout
        End Sub

        ''' <summary>
        ''' Negative heights clamp to 0. Interaction resets when scrolling becomes impossible, but
        ''' not while a button is held, so a drag or repeat in progress is not cut off.
        ''' </summary>
        Friend Sub Update(hostRect As SKRect, contentHeight As Single, viewportHeight As Single)
            _hostRect = PixelSnap.SnapRectHalf(hostRect)
            _contentHeight = Math.Max(0.0F, PixelSnap.SnapHalf(contentHeight))
            _viewportHeight = Math.Max(0.0F, PixelSnap.SnapHalf(viewportHeight))

            If Not CanScroll() AndAlso Not _mouseDown Then
                ResetInteraction()
            End If
        End Sub

        Friend Function GetState() As State
            Return New State() With {
                .HoverPart = _hover,
                .DownPart = _down,
                .Dragging = _dragging
            }
        End Function

        ''' <summary>
        ''' True only while an arrow press has an active repeat direction; the owner uses it to
        ''' decide whether to keep calling Tick.
        ''' </summary>
        Friend ReadOnly Property RequiresPump As Boolean
            Get
                If Not _mouseDown Then Return False

                If _repeatPart = Part.UpArrow OrElse _repeatPart = Part.DownArrow Then
                    Return _repeatDirection <> 0
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when an auto-repeat step changed the position.
        ''' </summary>
        Friend Function Tick() As Boolean
            If Not _mouseDown Then
                Return False
            End If

            If _repeatPart <> Part.UpArrow AndAlso _repeatPart <> Part.DownArrow Then
                Return False
            End If

            Return ProcessArrowAutoRepeat()
        End Function

        ''' <summary>
        ''' Hover is tested arrows first, then thumb before track, because the thumb rectangle lies
        ''' inside the track.
        ''' </summary>
        Friend Function MouseMove(pt As SKPoint) As Boolean
            Dim oldHover As Part = _hover
            Dim oldPos As Integer = _model.Position

            If Not CanScroll() Then
                _hover = Part.None
                Return oldHover <> _hover
            End If

            Dim g As ScrollbarLayout.Geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

            If g.UpRect.Contains(pt) Then
                _hover = Part.UpArrow
            ElseIf g.DownRect.Contains(pt) Then
                _hover = Part.DownArrow
            ElseIf g.ThumbRect.Contains(pt) Then
                _hover = Part.Thumb
            ElseIf g.TrackRect.Contains(pt) Then
                _hover = Part.Track
            Else
                _hover = Part.None
            End If

            If _dragging Then
                ' The thumb top follows the pointer minus the grab offset, is clamped to the track
                ' travel and is mapped onto 0..MaxPosition. Example: track top 20, track height
                ' 200, thumb 50 gives maxTravel 150; pointer at 95 with offset 0 gives normalized
                ' 0.5, so MaxPosition 1000 yields position 500.
                Dim targetTop As Single = PixelSnap.SnapHalf(pt.Y - _dragOffsetY)
                Dim maxTravel As Single = g.TrackRect.Height - g.ThumbRect.Height

                ' The thumb fills the whole track, so there is no travel to divide by and the
                ' position is pinned to 0.
                If maxTravel <= 0.0F Then
                    _model.Position = 0
                    Return (_model.Position <> oldPos) OrElse (oldHover <> _hover)
                End If

                If targetTop < g.TrackRect.Top Then targetTop = g.TrackRect.Top
                If targetTop > g.TrackRect.Top + maxTravel Then targetTop = g.TrackRect.Top + maxTravel

                Dim normalized As Single = Clamp01((targetTop - g.TrackRect.Top) / maxTravel)
                _model.Position = CInt(Math.Round(_model.MaxPosition * normalized))

                Return (_model.Position <> oldPos) OrElse (oldHover <> _hover)
            End If

            ' While an arrow is held, leaving it un-presses it and stops the repeat; re-entering
            ' starts a fresh clock, so the initial delay applies again. The RequiresPump check
            ' keeps moves inside the arrow from restarting the clock.
            If _mouseDown Then
                If (_pressedArrowPart = Part.UpArrow OrElse _pressedArrowPart = Part.DownArrow) Then
                    Dim stayHot As Boolean =
                        (_pressedArrowPart = Part.UpArrow AndAlso g.UpRect.Contains(pt)) OrElse
                        (_pressedArrowPart = Part.DownArrow AndAlso g.DownRect.Contains(pt))

                    If stayHot Then
                        _down = _pressedArrowPart
                        If Not RequiresPump Then
                            StartAutoRepeat(_pressedArrowPart, If(_pressedArrowPart = Part.UpArrow, -1, 1))
                        End If
                    Else
                        _down = Part.None
                        StopAutoRepeat()
                    End If
                End If
            End If

            Return oldHover <> _hover
        End Function

        ''' <summary>
        ''' The row step is snapped and kept at least 1 px for both the first arrow step and the
        ''' repeat. Arrow and thumb presses return True even at an edge, because the pressed look
        ''' changes.
        ''' </summary>
        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If Not CanScroll() Then Return False

            _mouseDown = True
            _repeatRowStepPx = Math.Max(REPEAT_MIN_STEP_PX, PixelSnap.SnapHalf(rowStepPx))

            Dim oldPos As Integer = _model.Position

            Dim g As ScrollbarLayout.Geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

            ' One row moves at once; the repeat takes over only after its initial delay.
            If g.UpRect.Contains(pt) Then
                _pressedArrowPart = Part.UpArrow
                _down = Part.UpArrow
                ApplyArrowStep(-1)
                StartAutoRepeat(Part.UpArrow, -1)
                Return True
            End If

            If g.DownRect.Contains(pt) Then
                _pressedArrowPart = Part.DownArrow
                _down = Part.DownArrow
                ApplyArrowStep(1)
                StartAutoRepeat(Part.DownArrow, 1)
                Return True
            End If

            If g.ThumbRect.Contains(pt) Then
                _pressedArrowPart = Part.None
                _down = Part.Thumb
                StopAutoRepeat()
                _dragging = True
                _dragOffsetY = pt.Y - g.ThumbRect.Top
                Return True
            End If

            ' Any other press first cancels an earlier arrow press or repeat.
            StopAutoRepeat()
            _pressedArrowPart = Part.None
            _down = Part.None

            If g.TrackRect.Contains(pt) Then
                ' The page factor is clamped to 0.1..1; for example a viewport of 400 with factor
                ' 0.9 pages 360 px. A click above the thumb pages up and a click below pages down;
                ' the track has no auto-repeat.
                Dim pf As Single = Math.Max(0.1F, Math.Min(1.0F, pageFactor))
                Dim pageStep As Integer = CInt(Math.Round(_viewportHeight * pf))

                If pt.Y < g.ThumbRect.Top Then
                    _model.ScrollBy(-pageStep)
                ElseIf pt.Y > g.ThumbRect.Bottom Then
                    _model.ScrollBy(pageStep)
                End If

                If _model.Position <> oldPos Then
                    Return True
                End If

                ' A track click that moved nothing releases the press so no held state lingers.
                _mouseDown = False
                Return False
            End If

            ' Presses outside the scrollbar are not tracked.
            _mouseDown = False
            Return False
        End Function

        ''' <summary>
        ''' Returns whether anything was active, so the owner repaints only when press visuals end;
        ''' hover is kept.
        ''' </summary>
        Friend Function MouseUp() As Boolean
            Dim hadInteraction As Boolean =
                _dragging OrElse _mouseDown OrElse _down <> Part.None OrElse _pressedArrowPart <> Part.None OrElse _repeatPart <> Part.None

            _dragging = False
            _dragOffsetY = 0.0F
            _mouseDown = False
            _pressedArrowPart = Part.None
            _down = Part.None
            StopAutoRepeat()

            Return hadInteraction
        End Function

        ''' <summary>
        ''' While a button is held only hover clears, so a drag continues if the owner keeps
        ''' forwarding moves after the pointer leaves.
        ''' </summary>
        Friend Function MouseLeave() As Boolean
            If _mouseDown Then
                Dim changed As Boolean = (_hover <> Part.None)
                _hover = Part.None
                Return changed
            End If

            Dim had As Boolean = HasInteractionState()
            ResetInteraction()
            Return had
        End Function

        ''' <summary>
        ''' Predicts, without moving, whether the wheel would scroll, so the owner can leave the
        ''' event unhandled at an edge. A positive delta gives a negative diff, which means
        ''' scrolling up.
        ''' </summary>
        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If Not CanScroll() Then Return False
            If delta = 0 Then Return False

            stepPx = Math.Max(1.0F, PixelSnap.SnapHalf(stepPx))

            Dim notches As Integer = ResolveWheelNotches(delta)
            If notches = 0 Then Return False

            ' Example: delta 240 with stepPx 48 gives 2 notches and diff -96, which is allowed
            ' only when the position is above 0.
            Dim diff As Integer = CInt(Math.Round((-notches) * stepPx))
            If diff < 0 Then
                Return _model.Position > 0
            ElseIf diff > 0 Then
                Return _model.Position < _model.MaxPosition
            End If

            Return False
        End Function

        ''' <summary>
        ''' Repeats the normalization from CanMouseWheel so both methods agree on the same diff.
        ''' </summary>
        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If Not CanMouseWheel(delta, stepPx) Then Return False

            stepPx = Math.Max(1.0F, PixelSnap.SnapHalf(stepPx))

            Dim oldPos As Integer = _model.Position
            Dim notches As Integer = ResolveWheelNotches(delta)
            Dim diff As Integer = CInt(Math.Round((-notches) * stepPx))

            _model.ScrollBy(diff)

            Return _model.Position <> oldPos
        End Function

        ''' <summary>
        ''' Scrolls the least amount that brings top..bottom into view; if the range is taller than
        ''' the viewport, its top wins. Example: position 100, viewport 300, range 350..450 gives y
        ''' = min(350, 150) = 150; range 500..900 gives min(500, 600) = 500.
        ''' </summary>
        Friend Function EnsureVisible(top As Single, bottom As Single) As Boolean
            Dim oldPos As Integer = _model.Position

            ' Without a scrollable range the position resets to 0.
            If Not CanScroll() Then
                _model.Position = 0
                Return _model.Position <> oldPos
            End If

            top = PixelSnap.SnapHalf(top)
            bottom = PixelSnap.SnapHalf(bottom)

            Dim y As Single = _model.Position

            If top < y Then
                y = top
            ElseIf bottom > y + _viewportHeight Then
                y = Math.Min(top, bottom - _viewportHeight)
            End If

            If y < 0.0F Then y = 0.0F
            If y > _model.MaxPosition Then y = CSng(_model.MaxPosition)

            _model.Position = CInt(Math.Round(y))

            Return _model.Position <> oldPos
        End Function

        ''' <summary>
        ''' A non-arrow part cancels the repeat; otherwise the direction is reduced to -1 or 1 and
        ''' the clock and carry restart.
        ''' </summary>
        Private Sub StartAutoRepeat(p As Part, direction As Integer)
            If p <> Part.UpArrow AndAlso p <> Part.DownArrow Then
                StopAutoRepeat()
                Return
            End If

            _repeatPart = p
            _repeatDirection = Math.Sign(direction)
            _repeatCarryPx = 0.0F
            _repeatLastTickMs = 0L
            _repeatStartedTick = DRAVOLIOInteractionClock.TickCount()
            _repeatClockActive = True
        End Sub

        Private Sub StopAutoRepeat()
            _repeatPart = Part.None
            _repeatDirection = 0
            _repeatCarryPx = 0.0F
            _repeatLastTickMs = 0L
            _repeatStartedTick = 0
            _repeatClockActive = False
        End Sub

        Private Function ProcessArrowAutoRepeat() As Boolean
            If _repeatPart <> Part.UpArrow AndAlso _repeatPart <> Part.DownArrow Then Return False
            If Not _mouseDown Then Return False
            If _repeatDirection = 0 Then Return False
            If _repeatRowStepPx <= 0.0F Then Return False
            ' If the clock is inactive, the first call only starts it and takes no step.
            If Not _repeatClockActive Then
                _repeatStartedTick = DRAVOLIOInteractionClock.TickCount()
                _repeatClockActive = True
                _repeatLastTickMs = 0L
                Return False
            End If

            Dim totalElapsedMs As Long = DRAVOLIOInteractionClock.ElapsedMillisecondsSince(_repeatStartedTick)
            ' A negative elapsed time restarts the clock rather than stepping.
            If totalElapsedMs < 0L Then
                _repeatStartedTick = DRAVOLIOInteractionClock.TickCount()
                _repeatLastTickMs = 0L
                Return False
            End If

            If totalElapsedMs < REPEAT_INITIAL_DELAY_MS Then Return False
            ' The first repeat step is measured from the end of the initial delay, not from the
            ' press.
            If _repeatLastTickMs <= 0L Then _repeatLastTickMs = REPEAT_INITIAL_DELAY_MS

            Dim elapsedMs As Long = totalElapsedMs - _repeatLastTickMs
            If elapsedMs <= 0L Then Return False
            If elapsedMs > REPEAT_MAX_TICK_MS Then elapsedMs = REPEAT_MAX_TICK_MS
            _repeatLastTickMs = totalElapsedMs

            ' Example: row step 48, first tick at 200 ms gives active time 30 ms, t 0.125, ramp
            ' about 0.311; the delta is 48/92 × 0.311 × 30, about 4.87, so it steps 4 px and
            ' carries 0.87.
            Dim repeatedActiveMs As Single = Math.Max(0.0F, CSng(totalElapsedMs - REPEAT_INITIAL_DELAY_MS))
            Dim ramp As Single = ComputeRepeatRamp(repeatedActiveMs)
            Dim referenceStep As Single = Math.Min(_repeatRowStepPx, REPEAT_MAX_REFERENCE_STEP_PX)
            If referenceStep < REPEAT_MIN_STEP_PX Then referenceStep = REPEAT_MIN_STEP_PX

            Dim exactDelta As Single =
                ((referenceStep / REPEAT_TARGET_INTERVAL_MS) * ramp * CSng(elapsedMs)) + _repeatCarryPx
            Dim diff As Integer = CInt(Math.Truncate(exactDelta))
            _repeatCarryPx = exactDelta - CSng(diff)

            If diff < 1 Then
                ' Sub-pixel amounts wait in the carry until they add up to a whole pixel.
                If exactDelta < 1.0F Then
                    Return False
                End If

                diff = 1
                _repeatCarryPx = 0.0F
            End If

            Dim before As Integer = _model.Position

            _model.ScrollBy(_repeatDirection * diff)

            Return _model.Position <> before
        End Function

        ''' <summary>
        ''' Rounds the stored row step to whole pixels, at least 1, and moves one step in the sign
        ''' of direction.
        ''' </summary>
        Private Sub ApplyArrowStep(direction As Integer)
            If direction = 0 Then Return

            Dim rowStepPx As Integer = CInt(Math.Round(_repeatRowStepPx))
            If rowStepPx < 1 Then rowStepPx = 1
            _model.ScrollBy(Math.Sign(direction) * rowStepPx)
        End Sub

        ''' <summary>
        ''' True when the position sits at 0 or at MaxPosition in the repeat direction, or when
        ''' there is no direction.
        ''' </summary>
        Private Function IsAtRepeatBoundary() As Boolean

            If _repeatDirection < 0 Then Return _model.Position <= 0
            If _repeatDirection > 0 Then Return _model.Position >= _model.MaxPosition

            Return True
        End Function

        ''' <summary>
        ''' Smoothstep easing from 0.28 to 1 over the ramp time; at 120 ms, t is 0.5 and the factor
        ''' is 0.64; from 240 ms on it stays 1.
        ''' </summary>
        Private Shared Function ComputeRepeatRamp(activeMs As Single) As Single
            If activeMs <= 0.0F Then Return REPEAT_MIN_VELOCITY_FACTOR

            Dim t As Single = activeMs / REPEAT_RAMP_DURATION_MS
            If t < 0.0F Then t = 0.0F
            If t > 1.0F Then t = 1.0F

            Dim eased As Single = t * t * (3.0F - (2.0F * t))
            Return REPEAT_MIN_VELOCITY_FACTOR + ((1.0F - REPEAT_MIN_VELOCITY_FACTOR) * eased)
        End Function

        ''' <summary>
        ''' Needs a non-empty host, content taller than a positive viewport, and a positive
        ''' MaxPosition.
        ''' </summary>
        Private Function CanScroll() As Boolean
            If _hostRect.IsEmpty Then Return False
            If _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then Return False
            If _model Is Nothing OrElse _model.MaxPosition <= 0 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' 120 units count as one notch, and larger deltas are truncated; a smaller high-resolution
        ''' delta still counts as one notch. Example: 300 gives 2 and -30 gives -1.
        ''' </summary>
        Private Shared Function ResolveWheelNotches(delta As Integer) As Integer
            If delta = 0 Then Return 0

            If Math.Abs(delta) >= 120 Then
                Return CInt(Math.Truncate(delta / 120.0))
            End If

            Return Math.Sign(delta)
        End Function

        ''' <summary>
        ''' Unlike MouseUp, this also clears hover.
        ''' </summary>
        Private Sub ResetInteraction()
            _dragging = False
            _dragOffsetY = 0.0F
            _mouseDown = False
            _pressedArrowPart = Part.None
            _hover = Part.None
            _down = Part.None
            StopAutoRepeat()
        End Sub

        ''' <summary>
        ''' Includes hover, so leaving a merely hovered bar still asks the owner to repaint.
        ''' </summary>
        Private Function HasInteractionState() As Boolean

            Return _dragging OrElse
                    _mouseDown OrElse
                    _hover <> Part.None OrElse
                    _down <> Part.None OrElse
                    _pressedArrowPart <> Part.None OrElse
                    _repeatPart <> Part.None

        End Function

        ''' <summary>
        ''' Keeps a ratio within 0..1.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

End Namespace
