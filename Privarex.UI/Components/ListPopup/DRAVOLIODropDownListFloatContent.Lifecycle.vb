' Tears the content down and raises its one-shot notifications. Dispose runs once: it clears the
' same interaction state as DetachSession, disposes the scroll adapter and the three painters
' inside separate guards so one failure does not skip the rest, and then raises closed. Flags keep
' the opened and closed callbacks to at most one call each per instance, and their exceptions are
' swallowed.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ' --- Dispose ---
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set first, so a re-entrant Dispose returns at once and every other entry
            ' point sees the disposed state.
            _disposed = True

            StopDropDownListContentMotion(True)
            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            Try
                If _scroll IsNot Nothing Then _scroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            Finally
                ' Cleared in Finally so no later code reaches a half-disposed adapter.
                _scroll = Nothing
            End Try

            Try
                _rowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            Try
                _shadowPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            RaiseClosedOnce()
        End Sub

        Private Sub RaiseOpenedOnce()
            ' The flag is set before the callback runs, so a callback that re-enters attach or
            ' detach cannot raise the notification twice.
            If _openedRaised Then Return
            _openedRaised = True
            Dim cb = _onOpened
            If cb Is Nothing Then Return
            Try
                cb()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Private Sub RaiseClosedOnce()
            If _closedRaised Then Return
            _closedRaised = True
            Dim cb = _onClosed
            If cb Is Nothing Then Return
            Try
                cb()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Private Sub RequestCloseAfterChoose()
            Dim session = _session
            ' Without a session (detached or disposed), choosing an item closes nothing.
            If session Is Nothing Then Return
            Try
                session.Close(DRAVOLIOFloatCloseReason.Accepted)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

    End Class
End Namespace
