' Provides the default IMASInputParticipant that the Skia input participants inherit, so each one
' overrides only the events it handles. Name and Priority must be supplied. Every other member
' defaults to inert behavior: no capture, no capabilities, no interest in any pixel, empty release
' and hover hooks, and event handlers that return ContinueRouting so the input passes to the next
' participant. HostLostFocus is the one default with behavior. It calls ReleasePointerCapture and
' then ClearPointerHover, so a subclass that overrides either hook takes part in focus loss
' without overriding HostLostFocus itself.
Imports System.Windows.Forms

Namespace Host

#Region "Base"

    Friend MustInherit Class DRAVOLIOSkiaInputParticipantBase
        Implements IMASInputParticipant

#Region "Identity"

        Public MustOverride ReadOnly Property Name As String Implements IMASInputParticipant.Name

        Public MustOverride ReadOnly Property Priority As DRAVOLIOInputRoutingPriority Implements IMASInputParticipant.Priority

#End Region

#Region "Pointer"

        ''' <summary>
        ''' A subclass that takes Windows capture should override this so callers can see the
        ''' capture; the default reports none.
        ''' </summary>
        Public Overridable ReadOnly Property HasPointerCapture As Boolean _
            Implements IMASInputParticipant.HasPointerCapture
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities _
            Implements IMASInputParticipant.Capabilities
            Get
                ' A participant that does not override this advertises no capabilities at all.
                Return DRAVOLIOInputParticipantCapabilities.None()
            End Get
        End Property

        ''' <summary>
        ''' Returning False means a participant that does not override this is never chosen by
        ''' hit-test.
        ''' </summary>
        Public Overridable Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean _
            Implements IMASInputParticipant.WantsPointer
            Return False
        End Function

        Public Overridable Sub ReleasePointerCapture() _
            Implements IMASInputParticipant.ReleasePointerCapture
        End Sub

        Public Overridable Sub ClearPointerHover() _
            Implements IMASInputParticipant.ClearPointerHover
        End Sub

        ''' <summary>
        ''' Release comes before hover clearing, so a hover reset never runs while capture is still
        ''' held.
        ''' </summary>
        Public Overridable Sub HostLostFocus() _
            Implements IMASInputParticipant.HostLostFocus
            ReleasePointerCapture()
            ClearPointerHover()
        End Sub

        ''' <summary>
        ''' The arguments are ignored, so these defaults accept Nothing and simply pass the event
        ''' on.
        ''' </summary>
        Public Overridable Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.PointerMove
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.PointerDown
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.PointerUp
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.PointerWheel
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function PointerLeave() As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.PointerLeave
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

#Region "Keyboard"

        Public Overridable Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.KeyDown
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.KeyUp
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overridable Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.TextInput
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

#Region "IME"

        ''' <summary>
        ''' Unhandled IME messages continue routing unless a subclass claims them.
        ''' </summary>
        Public Overridable Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult _
            Implements IMASInputParticipant.Win32ImeMessage
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

#End Region

    End Class

#End Region

End Namespace
