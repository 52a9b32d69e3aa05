' Runs two separate animations for the validation summary: a selection move that glides a
' highlight from the previously selected row to the newly selected one, and a reveal that slides
' message rows upward into place after the list changes. Each animation has its own owner object,
' runner, progress field and active flag. A runner is built from a 0-to-1 transition plan. Its
' Apply callback stores the clamped eased progress and repaints, and its Complete callback stops
' the runner and resets the state. Render code reads this state through
' ResolveFormValidationSummaryMutationRowRect and DrawFormValidationSummarySelectionMotionOverlay,
' and Dispose stops both runners before the base class is disposed.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    Partial Public NotInheritable Class DRAVOLIOFormValidationSummary
        Inherits DRAVOLIOControlBase

        ''' <summary>
        ''' A distinct owner object is handed to each runner when it is created, so the selection
        ''' animation and the reveal animation are registered under different owners.
        ''' </summary>
        Private ReadOnly _selectionMotionOwner As New Object()
        Private ReadOnly _mutationMotionOwner As New Object()
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' From and to stay at -1 when no move is running. Progress rests at 1, which means the
        ''' move is finished.
        ''' </summary>
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean
        Private _mutationMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _mutationProgress As Single = 1.0F
        Private _hasMutationMotion As Boolean
        ''' <summary>
        ''' Set only by Dispose. Both Start methods check it, so no runner can be created after
        ''' disposal.
        ''' </summary>
        Private _disposedLocal As Boolean

        Private Sub StartFormValidationSummarySelectionMotion(fromIndex As Integer, toIndex As Integer)
            If _disposedLocal Then Return
            ' A missing endpoint, or a move onto the same row, has nothing to animate. Any running
            ' move is cancelled and reset instead.
            If fromIndex < 0 OrElse toIndex < 0 OrElse fromIndex = toIndex Then
                StopFormValidationSummarySelectionMotion(True)
                Return
            End If

            ' The old runner is disposed without resetting the fields, because they are
            ' overwritten next. A move that starts mid-flight restarts from progress 0 at the new
            ' endpoints.
            StopFormValidationSummarySelectionMotion(False)
            _selectionMotionFromIndex = fromIndex
            _selectionMotionToIndex = toIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            ' The runner repaints on each tick and routes frames to the Apply and Complete
            ' callbacks below.
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                _selectionMotionOwner,
                NameOf(DRAVOLIOFormValidationSummary) & ".RowSelectionMove",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyFormValidationSummarySelectionMotionFrame,
                AddressOf CompleteFormValidationSummarySelectionMotionFrame)
            _selectionMotionRunner.Start()
            ' The immediate repaint shows the overlay at the from-row before the first frame
            ' arrives. While the move is active, DrawMessages hides the static selection border.
            InvalidateVisual()
        End Sub

        Private Sub ApplyFormValidationSummarySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Storing clamped progress keeps the overlay interpolation between the two row
            ' rectangles.
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasSelectionMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteFormValidationSummarySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            ' The reset sets both indices back to -1, so
            ' HasActiveFormValidationSummarySelectionMotion turns False and the static selected
            ' border is drawn again.
            StopFormValidationSummarySelectionMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Pass False when new values will be written right away. Pass True to return to the idle
        ''' state (indices -1, progress 1).
        ''' </summary>
        Private Sub StopFormValidationSummarySelectionMotion(resetSelection As Boolean)
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            If resetSelection Then
                _selectionMotionFromIndex = -1
                _selectionMotionToIndex = -1
                _selectionMotionProgress = 1.0F
                _hasSelectionMotion = False
            End If
        End Sub

        Private Function HasActiveFormValidationSummarySelectionMotion() As Boolean
            ' The flag alone is not enough; both indices must also be real rows for the overlay to
            ' draw.
            Return _hasSelectionMotion AndAlso _selectionMotionFromIndex >= 0 AndAlso _selectionMotionToIndex >= 0
        End Function

        Private Sub StartFormValidationSummaryMutationMotion()
            If _disposedLocal Then Return
            ' Each new list change restarts the reveal from 0, even if a reveal is still running.
            StopFormValidationSummaryMutationMotion(False)
            _mutationProgress = 0.0F
            _hasMutationMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.ValidationReveal, 0.0F, 1.0F)
            _mutationMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                _mutationMotionOwner,
                NameOf(DRAVOLIOFormValidationSummary) & ".ValidationReveal",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyFormValidationSummaryMutationMotionFrame,
                AddressOf CompleteFormValidationSummaryMutationMotionFrame)
            _mutationMotionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyFormValidationSummaryMutationMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _mutationProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasMutationMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteFormValidationSummaryMutationMotionFrame(frame As DRAVOLIOMotionFrame)
            StopFormValidationSummaryMutationMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopFormValidationSummaryMutationMotion(resetMutation As Boolean)
            If _mutationMotionRunner IsNot Nothing Then
                _mutationMotionRunner.Dispose()
                _mutationMotionRunner = Nothing
            End If

            If resetMutation Then
                _mutationProgress = 1.0F
                _hasMutationMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Pushes a row down by up to 3 dip, and the push shrinks to 0 as the reveal finishes. Each
        ''' visible row starts 0.04 later, with the delay capped at 0.28. Example: row 2 at progress
        ''' 0.5 has delay 0.08, rowProgress (0.5-0.08)/0.92 ≈ 0.457, so offset ≈ 0.543 × 3 ≈ 1.63
        ''' dip times the scale.
        ''' </summary>
        Private Function ResolveFormValidationSummaryMutationRowRect(rect As SKRect, dpi As Single, visibleRowIndex As Integer) As SKRect
            If Not _hasMutationMotion Then Return rect
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return rect

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_mutationProgress)
            Dim scale = PixelSnap.SafeDpi(dpi)
            Dim rowDelay = Math.Min(0.28F, Math.Max(0.0F, visibleRowIndex * 0.04F))
            ' The 0.01 floor guards the division. With the 0.28 cap the denominator never drops
            ' below 0.72.
            Dim rowProgress = DRAVOLIOMotionSystem.ClampProgress(Math.Max(0.0F, (progress - rowDelay) / Math.Max(0.01F, 1.0F - rowDelay)))
            Dim offset = (1.0F - rowProgress) * 3.0F * scale

            Return New SKRect(rect.Left, rect.Top + offset, rect.Right, rect.Bottom + offset)
        End Function

        Private Sub DrawFormValidationSummarySelectionMotionOverlay(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            messagesRect As SKRect,
            dpi As Single,
            isRtl As Boolean,
            visibleCapacity As Integer)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not HasActiveFormValidationSummarySelectionMotion() Then Return
            ' The target must be a current message, because its state picks the overlay colour.
            If _selectionMotionToIndex < 0 OrElse _selectionMotionToIndex >= _messages.Count Then Return

            Dim fromRect As SKRect
            Dim toRect As SKRect
            Dim hasFrom = TryResolveFormValidationSummaryMessageRect(messagesRect, dpi, _selectionMotionFromIndex, visibleCapacity, fromRect)
            Dim hasTo = TryResolveFormValidationSummaryMessageRect(messagesRect, dpi, _selectionMotionToIndex, visibleCapacity, toRect)
            ' If only one endpoint is inside the visible window, both ends use that row, so the
            ' highlight sits still there. If neither is visible, nothing is drawn.
            If Not hasFrom AndAlso Not hasTo Then Return
            If Not hasFrom Then fromRect = toRect
            If Not hasTo Then toRect = fromRect

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
            Dim rect = PixelSnap.SnapRect(LerpRect(fromRect, toRect, progress), dpi)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim item = _messages(_selectionMotionToIndex)
            Dim stateColor = DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, item.State)

            ' The fill and border use the target message's state colour. The border alpha of 150
            ' matches the static selected border that takes over when the move completes.
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(28)}
                canvas.DrawRoundRect(rect, 10.0F * dpi, 10.0F * dpi, fill)
            End Using

            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.5F * dpi), .Color = stateColor.WithAlpha(150)}
                canvas.DrawRoundRect(rect, 10.0F * dpi, 10.0F * dpi, border)
            End Using
        End Sub

        ''' <summary>
        ''' Repeats the row geometry of DrawMessages (28 dip rows, 5 dip gaps, counted from
        ''' _topMessageIndex). Both must change together. Example at dpi 1: index 5 with top 3 gives
        ''' row 2, at messagesRect.Top + 66.
        ''' </summary>
        Private Function TryResolveFormValidationSummaryMessageRect(
            messagesRect As SKRect,
            dpi As Single,
            messageIndex As Integer,
            visibleCapacity As Integer,
            ByRef rect As SKRect) As Boolean

            rect = SKRect.Empty
            ' An index above the window, or at or beyond the visible capacity, returns False with
            ' an empty rect.
            If messageIndex < _topMessageIndex Then Return False

            Dim row = messageIndex - _topMessageIndex
            If row < 0 OrElse row >= visibleCapacity Then Return False

            Dim rowHeight = 28.0F * dpi
            Dim gap = 5.0F * dpi
            Dim top = messagesRect.Top + row * (rowHeight + gap)
            rect = PixelSnap.SnapRect(New SKRect(messagesRect.Left, top, messagesRect.Right, top + rowHeight), dpi)
            Return rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            ' Progress is clamped so the result never leaves the span between the two rectangles.
            Dim t = Math.Max(0.0F, Math.Min(1.0F, progress))
            Return New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * t,
                fromRect.Top + (toRect.Top - fromRect.Top) * t,
                fromRect.Right + (toRect.Right - fromRect.Right) * t,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A second Dispose call returns at once, so runners and the painter are released only
            ' once.
            If _disposedLocal Then Return
            _disposedLocal = True

            If disposing Then
                ' Cleanup exceptions are swallowed so that MyBase.Dispose still runs.
                Try
                    StopFormValidationSummarySelectionMotion(True)
                    StopFormValidationSummaryMutationMotion(True)
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
