' Adapts a composition input bridge to the routed participant model by forwarding pointer events
' from the Skia GL control and turning the bridge's answers into routing results. A left-button
' down that the bridge accepts starts a capture, which is mirrored onto the control's Capture
' property. Move, up and leave act only while the bridge reports capture, and up or leave end it,
' while wheel events reach the bridge regardless. Capture state lives in the bridge, so
' HasPointerCapture and Capabilities are recomputed on every read.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports SkiaSharp.Views.Desktop

Namespace Host
    Friend NotInheritable Class DRAVOLIOSkiaCompositionInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        Private ReadOnly _bridge As DRAVOLIOSkiaCompositionInputBridge
        Private ReadOnly _sk As SKGLControl

        Friend Sub New(bridge As DRAVOLIOSkiaCompositionInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))

            _bridge = bridge
            _sk = sk
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Composition"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.Composition
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                ' Built anew on each read so the flags follow the bridge's current capture: while
                ' captured, the participant blocks lower priorities and wants hover sync;
                ' otherwise it takes the wheel only as a fallback.
                Return New DRAVOLIOInputParticipantCapabilities(
                    acceptsWheel:=True,
                    hasCapture:=HasPointerCapture,
                    blocksLowerPriority:=HasPointerCapture,
                    wantsHoverSync:=HasPointerCapture,
                    wheelFallbackOnly:=Not HasPointerCapture)
            End Get
        End Property

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Without capture, moves pass to other participants; while captured, the result asks
            ' for lower participants' hover to be cleared.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            _bridge.PointerMove(args.XPx, args.YPx)
            Return DRAVOLIOInputRoutingResult.HandledResult(
                releaseLowerPointerCaptures:=False,
                clearLowerPointerHover:=True)
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Only the left button can start a capture, and only if the bridge accepts the down at
            ' this point; otherwise the event continues to lower priorities.
            If args.Button <> MouseButtons.Left Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If Not _bridge.PointerDown(args.XPx, args.YPx, args.Button) Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            ' Once the bridge accepts the down, the control's mouse capture is taken and lower
            ' participants are asked to release their own captures.
            SetMouseCapture(True)
            Return DRAVOLIOInputRoutingResult.HandledResult(
                releaseLowerPointerCaptures:=True,
                clearLowerPointerHover:=True)
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Up is consumed only while captured: the bridge finishes the gesture first, then the
            ' control capture is dropped.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            _bridge.PointerUp(args.XPx, args.YPx, args.Button)
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(
                releaseLowerPointerCaptures:=False,
                clearLowerPointerHover:=True)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The bridge alone decides whether the wheel is consumed; a handled wheel leaves lower
            ' hover untouched.
            If Not _bridge.PointerWheel(args.XPx, args.YPx, args.WheelDelta) Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            Return DRAVOLIOInputRoutingResult.HandledResult(
                releaseLowerPointerCaptures:=False,
                clearLowerPointerHover:=False)
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' Leaving the control mid-capture cancels the gesture in the bridge instead of
            ' completing it.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            _bridge.PointerCancel()
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(
                releaseLowerPointerCaptures:=False,
                clearLowerPointerHover:=False)
        End Function

        ''' <summary>
        ''' The Finally clears both the bridge capture and the control capture even if the cancel
        ''' throws, though that exception still reaches the caller.
        ''' </summary>
        Public Overrides Sub ReleasePointerCapture()
            Try
                _bridge.PointerCancel()
            Finally
                _bridge.ClearCapture()
                SetMouseCapture(False)
            End Try
        End Sub

        ''' <summary>
        ''' Unlike ReleasePointerCapture, a failing cancel here is logged and swallowed, and capture
        ''' is still cleared in the Finally.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            Try
                _bridge.PointerCancel()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.Composition.HostLostFocus",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(HostLostFocus))
            Finally
                _bridge.ClearCapture()
                SetMouseCapture(False)
            End Try
        End Sub

        ''' <summary>
        ''' Setting Capture can throw, so failures go to the diagnostics silencer and do not escape
        ''' into input handling.
        ''' </summary>
        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.Composition.SetMouseCapture",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(SetMouseCapture))
            End Try
        End Sub
    End Class
End Namespace
