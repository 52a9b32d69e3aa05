' Shows a side panel as a docked float through the root host's float runtime, with fluent methods
' for content, title, side, width and dismiss settings. Each open builds new float content around
' the long-lived panel, computes pixel bounds from the surface viewport and the DPI, and sends a
' request to the runtime. The runtime's open and close callbacks set or clear the stored handle
' and raise Opened and Closed. IsOpen asks the runtime about that handle. Side and width changes
' close and reopen an open drawer, while dismiss flag changes are pushed straight into the live
' content. Errors from the host, the runtime and event subscribers are passed to
' DRAVOLIOExceptionSilencer instead of being thrown.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports Privarex.UI.Host
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Namespace Controls

    ''' <summary>
    ''' Shows one DRAVOLIOSidePanel as a float on the root host. The panel lives as long as the drawer,
    ''' while the float content wrapping it is rebuilt on every open.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODrawer
        Implements IDisposable

        ''' <summary>
        ''' Checked for Nothing in the constructor and never reassigned, so the later Nothing checks
        ''' on it never return early.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _panel As DRAVOLIOSidePanel
        Private _title As String = String.Empty
        Private _side As DRAVOLIODrawerSide = DRAVOLIODrawerSide.Right
        ''' <summary>
        ''' Stored in DIPs, normalized by the policy, and turned into pixels only when the drawer
        ''' opens.
        ''' </summary>
        Private _widthDip As Single = 360.0!
        Private _closeOnOutsidePointer As Boolean = True
        Private _swallowOutsidePointer As Boolean = True
        Private _closeOnEscape As Boolean = True
        Private _ownerKey As String = "DRAVOLIO.Drawer"
        ''' <summary>
        ''' Set both from the value Show returns and from the OnOpened callback, and cleared by
        ''' CloseCore, by OnClosed, by a failed Show and by Dispose.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Replaced on every open by EnsureContent. The dismiss setters write into it only while it
        ''' exists.
        ''' </summary>
        Private _content As DRAVOLIOFloatControlsContent
        Private _disposed As Boolean

        Public Event Opened As EventHandler
        Public Event Closed As EventHandler

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, Optional title As String = Nothing)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            ' The title is normalized before the panel is created, so the panel never sees the raw
            ' argument.
            _title = DRAVOLIODrawerFloatPolicy.NormalizeTitle(title)
            _panel = DRAVOLIOSidePanel.Create(_title)
            ' The panel's own close request closes the float. Dispose removes this handler.
            AddHandler _panel.CloseRequested, AddressOf OnPanelCloseRequested
        End Sub

        Public ReadOnly Property Panel As DRAVOLIOSidePanel
            Get
                Return _panel
            End Get
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim newValue As String = DRAVOLIODrawerFloatPolicy.NormalizeTitle(value)
                ' The comparison runs after normalization, so two inputs that normalize to the
                ' same text cause no update or repaint.
                If String.Equals(_title, newValue, StringComparison.Ordinal) Then Return
                _title = newValue
                ' The title is pushed into the existing panel directly, so an open drawer only
                ' needs a repaint, not a reopen.
                _panel.Title = newValue
                RequestInvalidate()
            End Set
        End Property

        Public Property Side As DRAVOLIODrawerSide
            Get
                Return _side
            End Get
            Set(value As DRAVOLIODrawerSide)
                Dim newValue As DRAVOLIODrawerSide = DRAVOLIODrawerFloatPolicy.NormalizeSide(value)
                If _side = newValue Then Return
                _side = newValue
                ' The side decides placement and initial bounds, which are worked out only in
                ' OpenCore, so an open drawer must close and reopen to move.
                If IsOpen Then Reopen()
            End Set
        End Property

        Public Property Width As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                Dim newValue As Single = DRAVOLIODrawerFloatPolicy.NormalizeWidth(value)
                ' Differences under 0.001 DIP are treated as equal, which avoids a
                ' close-and-reopen over rounding noise.
                If Math.Abs(_widthDip - newValue) < 0.001! Then Return
                _widthDip = newValue
                If IsOpen Then Reopen()
            End Set
        End Property

        Public Property CloseOnOutsidePointer As Boolean
            Get
                Return _closeOnOutsidePointer
            End Get
            Set(value As Boolean)
                If _closeOnOutsidePointer = value Then Return
                _closeOnOutsidePointer = value
                ' EnsureContent copies this flag only when the drawer opens, so an already built
                ' content must be updated here as well.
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
                ' Without a handle the drawer counts as closed. Otherwise the runtime decides, and
                ' any exception it throws is read as closed.
                If _disposed OrElse _handle Is Nothing Then Return False
                Try
                    Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODrawer.IsOpen")
                    Return False
                End Try
            End Get
        End Property

        Public Function Open() As DRAVOLIODrawer
            ' Only Open refuses a disposed drawer. Close and Toggle after Dispose do nothing,
            ' because the handle is then Nothing.
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIODrawer))
            OpenCore()
            Return Me
        End Function

        Public Function Close() As DRAVOLIODrawer
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            Return Me
        End Function

        Public Function Toggle() As DRAVOLIODrawer
            If IsOpen Then
                Close()
            Else
                Open()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Controls go into the panel, which outlives each open, so they stay in place across close
        ''' and reopen.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIODrawer
            _panel.Add(control)
            Return Me
        End Function

        Public Function Add(control As DRAVOLIOControlBase, relativeContentBounds As SKRect) As DRAVOLIODrawer
            _panel.Add(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIODrawer
            _panel.Remove(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIODrawer
            _panel.Clear()
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIODrawer
            Title = value
            Return Me
        End Function

        Public Function WithSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawer
            Side = value
            Return Me
        End Function

        Public Function WithWidth(value As Single) As DRAVOLIODrawer
            Width = value
            Return Me
        End Function

        Public Function WithDismissPolicy(closeOnOutsidePointer As Boolean,
                                          closeOnEscape As Boolean,
                                          Optional swallowOutsidePointer As Boolean = True) As DRAVOLIODrawer
            Me.CloseOnOutsidePointer = closeOnOutsidePointer
            Me.CloseOnEscape = closeOnEscape
            Me.SwallowOutsidePointer = swallowOutsidePointer
            Return Me
        End Function

        Private Sub OpenCore()
            ' Opening an already open drawer is a no-op, so Open cannot stack a second float.
            If _rootHost Is Nothing OrElse IsOpen Then Return
            EnsureContent()
            Dim availableBoundsPx As SKRect = ResolveAvailableBoundsPx()
            ' When the viewport is unavailable or at most 1 px on a side, nothing is shown and no
            ' events fire, although EnsureContent has already rebuilt the content.
            If availableBoundsPx.Width <= 1.0! OrElse availableBoundsPx.Height <= 1.0! Then Return

            Dim dpi As Single = ResolveDpi()
            ' Example: 360 DIP at DPI 1.5 is 540 px. On a 480 px wide viewport this is capped to
            ' 480, and on a 1920 px viewport a right-side drawer starts at x = 1380.
            Dim widthPx As Single = Math.Min(_widthDip * dpi, Math.Max(1.0!, availableBoundsPx.Width))
            Dim leftPx As Single = If(ResolveFloatPlacement() = DRAVOLIOFloatPlacement.DockLeft, 0.0!, availableBoundsPx.Width - widthPx)
            Dim initialBoundsPx As New SKRect(leftPx, 0.0!, leftPx + widthPx, availableBoundsPx.Height)
            ' Every drawer sends the same FloatKey and, since _ownerKey is only ever set to its
            ' default here, the same owner key.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Drawer",
                .Content = _content,
                .OwnerKey = _ownerKey,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Drawer(ResolveFloatPlacement()),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AvailableBoundsPx = availableBoundsPx,
                .InitialBoundsPx = initialBoundsPx,
                .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                                ' The callback only overwrites the handle with a non-null value,
                                ' then starts the panel's reveal motion before raising Opened.
                                If handle IsNot Nothing Then _handle = handle
                                _panel.StartSidePanelRevealMotion()
                                RaiseOpenedSafe()
                            End Sub,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' Runs however the float closed, including outside pointer or
                                ' Escape, so IsOpen and CloseCore see the drawer as closed
                                ' afterwards.
                                _handle = Nothing
                                RaiseClosedSafe()
                            End Sub
            }

            Try
                ' A Show that throws leaves the drawer closed with no handle. A repaint is
                ' requested whether it succeeded or not.
                _handle = _rootHost.FloatRuntimeCore.Show(request)
            Catch ex As Exception
                _handle = Nothing
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIODrawer.Open", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
            RequestInvalidate()
        End Sub

        Private Sub CloseCore(reason As DRAVOLIOFloatCloseReason)
            If _handle Is Nothing OrElse _rootHost Is Nothing Then Return
            ' The handle is copied and cleared before the runtime is called, so a re-entrant
            ' CloseCore, such as one from the panel's close request, returns at the first check
            ' instead of closing twice.
            Dim handle As DRAVOLIOFloatHandle = _handle
            _handle = Nothing
            Try
                _rootHost.FloatRuntimeCore.Close(handle, reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIODrawer.Close", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
            RequestInvalidate()
        End Sub

        Private Sub Reopen()
            ' Close then open runs placement and sizing again with the current side and width.
            If Not IsOpen Then Return
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            OpenCore()
        End Sub

        ''' <summary>
        ''' Each open builds a new DRAVOLIOFloatControlsContent around the same panel, copying in the
        ''' current dismiss settings. The previous content is simply replaced.
        ''' </summary>
        Private Sub EnsureContent()
            _panel.Title = _title
            _panel.WithSize(DRAVOLIOSize.FillWidth)
            _content = New DRAVOLIOFloatControlsContent(
                "DRAVOLIO.Drawer.SidePanelContent",
                _rootHost.ThemeHostCore,
                AddressOf RequestInvalidate)
            _content.AcceptsPointerInput = True
            _content.AcceptsKeyboardInput = True
            _content.AcceptsTextInput = False
            _content.CloseOnOutsidePointer = _closeOnOutsidePointer
            _content.SwallowOutsidePointer = _swallowOutsidePointer
            _content.CloseOnEscape = _closeOnEscape
            _content.Add(_panel)
        End Sub

        Private Function ResolveFloatPlacement() As DRAVOLIOFloatPlacement
            Return DRAVOLIODrawerFloatPolicy.ResolveFloatPlacement(_side)
        End Function

        ''' <summary>
        ''' An unusable viewport or a host exception both give SKRect.Empty, which makes OpenCore
        ''' stop before building a request.
        ''' </summary>
        Private Function ResolveAvailableBoundsPx() As SKRect
            Try
                Dim surfaceViewportPx As SKRect = _rootHost.GetSurfaceViewportPx(0.0!)
                If surfaceViewportPx.Width > 1.0! AndAlso surfaceViewportPx.Height > 1.0! Then Return surfaceViewportPx
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODrawer.AvailableBounds")
            End Try
            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' With no theme context or on error the scale is 1.0, so widths are then taken as pixels.
        ''' </summary>
        Private Function ResolveDpi() As Single
            Try
                Dim ctx As DRAVOLIOThemeContext = _rootHost.ThemeHostCore.TryGetContext()
                If ctx IsNot Nothing Then Return PixelSnap.SafeDpi(ctx.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODrawer.Dpi")
            End Try
            Return 1.0!
        End Function

        ''' <summary>
        ''' Also given to each float content as its invalidate callback, so repaint failures from
        ''' inside the content are swallowed here as recoverable.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _rootHost Is Nothing Then Return
            Try
                _rootHost.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIODrawer.RequestInvalidate")
            End Try
        End Sub

        ''' <summary>
        ''' A close started from the panel goes to the runtime with the Programmatic reason, the
        ''' same as Close.
        ''' </summary>
        Private Sub OnPanelCloseRequested(sender As Object, e As EventArgs)
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
        End Sub

        Private Shared Function NormalizeText(value As String) As String
            Return DRAVOLIODrawerFloatPolicy.NormalizeTitle(value)
        End Function

        Private Shared Function NormalizeSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawerSide
            Return DRAVOLIODrawerFloatPolicy.NormalizeSide(value)
        End Function

        Private Shared Function NormalizeWidth(value As Single) As Single
            Return DRAVOLIODrawerFloatPolicy.NormalizeWidth(value)
        End Function

        ''' <summary>
        ''' Exceptions from Opened or Closed subscribers are logged as diagnostics only and do not
        ''' reach the float runtime callback that raised them.
        ''' </summary>
        Private Sub RaiseOpenedSafe()
            Try
                RaiseEvent Opened(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIODrawer.Opened", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub RaiseClosedSafe()
            Try
                RaiseEvent Closed(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIODrawer.Closed", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Built only from DRAVOLIODrawerReadinessManifest.CreateCurrent and reads no state of this
        ''' drawer.
        ''' </summary>
        Friend Function CreateDrawerReadinessManifest() As DRAVOLIODrawerReadinessManifest
            Return DRAVOLIODrawerReadinessManifest.CreateCurrent()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose returns at once. The handler is removed before closing, so the
            ' panel cannot request a close while the drawer is being torn down.
            If _disposed Then Return
            _disposed = True
            RemoveHandler _panel.CloseRequested, AddressOf OnPanelCloseRequested
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            _content = Nothing
            _handle = Nothing
        End Sub

    End Class

End Namespace
