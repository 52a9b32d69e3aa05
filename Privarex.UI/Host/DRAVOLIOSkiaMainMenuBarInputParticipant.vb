' Turns the menu-bar input bridge into a router participant. Each pointer and key event goes to
' the bridge, and the bridge's answers (capture, hot state, hit tests) become routing results that
' tell the router to stop or keep routing. Capture and hover live only in the bridge and are read
' fresh on every call, so each result reflects bridge state after the forwarded call. While the
' bridge reports capture, moves and releases take the captured paths. Otherwise moves are routed
' normally and then hit-tested.
Imports System.Windows.Forms

Namespace Host

    ''' <summary>
    ''' Adapts DRAVOLIO_SkiaMainMenuBar input logic to the DRAVOLIOSkiaPointerInputRouter participant model.
    ''' </summary>
    ''' <remarks>
    ''' Behavior boundary:
    ''' - Capture and hot state stay owned by the menu actor.
    ''' - This participant only routes pointer/keyboard input to the existing bridge.
    ''' - Dropdown-open state remains owned by DRAVOLIO_SkiaMainMenuBarActor.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOSkiaMainMenuBarInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' The only state this class holds, set once in the constructor and never Nothing.
        ''' </summary>
        Private ReadOnly _bridge As DRAVOLIOSkiaMainMenuBarInputBridge

        Friend Sub New(bridge As DRAVOLIOSkiaMainMenuBarInputBridge)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            _bridge = bridge
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MainMenuBar"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.MainMenuBar
            End Get
        End Property

        ''' <summary>
        ''' Read live from the bridge, so it can change between two reads in the same handler once a
        ''' bridge method has run.
        ''' </summary>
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
        ''' Rebuilt on every read from current bridge state, e.g. hot but not captured gives (True,
        ''' False, True, True, False).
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
        ''' The hot term ignores the coordinates, so a hot menu bar claims points anywhere, even
        ''' outside its bounds.
        ''' </summary>
        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.WantsPoint(xPx, yPx) OrElse _bridge.IsInMainMenuBar(xPx, yPx) OrElse IsPointerHot
        End Function

        ''' <summary>
        ''' Under capture the normal move path and the hit test are both skipped.
        ''' </summary>
        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If HasPointerCapture Then
                _bridge.PointerMoveCaptured(args.XPx, args.YPx)
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, True)
            End If

            ' WantsPointer reads IsHot after RouteNormalMove has run, so a move that makes the bar
            ' hot is claimed on the same call.
            _bridge.RouteNormalMove(args.XPx, args.YPx)

            If WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' Any mouse button is forwarded here. A press inside the bar is consumed even when the
        ''' bridge declines it.
        ''' </summary>
        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If _bridge.TryRoutePointerDown(args.XPx, args.YPx, args.Button) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True)
            End If

            If _bridge.IsInMainMenuBar(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True)
            End If

            ' Hot state would make WantsPointer claim every point, so a press elsewhere clears it
            ' to let later moves fall through.
            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' Without capture, a release inside the bar is still consumed without reaching the bridge,
        ''' and one outside keeps routing.
        ''' </summary>
        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not HasPointerCapture Then
                If _bridge.IsInMainMenuBar(args.XPx, args.YPx) Then
                    Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True)
                End If

                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            _bridge.PointerUpCaptured(args.XPx, args.YPx, args.Button)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, True)
        End Function

        ''' <summary>
        ''' The wheel is never forwarded to the bridge; it is only consumed so lower participants do
        ''' not see it while the bar is captured or claims the point.
        ''' </summary>
        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If HasPointerCapture OrElse WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' A leave during capture is consumed and hover is kept; otherwise hover is cleared so the
        ''' bar stops claiming points.
        ''' </summary>
        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            If HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' A Nothing argument keeps routing. Only keys the bridge reports as handled are consumed.
        ''' </summary>
        Public Overrides Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e IsNot Nothing AndAlso _bridge.RouteKeyDown(e.KeyCode) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e IsNot Nothing AndAlso _bridge.RouteKeyUp(e.KeyCode) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Sub ReleasePointerCapture()
            _bridge.ReleaseCapture()
        End Sub

        Public Overrides Sub ClearPointerHover()
            _bridge.ClearHotState()
        End Sub

        ''' <summary>
        ''' Focus loss is passed straight to the bridge, which owns any capture or dropdown state it
        ''' affects.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            _bridge.HostLostFocus()
        End Sub

    End Class

End Namespace
