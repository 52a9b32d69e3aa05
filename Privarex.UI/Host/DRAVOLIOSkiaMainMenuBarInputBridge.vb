' Routes pointer and keyboard input from the Skia GL control to one attached main menu bar. Attach
' stores the bar and a callback that gives its rectangle in logical units, which is scaled by the
' theme context's DPI and hit-tested against device-pixel points. State across calls is held in
' _hot (pointer over the bar), _captured (a drag begun on the bar, mirrored into the control's
' Capture) and _focused (the bar receives keys). A down sets all three, captured moves and the up
' are forwarded until release, and lost focus or Detach clears them. Exceptions from the bar are
' logged and swallowed.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Host
    Friend NotInheritable Class DRAVOLIOSkiaMainMenuBarInputBridge
        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        ''' <summary>
        ''' Nothing until Attach; it and the rect callback are set and cleared together.
        ''' </summary>
        Private _menuBar As DRAVOLIOMenuBar
        Private _getMenuBarLogicalRect As Func(Of SKRect)
        ''' <summary>
        ''' Set only by a successful TryRoutePointerDown and cleared only through ReleaseCapture.
        ''' </summary>
        Private _captured As Boolean
        ''' <summary>
        ''' True while the pointer is taken to be over the bar; RouteNormalMove uses it to send a
        ''' single MouseLeave when the pointer exits.
        ''' </summary>
        Private _hot As Boolean
        ''' <summary>
        ''' Set by RequestMenuBarFocus and cleared by ClearKeyboardFocus; key routing is refused
        ''' while it is False.
        ''' </summary>
        Private _focused As Boolean

        Friend Sub New(sk As SKGLControl, host As ThemeHost)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            _sk = sk
            _host = host
        End Sub

        Friend ReadOnly Property HasMainMenuBar As Boolean
            Get
                ' A hidden bar counts as absent, so hit tests and pointer-down routing ignore it.
                Return _menuBar IsNot Nothing AndAlso _getMenuBarLogicalRect IsNot Nothing AndAlso _menuBar.Visible
            End Get
        End Property

        Friend ReadOnly Property IsCaptured As Boolean
            Get
                Return _captured
            End Get
        End Property

        Friend ReadOnly Property IsHot As Boolean
            Get
                Return _hot
            End Get
        End Property

        Friend ReadOnly Property HasKeyboardFocus As Boolean
            Get
                Return _focused
            End Get
        End Property

        Friend Sub Attach(menuBar As DRAVOLIOMenuBar, getMenuBarLogicalRect As Func(Of SKRect))
            If menuBar Is Nothing Then Throw New ArgumentNullException(NameOf(menuBar))
            If getMenuBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getMenuBarLogicalRect))

            ' Attaching a different bar first detaches the old one, clearing its hover, capture,
            ' focus and focus callback. Re-attaching the same bar just refreshes both callbacks.
            If _menuBar IsNot Nothing AndAlso Not ReferenceEquals(_menuBar, menuBar) Then
                Detach(_menuBar)
            End If

            _menuBar = menuBar
            _getMenuBarLogicalRect = getMenuBarLogicalRect
            ' Gives the bar a way to request keyboard focus through this bridge; Detach removes it
            ' again.
            _menuBar.SetFocusRequestCallbackInternal(AddressOf RequestMenuBarFocus)
        End Sub

        Friend Sub Detach(menuBar As DRAVOLIOMenuBar)
            If _menuBar Is Nothing Then Return
            ' A Nothing argument detaches whatever is attached, while a different bar is ignored
            ' so a stale Detach cannot remove the current one.
            If menuBar IsNot Nothing AndAlso Not ReferenceEquals(_menuBar, menuBar) Then Return

            ' State is reset while _menuBar is still set, because ClearHotState and
            ' ClearKeyboardFocus notify the bar.
            ClearHotState()
            ReleaseCapture()
            ClearKeyboardFocus()
            Try
                _menuBar.SetFocusRequestCallbackInternal(Nothing)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.ClearFocusCallback",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(Detach))
            End Try
            _menuBar = Nothing
            _getMenuBarLogicalRect = Nothing
        End Sub

        Friend Function WantsPoint(xPx As Integer, yPx As Integer) As Boolean
            Return IsInMainMenuBar(xPx, yPx)
        End Function

        Friend Function IsInMainMenuBar(xPx As Integer, yPx As Integer) As Boolean
            Dim rPx As SKRect = Nothing
            If Not TryGetMenuBarRectPx(rPx) Then Return False

            Dim p = ToSurfacePointPx(xPx, yPx)
            ' Edges are inclusive. Example: at DPI 1.5 a logical rect 0,0,200,24 becomes
            ' 0,0,300,36 px, so the point (300,36) is inside and (301,36) is not.
            Return p.X >= rPx.Left AndAlso p.X <= rPx.Right AndAlso
                   p.Y >= rPx.Top AndAlso p.Y <= rPx.Bottom
        End Function

        Friend Function TryRoutePointerDown(xPx As Integer, yPx As Integer, button As MouseButtons) As Boolean
            If button <> MouseButtons.Left Then Return False
            If Not HasMainMenuBar Then Return False
            If Not IsInMainMenuBar(xPx, yPx) Then Return False

            Dim context = TryGetContext()
            If context Is Nothing Then Return False

            ' State is committed before the bar sees the down, so focus and capture are already in
            ' place when its handler runs.
            _hot = True
            _captured = True
            SetMouseCapture(True)
            RequestMenuBarFocus(_menuBar)

            Try
                _menuBar.MouseDownInternal(context, ToSurfacePointPx(xPx, yPx), CInt(button))
            Catch ex As Exception
                ' If the bar throws, capture is released but hot and focus stay set, and True is
                ' still returned so the down counts as consumed.
                ReleaseCapture()
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.PointerDown",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(TryRoutePointerDown))
            End Try

            Return True
        End Function

        Friend Sub PointerMoveCaptured(xPx As Integer, yPx As Integer)
            ' Acts only during a drag begun on the bar, and the point is passed on even when it
            ' lies outside the bar.
            If Not _captured OrElse _menuBar Is Nothing Then Return
            Dim context = TryGetContext()
            If context Is Nothing Then Return
            Try
                _menuBar.MouseMoveInternal(context, ToSurfacePointPx(xPx, yPx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.PointerMoveCaptured",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(PointerMoveCaptured))
            End Try
        End Sub

        Friend Sub PointerUpCaptured(xPx As Integer, yPx As Integer, button As MouseButtons)
            ' The Finally always releases capture, even with no context, no bar or a throwing bar,
            ' then recomputes hot from where the button was released.
            If Not _captured Then Return
            Dim context = TryGetContext()
            Try
                If _menuBar IsNot Nothing AndAlso context IsNot Nothing Then
                    _menuBar.MouseUpInternal(context, ToSurfacePointPx(xPx, yPx), CInt(button))
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.PointerUpCaptured",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(PointerUpCaptured))
            Finally
                ReleaseCapture()
                _hot = IsInMainMenuBar(xPx, yPx)
            End Try
        End Sub

        Friend Sub RouteNormalMove(xPx As Integer, yPx As Integer)
            Dim insideMenu = IsInMainMenuBar(xPx, yPx)
            If Not HasMainMenuBar Then
                _hot = False
                Return
            End If

            Dim context = TryGetContext()
            Try
                If context IsNot Nothing Then
                    ' Moves are forwarded while inside, plus the first move after leaving,
                    ' followed by a single MouseLeave. Example: with hot True and the point
                    ' outside, the bar gets MouseMove, then MouseLeave, and _hot becomes False.
                    If insideMenu OrElse _hot Then
                        _menuBar.MouseMoveInternal(context, ToSurfacePointPx(xPx, yPx))
                    End If
                    If _hot AndAlso Not insideMenu Then
                        _menuBar.MouseLeaveInternal(context)
                    End If
                End If
                ' Hot follows the hit test even when no context is available, in which case the
                ' bar gets no move or leave.
                _hot = insideMenu
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.RouteNormalMove",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(RouteNormalMove))
            End Try
        End Sub

        Friend Function RouteKeyDown(keyCode As Keys) As Boolean
            ' Keys reach the bar only while it has focus, and the bar's return value says whether
            ' the key was consumed.
            If Not _focused OrElse _menuBar Is Nothing Then Return False
            Dim context = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _menuBar.KeyDownInternal(context, keyCode)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.KeyDown",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(RouteKeyDown))
                Return False
            End Try
        End Function

        Friend Function RouteKeyUp(keyCode As Keys) As Boolean
            If Not _focused OrElse _menuBar Is Nothing Then Return False
            Dim context = TryGetContext()
            If context Is Nothing Then Return False
            Try
                Return _menuBar.KeyUpInternal(context, keyCode)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.KeyUp",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(RouteKeyUp))
                Return False
            End Try
        End Function

        Friend Sub ClearHotState()
            ' Hot is cleared first, so it stays False even when there is no context or the bar
            ' throws.
            _hot = False
            Dim context = TryGetContext()
            If context Is Nothing Then Return
            Try
                If _menuBar IsNot Nothing Then
                    _menuBar.MouseLeaveInternal(context)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.PointerLeave",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(ClearHotState))
            End Try
        End Sub

        Friend Sub ReleaseCapture()
            ' Repeated calls do nothing, and the control capture is touched only when this bridge
            ' had set it.
            If Not _captured Then Return
            _captured = False
            SetMouseCapture(False)
        End Sub

        Friend Sub HostLostFocus()
            ' Local state is reset before the bar is told of the lost focus, so it is cleared even
            ' when no context exists.
            ReleaseCapture()
            ClearHotState()
            ClearKeyboardFocus()

            Dim context = TryGetContext()
            If context Is Nothing Then Return
            Try
                If _menuBar IsNot Nothing Then
                    _menuBar.HostLostFocusInternal(context)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.HostLostFocus",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(HostLostFocus))
            End Try
        End Sub

        Private Function TryGetMenuBarRectPx(ByRef rPx As SKRect) As Boolean
            rPx = SKRect.Empty
            If Not HasMainMenuBar Then Return False

            Dim context = TryGetContext()
            ' DPI falls back to 1 when there is no context or the value is zero, negative, NaN or
            ' infinite, so a missing or bad value leaves logical units unscaled.
            Dim dpi As Single = 1.0F
            If context IsNot Nothing Then
                dpi = context.Dpi
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Dim logicalRect As SKRect
            Try
                logicalRect = _getMenuBarLogicalRect()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.GetRect",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(TryGetMenuBarRectPx))
                Return False
            End Try

            ' An empty or non-positive size means no hit area, so every point tests as outside.
            If logicalRect.IsEmpty OrElse logicalRect.Width <= 0.0F OrElse logicalRect.Height <= 0.0F Then
                Return False
            End If

            rPx = New SKRect(logicalRect.Left * dpi,
                             logicalRect.Top * dpi,
                             logicalRect.Right * dpi,
                             logicalRect.Bottom * dpi)
            Return True
        End Function

        Private Sub RequestMenuBarFocus(target As DRAVOLIOControlBase)
            If _menuBar Is Nothing Then Return
            ' A Nothing target counts as a request for the attached bar; requests for any other
            ' control are ignored.
            If target IsNot Nothing AndAlso Not ReferenceEquals(target, _menuBar) Then Return
            ' Focus is pushed to the bar on every accepted request, even when it is already
            ' focused.
            If Not _focused Then _focused = True
            Try
                _menuBar.SetKeyboardFocusInternal(True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.Focus",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(RequestMenuBarFocus))
            End Try
        End Sub

        Private Sub ClearKeyboardFocus()
            ' Acts only when focused, so the bar hears of focus loss once.
            If Not _focused Then Return
            _focused = False
            Try
                If _menuBar IsNot Nothing Then
                    _menuBar.SetKeyboardFocusInternal(False)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.ClearFocus",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(ClearKeyboardFocus))
            End Try
        End Sub

        ''' <summary>
        ''' A failure to obtain the context is treated like a missing one: it is logged and Nothing
        ''' is returned, and callers then skip the bar.
        ''' </summary>
        Private Function TryGetContext() As DRAVOLIOThemeContext
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.TryGetContext",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(TryGetContext))
                Return Nothing
            End Try
        End Function

        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "RootInput.MainMenuBar.SetMouseCapture",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(SetMouseCapture))
            End Try
        End Sub

        Private Shared Function ToSurfacePointPx(xPx As Integer, yPx As Integer) As SKPoint
            ' Pixel coordinates pass through unchanged; DPI scaling is applied to the menu
            ' rectangle instead of the point.
            Return New SKPoint(CSng(xPx), CSng(yPx))
        End Function
    End Class
End Namespace
