' Wraps one SegmentedControl: it forwards DPI, host rect, drawing and pointer input to it, and
' drives its selection animation with a motion timeline runner. Selection changes from the
' SelectedIndex setter, from a handled PointerUp or from the inner SelectedChanged event all go
' through StartAnimIfNeeded, which disposes any running runner before it starts a new one. Each
' frame passes its value to SetAnimationProgress, and completion calls CompleteAnimation and
' clears the runner. State changes ask the host to redraw through the optional invalidate
' callback. After Dispose, the members become no-ops or return neutral values, except HostRect,
' which still returns the last rect.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Namespace Components
    ''' <summary>
    ''' Owns the logic layer of a segmented control.
    ''' 
    ''' Keep this wrapper strict and boring:
    ''' 1) hosts one SegmentedControl
    ''' 2) stores int selection and item list
    ''' 3) forwards pointer input
    ''' 4) starts a timeline motion only when the inner control reports that it is animating
    ''' 5) forwards timeline progress into SegmentedControl.SetAnimationProgress(t)
    ''' 
    ''' The actual visual state protocol is declared by SegmentedControl itself:
    ''' 0 = identity
    ''' 1 = hover noise plus pressed compression
    ''' 2 = selection travel and compression-release bounce
    ''' 
    ''' The wrapper must not invent another selection rule. If the caller clicks a
    ''' non-selectable item, the inner segmented widget will decide what that means.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlBox
        Implements IDisposable

        ''' <summary>
        ''' Raised from OnInnerSelectedChanged with the inner control's index, before the animation
        ''' for that change is started.
        ''' </summary>
        Friend Event SelectedChanged(ByVal newIndex As Integer)

        ''' <summary>
        ''' Optional host redraw callback; when it is Nothing, SafeInvalidate does nothing.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        Private ReadOnly _sw As SegmentedControl

        Private _dpi As Single = 1.0F
        Private _hostRect As SKRect = SKRect.Empty

        Private _disposed As Boolean

        ''' <summary>
        ''' Nothing while no selection animation is running. StopSelectionMotion disposes the old
        ''' runner before a new one is assigned, so at most one runner is held.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner

        ''' <summary>
        ''' Gates only PointerMove, PointerDown and PointerUp; PointerLeave, HitTest and Draw still
        ''' run when this is False, so hover state can still be cleared.
        ''' </summary>
        Friend Property Enabled As Boolean = True

        Friend Sub New(Optional invalidate As Action = Nothing)
            _invalidate = invalidate

            _primitives = New DRAVOLIOVisualPrimitivesPainter()
            _shadow = New DRAVOLIOShadowPainter()

            ' The painters are shared with the inner control, but this wrapper disposes them in
            ' Dispose, after the inner control.
            _sw = New SegmentedControl(_primitives, _shadow)
            AddHandler _sw.SelectedChanged, AddressOf OnInnerSelectedChanged
        End Sub

        Friend Property SelectedIndex As Integer
            Get
                If _disposed Then Return 0
                Return _sw.SelectedIndex
            End Get
            Set(value As Integer)
                If _disposed Then Exit Property

                ' The inner control may clamp or ignore the value, so the result is read back
                ' instead of compared with value; an unchanged index starts no animation and no
                ' redraw.
                Dim beforeSelectedIndex As Integer = _sw.SelectedIndex
                _sw.SelectedIndex = value

                If _sw.SelectedIndex = beforeSelectedIndex Then Exit Property

                StartAnimIfNeeded()
                SafeInvalidate()
            End Set
        End Property

        Friend ReadOnly Property ItemsCount As Integer
            Get
                If _disposed Then Return 0
                Dim items As IReadOnlyList(Of String) = _sw.Items
                Return If(items Is Nothing, 0, items.Count)
            End Get
        End Property

        Friend ReadOnly Property Items As IReadOnlyList(Of String)
            Get
                If _disposed Then Return Array.Empty(Of String)()
                Return _sw.Items
            End Get
        End Property

        Friend Sub SetItems(ParamArray labels() As String)
            If _disposed Then Exit Sub

            ' Stops the running motion before the items are replaced, so no later frame pushes
            ' progress onto the new item list.
            StopSelectionMotion()
            _sw.SetItems(labels)
            SafeInvalidate()
        End Sub

        Friend Sub SetDpi(dpi As Single)
            If _disposed Then Exit Sub

            ' The 0.0001 tolerance treats float noise as unchanged; for example, 1.5 followed by
            ' 1.50005 triggers no DPI update or redraw.
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            If Math.Abs(_dpi - safeDpi) < 0.0001F Then Exit Sub

            _dpi = safeDpi
            _sw.SetDpi(_dpi)
            SafeInvalidate()
        End Sub

        Friend Function PreferredHeightPx(baseRowHeightPx As Single) As Single
            If _disposed Then Return 0.0F
            Return _sw.PreferredHeightPx(baseRowHeightPx)
        End Function

        Friend Sub SetHostRect(hostRect As SKRect)
            If _disposed Then Exit Sub
            ' The rect is snapped before the comparison, so sub-pixel moves that snap to the same
            ' rect cause no update.
            Dim snappedRect As SKRect = PixelSnap.SnapRectHalf(hostRect)
            If snappedRect = _hostRect Then Exit Sub

            _hostRect = snappedRect
            _sw.SetHostRect(_hostRect)
            SafeInvalidate()
        End Sub

        Friend ReadOnly Property HostRect As SKRect
            Get
                Return _hostRect
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub

            _sw.Draw(canvas, ctx)
        End Sub

        Friend Function HitTest(x As Single, y As Single) As Boolean
            If _disposed Then Return False
            Return _sw.HitTest(x, y)
        End Function

        Friend Sub PointerMove(x As Single, y As Single)
            If _disposed OrElse Not Enabled Then Exit Sub

            If _sw.PointerMove(x, y) Then
                SafeInvalidate()
            End If
        End Sub

        Friend Sub PointerLeave()
            If _disposed Then Exit Sub

            If _sw.PointerLeave() Then
                SafeInvalidate()
            End If
        End Sub

        Friend Function PointerDown(x As Single, y As Single) As Boolean
            If _disposed OrElse Not Enabled Then Return False

            Dim handled As Boolean = _sw.PointerDown(x, y)
            If handled Then SafeInvalidate()
            Return handled
        End Function

        Friend Function PointerUp(x As Single, y As Single) As Boolean
            If _disposed OrElse Not Enabled Then Return False

            Dim handled As Boolean = _sw.PointerUp(x, y)
            ' A handled release may commit a selection that starts the inner animation, so the
            ' motion check runs only here and not on PointerDown.
            If handled Then
                StartAnimIfNeeded()
                SafeInvalidate()
            End If
            Return handled
        End Function

        Private Sub OnInnerSelectedChanged(newIndex As Integer)
            If _disposed Then Exit Sub

            RaiseEvent SelectedChanged(newIndex)
            StartAnimIfNeeded()
            SafeInvalidate()
        End Sub

        Private Sub StartAnimIfNeeded()
            If _disposed Then Exit Sub

            ' Even when the inner control is not animating, a stale runner is stopped so it cannot
            ' push progress onto a settled control.
            If Not _sw.IsAnimating Then
                StopSelectionMotion()
                Exit Sub
            End If

            StopSelectionMotion()

            ' The plan runs from 0 to 1, and each frame value from it becomes the inner control's
            ' animation progress.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            ' When the motion system declines to animate, the inner control jumps straight to its
            ' final state.
            If Not plan.ShouldAnimate Then
                _sw.CompleteAnimation()
                SafeInvalidate()
                Exit Sub
            End If

            ' The callbacks are passed in this order: redraw request, per-frame progress, then
            ' completion.
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "SegmentedControlBox.SelectionMove", plan,
                AddressOf SafeInvalidate,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame, Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If _disposed OrElse frame Is Nothing Then Exit Sub

            _sw.SetAnimationProgress(frame.Value)
            SafeInvalidate()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If _disposed Then Exit Sub

            ' A completion without a frame clears the runner but leaves the inner animation
            ' unfinished.
            If frame IsNot Nothing Then _sw.CompleteAnimation()
            _selectionMotionRunner = Nothing
            SafeInvalidate()
        End Sub

        Private Sub StopSelectionMotion()
            ' Does nothing when no runner exists, so callers may call it unconditionally.
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
        End Sub

        Private Sub SafeInvalidate()
            If _disposed OrElse _invalidate Is Nothing Then Exit Sub

            Try
                _invalidate()
            Catch ex As Exception
                ' Exceptions from the host callback go to the silencer, so they do not propagate
                ' into input handlers or motion callbacks.
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "SafeInvalidate")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            ' The flag is set first, so any callback reached during teardown, such as a runner
            ' completion, returns early.
            _disposed = True

            StopSelectionMotion()

            If _sw IsNot Nothing Then
                ' The handler is removed before the inner control is disposed, so no selection
                ' event reaches this wrapper afterwards.
                RemoveHandler _sw.SelectedChanged, AddressOf OnInnerSelectedChanged
                _sw.Dispose()
            End If

            _shadow?.Dispose()
            _primitives?.Dispose()
        End Sub
    End Class
End Namespace
