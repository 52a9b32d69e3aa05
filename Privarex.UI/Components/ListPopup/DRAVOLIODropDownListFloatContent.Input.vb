' Handles pointer input as routed by the float host. Moves and presses are converted to
' popup-local coordinates using the bounds stored by the last render. They go first to the
' scrollbar, including an active drag, and only then to the item rows. A change of hovered row
' starts the highlight motion, and a left press on a row records the selection, calls the choose
' callback and closes the session as Accepted. Keyboard, text and IME entry points all decline.
' Input before the first render (bounds of 1 px or less) is ignored, and exceptions from the
' scroll adapter and the choose callback are swallowed.
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ' --- Routed host hit-test + pointer input ---
        Friend Function HitTestFloat(ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect, ByVal ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            ' Uses the host-supplied bounds rather than _lastBounds, so hit testing works before
            ' the first render.
            If _disposed Then Return False
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Sub PointerMoveFloat(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            ' Does the same work as the change-aware variant and discards its result.
            PointerMoveFloatVisualChanged(ctx, ptPx)
        End Sub

        ''' <summary>
        ''' Returns True when a repaint is needed: the scroll adapter reported a visual change, the
        ''' hovered row changed, or the scrollbar hover state flipped.
        ''' </summary>
        Friend Function PointerMoveFloatVisualChanged(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean _
            Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed Then Return False
            ' _lastBounds is set by RenderFloat, so nothing is laid out before the first render.
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DropDownList, "DRAVOLIODropDownListFloatContent.PointerMove")

            Dim prevHover = _hoverIndex
            Dim prevOverScrollbar = _isOverScrollbar
            Dim pt = ToLocalPoint(ptPx)
            Dim consumed As Boolean = False
            Dim scrollVisualChanged As Boolean = False

            ' The scrollbar owns the move during a drag or inside the widened hit rect. There the
            ' hover index is forced to -1, which makes the motion start call stop and reset any
            ' highlight.
            If HandleScrollbarMove(pt, consumed) Then
                If prevHover <> _hoverIndex Then StartDropDownListContentMotion(_hoverIndex)
                Return consumed OrElse prevHover <> _hoverIndex OrElse prevOverScrollbar <> _isOverScrollbar
            End If

            If _isOverScrollbar Then _isOverScrollbar = False
            Try
                ' Moves over the rows are still forwarded to the adapter, and its result counts
                ' toward the repaint decision.
                If _scroll IsNot Nothing Then scrollVisualChanged = _scroll.MouseMove(pt)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
            UpdateHoverIndex(pt)
            If prevHover <> _hoverIndex Then StartDropDownListContentMotion(_hoverIndex)
            Return scrollVisualChanged OrElse prevHover <> _hoverIndex OrElse prevOverScrollbar <> _isOverScrollbar
        End Function

        ''' <summary>
        ''' Returns False for an empty list, an unrendered popup or a non-left button. Any other
        ''' left press inside the last bounds counts as consumed, including presses on padding that
        ''' hit neither the scrollbar nor a row.
        ''' </summary>
        Friend Function PointerDownFloat(ByVal ctx As DRAVOLIOThemeContext,
                                         ByVal ptPx As SKPoint,
                                         ByVal button As Windows.Forms.MouseButtons) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed Then Return False
            If ItemCount() <= 0 Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DropDownList, "DRAVOLIODropDownListFloatContent.PointerDown")
            ' The performance record comes before the button filter, so right and middle presses
            ' are recorded too.
            If button <> MouseButtons.Left Then Return False

            Dim pt = ToLocalPoint(ptPx)
            ' The scrollbar is tested first, so a press in the widened band next to the track goes
            ' to the scrollbar and not to a row.
            If HandleScrollbarMouseDown(pt) Then Return True
            If HandleItemMouseDown(pt) Then
                ' The selection and callback have already run at this point, and the session
                ' closes with the Accepted reason.
                RequestCloseAfterChoose()
                Return True
            End If

            Return _lastBounds.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function PointerUpFloat(ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal ptPx As SKPoint,
                                       ByVal button As Windows.Forms.MouseButtons) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False

            ' A release ends a drag wherever it happens and reports the event as consumed even
            ' when no drag was active.
            _scrollDragging = False
            Try
                If _scroll IsNot Nothing Then _scroll.MouseUp()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try

            Return True
        End Function

        Friend Function PointerWheelFloat(ByVal ctx As DRAVOLIOThemeContext,
                                          ByVal ptPx As SKPoint,
                                          ByVal delta As Integer) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed Then Return False
            If ItemCount() <= 0 Then Return False
            If _scroll Is Nothing Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.DropDownList, "DRAVOLIODropDownListFloatContent.PointerWheel")

            ' A wheel event outside the last bounds is reported as handled without scrolling.
            If Not _lastBounds.Contains(ptPx.X, ptPx.Y) Then Return True

            ' Passes the row height so the adapter can scale the wheel step; an adapter exception
            ' still reports the event as consumed.
            Dim rowH = Math.Max(1.0F, _metrics.RowH)
            Try
                _scroll.MouseWheel(delta, rowH)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                Return True
            End Try
            Return True
        End Function

        Friend Function KeyDownFloat(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean _
            Implements IMASFloatRoutedInputContent.KeyDownFloat
            ' These entry points match the input policy, which declines keyboard and text input.
            Return False
        End Function

        Friend Function KeyUpFloat(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean _
            Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String) As Boolean _
            Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ByVal ctx As DRAVOLIOThemeContext,
                                             ByVal hwnd As IntPtr,
                                             ByVal message As Integer,
                                             ByVal wParam As IntPtr,
                                             ByVal lParam As IntPtr) As Boolean _
            Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ' --- Pointer routing helpers ---
        Private Function HandleScrollbarMove(ByVal localPt As SKPoint, ByRef visualChanged As Boolean) As Boolean
            ' Returns True when the move belongs to the scrollbar (an active drag, or a point
            ' inside the hit rect) and sets visualChanged. Otherwise it returns False and sets
            ' visualChanged only when leaving scrollbar hover, so the caller's initial value
            ' stands in the other cases.
            Dim prevHover = _hoverIndex
            Dim prevOverScrollbar = _isOverScrollbar
            Dim scrollVisualChanged As Boolean = False
            Dim hitRect = GetScrollbarHitRect()
            ' An active drag keeps the move even after the pointer leaves the track; X is
            ' projected back into the track before being passed on.
            If _scrollDragging Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then scrollVisualChanged = _scroll.MouseMove(ProjectScrollbarInputPoint(localPt))
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                End Try

                visualChanged = scrollVisualChanged OrElse prevHover <> _hoverIndex OrElse prevOverScrollbar <> _isOverScrollbar
                Return True
            End If

            If Not hitRect.IsEmpty AndAlso hitRect.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then scrollVisualChanged = _scroll.MouseMove(ProjectScrollbarInputPoint(localPt))
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                End Try

                visualChanged = scrollVisualChanged OrElse prevHover <> _hoverIndex OrElse prevOverScrollbar <> _isOverScrollbar
                Return True
            End If

            If _isOverScrollbar Then
                _isOverScrollbar = False
                visualChanged = True
            End If

            Return False
        End Function

        ''' <summary>
        ''' A drag starts only when the adapter's MouseDown reports one; an adapter failure or a
        ''' missing adapter leaves no drag. A press outside the hit rect clears both the drag and
        ''' the scrollbar hover state.
        ''' </summary>
        Private Function HandleScrollbarMouseDown(ByVal localPt As SKPoint) As Boolean
            Dim rowH = Math.Max(1.0F, _metrics.RowH)
            Dim thumb As Single = 0.9F

            Dim hitRect = GetScrollbarHitRect()
            If Not hitRect.IsEmpty AndAlso hitRect.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        _scrollDragging = _scroll.MouseDown(ProjectScrollbarInputPoint(localPt), rowH, thumb)
                    Else
                        _scrollDragging = False
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                    _scrollDragging = False
                End Try

                Return True
            End If

            _scrollDragging = False
            _isOverScrollbar = False
            Return False
        End Function

        ''' <summary>
        ''' The hit must lie inside the items area and resolve to a valid index. The selection is
        ''' stored before the callback runs, and callback exceptions are swallowed, so the caller
        ''' still closes the popup.
        ''' </summary>
        Private Function HandleItemMouseDown(ByVal localPt As SKPoint) As Boolean
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then Return False
            If _scroll Is Nothing Then Return False
            Dim hit = ResolveVirtualizedHitIndex(localPt)
            If hit >= 0 AndAlso hit < ItemCount() Then
                _selectedIndex = hit
                ' Hover is cleared because the caller closes the popup right after a choice.
                _hoverIndex = -1
                Dim cb = _onChoose
                Dim txt = GetItemTextSafe(_selectedIndex)
                If cb IsNot Nothing Then
                    Try
                        cb(_selectedIndex, txt)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                    End Try
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Sets hover to -1 outside the items area or without an adapter; otherwise it takes the
        ''' virtualized index, which the motion start call range-checks.
        ''' </summary>
        Private Sub UpdateHoverIndex(ByVal localPt As SKPoint)
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then
                _hoverIndex = -1
                Return
            End If

            If _scroll Is Nothing Then
                _hoverIndex = -1
                Return
            End If

            _hoverIndex = ResolveVirtualizedHitIndex(localPt)
        End Sub

    End Class
End Namespace
