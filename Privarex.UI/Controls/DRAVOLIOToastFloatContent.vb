' Floating content that shows a stack of toasts: show, dismiss and clear requests go to a state
' controller, a renderer lays out and draws the toasts, and an interaction tracker follows hover
' and presses. Each render computes layouts and passes them to the tracker, so hit testing uses
' the positions from the last render. While the state has active motion, the content registers
' with the motion system as a frame consumer; each frame ticks the state, purges closed toasts and
' ends the pump once motion stops. Only left-button pointer input is handled, and keyboard, text,
' wheel and IME input are declined.
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Controls
Friend NotInheritable Class DRAVOLIOToastFloatContent

    Implements IMASFloatContent
    Implements IMASFloatRenderableContent
    Implements IMASFloatRoutedInputContent
    Implements IMASFloatPointerMoveChangeAwareContent
    Implements IMASFloatInputPolicy
    Implements IMASFloatSurfaceSizeContract
    Implements IDisposable

    Private ReadOnly _state As DRAVOLIOToastStateController
    Private ReadOnly _tracker As DRAVOLIOToastInteractionTracker
    Private ReadOnly _renderer As DRAVOLIOToastRenderer
    ''' <summary>
    ''' Never null: a null callback passed to the constructor is replaced with an empty action, so
    ''' it is called without checks.
    ''' </summary>
    Private ReadOnly _invalidate As Action
    Private ReadOnly _motionFrameClock As DRAVOLIOMotionFrameClock

    Private _session As IMASFloatSession
    ''' <summary>
    ''' True while registered as a frame consumer. It prevents double registration and is cleared by
    ''' StopMotionPump or when a frame reports no further motion.
    ''' </summary>
    Private _motionRegistered As Boolean
    Private _disposed As Boolean

    ' Config
    Private _placement As DRAVOLIOToastPlacement = DRAVOLIOToastPlacement.BottomRight
    ''' <summary>
    ''' These limits go to the state controller on each show, dismiss, tick and purge; no member of
    ''' this class changes them.
    ''' </summary>
    Private _maxVisible As Integer = 4
    Private _maxQueue As Integer = 16
    Private _queueWhenFull As Boolean = True

    Friend Sub New(invalidate As Action,
                   Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing)
        _state = New DRAVOLIOToastStateController()
        _tracker = New DRAVOLIOToastInteractionTracker()
        _renderer = New DRAVOLIOToastRenderer()
        _invalidate = If(invalidate, Sub()
                                     End Sub)
        _motionFrameClock = motionFrameClock
    End Sub

    Public ReadOnly Property Name As String Implements IMASFloatContent.Name
        Get
            Return "DRAVOLIO.Toast.FloatContent"
        End Get
    End Property

    Friend ReadOnly Property HasAnyToast As Boolean
        Get
            Return _state.HasAnyToast
        End Get
    End Property

    ''' <summary>
    ''' Returns the id from the state controller, or 0 once disposed, in which case even null
    ''' options do not throw. The pump starts only if the state now has active motion, but a repaint
    ''' is always requested.
    ''' </summary>
    Friend Function ShowToast(options As DRAVOLIOToastOptions) As Integer
        If _disposed Then Return 0

        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

        Dim newId = _state.ShowToast(options, _maxVisible, _maxQueue, _queueWhenFull)
        StartMotionPump()
        _invalidate()
        Return newId
    End Function

    Friend Function Dismiss(toastId As Integer) As Boolean
        If _disposed Then Return False

        ' When the state controller reports no dismissal, the pump is left alone and no repaint is
        ' requested.
        Dim dismissed = _state.Dismiss(toastId, _maxVisible)
        If dismissed Then
            StartMotionPump()
            _invalidate()
        End If
        Return dismissed
    End Function

    Friend Sub ClearAll()
        If _disposed Then Return

        ' The tracker is reset against the items left after the immediate clear, and the pump is
        ' stopped directly rather than waiting for a frame to report no motion.
        _state.ClearAllImmediate()
        _tracker.Reset(_state.Items)
        StopMotionPump()
        _invalidate()
    End Sub

    ''' <summary>
    ''' Attaching starts the pump if toasts shown while detached still have active motion.
    ''' </summary>
    Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
        _session = session
        StartMotionPump()
    End Sub

    ''' <summary>
    ''' Detaching resets hover and press tracking and stops frame callbacks, but keeps the toast
    ''' state, so a later AttachSession can resume motion.
    ''' </summary>
    Public Sub DetachSession() Implements IMASFloatContent.DetachSession
        _session = Nothing
        _tracker.Reset(_state.Items)
        StopMotionPump()
    End Sub

    Friend Sub RenderFloat(canvas As SkiaSharp.SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SkiaSharp.SKRect) _
        Implements IMASFloatRenderableContent.RenderFloat
        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return

        ' Layouts go to the tracker before drawing, so HitTestFloat and the pointer methods work
        ' against the positions rendered here.
        Dim layouts = _renderer.Arrange(ctx, boundsPx, _state.Items, _placement)
        _tracker.UpdateLayouts(_state.Items, layouts)
        _renderer.Render(canvas, ctx, _state.Items, layouts)
    End Sub

    ''' <summary>
    ''' Frame callback for the motion system; the Boolean result tells it whether to keep calling. A
    ''' False result also clears _motionRegistered, so the next StartMotionPump registers again.
    ''' </summary>
    Private Function AdvanceToastMotionFrame(deltaMs As Integer) As Boolean
        If _disposed Then Return False

        Dim visualChanged = TickCore(deltaMs)
        Dim hasMotion = _state.HasActiveMotion(_maxVisible)
        If visualChanged Then _invalidate()
        If Not hasMotion Then _motionRegistered = False

        Return hasMotion
    End Function

    Private Function TickCore(deltaMs As Integer) As Boolean
        ' The normalized delta drives the step, while the raw delta floored at 1 is passed as the
        ' previous frame length; e.g. a raw delta of 0 gives previousFrameMs 1.
        Dim actualDeltaMs = DRAVOLIOMotionSystem.NormalizeFrameDeltaMs(deltaMs)
        Dim previousFrameMs = Math.Max(1R, CDbl(deltaMs))
        Dim moved = _state.Tick(actualDeltaMs, previousFrameMs, _maxVisible)
        Dim purgedIds = _state.PurgeClosed(_maxVisible)
        ' The tracker is resynced against the current items only when toasts moved or were purged.
        If moved OrElse purgedIds.Count > 0 Then
            _tracker.SyncAgainstItems(_state.Items)
        End If
        Return moved OrElse purgedIds.Count > 0
    End Function

    Private Sub StartMotionPump()
        ' No registration when disposed, already registered or with nothing in motion; later
        ' shows, dismisses, clicks and attaches call this again.
        If _disposed OrElse _motionRegistered OrElse Not _state.HasActiveMotion(_maxVisible) Then Return

        _motionRegistered = True
        ' Registers with this instance as the key, which UnregisterFrameConsumer uses to remove
        ' it.
        DRAVOLIOMotionSystem.RegisterFrameConsumer(Me,
                                              "DRAVOLIOToast.FloatContent",
                                              _invalidate,
                                              AddressOf AdvanceToastMotionFrame,
                                              _motionFrameClock)
    End Sub

    Private Sub StopMotionPump()
        If Not _motionRegistered Then Return

        _motionRegistered = False
        DRAVOLIOMotionSystem.UnregisterFrameConsumer(Me)
    End Sub

    ' ── IMASFloatSurfaceSizeContract ─────────────────────────────────────────

    Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext,
                                         availableSize As SkiaSharp.SKSize,
                                         intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
        ' The intent is normalized before the standard resolver sizes the toast stack surface.
        Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
            DRAVOLIOFloatSurfaceKind.ToastStack,
            context,
            availableSize,
            DRAVOLIOSize.Normalize(intent))
    End Function

    ' ── IMASFloatInputPolicy ──────────────────────────────────────────────────

    Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
        Get
            ' Only pointer input is accepted; outside pointer events neither close this content
            ' nor are swallowed, and Escape does not close it.
            Return True
        End Get
    End Property

    Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
        Get
            Return False
        End Get
    End Property

    ' ── Input (internal methods used by shell) ────────────────────────────────

    Friend Function HitTestFloat(ctx As DRAVOLIOThemeContext,
                                 boundsPx As SkiaSharp.SKRect,
                                 ptPx As SkiaSharp.SKPoint) As Boolean _
        Implements IMASFloatRoutedInputContent.HitTestFloat
        If _disposed Then Return False
        ' Checks against layouts recorded by the last RenderFloat rather than computing new ones.
        Return _tracker.HitTest(ptPx)
    End Function

    Friend Sub PointerMoveFloat(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) _
        Implements IMASFloatRoutedInputContent.PointerMoveFloat
        ' Repaints only when hover actually changed, not on every pointer move.
        If PointerMoveFloatVisualChanged(ctx, ptPx) Then
            _invalidate()
        End If
    End Sub

    Friend Function PointerMoveFloatVisualChanged(ctx As DRAVOLIOThemeContext,
                                                  ptPx As SkiaSharp.SKPoint) As Boolean _
        Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
        If _disposed Then Return False
        Return _tracker.UpdateHover(_state.Items, ptPx)
    End Function

    Friend Function PointerDownFloat(ctx As DRAVOLIOThemeContext,
                                     ptPx As SkiaSharp.SKPoint,
                                     button As System.Windows.Forms.MouseButtons) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerDownFloat
        If _disposed Then Return False
        ' Any button other than left is reported as not handled.
        If button <> System.Windows.Forms.MouseButtons.Left Then Return False

        ' Repaints and reports handled only when the tracker says a press began at this point.
        Dim pressed = _tracker.BeginPress(_state.Items, ptPx)
        If pressed Then
            _invalidate()
        End If
        Return pressed
    End Function

    Friend Function PointerUpFloat(ctx As DRAVOLIOThemeContext,
                                   ptPx As SkiaSharp.SKPoint,
                                   button As System.Windows.Forms.MouseButtons) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerUpFloat
        If _disposed Then Return False
        If button <> System.Windows.Forms.MouseButtons.Left Then Return False

        Dim pressedHit = DRAVOLIOToastHitInfo.Empty
        Dim releasedHit = DRAVOLIOToastHitInfo.Empty

        ' When EndPress reports no press to finish, a repaint is still requested and the event is
        ' reported as not handled.
        If Not _tracker.EndPress(_state.Items, ptPx, pressedHit, releasedHit) Then
            _invalidate()
            Return False
        End If

        ' A click counts only if press and release hit the same part of the same toast; pressing a
        ' button and releasing elsewhere on that toast does nothing. HandleClick may dismiss a
        ' toast, which can give the state active motion, so the pump is started again.
        If pressedHit.ToastId = releasedHit.ToastId AndAlso pressedHit.Part = releasedHit.Part Then
            HandleClick(releasedHit)
            StartMotionPump()
        End If

        _invalidate()
        Return True
    End Function

    Private Sub HandleClick(hit As DRAVOLIOToastHitInfo)
        If _disposed OrElse hit.IsEmpty Then Return

        ' The toast may have been purged between press and release, so a missing item is ignored.
        Dim item = _state.FindItem(hit.ToastId)
        If item Is Nothing Then Return

        Select Case hit.Part
            ' Close dismisses only toasts marked Dismissible, while Undo and Action always
            ' dismiss, even when the callback is missing or throws, because callback exceptions
            ' are swallowed as diagnostic only.
            Case DRAVOLIOToastHitPart.CloseButton
                If item.Dismissible Then
                    _state.Dismiss(item.Id, _maxVisible)
                End If
            Case DRAVOLIOToastHitPart.UndoButton
                If item.UndoCallback IsNot Nothing Then
                    Try
                        item.UndoCallback.Invoke()
                    Catch ex As Exception
                        Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                    End Try
                End If
                _state.Dismiss(item.Id, _maxVisible)
            Case DRAVOLIOToastHitPart.ActionButton
                If item.ActionCallback IsNot Nothing Then
                    Try
                        item.ActionCallback.Invoke()
                    Catch ex As Exception
                        Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                    End Try
                End If
                _state.Dismiss(item.Id, _maxVisible)
        End Select
    End Sub

    Friend Function PointerWheelFloat(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, delta As Integer) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerWheelFloat
        ' The wheel, key, text and IME routes all return False, so those events are never handled
        ' by the toast stack.
        Return False
    End Function

    Friend Function KeyDownFloat(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean _
        Implements IMASFloatRoutedInputContent.KeyDownFloat
        Return False
    End Function

    Friend Function KeyUpFloat(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean _
        Implements IMASFloatRoutedInputContent.KeyUpFloat
        Return False
    End Function

    Friend Function TextInputFloat(ctx As DRAVOLIOThemeContext, text As String) As Boolean _
        Implements IMASFloatRoutedInputContent.TextInputFloat
        Return False
    End Function

    Friend Function Win32ImeMessageFloat(ctx As DRAVOLIOThemeContext,
                                         hwnd As IntPtr,
                                         message As Integer,
                                         wParam As IntPtr,
                                         lParam As IntPtr) As Boolean _
        Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
        Return False
    End Function

    ' ── IDisposable ──────────────────────────────────────────────────────────

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls return at once. Frame callbacks stop first, then the flag turns every entry
        ' point into a no-op; a renderer failure is swallowed, so the tracker and state are still
        ' cleared.
        If _disposed Then Return
        StopMotionPump()
        _disposed = True
        Try
            _renderer.Dispose()
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
        _tracker.Reset(_state.Items)
        _state.Clear()
        _session = Nothing
    End Sub

End Class
End Namespace
