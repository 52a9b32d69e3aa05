Imports System.Windows.Forms

Namespace Host

    ''' <summary>
    ''' Public input priority order. ThemeHost routes through this list from highest to lowest.
    ''' </summary>
    Friend Enum DRAVOLIOInputRoutingPriority
        ''' <summary>
        ''' The values leave gaps (100, 200, 250, 300, 350, 400), so a new tier can sit between two
        ''' existing ones without renumbering.
        ''' </summary>
        FloatRuntime = 100
        TopBar = 200
        MainMenuBar = 250
        Composition = 300
        ApplicationScroll = 350
        Controls = 400
    End Enum

    ''' <summary>
    ''' Internal participant contract owned by ThemeHost.
    ''' Existing independent runtimes can implement this contract without changing their public routing APIs.
    ''' </summary>
    Friend Interface IMASInputParticipant

        ''' <summary>
        ''' Used to identify the participant in routing.
        ''' </summary>
        ReadOnly Property Name As String
        ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
        ''' <summary>
        ''' Stays True until ReleasePointerCapture is called, so a participant that never releases
        ''' keeps holding the pointer.
        ''' </summary>
        ReadOnly Property HasPointerCapture As Boolean
        ''' <summary>
        ''' Declares which input scenarios the participant supports so ThemeHost can fan out without stale-state traps.
        ''' IME is intentionally opt-in: participants that do not want Win32 IME messages should omit Win32Ime from the mask.
        ''' </summary>
        ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities

        ''' <summary>
        ''' The coordinates are host pixels. This only answers whether the participant claims the
        ''' point; it must not change state.
        ''' </summary>
        Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean

        ''' <summary>
        ''' These three resets take no arguments. They must clear capture, hover and focus state
        ''' even when none is held.
        ''' </summary>
        Sub ReleasePointerCapture()
        Sub ClearPointerHover()
        Sub HostLostFocus()

        ''' <summary>
        ''' Every input handler returns a routing result instead of acting silently, so the host can
        ''' decide whether to keep fanning the event out.
        ''' </summary>
        Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
        Function PointerLeave() As DRAVOLIOInputRoutingResult
        Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
        Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
        ''' <summary>
        ''' The raw key press and the resolved text string arrive together.
        ''' </summary>
        Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
        ''' <summary>
        ''' Receives Win32 IME WM_* messages before KeyDown/TextInput for participants that explicitly support TSF/IMM composition.
        ''' Participants that do not want IME should omit Win32Ime from Capabilities instead of returning Handled unconditionally.
        ''' </summary>
        Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult

    End Interface

End Namespace
