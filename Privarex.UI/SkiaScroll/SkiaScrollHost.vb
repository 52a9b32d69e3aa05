' Owns a ScrollModel that holds the integer scroll position and range, and a ScrollbarController
' built over that model with the shared metrics and layout; the painter is injected. Update pushes
' the host rectangle and heights into both. Paint asks the layout for geometry and the controller
' for state, then hands both to the painter. Input, Tick and EnsureVisible go straight to the
' controller. GetVisibleRange and HitTestIndex map the model position onto fixed-height rows for
' virtualised drawing, and after Dispose the input, paint and row helpers return neutral values.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Scroll
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace SkiaScroll

    ''' <summary>
    ''' Low-level SkiaSharp virtual-scroll host.
    ''' It wires DRAVOLIO scroll DNA with SkiaSharp rows/dirty regions.
    ''' </summary>
    Friend NotInheritable Class SkiaScrollHost
        Implements IDisposable

#Region " Backing Core "

        ''' <summary>
        ''' Forwarded to the painter with no disposed check; the adapter filters out null contexts
        ''' first.
        ''' </summary>
        Friend Sub UpdateThemeContext(ctx As DRAVOLIOThemeContext)
            _painter.UpdateThemeContext(ctx)
        End Sub

        ''' <summary>
        ''' Created here and shared with the controller, so positions the controller sets are what
        ''' Offset and the row helpers read.
        ''' </summary>
        Private ReadOnly _model As ScrollModel
        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _layout As ScrollbarLayout
        Private ReadOnly _controller As ScrollbarController
        Private ReadOnly _painter As ScrollbarPainter

        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _disposed As Boolean

#End Region

#Region " Constructor / Properties "

        Friend Sub New(metrics As ScrollMetrics, layout As ScrollbarLayout, painter As ScrollbarPainter)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))

            _model = New ScrollModel()
            _metrics = metrics
            _layout = layout
            _controller = New ScrollbarController(_model, _metrics, _layout)
            _painter = painter
        End Sub

        Friend ReadOnly Property Offset As Single
            Get
                Return _model.Position
            End Get
        End Property

#End Region

#Region " Update & tick "

        Friend Sub Update(hostRect As SKRect, contentHeight As Single, viewportHeight As Single)
            If _disposed Then Return

            _hostRect = hostRect
            _contentHeight = Math.Max(0.0F, contentHeight)
            _viewportHeight = Math.Max(0.0F, viewportHeight)

            ' When content does not overflow, the model gets an empty range while the controller
            ' still receives the real sizes. Unlike the adapter, no 0.5 px margin applies here, so
            ' content 400.3 over a 400 viewport still counts as scrollable.
            If _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then
                _model.Update(0, 0)
                _controller.Update(_hostRect, _contentHeight, _viewportHeight)
                Return
            End If

            ' The model works in whole pixels and heights are rounded up: content 1000.2 becomes
            ' 1001 and viewport 399.6 becomes 400.
            Dim clampedContentHeight As Integer = Math.Max(0, CInt(Math.Ceiling(_contentHeight)))
            Dim clampedViewportHeight As Integer = Math.Max(0, CInt(Math.Ceiling(_viewportHeight)))

            _model.Update(clampedContentHeight, clampedViewportHeight)
            _controller.Update(_hostRect, _contentHeight, _viewportHeight)
        End Sub

        Friend Function Tick() As Boolean
            If _disposed Then Return False
            Return _controller.Tick()
        End Function

        Friend ReadOnly Property RequiresPump As Boolean
            Get
                If _disposed Then Return False
                Return _controller.RequiresPump
            End Get
        End Property

#End Region

#Region " Paint "

        Friend Sub Paint(canvas As SKCanvas, dpi As Single, isHover As Boolean)
            If _disposed OrElse canvas Is Nothing Then Return

            ' Nothing is painted when the content fits, which matches the empty model range that
            ' Update sets.
            If _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then Return
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim geometry As ScrollbarLayout.Geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)
            ' Painting is skipped when the layout yields an empty track or thumb.
            If geometry.TrackRect.IsEmpty OrElse geometry.ThumbRect.IsEmpty Then Return

            Dim state As ScrollbarController.State = _controller.GetState()
            _painter.Paint(canvas, dpi, geometry, state, isHover)
        End Sub

#End Region

