' Wraps the top-bar bridge in the same participant pattern as the menu bar, with a few
' differences. Bridge move, press and release calls also receive the event's screen point. Only
' left presses reach the bridge, and a release without capture always keeps routing. No key or
' focus-loss handlers are defined here.
Namespace Host

    ''' <summary>
    ''' Adapts DRAVOLIOSkiaTopBar input logic to the DRAVOLIOSkiaPointerInputRouter participant model.
    ''' </summary>
    ''' <remarks>
    ''' Behavior boundary:
    ''' - Capture and hot state stay owned by the TopBar actor/bridge.
    ''' - This participant does not add button focus or drag policy.
    ''' - It only exposes the existing TopBar input lifecycle to the router.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOSkiaTopBarInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' The only state this class holds, set once in the constructor and never Nothing.
        ''' </summary>
        Private ReadOnly _bridge As DRAVOLIOSkiaTopBarInputBridge

        Friend Sub New(bridge As DRAVOLIOSkiaTopBarInputBridge)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            _bridge = bridge
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "TopBar"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.TopBar
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        Friend ReadOnly Property IsPointerHot As Boolean
            Get
                Return _bridge.IsHot
            End Get
        End Property

        ''' <summary>
        ''' Same construction as the menu bar: the third flag is true while captured or hot.
        ''' </summary>
        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                Return New DRAVOLIOInputParticipantCapabilities(
                    True,
                    HasPointerCapture,
                    HasPointerCapture OrElse IsPointerHot,
                    True,
                    False)
            End Get
        End Property

        ''' <summary>
        ''' A strict bounds test from the bridge, without the hot or WantsPoint terms that
        ''' WantsPointer adds.
        ''' </summary>
        Friend Function IsInTopBar(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.IsInTopBar(xPx, yPx)
        End Function

        ''' <summary>
        ''' The hot term ignores the coordinates, so a hot top bar claims any point until hover is
        ''' cleared.
        ''' </summary>
        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.WantsPoint(xPx, yPx) OrElse _bridge.IsInTopBar(xPx, yPx) OrElse IsPointerHot
        End Function

        ''' <summary>
        ''' Under capture the bridge gets the captured move with the screen point, and no hit test
        ''' runs.
        ''' </summary>
        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If HasPointerCapture Then
                _bridge.PointerMoveCaptured(args.XPx, args.YPx, args.ScreenPoint)
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, True)
            End If

            ' WantsPointer runs after RouteNormalMove, so hot state set by this move is seen on
            ' the same call.
            _bridge.RouteNormalMove(args.XPx, args.YPx, args.ScreenPoint)

            If WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' AndAlso short-circuits, so a right press inside the bar never reaches
            ' TryRoutePointerDown. It clears hover and keeps routing, unlike the menu bar, which
            ' consumes any press inside its bounds.
            If args.Button = System.Windows.Forms.MouseButtons.Left AndAlso _bridge.TryRoutePointerDown(args.XPx, args.YPx, args.ScreenPoint) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True)
            End If

            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Unlike the menu bar, an uncaptured release inside the bar is not consumed.
            If Not HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            _bridge.PointerUpCaptured(args.XPx, args.YPx, args.ScreenPoint)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, True)
        End Function

        ''' <summary>
        ''' The wheel is consumed but never forwarded to the bridge.
        ''' </summary>
        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If HasPointerCapture OrElse WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' A leave during capture is consumed and hover is kept; otherwise hover is cleared and
        ''' routing continues.
        ''' </summary>
        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            If HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Sub ReleasePointerCapture()
            _bridge.ReleaseCapture()
        End Sub

        ''' <summary>
        ''' Called by PointerDown and PointerLeave to drop hot state, which would otherwise make
        ''' WantsPointer claim every point.
        ''' </summary>
        Public Overrides Sub ClearPointerHover()
            _bridge.ClearHotState()
        End Sub

    End Class

End Namespace
