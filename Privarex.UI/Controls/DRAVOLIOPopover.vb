' Shows a title-and-text callout as a floating popup next to an anchor rectangle, through the root
' host's float runtime. Open converts the anchor to pixels, closes any earlier instance and
' rebuilds the callout content. It then sizes and places the popup against the current viewport
' and submits a show request. The runtime reports back through the OnOpened and OnClosed
' callbacks, which keep the handle current and raise the public events. Property setters mirror
' their values into the live callout and content when these exist, so most changes take effect
' while the popover is open. Runtime, repaint and event-handler exceptions are swallowed and
' reported through the diagnostics helper instead of reaching the caller.
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.Diagnostics

Namespace Controls

Public NotInheritable Class DRAVOLIOPopover
    Implements IDisposable

    ''' <summary>
    ''' Required host that supplies logical-to-pixel conversion, the viewport, the DPI, the theme,
    ''' the float runtime and repaint requests. The constructor rejects Nothing, so the later
    ''' Nothing checks are defensive only.
    ''' </summary>
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private _title As String = String.Empty
    Private _text As String = String.Empty
    Private _placement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutPlacement.Auto
    Private _closeOnOutsidePointer As Boolean = True
    Private _swallowOutsidePointer As Boolean = True
    Private _closeOnEscape As Boolean = True
    ''' <summary>
    ''' Sent as the request's OwnerKey together with the CloseSameOwnerThenShow show policy.
    ''' </summary>
    Private _ownerKey As String = "DRAVOLIO.Popover"
    ''' <summary>
    ''' Non-Nothing only between a successful Show and the matching close. CloseCore clears it
    ''' before calling the runtime, and the OnClosed callback clears it again.
    ''' </summary>
    Private _handle As DRAVOLIOFloatHandle
    ''' <summary>
    ''' Rebuilt on every open by EnsureContent and disposed before it is replaced. While it exists,
    ''' the dismissal setters copy their values into it.
    ''' </summary>
    Private _content As DRAVOLIOFloatControlsContent
    Private _callout As DRAVOLIOCallout
    Private _disposed As Boolean

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
    End Sub

    Public Event Opened As EventHandler
    Public Event Closed As EventHandler

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The value is normalized before the ordinal comparison, so assigning a value that
            ' normalizes to the current title does nothing and requests no repaint.
            Dim normalizedValue As String = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(value)
            If String.Equals(_title, normalizedValue, StringComparison.Ordinal) Then Return
            _title = normalizedValue
            If _callout IsNot Nothing Then _callout.Title = _title
            RequestInvalidate()
        End Set
    End Property

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim normalizedValue As String = DRAVOLIOCalloutVisualPolicy.NormalizeBody(value)
            If String.Equals(_text, normalizedValue, StringComparison.Ordinal) Then Return
            _text = normalizedValue
            If _callout IsNot Nothing Then _callout.Text = _text
            RequestInvalidate()
        End Set
    End Property

    Public Property Placement As DRAVOLIOCalloutPlacement
        Get
            Return _placement
        End Get
        Set(value As DRAVOLIOCalloutPlacement)
            Dim normalizedValue As DRAVOLIOCalloutPlacement = DRAVOLIOPopoverPlacementPolicy.NormalizePlacement(value)
            If _placement = normalizedValue Then Return
            _placement = normalizedValue
            ' While open, the callout keeps the side it was actually placed on; the next open uses
            ' the new preference.
            If _callout IsNot Nothing AndAlso Not IsOpen Then _callout.Placement = _placement
            RequestInvalidate()
        End Set
    End Property

    Public Property CloseOnOutsidePointer As Boolean
        Get
            Return _closeOnOutsidePointer
        End Get
        Set(value As Boolean)
            If _closeOnOutsidePointer = value Then Return
            _closeOnOutsidePointer = value
            ' The flag is copied into the live content so that a change also applies to an already
            ' open popover, not only to the next open.
            If _content IsNot Nothing Then _content.CloseOnOutsidePointer = value
        End Set
    End Property

    Public Property SwallowOutsidePointer As Boolean
        Get
            Return _swallowOutsidePointer
        End Get
        Set(value As Boolean)
            If _swallowOutsidePointer = value Then Return
            _swallowOutsidePointer = value
            If _content IsNot Nothing Then _content.SwallowOutsidePointer = value
        End Set
    End Property

    Public Property CloseOnEscape As Boolean
        Get
            Return _closeOnEscape
        End Get
        Set(value As Boolean)
            If _closeOnEscape = value Then Return
            _closeOnEscape = value
            If _content IsNot Nothing Then _content.CloseOnEscape = value
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            ' A disposed popover, or one without a handle, reports closed without querying the
            ' runtime.
            If _disposed OrElse _handle Is Nothing Then Return False

            Try
                ' The runtime owns the real open state. If it throws, the failure is logged and
                ' the popover reads as closed.
                Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(IsOpen), NameOf(IsOpen), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 140)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Me so calls can be chained after the With methods. It throws only when disposed,
    ''' while every other failure during opening is swallowed.
    ''' </summary>
    Public Function Open(anchorBoundsLogical As SkiaSharp.SKRect) As DRAVOLIOPopover
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOPopover))
        Dim anchorPx As SkiaSharp.SKRect = _rootHost.LogicalToPx(anchorBoundsLogical)
        anchorPx = DRAVOLIOPopoverPlacementPolicy.NormalizeAnchorPx(anchorPx, New SkiaSharp.SKPoint(anchorPx.Left, anchorPx.Top))
        OpenCore(anchorPx)
        Return Me
    End Function

    Public Function Open(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPopover
        ' Negative sizes are clamped to zero so the rectangle is never inverted. A zero size is
        ' later widened to 1 px by NormalizeAnchorPx.
        Return Open(New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
    End Function

    Public Function Close() As DRAVOLIOPopover
        CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
        Return Me
    End Function

    Public Function Toggle(anchorBoundsLogical As SkiaSharp.SKRect) As DRAVOLIOPopover
        ' If IsOpen fails inside the runtime it returns False, so Toggle then opens a new popup
        ' instead of closing.
        If IsOpen Then
            Close()
        Else
            Open(anchorBoundsLogical)
        End If
        Return Me
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOPopover
        Title = value
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOPopover
        Text = value
        Return Me
    End Function

    Public Function WithPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOPopover
        Placement = value
        Return Me
    End Function

    Public Function WithDismissPolicy(closeOnOutsidePointer As Boolean,
                                      Optional closeOnEscape As Boolean = True,
                                      Optional swallowOutsidePointer As Boolean = True) As DRAVOLIOPopover
        ' These go through the properties rather than the fields so that open content is updated
        ' as well.
        Me.CloseOnOutsidePointer = closeOnOutsidePointer
        Me.CloseOnEscape = closeOnEscape
        Me.SwallowOutsidePointer = swallowOutsidePointer
        Return Me
    End Function

    Private Sub OpenCore(anchorPx As SkiaSharp.SKRect)
        If _rootHost Is Nothing Then Return
        If _rootHost.FloatRuntimeCore Is Nothing Then Return

        ' Any popup already shown is closed first, so calling Open while open moves the popover
        ' instead of stacking a second handle.
        CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
        ' This must run before ResolvePopoverBoundsPx, which writes the chosen side into the newly
        ' created callout.
        EnsureContent()

        Dim availablePx As SkiaSharp.SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
        ' If the viewport is 1 px or smaller in either direction, opening stops silently: no
        ' request is sent, no Opened event is raised and the handle stays Nothing.
        If availablePx.Width <= 1.0F OrElse availablePx.Height <= 1.0F Then Return

        Dim boundsPx As SkiaSharp.SKRect = ResolvePopoverBoundsPx(anchorPx, availablePx, _rootHost.GetDpi())
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.Popover",
            .OwnerKey = _ownerKey,
            .Content = _content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = anchorPx,
            .AvailableBoundsPx = availablePx,
            .InitialBoundsPx = boundsPx,
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
            .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                            ' The handle given to the callback is kept in preference to the value
                            ' stored from Show, and the reveal motion starts before subscribers
                            ' hear about Opened.
                            If handle IsNot Nothing Then _handle = handle
                            If _callout IsNot Nothing Then _callout.StartCalloutRevealMotion()
                            RaiseOpenedSafe()
                        End Sub,
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            ' This runs for every close reason, including outside-pointer and
                            ' Escape dismissals that CloseCore never sees, so the handle is
                            ' cleared here too.
                            _handle = Nothing
                            RaiseClosedSafe()
                        End Sub
        }

        Try
            ' If Show throws, the handle stays Nothing and the failure is logged. The repaint
            ' below is still requested either way.
            _handle = _rootHost.FloatRuntimeCore.Show(request)
        Catch ex As Exception
            _handle = Nothing
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(Open), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(OpenCore), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 244)
        End Try

        RequestInvalidate()
    End Sub

    Private Sub CloseCore(reason As DRAVOLIOFloatCloseReason)
        ' Closing a popover that is not open is a no-op, which makes repeated Close and Dispose
        ' calls harmless.
        If _handle Is Nothing OrElse _rootHost Is Nothing Then Return

        Dim handle As DRAVOLIOFloatHandle = _handle
        ' The field is cleared before the runtime call, so a throwing close or a re-entrant
        ' IsOpen, Close or Open already sees the popover as closed.
        _handle = Nothing

        Try
            _rootHost.FloatRuntimeCore.Close(handle, reason)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(Close), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(CloseCore), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 259)
        End Try

        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Despite its name, this always replaces the content, disposing the previous one. Each open
    ''' therefore starts from a callout built from the current title, text and preferred placement.
    ''' </summary>
    Private Sub EnsureContent()
        If _content IsNot Nothing Then
            _content.Dispose()
            _content = Nothing
        End If
        _callout = DRAVOLIOCallout.Create(
            DRAVOLIOCalloutVisualPolicy.ResolveTitleText(_title),
            DRAVOLIOCalloutVisualPolicy.ResolveBodyText(_text)
        ).WithPlacement(_placement)
        _callout.WithSize(DRAVOLIOSize.Default)

        ' RequestInvalidate is passed as the content's callback so that changes inside the float
        ' repaint the whole host surface.
        _content = New DRAVOLIOFloatControlsContent("DRAVOLIO.Popover.CalloutContent", _rootHost.ThemeHostCore, AddressOf RequestInvalidate)
        _content.AcceptsPointerInput = True
        _content.AcceptsKeyboardInput = True
        ' Pointer and keyboard input are accepted, so clicks and Escape reach the content, but
        ' text input is not.
        _content.AcceptsTextInput = False
        _content.CloseOnOutsidePointer = _closeOnOutsidePointer
        _content.SwallowOutsidePointer = _swallowOutsidePointer
        _content.CloseOnEscape = _closeOnEscape
        _content.Add(_callout)
    End Sub

    Private Function ResolvePopoverBoundsPx(anchorPx As SkiaSharp.SKRect,
                                            availablePx As SkiaSharp.SKRect,
                                            dpi As Single) As SkiaSharp.SKRect
        ' The gap is 8 logical pixels scaled by the sanitized DPI, for example 16 px at a DPI
        ' scale of 2.
        dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)
        Dim sizePx As SkiaSharp.SKSize = DRAVOLIOPopoverPlacementPolicy.ResolveCalloutSizePx(_title, _text, dpi)
        Dim gapPx As Single = 8.0F * dpi
        Dim safeAnchorPx As SkiaSharp.SKRect = DRAVOLIOPopoverPlacementPolicy.NormalizeAnchorPx(anchorPx, New SkiaSharp.SKPoint(availablePx.MidX, availablePx.MidY))
        Dim effectivePlacement As DRAVOLIOCalloutPlacement = DRAVOLIOPopoverPlacementPolicy.ResolveEffectivePlacement(safeAnchorPx, availablePx, sizePx, gapPx, _placement)
        ' The callout is told the side actually chosen rather than the preference, so it draws for
        ' where it really sits.
        If _callout IsNot Nothing Then _callout.Placement = effectivePlacement

        Return DRAVOLIOPopoverPlacementPolicy.ResolveBoundsPx(safeAnchorPx, availablePx, sizePx, gapPx, effectivePlacement)
    End Function

    Private Sub RequestInvalidate()
        If _rootHost Is Nothing Then Return
        Try
            ' Repaint failures are swallowed as recoverable so that property setters and open or
            ' close calls never throw because of invalidation.
            _rootHost.RequestInvalidate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(RequestInvalidate), NameOf(RequestInvalidate), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 310)
        End Try
    End Sub

    Private Sub RaiseOpenedSafe()
        Try
            ' An exception in a subscriber is logged here and does not propagate into the runtime
            ' callback that raised the event.
            RaiseEvent Opened(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(Opened), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseOpenedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 318)
        End Try
    End Sub

    Private Sub RaiseClosedSafe()
        Try
            RaiseEvent Closed(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOPopover) & "." & NameOf(Closed), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseClosedSafe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Callout\DRAVOLIOPopover.vb", 326)
        End Try
    End Sub

    Friend Function CreatePopoverReadinessManifest() As DRAVOLIOPopoverReadinessManifest
        ' Returns the fixed manifest. Nothing about this instance's state is inspected.
        Return DRAVOLIOPopoverReadinessManifest.CreateCurrent()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set first so that IsOpen reports False from now on. After disposal, Open
        ' throws, while Close and the setters still run without error.
        _disposed = True
        CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
        If _content IsNot Nothing Then
            _content.Dispose()
            _content = Nothing
        End If
        _callout = Nothing
    End Sub

End Class

End Namespace