#Region " Virtual scroll helpers "

        ''' <summary>
        ''' Maps the model position onto rows of height rowH. firstIndex is the row under the top
        ''' edge, startY shifts it up by the part already scrolled past, and two extra rows cover
        ''' partial rows at both edges. Example: position 130, rowH 20, viewport 100, contentTop 0
        ''' gives firstIndex 6, startY -10, rowsToDraw 7.
        ''' </summary>
        Friend Sub GetVisibleRange(rowH As Single,
                                   totalItems As Integer,
                                   ByRef firstIndex As Integer,
                                   ByRef rowsToDraw As Integer,
                                   ByRef startY As Single,
                                   contentTop As Single)
            ' Conservative defaults: callers check rowsToDraw <= 0 / firstIndex > lastIndex.
            ' Starting a loop there must not paint a stale negative/stale row at contentTop.
            firstIndex = 0
            rowsToDraw = 0
            startY = contentTop
            If _disposed OrElse rowH <= 0.0F OrElse totalItems <= 0 Then Return
            If _viewportHeight <= 0.0F Then Return

            Dim offsetPx As Single = _model.Position
            firstIndex = CInt(Math.Floor(offsetPx / rowH))
            If firstIndex < 0 Then firstIndex = 0
            ' A position past the last row pins firstIndex to the last item. Position 2000, rowH
            ' 20 and 50 items gives 49, with startY 1020 above contentTop.
            If firstIndex > totalItems - 1 Then firstIndex = totalItems - 1

            Dim pixelOffset As Single = offsetPx - firstIndex * rowH
            startY = contentTop - pixelOffset

            rowsToDraw = CInt(Math.Ceiling(_viewportHeight / rowH)) + 2
            If rowsToDraw < 0 Then rowsToDraw = 0
        End Sub

        Friend Function HitTestIndex(pt As SKPoint,
                                     contentRect As SKRect,
                                     rowH As Single,
                                     totalItems As Integer) As Integer
            If _disposed Then Return -1
            If totalItems <= 0 OrElse rowH <= 0.0F Then Return -1
            If Not contentRect.Contains(pt) Then Return -1

            Dim offsetPx As Single = _model.Position
            ' Converts the point to a content offset and divides by row height. Top 50, Y 95,
            ' position 130, rowH 20 gives floor(175 / 20) = 8.
            Dim index As Integer = CInt(Math.Floor((pt.Y - contentRect.Top + offsetPx) / rowH))
            ' Points in the blank area below the last item return -1.
            If index < 0 OrElse index >= totalItems Then Return -1

            Return index
        End Function

#End Region

#Region " Input forwarding "

        Friend Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False
            Return _controller.MouseMove(pt)
        End Function

        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If _disposed Then Return False
            Return _controller.MouseDown(pt, rowStepPx, pageFactor)
        End Function

        Friend Function MouseUp() As Boolean
            If _disposed Then Return False
            Return _controller.MouseUp()
        End Function

        Friend Function MouseLeave() As Boolean
            If _disposed Then Return False
            Return _controller.MouseLeave()
        End Function

        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _controller.CanMouseWheel(delta, stepPx)
        End Function

        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _controller.MouseWheel(delta, stepPx)
        End Function

#End Region

#Region " Offset helpers "

        Friend Function EnsureVisible(top As Single, bottom As Single) As Boolean
            If _disposed Then Return False
            Return _controller.EnsureVisible(top, bottom)
        End Function

        Friend Function ScrollToOffset(offsetPx As Single) As Boolean
            If _disposed Then Return False

            Dim old As Integer = _model.Position
            ' NaN, either infinity and any non-positive value all reset the position to 0, so a
            ' request of +Infinity scrolls to the top.
            If Single.IsNaN(offsetPx) OrElse Single.IsInfinity(offsetPx) OrElse offsetPx <= 0.0F Then
                _model.Position = 0
                Return _model.Position <> old
            End If

            ' Skia content height is Single-precision. Clamp the float candidate before
            ' Integer conversion so unusually tall layouts cannot overflow the
            ' Single -> Integer conversion.
            Dim clampedOffset As Double = Math.Min(CDbl(Integer.MaxValue), Math.Round(CDbl(offsetPx)))
            _model.Position = CInt(clampedOffset)
            ' Compares the value the model holds after assignment with the old one, so the result
            ' reflects what was actually stored.
            Return _model.Position <> old
        End Function

#End Region

#Region " Dispose "

        ''' <summary>
        ''' Only sets the flag; the model, controller and injected painter are left as they are.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

#End Region

    End Class

End Namespace
