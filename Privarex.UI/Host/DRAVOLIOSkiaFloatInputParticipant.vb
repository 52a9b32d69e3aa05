' Routes pointer, keyboard, text and IME input to floating surfaces through a float bridge. While
' a float is interactive it gets first refusal, and a blocking float absorbs whatever it declines.
' Most handlers follow the same ladder: pass the event on unless HasInteractiveInput, let the
' bridge route it, and if the bridge declines while HasBlockingInput is true, claim the event
' anyway so nothing beneath reacts. Pointer pixels are converted to an SKPoint before reaching the
' bridge. A left press the bridge accepts sets _captured and takes Windows capture on the
' SKGLControl; left releases, ReleasePointerCapture and HostLostFocus undo it.
' _pointerWasOwnedByFloat carries over between moves so that entering a float can ask for lower
' hover to be cleared.
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace Host

#Region "Float"

    Friend NotInheritable Class DRAVOLIOSkiaFloatInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        Private ReadOnly _bridge As DRAVOLIOSkiaFloatInputBridge
        Private ReadOnly _sk As SKGLControl

        ''' <summary>
        ''' True after a move that a float routed or a blocking float absorbed. It is reset when a
        ''' move passes through, when no float is interactive, and on focus loss.
        ''' </summary>
        Private _pointerWasOwnedByFloat As Boolean
        ''' <summary>
        ''' Set only by a left press the bridge accepted, and the sole source of HasPointerCapture.
        ''' </summary>
        Private _captured As Boolean

        Friend Sub New(bridge As DRAVOLIOSkiaFloatInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _bridge = bridge
            _sk = sk
        End Sub

#Region "Identity"

        Public Overrides ReadOnly Property Name As String
            Get
                Return "FloatRuntime"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.FloatRuntime
            End Get
        End Property

        ''' <summary>
        ''' Queried from the bridge on every access, so the answer can change between two reads in
        ''' the same handler.
        ''' </summary>
        Friend ReadOnly Property HasInteractiveInput As Boolean
            Get
                Return _bridge.HasInteractiveFloat()
            End Get
        End Property

        Friend ReadOnly Property HasBlockingInput As Boolean
            Get
                Return _bridge.HasBlockingFloat()
            End Get
        End Property

#End Region

#Region "Pointer"

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _captured
            End Get
        End Property

        ''' <summary>
        ''' The first argument follows interactivity and the second follows capture. The third and
        ''' fourth are forced True while captured, so a drag keeps them even if the float stops
        ''' reporting blocking or interactive. The last is always False.
        ''' </summary>
        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                Dim hasInteractive = Me.HasInteractiveInput
                Dim hasBlocking = Me.HasBlockingInput
                Return New DRAVOLIOInputParticipantCapabilities(
                    hasInteractive,
                    _captured,
                    hasBlocking OrElse _captured,
                    hasInteractive OrElse _captured,
                    False)
            End Get
        End Property

        ''' <summary>
        ''' Asks the bridge about ownership directly, without checking HasInteractiveInput first.
        ''' </summary>
        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.IsPointerOwnedByFloat(ToSurfacePointPx(xPx, yPx))
        End Function

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not Me.HasInteractiveInput Then
                _pointerWasOwnedByFloat = False
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            Dim result As DRAVOLIOFloatPointerMoveRoutingResult = _bridge.RoutePointerMove(ToSurfacePointPx(args.XPx, args.YPx))
            If result.Handled Then
                ' enteredFloat is true only on the first owned move after a move that was not
                ' owned. For example, a pointer crossing from the page onto a float invalidates
                ' and clears lower hover on that first move. Later moves inside the float
                ' invalidate only when the bridge reports VisualChanged, and never clear lower
                ' hover.
                Dim enteredFloat As Boolean = Not _pointerWasOwnedByFloat
                _pointerWasOwnedByFloat = True
                Return OwnsSurfaceResult(result.VisualChanged OrElse enteredFloat, enteredFloat)
            End If

            ' A blocking float claims moves even outside any float, but raises the invalidate and
            ' hover-clear flags only on the first such move.
            If Me.HasBlockingInput Then
                Dim enteredFloatOnBlockedSurface As Boolean = Not _pointerWasOwnedByFloat
                _pointerWasOwnedByFloat = True
                Return OwnsSurfaceResult(enteredFloatOnBlockedSurface, enteredFloatOnBlockedSurface)
            End If

            ' The pointer is off all floats and nothing blocks, so the next owned move counts as
            ' an entry again.
            _pointerWasOwnedByFloat = False
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' Only the left button takes capture. Other buttons the bridge accepts are still
            ' owned, but without capture.
            If _bridge.RoutePointerDown(ToSurfacePointPx(args.XPx, args.YPx), args.Button) Then
                If args.Button = MouseButtons.Left Then
                    _captured = True
                    SetMouseCapture(True)
                End If
                Return OwnsSurfaceResult()
            End If

            ' A blocking float swallows presses the bridge declined, so controls underneath get no
            ' clicks.
            If Me.HasBlockingInput Then
                Return OwnsSurfaceResult()
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' With no interactive float, any leftover capture is dropped before the release is
            ' passed on, so capture cannot outlive the interactive state.
            If Not Me.HasInteractiveInput Then
                ReleasePointerCapture()
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            If _bridge.RoutePointerUp(ToSurfacePointPx(args.XPx, args.YPx), args.Button) Then
                ' Capture ends only on a left release; a handled release of another button keeps
                ' an ongoing drag captured.
                If args.Button = MouseButtons.Left Then
                    ReleasePointerCapture()
                End If
                Return OwnsSurfaceResult()
            End If

            ' A left release ends the drag even when the bridge does not handle it.
            If args.Button = MouseButtons.Left Then
                ReleasePointerCapture()
            End If

            If Me.HasBlockingInput Then
                Return OwnsSurfaceResult()
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' The wheel delta is passed unchanged, with the point converted like every other
            ' pointer event.
            If _bridge.RoutePointerWheel(ToSurfacePointPx(args.XPx, args.YPx), args.WheelDelta) Then
                Return OwnsSurfaceResult()
            End If

            If Me.HasBlockingInput Then
                Return OwnsSurfaceResult()
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

#Region "Keyboard"

        Public Overrides Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' A handled key sets SuppressKeyPress, so WinForms generates no character for it
            ' afterwards.
            If _bridge.RouteKeyDown(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            ' A blocking float marks the key handled but leaves SuppressKeyPress False, so the
            ' WinForms character event is still generated and meets the same blocking check in
            ' TextInput.
            If Me.HasBlockingInput Then
                e.Handled = True
                e.SuppressKeyPress = False
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            If _bridge.RouteKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            If Me.HasBlockingInput Then
                e.Handled = True
                e.SuppressKeyPress = False
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' A Nothing text reaches the bridge as an empty string.
            If _bridge.RouteTextInput(If(text, String.Empty)) Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            If Me.HasBlockingInput Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

#Region "IME"

        Public Overrides Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult
            If Not Me.HasInteractiveInput Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' The whole Message is handed to the bridge, which decides whether a float consumes
            ' it.
            If _bridge.RouteWin32ImeMessage(m) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            If Me.HasBlockingInput Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

#Region "Lifecycle"

        Public Overrides Sub ReleasePointerCapture()
            ' Only touches Windows capture when this participant took it, so repeated calls are
            ' harmless.
            If _captured Then
                _captured = False
                SetMouseCapture(False)
            End If
        End Sub

        ''' <summary>
        ''' Float ownership is forgotten first. Finally releases capture even if the bridge's
        ''' HostLostFocus throws, though that exception still propagates.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            _pointerWasOwnedByFloat = False
            Try
                _bridge.HostLostFocus()
            Finally
                ReleasePointerCapture()
            End Try
        End Sub

#End Region

#Region "Helpers"

        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Float.SetMouseCapture",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SetMouseCapture")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the result for a surface a float owns. The third argument is always True, and
        ''' both optional flags default to True, so the argument-free form used for presses,
        ''' releases and wheel both invalidates and clears lower hover.
        ''' </summary>
        Private Shared Function OwnsSurfaceResult(Optional requiresInvalidate As Boolean = True,
                                                  Optional clearLowerPointerHover As Boolean = True) As DRAVOLIOInputRoutingResult
            Return DRAVOLIOInputRoutingResult.HandledResult(
                True,
                requiresInvalidate,
                True,
                clearLowerPointerHover,
                False)
        End Function

        ''' <summary>
        ''' Integer pixels become floats with no offset or scaling, so the bridge receives the same
        ''' coordinates the host reported.
        ''' </summary>
        Private Shared Function ToSurfacePointPx(xPx As Integer, yPx As Integer) As SKPoint
            Return New SKPoint(CSng(xPx), CSng(yPx))
        End Function

#End Region

    End Class

#End Region

End Namespace
