' Routes left-button drags, hover, wheel and cancel events on the Skia GL surface to an
' application-scroll bridge, and turns each bridge reply into a routing result. Capture state
' lives in the bridge as IsCaptured. This class only mirrors that state onto the SKGLControl's
' Windows mouse capture through SetMouseCapture, switching the two together on down, up, leave and
' release. A press that the bridge accepts starts capture, and PointerUp, PointerLeave,
' ReleasePointerCapture or HostLostFocus ends it. While captured, every move is claimed, even
' outside the area that WantsPointer reports. Failures while setting capture or clearing hover go
' to the exception silencer and are swallowed.
Imports Privarex.UI.Diagnostics
Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms

Namespace Host

#Region "Application Scroll"

    Friend NotInheritable Class DRAVOLIOSkiaApplicationScrollInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' Owns both hit-testing and the capture flag; every capture decision in this class reads
        ''' from it.
        ''' </summary>
        Private ReadOnly _bridge As DRAVOLIOSkiaApplicationScrollInputBridge
        Private ReadOnly _sk As SKGLControl

        Friend Sub New(bridge As DRAVOLIOSkiaApplicationScrollInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _bridge = bridge
            _sk = sk
        End Sub

#Region "Identity"

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ApplicationScroll"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.ApplicationScroll
            End Get
        End Property

#End Region

#Region "Pointer"

        ''' <summary>
        ''' Read live from the bridge on each access, so it reflects a change made by the bridge
        ''' call just before it in the same method.
        ''' </summary>
        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        ''' <summary>
        ''' The first argument is always True. The next three follow capture and the last is its
        ''' inverse: captured gives (True, True, True, True, False), idle gives (True, False, False,
        ''' False, True).
        ''' </summary>
        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                Return New DRAVOLIOInputParticipantCapabilities(
                    True,
                    HasPointerCapture,
                    HasPointerCapture,
                    HasPointerCapture,
                    Not HasPointerCapture)
            End Get
        End Property

        ''' <summary>
        ''' Hit-testing is delegated to the bridge in raw pixel coordinates.
        ''' </summary>
        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.WantsPointer(xPx, yPx)
        End Function

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' Without capture, the pointer must be over a region the bridge wants. With capture,
            ' every move is forwarded, so a drag keeps tracking outside that region.
            If Not HasPointerCapture AndAlso Not _bridge.WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            If _bridge.PointerMove(args.XPx, args.YPx) Then
                ' The fourth flag is read after the bridge call, so it reports capture as it
                ' stands once the move has been processed.
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, HasPointerCapture, False)
            End If

            ' A captured drag claims the move even when the bridge reports no change, so lower
            ' participants see no moves mid-drag.
            If HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' Only left presses can start a scroll interaction; other buttons pass through
            ' untouched.
            If args.Button <> MouseButtons.Left Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' Windows capture is taken only after the bridge accepts the press, which keeps the
            ' control's capture in step with IsCaptured.
            If _bridge.PointerDown(args.XPx, args.YPx, args.Button) Then
                SetMouseCapture(True)
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            ' A release without capture did not start here, so it is left for other participants.
            If Not HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' The bridge's return value is not used. Once captured, any release is claimed and
            ' capture is dropped, whichever button was released.
            _bridge.PointerUp(args.XPx, args.YPx, args.Button)
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            ' Wheel events ignore capture and WantsPointer; the bridge alone decides from the
            ' coordinates and delta.
            If _bridge.PointerWheel(args.XPx, args.YPx, args.WheelDelta) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' Leaving the surface mid-drag cancels the drag instead of completing it. Without
            ' capture, the leave is passed on.
            If Not HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            _bridge.PointerCancel()
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
        End Function

        ''' <summary>
        ''' Finally drops the control's capture even if the bridge's cancel throws; that exception
        ''' still propagates to the caller.
        ''' </summary>
        Public Overrides Sub ReleasePointerCapture()
            Try
                _bridge.PointerCancel()
            Finally
                SetMouseCapture(False)
            End Try
        End Sub

        ''' <summary>
        ''' Errors here are swallowed as diagnostic-only, so a failing bridge cannot stop the host
        ''' from clearing hover on other participants.
        ''' </summary>
        Public Overrides Sub ClearPointerHover()
            Try
                _bridge.PointerLeave()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.ClearHover",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ClearPointerHover")
            End Try
        End Sub

        ''' <summary>
        ''' Same order as the base: capture is cancelled before hover is cleared.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            ReleasePointerCapture()
            ClearPointerHover()
        End Sub

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Setting Capture on the control can throw. The error is recorded through the silencer and
        ''' swallowed so routing continues.
        ''' </summary>
        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.SetMouseCapture",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SetMouseCapture")
            End Try
        End Sub

#End Region

    End Class

#End Region

End Namespace
