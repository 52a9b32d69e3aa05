' Routes WinForms pointer, wheel, key, text and IME input from one SKGLControl to a list of input
' participants, visiting them in ascending numeric priority until one asks to stop. Each
' participant's result is applied by ApplyResult, which can release captures, clear or refresh
' hover on later participants, and request a repaint. Pointer down, up and top-level moves first
' offer the event to the MainMenuBar participant when no earlier participant owns the point.
' SyncMouseFromCursor builds synthetic moves from the cursor position and skips repeats through a
' remembered point and target. Every participant call is wrapped so an exception is logged and
' routing continues.
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp.Views.Desktop

Imports Privarex.UI.Diagnostics

#End Region

Namespace Host

''' <summary>
''' Coordinates Skia input-consumer participation inside one DRAVOLIOSystem host.
''' It owns root priority ordering, capture/hover cleanup, and stop/clear/refresh
''' result handling so MainSkiaContainer remains the thin WinForms event adapter.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaInputRoutingPipeline
    ''' <summary>
    ''' Used only to map the screen cursor into client pixels and to read the client size for the
    ''' inside-host test.
    ''' </summary>
    Private ReadOnly _sk As SKGLControl
    ''' <summary>
    ''' Polled before every sync and move; while it reports True, pointer moves only clear hover and
    ''' never reach a participant.
    ''' </summary>
    Private ReadOnly _resizePulseProvider As Func(Of Boolean)
    Private ReadOnly _invalidate As Action
    ''' <summary>
    ''' Kept sorted by ascending numeric priority with at most one participant per priority; routing
    ''' order and every "below" or "higher" test depend on this.
    ''' </summary>
    Private ReadOnly _participants As New List(Of IMASInputParticipant)

    ''' <summary>
    ''' Records which kind of destination the last synced cursor point went to, so a repeat of the
    ''' same point is skipped only when the destination also matches.
    ''' </summary>
    Private Enum MouseSyncTarget
        None = 0
        ResizePulse = 1
        OutsideHost = 2
        FloatRuntime = 3
        TopBar = 4
        Controls = 5
    End Enum

    ''' <summary>
    ''' Cleared by ForceReleaseAllCapture and HostLostFocus so the next sync re-routes even when the
    ''' cursor has not moved.
    ''' </summary>
    Private _hasLastSyncedMousePoint As Boolean
    Private _lastSyncedMousePoint As Point
    Private _lastSyncedMouseTarget As MouseSyncTarget = MouseSyncTarget.None

    Friend Sub New(
        sk As SKGLControl,
        resizePulseProvider As Func(Of Boolean),
        invalidate As Action)

        If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))

        _sk = sk
        ' Missing callbacks are replaced with no-ops, so later calls never need a null check: no
        ' resize pulse and no repaint.
        _resizePulseProvider = If(resizePulseProvider, Function() False)
        _invalidate = If(invalidate, Sub() Return)
    End Sub

    Friend Sub Register(participant As IMASInputParticipant)
        If participant Is Nothing Then Throw New ArgumentNullException(NameOf(participant))

        ' Rejects a duplicate priority before adding, because ParticipantAt and the priority
        ' comparisons assume each priority names one participant.
        For Each existing In _participants
            If existing.Priority = participant.Priority Then
                Throw New InvalidOperationException("An input participant is already registered for priority " & participant.Priority.ToString() & ".")
            End If
        Next

        _participants.Add(participant)
        ' Ascending sort: registering priorities 3 then 1 leaves the list as 1, 3, so 1 is visited
        ' first on every route.
        _participants.Sort(Function(a, b) CInt(a.Priority) - CInt(b.Priority))
    End Sub

    ''' <summary>
    ''' True when any participant reports capture; a throwing participant counts as not capturing.
    ''' </summary>
    Friend ReadOnly Property HasPointerCapture As Boolean
        Get
            For Each participant In _participants
                If SafeHasPointerCapture(participant) Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Drops capture and hover on all participants and forgets the last sync, so the next
    ''' SyncMouseFromCursor rebuilds hover from scratch.
    ''' </summary>
    Friend Sub ForceReleaseAllCapture()
        For Each participant In _participants
            SafeReleaseCapture(participant)
            SafeClearHover(participant)
        Next
        _hasLastSyncedMousePoint = False
        RequestInvalidate()
    End Sub

    Friend Sub HostLostFocus()
        For Each participant In _participants
            Try
                participant.HostLostFocus()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.HostLostFocus." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        Next
        _hasLastSyncedMousePoint = False
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Synthesizes a move from the current cursor position and returns True when something was
    ''' routed or hover was cleared. Nothing is synced while a participant holds capture, so an
    ''' active drag is not disturbed by synthetic moves.
    ''' </summary>
    Friend Function SyncMouseFromCursor(Optional force As Boolean = False) As Boolean
        If HasPointerCapture Then Return False

        Dim pointPx As Point
        Try
            ' A failure here (for example a disposed control) is logged and reported as nothing
            ' synced.
            pointPx = _sk.PointToClient(Cursor.Position)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.SyncMouseFromCursor.PointToClient", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        End Try

        ' During a resize pulse, hover is cleared from the TopBar priority onward and no
        ' participant sees the move; the same point is not processed twice in a row.
        If IsResizePulseActive() Then
            If ShouldSkipMouseSync(pointPx, MouseSyncTarget.ResizePulse) Then Return False
            ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
            MarkMouseSync(pointPx, MouseSyncTarget.ResizePulse)
            RequestInvalidate()
            Return True
        End If

        ' Right and bottom edges are exclusive: with an 800-pixel-wide client, X = 799 is inside
        ' and X = 800 is outside.
        Dim inside As Boolean =
            pointPx.X >= 0 AndAlso
            pointPx.Y >= 0 AndAlso
            pointPx.X < _sk.ClientSize.Width AndAlso
            pointPx.Y < _sk.ClientSize.Height

        ' Outside the client area only hover is cleared; force does not bypass the repeat check
        ' here, only in the inside branch below.
        If Not inside Then
            If ShouldSkipMouseSync(pointPx, MouseSyncTarget.OutsideHost) Then Return False
            ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
            MarkMouseSync(pointPx, MouseSyncTarget.OutsideHost)
            RequestInvalidate()
            Return True
        End If

        ' The target is resolved before the skip test, so the same point is routed again when the
        ' participant that would receive it has changed.
        Dim target As MouseSyncTarget = ResolveMouseSyncTarget(pointPx.X, pointPx.Y)
        If Not force AndAlso ShouldSkipMouseSync(pointPx, target) Then Return False

        ' Buttons none and delta zero mark this as a plain hover move.
        Dim args As New DRAVOLIOSkiaPointerInputArgs(
            pointPx.X,
            pointPx.Y,
            MouseButtons.None,
            0,
            Cursor.Position)

        RoutePointerMove(args)
        ' Recorded after routing, so a skip in the next call compares against what was actually
        ' delivered.
        MarkMouseSync(pointPx, target)
        Return True
    End Function

    ''' <summary>
    ''' Entry point for real mouse moves; unlike SyncMouseFromCursor it does not update the
    ''' remembered sync point.
    ''' </summary>
    Friend Function RoutePointerMove(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
        If args Is Nothing Then Return False

        If IsResizePulseActive() Then
            ClearPointerHoverFrom(DRAVOLIOInputRoutingPriority.TopBar)
            RequestInvalidate()
            Return True
        End If

        ' Nothing as startAfter means a top-level route, which enables the MainMenuBar pre-route
        ' inside the core.
        Return RoutePointerMoveCore(args, Nothing)
    End Function

    Friend Function RoutePointerDown(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
        If args Is Nothing Then Return False

        Dim handledBefore As Boolean = False
        ' When the MainMenuBar pre-route consumes the event, its Handled value is the answer and
        ' the normal loop is not run.
        If TryRouteMainMenuBarBeforeFloat(
            args,
            Function(participant) SafePointerDown(participant, args),
            handledBefore) Then
            Return handledBefore
        End If

        ' Returns Handled only from the participant that stops routing; if none stops, the event
        ' is reported unhandled even if some participant set Handled.
        For Each participant In OrderedParticipants()
            Dim result = SafePointerDown(participant, args)
            If ApplyResult(participant, result, args) Then Return result.Handled
        Next

        Return False
    End Function

    Friend Function RoutePointerUp(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
        If args Is Nothing Then Return False

        Dim handledBefore As Boolean = False
        If TryRouteMainMenuBarBeforeFloat(
            args,
            Function(participant) SafePointerUp(participant, args),
            handledBefore) Then
            Return handledBefore
        End If

        For Each participant In OrderedParticipants()
            Dim result = SafePointerUp(participant, args)
            If ApplyResult(participant, result, args) Then Return result.Handled
        Next

        Return False
    End Function

    ''' <summary>
    ''' Offers the wheel in four passes: participants that block lower priorities, then ones holding
    ''' capture, then normal wheel consumers, then fallback-only ones. Each pass keeps priority
    ''' order, and the routed list ensures no participant receives the same wheel event twice.
    ''' </summary>
    Friend Function RoutePointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As Boolean
        If args Is Nothing Then Return False

        Dim routed As New List(Of IMASInputParticipant)()

        For Each participant In OrderedParticipants()
            ' Capabilities are re-read in each pass, so a participant that changes its flags
            ' during delivery is judged by its current flags.
            Dim caps = SafeCapabilities(participant)
            ' A blocking participant gets the wheel before any capturing one, even when the
            ' capturing participant has a lower numeric priority.
            If caps.AcceptsWheel AndAlso caps.BlocksLowerPriority Then
                routed.Add(participant)
                Dim result = SafePointerWheel(participant, args, caps)
                If ApplyResult(participant, result, args) Then Return result.Handled
            End If
        Next

        For Each participant In OrderedParticipants()
            If AlreadyRouted(routed, participant) Then Continue For
            Dim caps = SafeCapabilities(participant)
            If caps.AcceptsWheel AndAlso caps.HasCapture Then
                routed.Add(participant)
                Dim result = SafePointerWheel(participant, args, caps)
                If ApplyResult(participant, result, args) Then Return result.Handled
            End If
        Next

        For Each participant In OrderedParticipants()
            If AlreadyRouted(routed, participant) Then Continue For
            Dim caps = SafeCapabilities(participant)
            If caps.AcceptsWheel AndAlso Not caps.WheelFallbackOnly Then
                routed.Add(participant)
                Dim result = SafePointerWheel(participant, args, caps)
                If ApplyResult(participant, result, args) Then Return result.Handled
            End If
        Next

        For Each participant In OrderedParticipants()
            If AlreadyRouted(routed, participant) Then Continue For
            Dim caps = SafeCapabilities(participant)
            ' Fallback-only consumers are reached only when every earlier candidate continued
            ' routing.
            If caps.AcceptsWheel AndAlso caps.WheelFallbackOnly Then
                routed.Add(participant)
                Dim result = SafePointerWheel(participant, args, caps)
                If ApplyResult(participant, result, args) Then Return result.Handled
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' If no participant stops routing, the leave is still reported as handled and a repaint is
    ''' requested so hover visuals disappear.
    ''' </summary>
    Friend Function RoutePointerLeave() As Boolean
        For Each participant In OrderedParticipants()
            Dim result = SafePointerLeave(participant)
            If ApplyResult(participant, result, Nothing) Then Return result.Handled
        Next

        RequestInvalidate()
        Return True
    End Function

    Friend Function RouteKeyDown(e As KeyEventArgs) As Boolean
        If e Is Nothing Then Return False

        For Each participant In OrderedParticipants()
            Dim result = SafeKeyDown(participant, e)
            If ApplyResult(participant, result, Nothing) Then Return result.Handled
        Next

        Return False
    End Function

    Friend Function RouteKeyUp(e As KeyEventArgs) As Boolean
        If e Is Nothing Then Return False

        For Each participant In OrderedParticipants()
            Dim result = SafeKeyUp(participant, e)
            If ApplyResult(participant, result, Nothing) Then Return result.Handled
        Next

        Return False
    End Function

    ''' <summary>
    ''' Delivers one printable character as a string; any control character, including Backspace,
    ''' Tab, Enter and Escape (all of which Char.IsControl also rejects), returns False so key
    ''' handlers keep them.
    ''' </summary>
    Friend Function RouteTextInput(e As KeyPressEventArgs) As Boolean
        If e Is Nothing Then Return False
        Select Case e.KeyChar
            Case ChrW(Keys.Back), ChrW(Keys.Tab), ChrW(Keys.LineFeed), ChrW(Keys.Enter), ChrW(Keys.Escape)
                Return False
            Case Else
                If Char.IsControl(e.KeyChar) Then Return False
        End Select

        Dim text = e.KeyChar.ToString()

        For Each participant In OrderedParticipants()
            Dim result = SafeTextInput(participant, e, text)
            If ApplyResult(participant, result, Nothing) Then Return result.Handled
        Next

        Return False
    End Function

    Friend Function RouteWin32ImeMessage(m As Message) As Boolean
        Select Case m.Msg
            ' Only the three message numbers in this inclusive range are routed; every other
            ' message returns False without touching participants.
            Case &H10D To &H10F
                ' WM_IME_STARTCOMPOSITION, WM_IME_ENDCOMPOSITION, WM_IME_COMPOSITION

                For Each participant In OrderedParticipants()
                    Dim result = SafeWin32ImeMessage(participant, m)
                    If ApplyResult(participant, result, Nothing) Then Return result.Handled
                Next

        End Select

        Return False
    End Function

    ''' <summary>
    ''' When startAfter is set, only participants with a numerically greater priority are visited;
    ''' ApplyResult uses this to refresh hover beneath the participant that asked for it, and the
    ''' MainMenuBar pre-route is skipped in that case.
    ''' </summary>
    Private Function RoutePointerMoveCore(
        args As DRAVOLIOSkiaPointerInputArgs,
        startAfter As DRAVOLIOInputRoutingPriority?) As Boolean

        If Not startAfter.HasValue Then
            Dim handledBefore As Boolean = False
            If TryRouteMainMenuBarBeforeFloat(
                args,
                Function(participant) SafePointerMove(participant, args),
                handledBefore) Then
                Return handledBefore
            End If
        End If

        For Each participant In OrderedParticipants()
            If startAfter.HasValue AndAlso CInt(participant.Priority) <= CInt(startAfter.Value) Then
                Continue For
            End If

            ' Each dispatch is timed and recorded with its handled and invalidate flags; a null
            ' result records both as False.
            Dim dispatchUtc = DRAVOLIOFrameDiagnostics.Timestamp()
            Dim result = SafePointerMove(participant, args)
            DRAVOLIOFrameDiagnostics.RecordInputRoute(
                participant.Name,
                dispatchUtc,
                result IsNot Nothing AndAlso result.Handled,
                result IsNot Nothing AndAlso result.RequiresInvalidate)
            If ApplyResult(participant, result, args) Then Return result.Handled
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns True when the MainMenuBar participant took the event and asked to stop, with handled
    ''' carrying its Handled value. Returns False when no MainMenuBar participant is registered, it
    ''' does not qualify, or it continues routing; the normal loop then runs and visits that
    ''' participant again at its own slot.
    ''' </summary>
    Private Function TryRouteMainMenuBarBeforeFloat(
        args As DRAVOLIOSkiaPointerInputArgs,
        route As Func(Of IMASInputParticipant, DRAVOLIOInputRoutingResult),
        ByRef handled As Boolean) As Boolean

        handled = False
        If args Is Nothing OrElse route Is Nothing Then Return False

        ' TopBar is only a priority-2 input consumer, but MainMenuBar is a
        ' child renderer with event structure.  Let Skia event bubbling own
        ' MainMenuBar/submenu clicks before any priority-1 FloatRuntime dialog
        ' can consume the same coordinate. The normal priority loop remains the
        ' fallback when MainMenuBar does not own the pointer event.
        Dim mainMenuBar = ParticipantAt(DRAVOLIOInputRoutingPriority.MainMenuBar)
        If Not ShouldRouteMainMenuBarBeforeFloat(mainMenuBar, args) Then Return False

        Dim result = route(mainMenuBar)
        If Not ApplyResult(mainMenuBar, result, args) Then Return False

        handled = result IsNot Nothing AndAlso result.Handled
        Return True
    End Function

    Private Function ShouldRouteMainMenuBarBeforeFloat(
        participant As IMASInputParticipant,
        args As DRAVOLIOSkiaPointerInputArgs) As Boolean

        ' Capture wins outright: a participant that holds capture gets the event even if a
        ' higher-priority participant would want the point.
        If participant Is Nothing OrElse args Is Nothing Then Return False

        Dim caps = SafeCapabilities(participant)
        If caps.HasCapture Then Return True
        If Not SafeWantsPointer(participant, args.XPx, args.YPx) Then Return False

        ' MainMenuBar is a tree child of TopBar with event structure, but in the
        ' current host it also gets a direct root participant slot.  Let priority
        ' 1-3 controls/FloatRuntime keep modal ownership while TopBar still has
        ' room for MainMenuBar/submenu dispatch.
        Return Not HasHigherPriorityPointerOwner(participant.Priority, args)
    End Function

    ''' <summary>
    ''' True when any participant with a numerically lower priority than the given one holds
    ''' capture, blocks lower priorities, or wants the point. Any of these keeps the event in the
    ''' normal ordered loop.
    ''' </summary>
    Private Function HasHigherPriorityPointerOwner(
        priority As DRAVOLIOInputRoutingPriority,
        args As DRAVOLIOSkiaPointerInputArgs) As Boolean

        If args Is Nothing Then Return False

        For Each participant In OrderedParticipants()
            If participant Is Nothing OrElse Not CInt(participant.Priority) < CInt(priority) Then Continue For

            Dim caps = SafeCapabilities(participant)
            ' Capture or blocking counts regardless of the point, so a modal owner keeps the event
            ' even when the pointer is outside it.
            If caps.HasCapture OrElse caps.BlocksLowerPriority Then Return True

            If SafeWantsPointer(participant, args.XPx, args.YPx) Then Return True
        Next

        Return False
    End Function

    Private Shared Function SafeHasPointerCapture(participant As IMASInputParticipant) As Boolean
        If participant Is Nothing Then Return False

        Try
            Return participant.HasPointerCapture
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.HasPointerCapture." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        End Try
    End Function

    Private Shared Function SafeWantsPointer(participant As IMASInputParticipant, xPx As Integer, yPx As Integer) As Boolean
        If participant Is Nothing Then Return False

        Try
            Return participant.WantsPointer(xPx, yPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.WantsPointer." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        End Try
    End Function

    Private Shared Function SafeCapabilities(participant As IMASInputParticipant) As DRAVOLIOInputParticipantCapabilities
        ' Null or throwing participants and null capabilities all fall back to None(), so callers
        ' can read flags without a null check.
        If participant Is Nothing Then Return DRAVOLIOInputParticipantCapabilities.None()

        Try
            Dim caps = participant.Capabilities
            If caps Is Nothing Then Return DRAVOLIOInputParticipantCapabilities.None()
            Return caps
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.Capabilities." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputParticipantCapabilities.None()
        End Try
    End Function

    Private Shared Function AlreadyRouted(routed As List(Of IMASInputParticipant), participant As IMASInputParticipant) As Boolean
        If routed Is Nothing OrElse participant Is Nothing Then Return False
        For Each item In routed
            ' Compares by reference, so two distinct participants are never treated as the same
            ' one.
            If ReferenceEquals(item, participant) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies a participant's result in a fixed order: release lower captures, clear lower hover,
    ''' re-route the move to lower participants, then request a repaint. It returns StopRouting, so
    ''' a null result lets the caller continue with the next participant.
    ''' </summary>
    Private Function ApplyResult(
        participant As IMASInputParticipant,
        result As DRAVOLIOInputRoutingResult,
        pointerArgs As DRAVOLIOSkiaPointerInputArgs) As Boolean

        If result Is Nothing Then Return False

        If result.ReleaseLowerPointerCaptures Then
            ' "Lower" means numerically greater priority; the caller itself and everything before
            ' it keep their capture.
            ReleasePointerCapturesBelow(participant.Priority)
        End If

        If result.ClearLowerPointerHover Then
            ClearPointerHoverBelow(participant.Priority)
        End If

        ' Only pointer routes pass args; key, text, IME and leave routes pass Nothing, so this
        ' refresh never runs for them.
        If result.RefreshLowerPointerHover AndAlso pointerArgs IsNot Nothing Then
            ' Recursive re-entry: a participant at priority 2 asking for refresh sends the same
            ' move to participants 3 and up, and their results are applied the same way.
            RoutePointerMoveCore(pointerArgs, participant.Priority)
        End If

        If result.RequiresInvalidate Then
            RequestInvalidate()
        End If

        Return result.StopRouting
    End Function

    ''' <summary>
    ''' Picks the first participant in priority order that wants hover sync and either blocks,
    ''' captures, or wants the point. Priorities other than FloatRuntime and TopBar map to Controls,
    ''' which is also the result when none matches.
    ''' </summary>
    Private Function ResolveMouseSyncTarget(xPx As Integer, yPx As Integer) As MouseSyncTarget
        For Each participant In OrderedParticipants()
            Dim caps = SafeCapabilities(participant)
            If caps.WantsHoverSync Then
                If caps.BlocksLowerPriority OrElse caps.HasCapture OrElse SafeWantsPointer(participant, xPx, yPx) Then
                    Return MouseSyncTargetFor(participant.Priority)
                End If
            End If
        Next

        Return MouseSyncTarget.Controls
    End Function

    Private Shared Function MouseSyncTargetFor(priority As DRAVOLIOInputRoutingPriority) As MouseSyncTarget
        Select Case priority
            Case DRAVOLIOInputRoutingPriority.FloatRuntime
                Return MouseSyncTarget.FloatRuntime
            Case DRAVOLIOInputRoutingPriority.TopBar
                Return MouseSyncTarget.TopBar
            Case Else
                Return MouseSyncTarget.Controls
        End Select
    End Function

    ''' <summary>
    ''' Linear search is enough because Register keeps priorities unique; Nothing means no
    ''' participant holds that priority.
    ''' </summary>
    Private Function ParticipantAt(priority As DRAVOLIOInputRoutingPriority) As IMASInputParticipant
        For Each participant In _participants
            If participant.Priority = priority Then Return participant
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the live list already sorted by Register, not a copy.
    ''' </summary>
    Private Function OrderedParticipants() As IEnumerable(Of IMASInputParticipant)
        Return _participants
    End Function

    Private Sub ReleasePointerCapturesBelow(priority As DRAVOLIOInputRoutingPriority)
        For Each participant In _participants
            If CInt(participant.Priority) > CInt(priority) Then
                SafeReleaseCapture(participant)
            End If
        Next
    End Sub

    Private Sub ClearPointerHoverBelow(priority As DRAVOLIOInputRoutingPriority)
        For Each participant In _participants
            If CInt(participant.Priority) > CInt(priority) Then
                SafeClearHover(participant)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inclusive of the given priority: from TopBar means TopBar and every numerically greater
    ''' participant lose hover, while earlier ones keep it.
    ''' </summary>
    Private Sub ClearPointerHoverFrom(priority As DRAVOLIOInputRoutingPriority)
        For Each participant In _participants
            If CInt(participant.Priority) >= CInt(priority) Then
                SafeClearHover(participant)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A throwing provider is treated as no pulse, so input continues to route normally.
    ''' </summary>
    Private Function IsResizePulseActive() As Boolean
        Try
            Return _resizePulseProvider.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ResizePulse", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All four conditions must hold: a remembered point exists, the target matches, and both
    ''' coordinates are equal.
    ''' </summary>
    Private Function ShouldSkipMouseSync(pointPx As Point, target As MouseSyncTarget) As Boolean
        Return _hasLastSyncedMousePoint AndAlso
               _lastSyncedMouseTarget = target AndAlso
               _lastSyncedMousePoint.X = pointPx.X AndAlso
               _lastSyncedMousePoint.Y = pointPx.Y
    End Function

    Private Sub MarkMouseSync(pointPx As Point, target As MouseSyncTarget)
        _lastSyncedMousePoint = pointPx
        _lastSyncedMouseTarget = target
        _hasLastSyncedMousePoint = True
    End Sub

    ''' <summary>
    ''' Repaint failures are logged and ignored so a routing decision is never undone by the repaint
    ''' callback.
    ''' </summary>
    Private Sub RequestInvalidate()
        Try
            _invalidate.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Pipeline.Invalidate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Shared Sub SafeReleaseCapture(participant As IMASInputParticipant)
        Try
            participant.ReleasePointerCapture()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.ReleaseCapture." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Shared Sub SafeClearHover(participant As IMASInputParticipant)
        Try
            participant.ClearPointerHover()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.ClearHover." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Shared Function SafePointerMove(
        participant As IMASInputParticipant,
        args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult

        Try
            Return participant.PointerMove(args)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.PointerMove." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            ' A throwing participant is treated as if it passed the event on, so later
            ' participants still receive it.
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafePointerDown(
        participant As IMASInputParticipant,
        args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult

        Try
            Return participant.PointerDown(args)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.PointerDown." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafePointerUp(
        participant As IMASInputParticipant,
        args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult

        Try
            Return participant.PointerUp(args)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.PointerUp." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafePointerWheel(
        participant As IMASInputParticipant,
        args As DRAVOLIOSkiaPointerInputArgs,
        capabilities As DRAVOLIOInputParticipantCapabilities) As DRAVOLIOInputRoutingResult

        Try
            Return participant.PointerWheel(args)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.PointerWheel." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            ' Fault handling depends on capabilities: a blocking or capturing owner that throws
            ' still consumes the wheel, so the event does not reach lower consumers; others
            ' continue routing.
            If ShouldFailClosedForWheelFault(capabilities) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function ShouldFailClosedForWheelFault(capabilities As DRAVOLIOInputParticipantCapabilities) As Boolean
        If capabilities Is Nothing Then Return False

        ' Wheel faults inside the live input owner must not leak up into chart
        ' zoom or any lower-priority consumer. Widgets may still fail through
        ' unless their own route explicitly owns/blocks the wheel.
        Return capabilities.BlocksLowerPriority OrElse capabilities.HasCapture
    End Function

    Private Shared Function SafePointerLeave(participant As IMASInputParticipant) As DRAVOLIOInputRoutingResult
        Try
            Return participant.PointerLeave()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.PointerLeave." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafeKeyDown(
        participant As IMASInputParticipant,
        e As KeyEventArgs) As DRAVOLIOInputRoutingResult

        Try
            Return participant.KeyDown(e)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.KeyDown." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafeKeyUp(
        participant As IMASInputParticipant,
        e As KeyEventArgs) As DRAVOLIOInputRoutingResult

        Try
            Return participant.KeyUp(e)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.KeyUp." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafeTextInput(
        participant As IMASInputParticipant,
        e As KeyPressEventArgs,
        text As String) As DRAVOLIOInputRoutingResult

        Try
            Return participant.TextInput(e, text)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.TextInput." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function

    Private Shared Function SafeWin32ImeMessage(
        participant As IMASInputParticipant,
        m As Message) As DRAVOLIOInputRoutingResult

        Try
            Return participant.Win32ImeMessage(m)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Participant.Win32Ime." & participant.Name, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Try
    End Function
End Class

End Namespace
