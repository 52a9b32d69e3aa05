' Routes mouse input from a SkiaSharp GL control to one attached top-bar component and decides,
' event by event, whether the bar takes the pointer. Attach supplies the bar and a callback that
' gives its rectangle in logical units. That rectangle is scaled by the theme host's DPI before
' hit-testing, while incoming points are used as they arrive. A pointer-down sets the hot and
' captured flags, captured moves and the pointer-up reach the bar only while captured, and
' ordinary moves update hover state. Most calls into the bar, host and control are wrapped so
' their exceptions go to the silencer instead of the caller.
Imports Privarex.UI.Theming
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Host
Friend NotInheritable Class DRAVOLIOSkiaTopBarInputBridge
    Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
    Private ReadOnly _host As ThemeHost

    Private _topBar As DRAVOLIOTopBarComponent
    Private _getTopBarLogicalRect As Func(Of SKRect)
    ''' <summary>
    ''' True while the bar owns the pointer between a down and its up; it gates PointerMoveCaptured
    ''' and PointerUpCaptured, and ReleaseCapture touches the control only when it is set.
    ''' </summary>
    Private _captured As Boolean
    ''' <summary>
    ''' True while the pointer was last seen over the bar or a press was routed to it; with smart
    ''' move it lets one more move reach the bar after the pointer leaves.
    ''' </summary>
    Private _hot As Boolean
    ''' <summary>
    ''' When false, the captured flag still changes but the control's Capture property is left
    ''' alone.
    ''' </summary>
    Friend Property UseMouseCapture As Boolean = True
    ''' <summary>
    ''' When true, moves outside the bar are forwarded only if the bar was hot; when false every
    ''' move is forwarded.
    ''' </summary>
    Friend Property UseSmartMove As Boolean = True

    Friend Sub New(sk As SkiaSharp.Views.Desktop.SKGLControl, host As ThemeHost)
        If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
        If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

        _sk = sk
        _host = host
    End Sub

    Friend ReadOnly Property HasTopBar As Boolean
        Get
            ' Attach sets both fields together and Detach clears both together.
            Return _topBar IsNot Nothing AndAlso _getTopBarLogicalRect IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property IsCaptured As Boolean
        Get
            Return _captured
        End Get
    End Property

    Friend ReadOnly Property IsHot As Boolean
        Get
            Return _hot
        End Get
    End Property

    Friend Sub Attach(topBar As DRAVOLIOTopBarComponent,
                      getTopBarLogicalRect As Func(Of SKRect))
        If topBar Is Nothing Then Throw New ArgumentNullException(NameOf(topBar))
        If getTopBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getTopBarLogicalRect))

        ' Switching to a different bar detaches the old one first, so it gets PointerLeave and any
        ' capture is released; re-attaching the same instance only replaces the rect callback.
        If _topBar IsNot Nothing AndAlso Not Object.ReferenceEquals(_topBar, topBar) Then
            Detach(_topBar)
        End If

        _topBar = topBar
        _getTopBarLogicalRect = getTopBarLogicalRect
    End Sub

    Friend Sub Detach(topBar As DRAVOLIOTopBarComponent)
        If _topBar Is Nothing Then Return
        ' Passing Nothing detaches whatever is attached; passing an instance other than the
        ' current one does nothing.
        If topBar IsNot Nothing AndAlso Not Object.ReferenceEquals(_topBar, topBar) Then Return

        ' Runs while _topBar is still set, because ClearHotState sends PointerLeave to it.
        ClearHotState()
        ReleaseCapture()
        _topBar = Nothing
        _getTopBarLogicalRect = Nothing
    End Sub

    Friend Function WantsPoint(xPx As Integer,
                               yPx As Integer) As Boolean
        If Not HasTopBar Then Return False

        Try
            ' The bar itself decides, from the unscaled point, whether it wants to capture.
            Return _topBar.WantsCaptureAt(ToSurfacePointPx(xPx, yPx))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.WantsPoint",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(WantsPoint))

            Return False
        End Try
    End Function

    Friend Function IsInTopBar(xPx As Integer,
                               yPx As Integer) As Boolean
        Dim r As SKRect = Nothing
        If Not TryGetTopBarRectPx(r) Then Return False

        Dim p As SKPoint = ToSurfacePointPx(xPx, yPx)
        ' Edges are inclusive. Example: DPI 1.5 and logical rect (0,0,800,32) give pixel rect
        ' (0,0,1200,48); a point at (1200,48) is inside, (1201,10) is not.
        Return p.X >= r.Left AndAlso p.X <= r.Right AndAlso
               p.Y >= r.Top AndAlso p.Y <= r.Bottom
    End Function

    Friend Function TryRoutePointerDown(xPx As Integer,
                                        yPx As Integer,
                                        screenPoint As Point) As Boolean
        If Not HasTopBar Then Return False

        Dim wantsCapture As Boolean = WantsPoint(xPx, yPx)
        Dim insideBar As Boolean = IsInTopBar(xPx, yPx)

        ' Returns False only when the point is neither wanted nor inside; past this line the event
        ' counts as consumed and True is returned even if the bar's PointerDown throws.
        If Not wantsCapture AndAlso Not insideBar Then Return False

        _hot = True

        ' Capture is taken before PointerDown so the bar handles the press with capture held; a
        ' point inside the bar that isn't wanted drops any leftover capture.
        If wantsCapture Then
            _captured = True
            SetMouseCapture(True)
        Else
            ReleaseCapture()
        End If

        Try
            ' PointerDown has the final say: True takes capture if it isn't held yet, and False
            ' releases it even when WantsCaptureAt asked for it.
            If _topBar.PointerDown(ToSurfacePointPx(xPx, yPx),
                                   ToScreenPoint(screenPoint.X, screenPoint.Y)) Then
                If Not _captured Then
                    _captured = True
                    SetMouseCapture(True)
                End If
            Else
                ReleaseCapture()
            End If
        Catch ex As Exception
            ' On failure capture is dropped so later moves aren't routed as captured; _hot stays
            ' set.
            ReleaseCapture()
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.PointerDown",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(TryRoutePointerDown))
        End Try

        Return True
    End Function

    Friend Sub PointerMoveCaptured(xPx As Integer,
                                   yPx As Integer,
                                   screenPoint As Point)
        ' Ignores moves when no press is captured or after Detach.
        If Not _captured OrElse _topBar Is Nothing Then Return

        Try
            _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
            _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.PointerMoveCaptured",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(PointerMoveCaptured))
        End Try
    End Sub

    Friend Sub PointerUpCaptured(xPx As Integer,
                                 yPx As Integer,
                                 screenPoint As Point)
        ' The Finally block releases capture and clears hot even when the bar throws or has been
        ' detached.
        If Not _captured Then Return

        Try
            If _topBar IsNot Nothing Then
                _topBar.PointerUp(ToSurfacePointPx(xPx, yPx),
                                  ToScreenPoint(screenPoint.X, screenPoint.Y))
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.PointerUpCaptured",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(PointerUpCaptured))
        Finally
            ReleaseCapture()
            _hot = False
        End Try
    End Sub

    Friend Sub RouteNormalMove(xPx As Integer,
                                   yPx As Integer,
                                   screenPoint As Point)
        ' Taken before the HasTopBar check; IsInTopBar returns False when no bar is attached.
        Dim inBar As Boolean = IsInTopBar(xPx, yPx)

        If HasTopBar Then
            Try
                If UseSmartMove Then
                    ' Example: a move from inside to outside still reaches the bar because _hot is
                    ' True from the previous move; _hot then becomes False, so later outside moves
                    ' are skipped.
                    If inBar OrElse _hot Then
                        _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                        _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
                    End If

                    _hot = inBar
                Else
                    _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                    _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
                    _hot = inBar
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.RouteNormalMove",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RouteNormalMove))
            End Try
        Else
            ' With no bar, hot state is reset so a later Attach starts cold.
            _hot = False
        End If
    End Sub

    Friend Sub ClearHotState()
        ' Cleared before the bar is notified, so it stays cleared if PointerLeave throws.
        _hot = False
        Try
            If _topBar IsNot Nothing Then _topBar.PointerLeave()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.PointerLeave",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(ClearHotState))
        End Try
    End Sub

    Friend Sub ReleaseCapture()
        ' Repeated calls are harmless: the control's capture changes only on a transition out of
        ' the captured state.
        If Not _captured Then Return

        _captured = False
        SetMouseCapture(False)
    End Sub

    Private Function TryGetTopBarRectPx(ByRef rPx As SKRect) As Boolean
        rPx = SKRect.Empty
        If Not HasTopBar Then Return False

        Dim ctx As DRAVOLIOThemeContext = Nothing
        Try
            ctx = _host.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.TryGetContext",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(TryGetTopBarRectPx))

            ctx = Nothing
        End Try

        ' A missing context falls back to DPI 1, and non-positive, NaN or infinite DPI also become
        ' 1, so the rect is never scaled by an invalid factor.
        Dim dpi As Single = If(ctx Is Nothing, 1.0F, ctx.Dpi)
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

        Dim rectDip As SKRect

        Try
            rectDip = _getTopBarLogicalRect.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.GetRect",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(TryGetTopBarRectPx))

            Return False
        End Try

        ' An empty or zero-size logical rect means there is no area to hit; rPx stays
        ' SKRect.Empty.
        If rectDip.IsEmpty OrElse rectDip.Width <= 0.0F OrElse rectDip.Height <= 0.0F Then Return False

        ' Only the rect is scaled from logical units to pixels; the points it is compared against
        ' are used as pixels directly.
        rPx = New SKRect(
            rectDip.Left * dpi,
            rectDip.Top * dpi,
            rectDip.Right * dpi,
            rectDip.Bottom * dpi)

        Return True
    End Function

    Private Sub SetMouseCapture(enable As Boolean)
        If Not UseMouseCapture Then Return

        Try
            ' Capturing keeps mouse events coming to the control while the button is held outside
            ' its bounds.
            _sk.Capture = enable
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "RootInput.TopBar.SetMouseCapture",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(SetMouseCapture))
        End Try
    End Sub

    Private Shared Function ToSurfacePointPx(xPx As Integer,
                                             yPx As Integer) As SKPoint
        ' Integer pixels become floats with no scaling or offset.
        Return New SKPoint(xPx, yPx)
    End Function

    Private Shared Function ToScreenPoint(xPx As Integer,
                                          yPx As Integer) As SKPoint
        ' Screen coordinates are likewise passed through unchanged.
        Return New SKPoint(xPx, yPx)
    End Function
End Class
End Namespace
