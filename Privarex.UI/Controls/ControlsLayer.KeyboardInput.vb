' Routes keyboard, text, IME and pointer input to the layer's controls and keeps the three
' transient references (hot, captured and focused) consistent. Each entry point first prunes any
' reference whose control is no longer owned, visible, enabled or routable, then dispatches.
' Keyboard-family input goes to the focused control's routing chain. Pointer input is hit-tested
' against the items unless a control holds capture. Client-pixel entry points convert to surface
' pixels and delegate to the Surface variants. Move, leave, down and up report whether the
' visual-invalidation version changed during the call, meaning a redraw was requested.
Imports Privarex.UI.Controls.Internals
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
Partial Friend NotInheritable Class ControlsLayer

#Region "Keyboard input"

    ' Validation is executed per-input routing call.
    ' It prunes invalid hot / captured / focused routing references based on the current host-relative state.

    Friend Function KeyDown(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        ' Validation runs first so that a focused control that became hidden, disabled or detached
        ' is dropped before the key is routed.
        ValidateTransientState(ctx)
        Return DRAVOLIOControlsKeyboardRoutingService.RouteKeyDownChain(ctx, _focusedControl, keyCode)
    End Function

    Friend Function KeyUp(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        ValidateTransientState(ctx)
        Return DRAVOLIOControlsKeyboardRoutingService.RouteKeyUpChain(ctx, _focusedControl, keyCode)
    End Function

    Friend Function TextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        ' Null or empty text is rejected before validation, so it changes no transient state.
        If String.IsNullOrEmpty(text) Then Return False
        ValidateTransientState(ctx)
        Return DRAVOLIOControlsKeyboardRoutingService.RouteTextInputChain(ctx, _focusedControl, text)
    End Function

    Friend Function Win32ImeMessage(ctx As DRAVOLIOThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        ValidateTransientState(ctx)
        Return DRAVOLIOControlsKeyboardRoutingService.RouteWin32ImeMessageChain(ctx, _focusedControl, hwnd, message, wParam, lParam)
    End Function

    Friend Sub HostLostFocus(ctx As DRAVOLIOThemeContext)
        If _disposed OrElse ctx Is Nothing Then Return

        ValidateTransientState(ctx)

        ' Capture is cancelled and hot is cleared without a redraw of its own; the single
        ' RequestInvalidate at the end covers every change in this method.
        CancelPointerCapture(ctx)
        If _hot IsNot Nothing Then SetHotControl(ctx, Nothing, invalidate:=False)

        If _focusedControl IsNot Nothing Then
            Try
                ' The control is notified while it is still the focused reference. An exception
                ' from it is swallowed so that the focus reset below still happens.
                _focusedControl.HostLostFocusInternal(ctx)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing)
            End Try
        End If

        SetFocusedControl(Nothing)

        RequestInvalidate()
    End Sub

    Friend Sub FocusControl(ctrl As DRAVOLIOControlBase)
        If _disposed Then Return
        ' Nothing clears focus. A control whose owning root is not among this layer's items is
        ' ignored and triggers no redraw.
        If ctrl Is Nothing OrElse IsOwnedByThisLayer(ctrl) Then
            SetFocusedControl(ctrl)
            RequestInvalidate()
        End If
    End Sub

#End Region

#Region "Mouse input"

#Region "Focus / hot / capture helpers"

    ''' <summary>
    ''' Walks from the control itself up through each parent; any hidden node makes the whole chain
    ''' count as invisible.
    ''' </summary>
    Private Shared Function HasVisibleAncestorChain(c As DRAVOLIOControlBase) As Boolean
        Dim node = c
        While node IsNot Nothing
            If Not node.Visible Then Return False
            node = node.ParentControlInternal
        End While
        Return True
    End Function

    Private Shared Function HasEnabledAncestorChain(c As DRAVOLIOControlBase) As Boolean
        Dim node = c
        While node IsNot Nothing
            If Not node.Enabled Then Return False
            node = node.ParentControlInternal
        End While
        Return True
    End Function

    ''' <summary>
    ''' A control is interactive only when every node from it up its parent chain is both Visible
    ''' and Enabled.
    ''' </summary>
    Private Shared Function IsInteractive(c As DRAVOLIOControlBase) As Boolean
        If c Is Nothing Then Return False
        If Not HasVisibleAncestorChain(c) Then Return False
        If Not HasEnabledAncestorChain(c) Then Return False
        Return True
    End Function

    Private Shared Function IsRenderable(c As DRAVOLIOControlBase) As Boolean
        If c Is Nothing Then Return False
        ' Enabled does not gate rendering; disabled controls still render here.
        If Not HasVisibleAncestorChain(c) Then Return False
        Return True
    End Function

    Private Shared Function AcceptsPointerRouting(c As DRAVOLIOControlBase) As Boolean
        If c Is Nothing Then Return False
        ' Controls flagged as excluded are refused pointer routing, and therefore hit testing, hot
        ' and capture, even when they are interactive.
        Return Not c.ExcludeFromPointerRoutingInternal
    End Function

    Private Function IsOwnedByThisLayer(c As DRAVOLIOControlBase) As Boolean
        If c Is Nothing Then Return False
        Return GetOwningRoot(c) IsNot Nothing
    End Function

    ''' <summary>
    ''' Finds the direct item that contains c. It climbs parents until there are none or the next
    ''' parent is this layer's owner control, then accepts the result only if it is in _items.
    ''' Example: in a child layer owned by O that holds item A with child B, the climb goes B→A,
    ''' stops because A's parent is O, and returns A.
    ''' </summary>
    Private Function GetOwningRoot(c As DRAVOLIOControlBase) As DRAVOLIOControlBase
        If c Is Nothing Then Return Nothing

        Dim owningRoot = c
        While owningRoot.ParentControlInternal IsNot Nothing AndAlso
              (_ownerControl Is Nothing OrElse
               Not ReferenceEquals(owningRoot.ParentControlInternal, _ownerControl))
            owningRoot = owningRoot.ParentControlInternal
        End While

        ' A control from another layer or from an unattached tree yields Nothing, which
        ' IsOwnedByThisLayer treats as not owned.
        If _items.Contains(owningRoot) Then Return owningRoot
        Return Nothing
    End Function

    Private Function CanStayFocused(c As DRAVOLIOControlBase) As Boolean
        ' Disabled controls participate in rendering,
        ' but they must not retain interactive states such as hot, captured, or focused.
        ' All interactive state transitions are validated through this visibility/enabled-ancestor chain before enter/keep.
        If c Is Nothing Then Return False
        If Not IsOwnedByThisLayer(c) Then Return False
        If Not IsInteractive(c) Then Return False
        ' Besides being owned and interactive, a control must opt in to keyboard focus before it
        ' can hold or keep focus.
        If Not c.WantsKeyboardFocusInternal Then Return False
        Return True
    End Function

    Private Function CanRoutePointerTo(c As DRAVOLIOControlBase) As Boolean
        If c Is Nothing Then Return False
        If Not IsOwnedByThisLayer(c) Then Return False
        If Not IsInteractive(c) Then Return False
        If Not AcceptsPointerRouting(c) Then Return False
        Return True
    End Function

    Private Function HitTestTopPointerEnabled(ctx As DRAVOLIOThemeContext, ptSurfacePx As SKPoint) As DRAVOLIOControlBase
        ' CanRoutePointerTo is handed to the hit-test service as the candidate filter, together
        ' with the items in list order.
        Return DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(_items,
                                                                  ctx,
                                                                  ptSurfacePx,
                                                                  AddressOf CanRoutePointerTo)
    End Function

    Friend Function HitTestTopPointerEnabledForService(ctx As DRAVOLIOThemeContext, ptSurfacePx As SKPoint) As DRAVOLIOControlBase
        Return HitTestTopPointerEnabled(ctx, ptSurfacePx)
    End Function

    Private Sub SetHotControl(ctx As DRAVOLIOThemeContext, ctrl As DRAVOLIOControlBase, invalidate As Boolean)
        DRAVOLIOControlsHotTrackingService.SetHotControl(_hot, ctx, ctrl, invalidate, AddressOf RequestInvalidate)
    End Sub

    Private Sub SetCapturedControl(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsCaptureService.SetCapturedControl(_captured, ctrl, AddressOf CanRoutePointerTo)
    End Sub

    Friend Function CancelPointerCapture(ctx As DRAVOLIOThemeContext) As Boolean
        ' Returns False and requests no redraw when nothing is captured. Otherwise the cancel is
        ' followed by a redraw request, which advances the version.
        If _captured Is Nothing Then Return False
        DRAVOLIOControlsCaptureService.CancelPointerCapture(_captured, ctx)
        RequestInvalidate()
        Return True
    End Function

    Private Sub SetFocusedControlFromPointer(ctrl As DRAVOLIOControlBase)
        If ctrl Is Nothing Then
            SetFocusedControl(Nothing)
            Return
        End If
        ' Pointer focus needs both the keyboard-focus rules and WantsPointerFocusInternal.
        ' Clicking a control that fails either check clears the current focus rather than leaving
        ' it on another control.
        If Not CanStayFocused(ctrl) Then
            SetFocusedControl(Nothing)
            Return
        End If
        If Not ctrl.WantsPointerFocusInternal Then
            SetFocusedControl(Nothing)
            Return
        End If
        SetFocusedControl(ctrl)
    End Sub

    Private Sub SetFocusedControl(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsFocusService.SetFocusedControl(_focusedControl, ctrl, AddressOf CanStayFocused)
    End Sub

    Private Sub ClearTransientState(ctx As DRAVOLIOThemeContext)
        ' This helper is owner-oriented:
        ' capture is canceled through the active theme context when available,
        ' while hot / focus do not require a context because they do not own native capture handles.
        CancelPointerCapture(ctx)
        SetHotControl(ctx, Nothing, invalidate:=False)
        SetFocusedControl(Nothing)
    End Sub

    ' Clears hot / capture / focus references that can no longer route pointer input or stay focused.
    Private Sub ValidateTransientState(ctx As DRAVOLIOThemeContext)
        ' Hot and captured controls must still pass the pointer-routing checks, and the focused
        ' control must pass the stay-focused checks. Each failing reference is cleared
        ' independently, and hot is cleared without a redraw request.
        If _hot IsNot Nothing AndAlso Not CanRoutePointerTo(_hot) Then
            SetHotControl(ctx, Nothing, invalidate:=False)
        End If
        If _captured IsNot Nothing AndAlso Not CanRoutePointerTo(_captured) Then
            CancelPointerCapture(ctx)
        End If
        If _focusedControl IsNot Nothing AndAlso Not CanStayFocused(_focusedControl) Then
            SetFocusedControl(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Also true when candidate is possibleAncestor itself. Remove uses this to clear transient
    ''' references that point into a subtree being removed.
    ''' </summary>
    Private Shared Function IsSelfOrDescendantOf(candidate As DRAVOLIOControlBase, possibleAncestor As DRAVOLIOControlBase) As Boolean
        If candidate Is Nothing OrElse possibleAncestor Is Nothing Then Return False
        Dim node = candidate
        While node IsNot Nothing
            If ReferenceEquals(node, possibleAncestor) Then Return True
            node = node.ParentControlInternal
        End While
        Return False
    End Function

#End Region

#Region "Mouse move / leave"

    Friend Function MouseMove(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
        Return MouseMoveSurface(ctx, ptSurface)
    End Function

    Friend Function MouseMoveSurface(ctx As DRAVOLIOThemeContext, ptSurface As SKPoint) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        ' The version is recorded first; the return value compares against it to report whether
        ' anything during this move requested a redraw.
        Dim beforeVersion = _visualInvalidationVersion

        ValidateTransientState(ctx)

        ' While a control holds capture, moves go to it regardless of pointer position, and hot
        ' tracking is left untouched.
        If _captured IsNot Nothing Then
            If CanRoutePointerTo(_captured) Then
                _captured.MouseMoveInternal(ctx, ptSurface)
            Else
                CancelPointerCapture(ctx)
            End If
            Return _visualInvalidationVersion <> beforeVersion
        End If

        Dim target = HitTestTopPointerEnabled(ctx, ptSurface)

        ' Hot changes only when the top hit target differs. The new hot control then also receives
        ' this move, so a control gets its first move on the same call that made it hot.
        If Not ReferenceEquals(_hot, target) Then
            SetHotControl(ctx, target, invalidate:=True)
        End If

        If _hot IsNot Nothing Then
            _hot.MouseMoveInternal(ctx, ptSurface)
        End If

        Return _visualInvalidationVersion <> beforeVersion
    End Function

    Friend Function MouseLeave(ctx As DRAVOLIOThemeContext) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim beforeVersion = _visualInvalidationVersion

        ValidateTransientState(ctx)
        If _hot IsNot Nothing Then
            ' Leaving the host clears hot with a redraw, while capture and focus are kept.
            SetHotControl(ctx, Nothing, invalidate:=True)
        End If
        Return _visualInvalidationVersion <> beforeVersion
    End Function

#End Region

#Region "Mouse down"

    Friend Function MouseDown(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint, button As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
        Return MouseDownSurface(ctx, ptSurface, button)
    End Function

    Friend Function MouseDownSurface(ctx As DRAVOLIOThemeContext, ptSurface As SKPoint, button As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False

        ' Mouse-down consumes the active capture rather than reclaiming it.
        ' Capture is granted here so subsequent move/up events may bypass hit testing until mouse-up releases it.
        Dim beforeVersion = _visualInvalidationVersion

        ValidateTransientState(ctx)
        ' Any leftover capture is cancelled before hit testing, so every press starts with no
        ' capture.
        CancelPointerCapture(ctx)

        Dim target = HitTestTopPointerEnabled(ctx, ptSurface)

        ' Clicking empty space clears focus and hot. RequestInvalidate always advances the version
        ' on a live layer, so this branch reports True.
        If target Is Nothing Then
            SetFocusedControl(Nothing)
            SetHotControl(ctx, Nothing, invalidate:=False)
            RequestInvalidate()
            Return _visualInvalidationVersion <> beforeVersion
        End If

        ' Focus and hot are updated before the control receives the press, so MouseDownInternal
        ' runs with the new state already in place.
        SetFocusedControlFromPointer(target)

        If Not ReferenceEquals(_hot, target) Then
            SetHotControl(ctx, target, invalidate:=False)
        End If

        Dim performed As Boolean = False
        Try
            performed = target.MouseDownInternal(ctx, ptSurface, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                           "ControlsLayer.MouseDownInternal",
                                           DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            ' A throwing handler is treated as not performed, so it gets no capture.
            performed = False
        End Try

        ' Capture is granted only when the control reports that it handled the press. After that,
        ' moves and the matching up bypass hit testing and go straight to it.
        If performed Then
            SetCapturedControl(target)
            RequestInvalidate()
        Else
            SetCapturedControl(Nothing)
        End If

        Return _visualInvalidationVersion <> beforeVersion
    End Function

#End Region

#Region "Mouse up"

    Friend Function MouseUp(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint, button As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
        Return MouseUpSurface(ctx, ptSurface, button)
    End Function

    Friend Function MouseUpSurface(ctx As DRAVOLIOThemeContext, ptSurface As SKPoint, button As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim beforeVersion = _visualInvalidationVersion

        ValidateTransientState(ctx)

        ' Capture is read into a local and then released before dispatch, so the up event and any
        ' input re-entering during it see no capture.
        Dim capturedControl As DRAVOLIOControlBase = _captured

        SetCapturedControl(Nothing)

        If capturedControl IsNot Nothing Then

            If CanRoutePointerTo(capturedControl) Then
                ' The captured control gets the up even if the pointer is now over another
                ' control. If it stopped being routable it gets nothing, but capture is still
                ' released.
                capturedControl.MouseUpInternal(ctx, ptSurface, button)
            End If

            ' Hot is recomputed from the release point because moves were not hit-tested while
            ' capture was held.
            Dim currentTarget = HitTestTopPointerEnabled(ctx, ptSurface)

            If Not ReferenceEquals(_hot, currentTarget) Then
                SetHotControl(ctx, currentTarget, invalidate:=False)
            End If

            RequestInvalidate()

            Return _visualInvalidationVersion <> beforeVersion
        End If

        ' Without capture (the press was not handled, or there was no press), the up goes to
        ' whatever is under the pointer.
        Dim hotTarget = HitTestTopPointerEnabled(ctx, ptSurface)

        If Not ReferenceEquals(_hot, hotTarget) Then
            SetHotControl(ctx, hotTarget, invalidate:=False)
        End If

        If _hot IsNot Nothing Then
            _hot.MouseUpInternal(ctx, ptSurface, button)

            ' Mouse-up / post-commit state changes may need redraw.
            RequestInvalidate()
        End If

        Return _visualInvalidationVersion <> beforeVersion
    End Function

#End Region

#Region "Mouse wheel"

    Friend Function MouseWheel(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint, delta As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False
        Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
        Return MouseWheelSurface(ctx, ptSurface, delta)
    End Function

    Friend Function MouseWheelSurface(ctx As DRAVOLIOThemeContext, ptSurface As SKPoint, delta As Integer) As Boolean
        If _disposed Then Return False
        If ctx Is Nothing Then Return False

        ValidateTransientState(ctx)

        ' Targets are tried in a fallback order: the captured control, then the top hit under the
        ' pointer, then the current hot control, and each must still pass CanRoutePointerTo.
        ' Example: with no capture and nothing routable under the pointer, a still-valid hot
        ' control receives the wheel.
        Dim target = _captured

        If target Is Nothing OrElse Not CanRoutePointerTo(target) Then
            target = HitTestTopPointerEnabled(ctx, ptSurface)
        End If

        If target Is Nothing OrElse Not CanRoutePointerTo(target) Then
            target = _hot
        End If

        If target Is Nothing OrElse Not CanRoutePointerTo(target) Then
            Return False
        End If

        ' Unlike the other pointer handlers, the result here is the control's own handled flag,
        ' not the version comparison. A redraw is requested only when the control handled the
        ' wheel.
        If Not target.MouseWheelInternal(ctx, delta, ptSurface) Then
            Return False
        End If

        RequestInvalidate()

        Return True
    End Function

#End Region

#End Region

End Class
End Namespace
