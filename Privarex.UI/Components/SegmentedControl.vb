' A horizontal segmented selector that keeps its label list, the selected index, hover and press
' state, and a sliding indicator animation. The host must supply a rectangle through SetHostRect
' and a DPI through SetDpi. These feed Recompute, which caches layout metrics in _m, and every hit
' test and draw reads from that cache. Pointer calls return whether anything visible changed, so
' the host can decide when to repaint. Selection changes start an indicator slide whose progress
' the host pushes through SetAnimationProgress. The final geometry and paint go through
' SegmentedControlPainter.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
''' <summary>
''' Shared interactive segmented-control component.
''' Owns label state, selected-index ownership, animation progress, hover hit-testing,
''' slider motion, and paint entry for horizontal value/action selectors.
''' </summary>
Friend NotInheritable Class SegmentedControl
    Implements IDisposable
    Implements IMASArchitecturalComponent

    ''' <summary>
    ''' The contract is resolved once for the type and then passed unchanged to the painter on every
    ''' Draw.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(SegmentedControl))

    Friend Delegate Sub SelectedChangedHandler(newIndex As Integer)

    Friend Event SelectedChanged As SelectedChangedHandler

    Private ReadOnly _layout As New SegmentedControlLayout()
    Private ReadOnly _style As New SegmentedControlPainter.Style()
    Private ReadOnly _labels As New List(Of String)()
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter
    Private ReadOnly _painter As SegmentedControlPainter
    Private _dpi As Single = 1.0F
    Private _hostRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' This stays Nothing until a non-empty host rect exists. Draw, HitTest, PointerMove and
    ''' PointerDown rebuild it on demand.
    ''' </summary>
    Private _m As SegmentedControlLayout.Metrics = Nothing
    Private _selectedIndex As Integer = 0
    ''' <summary>
    ''' A value of -1 means no segment is hovered, and _downIndex uses -1 the same way for no press.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    Private _down As Boolean
    Private _downIndex As Integer = -1
    Private _disposed As Boolean
    Private _animActive As Boolean
    Private _animFromIdx As Integer
    Private _animToIdx As Integer
    Private _animProgress As Single = 1.0F
    ''' <summary>
    ''' This is the index the painter uses for the indicator's shape. During a slide it stays on the
    ''' origin segment and only switches to the target when the animation finishes.
    ''' </summary>
    Private _shapeIndex As Integer = 0

    Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, shadow As DRAVOLIOShadowPainter)
        If primitives Is Nothing Then
            Throw New ArgumentNullException(NameOf(primitives))
        End If
        If shadow Is Nothing Then
            Throw New ArgumentNullException(NameOf(shadow))
        End If
        _primitives = primitives
        _shadow = shadow
        _painter = New SegmentedControlPainter(_primitives, _shadow)
        ' The constructor seeds the default pair of labels, so the control always has at least two
        ' segments.
        Call SetItems("Built-in", "My Library")
    End Sub

    ''' <summary>
    ''' Labels are trimmed and blanks or Nothing are dropped. If fewer than two remain, the defaults
    ''' replace them. For example, SetItems("A", " ") leaves only "A", so the list becomes
    ''' "Built-in" and "My Library".
    ''' </summary>
    Friend Sub SetItems(ParamArray labels() As String)
        If _disposed Then
            Return
        End If
        Dim oldSelectedIndex As Integer = _selectedIndex
        _labels.Clear()
        If labels IsNot Nothing Then
            For Each rawLabel As String In labels
                Dim safeLabel As String = If(rawLabel, String.Empty).Trim()
                If safeLabel.Length > 0 Then
                    _labels.Add(safeLabel)
                End If
            Next
        End If
        If _labels.Count < 2 Then
            _labels.Clear()
            _labels.Add("Built-in")
            _labels.Add("My Library")
        End If
        ' Any running slide is cancelled here. SelectedChanged fires only when clamping moved the
        ' index. For example, a selection of 3 with two new labels becomes 1 and raises the event.
        _selectedIndex = ClampIndex(_selectedIndex)
        _shapeIndex = _selectedIndex
        _animActive = False
        _animProgress = 1.0F
        Recompute()
        If oldSelectedIndex <> _selectedIndex Then RaiseEvent SelectedChanged(_selectedIndex)
    End Sub

    ''' <summary>
    ''' This returns the internal list itself, so callers see later SetItems changes.
    ''' </summary>
    Friend ReadOnly Property Items As IReadOnlyList(Of String)
        Get
            Return _labels
        End Get
    End Property

    ''' <summary>
    ''' The setter clamps the value and ignores a repeat of the current index. It starts the slide
    ''' using the old metrics, raises SelectedChanged, and then recomputes the layout for the new
    ''' selection.
    ''' </summary>
    Friend Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            If _disposed Then
                Return
            End If
            Dim newValue As Integer = ClampIndex(value)
            If _selectedIndex = newValue Then
                Return
            End If
            Dim oldValue As Integer = _selectedIndex
            _selectedIndex = newValue
            StartIndicatorAnim(oldValue, _selectedIndex)
            ' With no metrics or an out-of-range index, no slide starts, so the indicator shape
            ' jumps straight to the new index.
            If Not _animActive Then
                _shapeIndex = _selectedIndex
            End If
            RaiseEvent SelectedChanged(_selectedIndex)
            Recompute()
        End Set
    End Property

    ''' <summary>
    ''' An empty list clamps to 0. Otherwise, for example, 5 with two labels gives 1 and -3 gives 0.
    ''' </summary>
    Private Function ClampIndex(value As Integer) As Integer
        If _labels.Count <= 0 Then Return 0
        If value < 0 Then Return 0
        If value > _labels.Count - 1 Then Return _labels.Count - 1
        Return value
    End Function

    Friend ReadOnly Property Style As SegmentedControlPainter.Style
        Get
            Return _style
        End Get
    End Property

    Friend ReadOnly Property Layout As SegmentedControlLayout
        Get
            Return _layout
        End Get
    End Property

    ''' <summary>
    ''' The DPI is sanitized, and changes smaller than 0.0001 are ignored. Layout is recomputed only
    ''' once a host rect exists.
    ''' </summary>
    Friend Sub SetDpi(dpi As Single)
        If _disposed Then
            Return
        End If
        Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
        If Not (Math.Abs(_dpi - safeDpi) < 0.0001F) Then
            _dpi = safeDpi
            If Not _hostRect.IsEmpty Then
                Recompute()
            End If
        End If
    End Sub

    Friend Function PreferredHeightPx(baseRowHeightPx As Single) As Single
        If _disposed Then
            Return 0.0F
        End If
        Return _layout.PreferredHeightPx(baseRowHeightPx, _dpi)
    End Function

    ''' <summary>
    ''' The stored rect is snapped to half pixels before the layout is recomputed.
    ''' </summary>
    Friend Sub SetHostRect(hostRect As SKRect)
        If _disposed Then
            Return
        End If
        If hostRect = _hostRect Then
            Return
        End If
        _hostRect = PixelSnap.SnapRectHalf(hostRect)
        Recompute()
    End Sub

    ''' <summary>
    ''' The selected index is passed to the layout so the computed IndicatorR rests on the current
    ''' selection.
    ''' </summary>
    Private Sub Recompute()
        If _hostRect.IsEmpty OrElse _labels.Count <= 0 Then
            _m = Nothing
            Return
        End If
        _m = _layout.Compute(_hostRect, _labels.Count, _selectedIndex, _dpi)
    End Sub

    Friend Sub Draw(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _hostRect.IsEmpty Then
            Return
        End If
        If _m Is Nothing Then
            Recompute()
        End If
        If _m Is Nothing Then
            Return
        End If
        ' The indicator rect is computed before painting because this call can end a finished
        ' slide and update _shapeIndex, which the painter then reads.
        Dim animatedIndicatorR As SKRect = GetAnimatedIndicatorRect()
        _painter.Draw(canvas, ctx, _contract, _m, animatedIndicatorR, _labels, _selectedIndex, _shapeIndex, _hoverIndex, _dpi, _style)
    End Sub

    Friend Function HitTest(x As Single, y As Single) As Boolean
        If _disposed Then
            Return False
        End If
        If _m Is Nothing Then
            Recompute()
        End If
        If _m Is Nothing OrElse _m.PillR.IsEmpty Then
            Return False
        End If
        ' Both the whole-control test and HitSegmentIndex pass their rects through the same ring
        ' metrics, so the two hit areas agree.
        Dim template As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(_dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim hitRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(_m.PillR, template)
        If hitRect.IsEmpty Then
            Return False
        End If
        Return hitRect.Contains(x, y)
    End Function

    ''' <summary>
    ''' This returns True only when the hovered segment changes, which lets the host skip repaints
    ''' while the pointer moves within one segment.
    ''' </summary>
    Friend Function PointerMove(x As Single, y As Single) As Boolean
        If _disposed Then
            Return False
        End If
        If _m Is Nothing Then
            Recompute()
        End If
        Dim oldHoverIndex As Integer = _hoverIndex
        _hoverIndex = HitSegmentIndex(x, y)
        Return oldHoverIndex <> _hoverIndex
    End Function

    Friend Function PointerLeave() As Boolean
        If _disposed Then
            Return False
        End If
        ' Leaving the control also cancels any press, so a later release outside it cannot select
        ' anything.
        Dim changed As Boolean = _hoverIndex <> -1 OrElse _down
        _hoverIndex = -1
        _down = False
        _downIndex = -1
        Return changed
    End Function

    Friend Function PointerDown(x As Single, y As Single) As Boolean
        If _disposed Then
            Return False
        End If
        If _m Is Nothing Then
            Recompute()
        End If
        If _m Is Nothing Then
            Return False
        End If
        ' A press that lands outside every segment cancels an earlier press. The return value
        ' reports whether the press state actually changed.
        Dim index As Integer = HitSegmentIndex(x, y)
        If index < 0 Then
            Dim changed As Boolean = _down OrElse _downIndex <> -1
            _down = False
            _downIndex = -1
            Return changed
        End If
        Dim downChanged As Boolean = Not _down OrElse _downIndex <> index
        _down = True
        _downIndex = index
        Return downChanged
    End Function

    ''' <summary>
    ''' A selection is committed only when the release lands on the same segment as the press. For
    ''' example, pressing 0 and releasing on 1 changes nothing. The function returns True whenever a
    ''' press was active.
    ''' </summary>
    Friend Function PointerUp(x As Single, y As Single) As Boolean
        If _disposed Then
            Return False
        End If
        If Not _down Then
            Return False
        End If
        _down = False
        Dim index As Integer = HitSegmentIndex(x, y)
        If _downIndex >= 0 AndAlso index = _downIndex Then
            SelectedIndex = index
        End If
        _downIndex = -1
        Return True
    End Function

    ''' <summary>
    ''' The pill rect is checked first, then the segments in order, and the first segment containing
    ''' the point wins. A point in a gap inside the pill returns -1.
    ''' </summary>
    Private Function HitSegmentIndex(x As Single, y As Single) As Integer
        If _m Is Nothing OrElse _m.Segments Is Nothing OrElse _m.Segments.Length = 0 Then
            Return -1
        End If
        Dim template As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(_dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim pillR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(_m.PillR, template)
        If pillR.IsEmpty OrElse Not pillR.Contains(x, y) Then
            Return -1
        End If
        For index As Integer = 0 To _m.Segments.Length - 1
            Dim segR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(_m.Segments(index), template)
            If segR.Contains(x, y) Then
                Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The host drives the slide by passing progress values. Input is clamped, and NaN becomes 0.
    ''' Progress at or above 0.999 finishes the slide and returns False, and the function returns
    ''' True while the slide is still running.
    ''' </summary>
    Friend Function SetAnimationProgress(progress As Single) As Boolean
        If _disposed OrElse Not _animActive Then
            Return False
        End If
        Dim p As Single = Clamp01(progress)
        If p >= 0.999F Then
            _animProgress = 1.0F
            _animActive = False
            _shapeIndex = _animToIdx
            Return False
        End If
        _animProgress = p
        Return True
    End Function

    ''' <summary>
    ''' This jumps the slide to its end state, for example when the host stops its timer.
    ''' </summary>
    Friend Sub CompleteAnimation()
        If _disposed OrElse Not _animActive Then
            Return
        End If
        _animProgress = 1.0F
        _animActive = False
        _shapeIndex = _animToIdx
    End Sub

    Friend ReadOnly Property IsAnimating As Boolean
        Get
            Return _animActive
        End Get
    End Property

    Private Shared Function Clamp01(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F
        Return value
    End Function

    ''' <summary>
    ''' The slide starts with its shape at the origin segment and progress at 0. Missing metrics or
    ''' an index outside the current segment array skip the slide and put the shape on the clamped
    ''' target.
    ''' </summary>
    Private Sub StartIndicatorAnim(fromIdx As Integer, toIdx As Integer)
        If _m Is Nothing OrElse _m.Segments Is Nothing Then
            _animActive = False
            _shapeIndex = ClampIndex(toIdx)
            Return
        End If
        If fromIdx < 0 OrElse toIdx < 0 OrElse fromIdx >= _m.Segments.Length OrElse toIdx >= _m.Segments.Length Then
            _animActive = False
            _shapeIndex = ClampIndex(toIdx)
            Return
        End If
        _animFromIdx = fromIdx
        _animToIdx = toIdx
        _shapeIndex = fromIdx
        _animProgress = 0.0F
        _animActive = True
    End Sub

    ''' <summary>
    ''' With fewer than two segments the indicator rect is empty. Only the left and right edges are
    ''' interpolated, while the top and bottom come from IndicatorR. For example, moving from 0–100
    ''' to 100–200 at p=0.25 gives left 25 and right 125.
    ''' </summary>
    Private Function GetAnimatedIndicatorRect() As SKRect
        If _m Is Nothing OrElse _m.Segments Is Nothing OrElse _m.Segments.Length < 2 Then
            Return SKRect.Empty
        End If
        If Not _animActive Then
            Return _m.IndicatorR
        End If

        Dim p As Single = Clamp01(_animProgress)
        ' Reaching full progress here ends the slide as a side effect of drawing.
        If p >= 1.0F Then
            _animActive = False
            _shapeIndex = _animToIdx
            Return _m.IndicatorR
        End If

        Dim fromSeg As SKRect = _m.Segments(_animFromIdx)
        Dim toSeg As SKRect = _m.Segments(_animToIdx)
        Dim left As Single = fromSeg.Left + (toSeg.Left - fromSeg.Left) * p
        Dim right As Single = fromSeg.Right + (toSeg.Right - fromSeg.Right) * p
        Return New SKRect(left, _m.IndicatorR.Top, right, _m.IndicatorR.Bottom)
    End Function

    ''' <summary>
    ''' Calling Dispose again does nothing. Any exception from the painter's cleanup goes to the
    ''' silencer instead of propagating. After disposal, the methods and setters that check
    ''' _disposed return early.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If
        _disposed = True
        Try
            _painter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try
    End Sub
End Class
End Namespace
