' Forwards pointer, keyboard, text and IME input to a WinForms controls layer drawn on the Skia
' surface, and turns its replies into routing results. Pointer capture is tracked in two places.
' _captured records that this participant took Windows capture on the SKGLControl after a left
' press, while the layer reports its own capture through HasPointerCaptureInternal, and
' HasPointerCapture is true if either holds. ReleasePointerCapture reconciles the two: it asks the
' layer to cancel, then drops Windows capture if either side had it. IME handling needs a theme
' context from the ThemeHost. Failures in that lookup, in IME dispatch, in capture changes and in
' focus-loss handling go to the exception silencer.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms

Namespace Host

#Region "Controls"

    Friend NotInheritable Class DRAVOLIOSkiaControlsInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        ''' <summary>
        ''' Does the hit-testing and dispatch. HasPointerCaptureInternal and
        ''' CancelPointerCaptureInternal are the layer's side of capture.
        ''' </summary>
        Private ReadOnly _controls As DRAVOLIOSkiaWinFormsControlsLayer

        ''' <summary>
        ''' Set only after a left press leaves the layer capturing. Cleared only in
        ''' ReleasePointerCapture, which also releases the control's capture.
        ''' </summary>
        Private _captured As Boolean

        Friend Sub New(sk As SKGLControl, host As ThemeHost, controls As DRAVOLIOSkiaWinFormsControlsLayer)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))
            _sk = sk
            _host = host
            _controls = controls
        End Sub

#Region "Identity"

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Controls"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.Controls
            End Get
        End Property

#End Region

#Region "Pointer"

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _captured OrElse _controls.HasPointerCaptureInternal
            End Get
        End Property

        ''' <summary>
        ''' Fixed apart from the second argument, which follows HasPointerCapture. The first and
        ''' fourth are always True, and the third and fifth are always False.
        ''' </summary>
        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                Return New DRAVOLIOInputParticipantCapabilities(
                    True,
                    HasPointerCapture,
                    False,
                    True,
                    False)
            End Get
        End Property

        ''' <summary>
        ''' Moves never continue routing: the result always comes from HandledResult, with the
        ''' second flag set only when the layer reacted.
        ''' </summary>
        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Dim handled = _controls.ProcessMouseMove(args.XPx, args.YPx)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, handled, False, False, False)
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The button reaches the layer as its integer MouseButtons value.
            Dim handled = _controls.ProcessMouseDown(args.XPx, args.YPx, CInt(args.Button))
            ' After dispatch, a left press that left the layer capturing takes Windows capture.
            ' Otherwise, if capture is still recorded but this press made the layer drop it, both
            ' sides are released so they stay consistent.
            If args.Button = MouseButtons.Left AndAlso _controls.HasPointerCaptureInternal Then
                _captured = True
                SetMouseCapture(True)
            ElseIf _captured AndAlso Not _controls.HasPointerCaptureInternal Then
                ReleasePointerCapture()
            End If
            Return DRAVOLIOInputRoutingResult.HandledResult(True, handled, False, False, False)
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The release is dispatched before capture is dropped, so the layer processes it while
            ' still capturing.
            Dim handled = _controls.ProcessMouseUp(args.XPx, args.YPx, CInt(args.Button))
            ' After a captured drag ends, a move at the release point refreshes hover for whatever
            ' now lies under the pointer. Either dispatch reporting a change marks the result.
            If _captured Then
                ReleasePointerCapture()
                handled = _controls.ProcessMouseMove(args.XPx, args.YPx) OrElse handled
            End If
            Return DRAVOLIOInputRoutingResult.HandledResult(True, handled, False, False, False)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Unlike moves, unhandled wheel events continue routing to later participants.
            If _controls.ProcessMouseWheel(args.XPx, args.YPx, args.WheelDelta) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' While captured, leaving the surface is claimed without telling the layer, so the
            ' drag is not interrupted by the leave.
            If _captured Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, False, False)
            End If
            Dim handled = _controls.ProcessMouseLeave()
            Return DRAVOLIOInputRoutingResult.HandledResult(True, handled, False, False, False)
        End Function

        Public Overrides Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            ' In WinForms, SuppressKeyPress also stops the matching KeyPress character from being
            ' generated, so a handled key cannot arrive again as text.
            If _controls.ProcessKeyDown(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            If _controls.ProcessKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            ' A Nothing text is passed to the layer as an empty string.
            If _controls.ProcessTextInput(If(text, String.Empty)) Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult
            ' Without a layer object there is nothing to receive IME messages, so they pass on.
            If _controls Is Nothing OrElse _controls.Layer Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            Dim ctx As DRAVOLIOThemeContext = Nothing
            Try
                ' A failed context lookup is treated the same as no context, and the message
                ' continues routing.
                ctx = _host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Controls.TryGetContext",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Win32ImeMessage")
                ctx = Nothing
            End Try

            If ctx Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            Dim handled As Boolean = False
            Try
                ' The raw message fields go straight to the layer. An exception counts as not
                ' handled.
                handled = _controls.Layer.Win32ImeMessage(ctx, m.HWnd, m.Msg, m.WParam, m.LParam)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Controls.Win32ImeMessage",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Win32ImeMessage")
                handled = False
            End Try

            If handled Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Sub ReleasePointerCapture()
            ' The layer cancels first. An exception there is swallowed and treated as nothing
            ' released.
            Dim released As Boolean = False
            Try
                released = _controls.CancelPointerCaptureInternal()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Controls.CancelPointerCapture",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ReleasePointerCapture")
            End Try

            ' Windows capture is dropped if either this participant or the layer had capture;
            ' otherwise the control's capture is left untouched.
            If _captured OrElse released Then
                _captured = False
                SetMouseCapture(False)
            End If
        End Sub

        Public Overrides Sub ClearPointerHover()
            ' Reuses the mouse-leave path and discards its result. Unlike the other layer calls,
            ' exceptions are not caught here.
            _controls.ProcessMouseLeave()
        End Sub

        Public Overrides Sub HostLostFocus()
            ' Capture is released before the layer hears about focus loss. Hover is not cleared
            ' here, unlike in the base sequence.
            ReleasePointerCapture()
            Try
                _controls.ProcessHostLostFocus()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Controls.HostLostFocus",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "HostLostFocus")
            End Try
        End Sub

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Setting Capture on the control can throw. The error is recorded and swallowed so routing
        ''' continues.
        ''' </summary>
        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Controls.SetMouseCapture",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SetMouseCapture")
            End Try
        End Sub

#End Region

    End Class

#End Region

End Namespace
