' Hosts a drop-down menu inside a float session: it draws the menu through a renderer, and it
' routes pointer, wheel and keyboard input into a controller that lays out a shared state object
' holding per-level rows and the hover and open paths. Each input handler first rebuilds layout
' from the last rendered bounds, then edits the paths, then starts a short motion pulse on the row
' that changed. A command chosen from an action item is stored and runs only when the float is
' detached, or at once if no session is attached. The expected order is construction,
' AttachSession, rendering and input, DetachSession, and finally Dispose.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Diagnostics

Namespace Components.DropDownMenu

    ''' <summary>
    ''' The float host reaches this class only through the implemented interfaces. It owns the
    ''' renderer and the motion runner, and Dispose releases them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuBarDropDownFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' This provider is optional. ResolveContext consults it only when a layout call receives a
        ''' null theme context, and falls back to the constructor's context if the provider is
        ''' missing, throws or returns Nothing.
        ''' </summary>
        Private ReadOnly _contextProvider As Func(Of DRAVOLIOThemeContext)
        Private ReadOnly _fallbackCtx As DRAVOLIOThemeContext
        Private ReadOnly _model As DRAVOLIODropDownMenuModel
        Private ReadOnly _executeCommand As Action(Of String)

        ''' <summary>
        ''' The controller writes layout results into _m, and the renderer reads _m to draw. So
        ''' every render and input path runs UpdateLayout on _m before it uses rows or panels.
        ''' </summary>
        Private ReadOnly _renderer As DRAVOLIOMenuBarDropDownRenderer
        Private ReadOnly _controller As New DropDownMenuController()
        Private ReadOnly _m As New DropDownMenuState()

        Private _session As IMASFloatSession
        ''' <summary>
        ''' FireCommandAndClose fills this value, and CommitPendingCommand consumes it at most once.
        ''' </summary>
        Private _pendingCommand As String = String.Empty
        Private _anchorRectPx As SKRect
        ''' <summary>
        ''' These are the bounds from the most recent usable render, or the ones HitTestFloat seeds.
        ''' EnsureLayout does nothing until this rectangle is larger than one pixel on both axes.
        ''' </summary>
        Private _lastBoundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' This scale is passed through PixelSnap.SafeDpi, and each layout pass refreshes it from
        ''' the layout plan's MetricDpi.
        ''' </summary>
        Private _dpi As Single = 1.0F
        ''' <summary>
        ''' _disposed is permanent. _closed is cleared again by AttachSession, so a closed instance
        ''' can be shown again, but a disposed one cannot.
        ''' </summary>
        Private _disposed As Boolean
        Private _closed As Boolean
        ''' <summary>
        ''' At most one runner exists at a time. Each new pulse disposes the previous runner before
        ''' it creates its own.
        ''' </summary>
        Private _contentMotionRunner As DRAVOLIOMotionTimelineRunner

        Friend Sub New(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal model As DRAVOLIODropDownMenuModel,
            ByVal anchorRectPx As SKRect,
            ByVal executeCommand As Action(Of String),
            Optional ByVal contextProvider As Func(Of DRAVOLIOThemeContext) = Nothing)

            ' A missing theme context, model or command callback would only fail later inside
            ' rendering or command execution, so these checks reject them here.
            If ctx Is Nothing Then
                Throw New ArgumentNullException(NameOf(ctx))
            End If

            If model Is Nothing Then
                Throw New ArgumentNullException(NameOf(model))
            End If

            If executeCommand Is Nothing Then
                Throw New ArgumentNullException(NameOf(executeCommand))
            End If

            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _model = model
            _anchorRectPx = anchorRectPx
            _executeCommand = executeCommand
            _renderer = New DRAVOLIOMenuBarDropDownRenderer()
            ' This is the starting scale until the first layout pass replaces it with the plan's
            ' metric DPI.
            _dpi = PixelSnap.SafeDpi(ctx.Dpi)

            ' 菜单栏浮层保持当前固定展开策略，不再支持根级收起与悬停展开。
            _m.Enabled = True
            _m.IsOpen = True
            _m.Model = _model
            _m.AnchorRectPx = _anchorRectPx
        End Sub

        Friend ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return NameOf(DRAVOLIOMenuBarDropDownFloatContent)
            End Get
        End Property

        ''' <summary>
        ''' Reattaching resets _closed and the interaction paths and cancels any leftover pulse, so
        ''' a reused instance starts with nothing hovered or opened.
        ''' </summary>
        Friend Sub AttachSession(ByVal session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            _session = session
            _closed = False
            _m.IsOpen = True
            _m.ResetInteractionState()
            StopMenuBarDropDownContentMotion(resetState:=True)
        End Sub

        ''' <summary>
        ''' The order matters. Interaction and motion are cleared and the float is marked closed
        ''' first, and only after the session reference is dropped does the stored command run, so a
        ''' callback that reenters this object finds it closed. After Dispose, only the session
        ''' reference is cleared and no command runs.
        ''' </summary>
        Friend Sub DetachSession() Implements IMASFloatContent.DetachSession
            If _disposed Then
                _session = Nothing
                Return
            End If

            CancelInteraction()
            StopMenuBarDropDownContentMotion(resetState:=True)
            _m.IsOpen = False
            _closed = True
            _session = Nothing
            CommitPendingCommand()
        End Sub

        ''' <summary>
        ''' Sizing is delegated to the shared resolver under the drop-down menu kind, with the
        ''' caller's intent normalized first.
        ''' </summary>
        Private Function MeasureFloatSurface(
            ByVal context As DRAVOLIOSizeContext,
            ByVal availableSize As SKSize,
            ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface

            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
                DRAVOLIOFloatSurfaceKind.DropDownMenu,
                context,
                availableSize,
                DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' The input policy is constant: pointer and keyboard input are accepted and text input is
        ''' declined, because navigation happens entirely in KeyDownFloat. A pointer outside the
        ''' menu closes it without being swallowed, and Escape also closes it.
        ''' </summary>
        Friend ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Draws nothing while disposed or closed, when the canvas or context is missing, or when
        ''' the model has no root. Otherwise it stores the bounds, relays out the state and lets the
        ''' renderer paint from it.
        ''' </summary>
        Friend Sub RenderFloat(
            ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat

            If _disposed OrElse _closed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _model Is Nothing OrElse _model.Root Is Nothing Then
                Return
            End If

            ' A degenerate rectangle of one pixel or less returns before _lastBoundsPx is stored,
            ' so input handlers keep using the last usable size.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return
            End If

            _lastBoundsPx = boundsPx

            ' The plan is built here only to obtain its metric DPI. The panel geometry itself
            ' comes from the controller's UpdateLayout.
            Dim layoutPlan As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(ctx, boundsPx, DRAVOLIOSize.Default)
            _dpi = PixelSnap.SafeDpi(layoutPlan.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx
            NormalizePaths()
            _controller.UpdateLayout(_m, boundsPx, _dpi)
            _renderer.Render(canvas, ctx, _dpi, _m)
        End Sub

        ''' <summary>
        ''' Reports whether the point lands on a menu panel or on the bridge area leading into a
        ''' submenu. The host can use this to decide whether the pointer belongs to this float.
        ''' </summary>
        Friend Function HitTestFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal boundsPx As SKRect,
            ByVal ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat

            If _disposed OrElse _closed Then
                Return False
            End If

            If Not _m.IsOpen Then
                Return False
            End If

            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then
                Return False
            End If

            If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            ' If input arrives before any usable render, the host bounds are stored here so
            ' EnsureLayout has a size to lay out against. This check uses the same one-pixel
            ' threshold as RenderFloat.
            If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then
                _lastBoundsPx = boundsPx
            End If

            ' Panels and bridges are hit-tested against freshly computed layout, not against
            ' whatever the last frame drew.
            EnsureLayout(ctx)

            If _m.HitTestAnyPanel(ptPx) Then
                Return True
            End If

            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' The change flag is dropped here. Hosts that want to know whether a repaint is needed
        ''' call the change-aware variant directly.
        ''' </summary>
        Friend Sub PointerMoveFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat

            PointerMoveFloatVisualChanged(ctx, ptPx)
        End Sub

        ''' <summary>
        ''' Returns whether the pointer move changed the hover path or the open path. Both are
        ''' copied first so they can be compared after HandlePanelMove or the clearing branch has
        ''' edited them.
        ''' </summary>
        Friend Function PointerMoveFloatVisualChanged(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged

            If _disposed OrElse _closed Then
                Return False
            End If

            If Not _m.IsOpen Then
                Return False
            End If

            Dim oldHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim oldOpenPath As Integer() = _m.OpenPath.ToArray()

            EnsureLayout(ctx)
            NormalizePaths()

            ' A non-negative result is the index of the level under the pointer. The value -2
            ' leaves both paths alone and reports no change, and any other negative result counts
            ' as outside, which clears both paths.
            Dim levelHit As Integer = _controller.HitTestLevelOrBridge(_m, ptPx, _dpi)
            If levelHit >= 0 Then
                HandlePanelMove(levelHit, ptPx)

                Dim changed As Boolean = Not PathsEqual(oldHoverPath, _m.HoverPath) OrElse
                                         Not PathsEqual(oldOpenPath, _m.OpenPath)
                If changed Then
                    StartMenuBarDropDownInteractionMotion(oldHoverPath, oldOpenPath)
                End If

                Return changed
            End If

            If levelHit = -2 Then
                Return False
            End If

            ' Leaving the menu clears hover and open state. For example, HoverPath [2] and
            ' OpenPath [1] both become empty, which reports a change and stops the pulse instead
            ' of starting one.
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()

            Dim outsideChanged As Boolean = Not PathsEqual(oldHoverPath, _m.HoverPath) OrElse
                                            Not PathsEqual(oldOpenPath, _m.OpenPath)
            If outsideChanged Then
                StopMenuBarDropDownContentMotion(resetState:=True)
            End If

            Return outsideChanged
        End Function

        ''' <summary>
        ''' Every path in this method returns True, so pointer-down events are always consumed. A
        ''' press outside all panels and bridges closes the float, while a press on a disabled row
        ''' or with a non-left button does nothing else.
        ''' </summary>
        Friend Function PointerDownFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal ptPx As SKPoint,
            ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat

            If _disposed OrElse _closed Then
                Return True
            End If

            If Not _m.IsOpen Then
                Return True
            End If

            EnsureLayout(ctx)
            NormalizePaths()

            Dim hitPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim hitBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)
            If Not hitPanel AndAlso Not hitBridge Then
                RequestClose(DRAVOLIOFloatCloseReason.OutsidePointer)
                Return True
            End If

            ' Right and middle presses inside the menu are absorbed without selecting, opening or
            ' closing anything.
            If button <> MouseButtons.Left Then
                Return True
            End If

            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit < 0 Then
                Return True
            End If

            Dim rowIdx As Integer = _controller.HitTestRowAtLevel(_m, levelHit, ptPx, _dpi)
            If levelHit < 0 OrElse levelHit >= _m.LevelRows.Count Then
                Return True
            End If

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(levelHit)
            If rows Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= rows.Count Then
                Return True
            End If

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIdx)
            If node Is Nothing Then
                Return True
            End If

            If Not node.Enabled Then
                Return True
            End If

            ' This makes the pressed row the hover at its level and drops deeper hover entries.
            ' For example, a press on row 4 at level 1 with HoverPath [3] pads the list to [3,-1],
            ' sets it to [3,4] and trims it to two entries.
            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIdx
            TrimList(_m.HoverPath, levelHit + 1)

            ' An action item closes the menu and defers its command. A submenu row opens its child
            ' level, and any other enabled kind only moves the hover.
            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIdx)
                Return True
            End If

            Return True
        End Function

        ''' <summary>
        ''' Activation happens on pointer down, so the release only refreshes layout and is always
        ''' consumed.
        ''' </summary>
        Friend Function PointerUpFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal ptPx As SKPoint,
            ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat

            If _disposed OrElse _closed Then
                Return True
            End If

            If Not _m.IsOpen Then
                Return True
            End If

            EnsureLayout(ctx)

            Dim hitPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim hitBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)

            If Not hitPanel Then
            End If

            Return True
        End Function

        ''' <summary>
        ''' Scrolls the level under the pointer. The step is at least 12 px, or 28 px times DPI, and
        ''' one notch of 120 moves three steps. For example, delta 120 at DPI 1 gives -(1 × 28 × 3)
        ''' = -84 px, and at DPI 0.25 the step floors at 12, which gives -36 px.
        ''' </summary>
        Friend Function PointerWheelFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal ptPx As SKPoint,
            ByVal delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat

            If _disposed OrElse _closed Then
                Return True
            End If

            If Not _m.IsOpen Then
                Return True
            End If

            EnsureLayout(ctx)

            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit >= 0 Then
                Dim stepPx As Single = Math.Max(12.0F, 28.0F * _dpi)
                Dim notches As Single = If(delta = 0, 0.0F, delta / 120.0F)
                Dim deltaPx As Single = -(notches * stepPx * 3.0F)
                ' A zero delta produces no scroll call, but the event still counts as handled over
                ' a panel.
                If Math.Abs(deltaPx) > 0.01F Then
                    _controller.ScrollLevel(_m, levelHit, deltaPx, _dpi)
                End If
                Return True
            End If

            ' A wheel over a bridge is consumed without scrolling. Anywhere else the method
            ' returns False, so the host can route the wheel elsewhere.
            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Keyboard navigation always works on the deepest laid-out level, LevelRows.Count - 1,
        ''' whatever level the pointer last hovered.
        ''' </summary>
        Friend Function KeyDownFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat

            If _disposed OrElse _closed OrElse Not _m.IsOpen Then
                Return False
            End If

            EnsureLayout(ctx)

            Select Case keyCode
                Case Keys.Escape
                    RequestClose(DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True

                Case Keys.Down
                    MoveHover(1)
                    Return True

                Case Keys.Up
                    MoveHover(-1)
                    Return True

                Case Keys.Home
                    MoveHoverToBoundary(True)
                    Return True

                Case Keys.End
                    MoveHoverToBoundary(False)
                    Return True

                Case Keys.Right
                    OpenHoveredSubMenu()
                    Return True

                ' Left is reported as unhandled when no submenu is open, so the host may act on
                ' the key itself.
                Case Keys.Left
                    Return CloseCurrentSubMenu()

                ' Return and Space forward InvokeHovered's result. Enabled or disabled rows count
                ' as handled, while a missing hover does not.
                Case Keys.Return, Keys.Space
                    Return InvokeHovered()

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Key releases, text and IME messages are never handled, which matches the policy
        ''' declining text input.
        ''' </summary>
        Friend Function KeyUpFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal hwnd As IntPtr,
        ByVal message As Integer,
        ByVal wParam As IntPtr,
        ByVal lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat

            Return False
        End Function

        ''' <summary>
        ''' This repeats the layout part of RenderFloat using the stored bounds. It lets input
        ''' handlers work on current row geometry between frames, and it does nothing while closed
        ''' or before usable bounds exist.
        ''' </summary>
        Private Sub EnsureLayout(ByVal ctx As DRAVOLIOThemeContext)
            If _disposed OrElse _closed Then
                Return
            End If

            If ctx Is Nothing Then
                ctx = ResolveContext()
            End If

            If ctx Is Nothing OrElse
               _lastBoundsPx.IsEmpty OrElse
               _lastBoundsPx.Width <= 1.0F OrElse
               _lastBoundsPx.Height <= 1.0F Then

                Return
            End If

            Dim layoutPlan As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(ctx, _lastBoundsPx, DRAVOLIOSize.Default)
            _dpi = PixelSnap.SafeDpi(layoutPlan.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx
            _controller.UpdateLayout(_m, _lastBoundsPx, _dpi)
        End Sub

        ''' <summary>
        ''' A provider exception is reported to the silencer instead of propagating, so layout
        ''' during input falls back to the constructor's context.
        ''' </summary>
        Private Function ResolveContext() As DRAVOLIOThemeContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim ctx As DRAVOLIOThemeContext = _contextProvider()
                    If ctx IsNot Nothing Then
                        Return ctx
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex,
                        Nothing,
                        NameOf(ResolveContext))
                End Try
            End If

            Return _fallbackCtx
        End Function

        ''' <summary>
        ''' Clears hover and open paths and any running pulse. After Dispose it does nothing.
        ''' </summary>
        Private Sub CancelInteraction()
            If _disposed Then
                Return
            End If

            _m.ResetInteractionState()
            StopMenuBarDropDownContentMotion(resetState:=True)
        End Sub

        ''' <summary>
        ''' Sets the hover at the hit level to the row under the pointer, which may be negative when
        ''' no row is hit, and drops deeper hover entries. An enabled submenu row opens on hover.
        ''' Otherwise the open path is cut back to this level.
        ''' </summary>
        Private Sub HandlePanelMove(
            ByVal levelHit As Integer,
            ByVal pt As SKPoint)

            Dim rowIndex As Integer = _controller.HitTestRowAtLevel(_m, levelHit, pt, _dpi)

            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIndex
            TrimList(_m.HoverPath, levelHit + 1)

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            If levelHit >= 0 AndAlso levelHit < _m.LevelRows.Count Then
                rows = _m.LevelRows(levelHit)
            End If

            Dim hovered As DRAVOLIODropDownMenuNode = Nothing
            If rows IsNot Nothing AndAlso rowIndex >= 0 AndAlso rowIndex < rows.Count Then
                hovered = rows(rowIndex)
            End If

            If hovered IsNot Nothing AndAlso hovered.Enabled AndAlso hovered.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIndex)
                Return
            End If

            ' This closes submenus opened from this level or deeper. For example, OpenPath [1,4]
            ' hovered on a plain row at level 1 becomes [1], and at level 0 it becomes empty.
            If _m.OpenPath.Count > levelHit Then
                TrimList(_m.OpenPath, levelHit)
            End If
        End Sub

        ''' <summary>
        ''' Moves the hover at the deepest level to the next enabled non-separator row, wrapping at
        ''' either end. For example, with rows [A, separator, disabled B, C] and hover on C, moving
        ''' down finds nothing past the end and restarts from -1, which lands on A.
        ''' </summary>
        Private Sub MoveHover(ByVal direction As Integer)
            Dim oldHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim oldOpenPath As Integer() = _m.OpenPath.ToArray()

            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then
                Return
            End If

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then
                Return
            End If

            EnsureListSize(_m.HoverPath, level + 1, -1)
            ' An unset hover of -1 works as a start position. Moving down from -1 finds the first
            ' selectable row, and moving up from -1 finds nothing and wraps to the last one.
            Dim cur As Integer = _m.HoverPath(level)
            Dim nextIdx As Integer = FindNextAction(rows, cur, direction)
            If nextIdx < 0 Then
                nextIdx = If(direction >= 0, FindNextAction(rows, -1, 1), FindNextAction(rows, rows.Count, -1))
            End If

            If nextIdx >= 0 Then
                _m.HoverPath(level) = nextIdx
                TrimList(_m.HoverPath, level + 1)
                ' Moving the hover collapses any submenu opened from this level, so the open child
                ' never belongs to a row other than the hovered one.
                If _m.OpenPath.Count > level Then
                    TrimList(_m.OpenPath, level)
                End If
                _controller.EnsureRowVisible(_m, level, nextIdx, _dpi)
                StartMenuBarDropDownInteractionMotion(oldHoverPath, oldOpenPath)
            End If
        End Sub

        ''' <summary>
        ''' Jumps to the first or last selectable row of the deepest level. Unlike MoveHover, it
        ''' leaves the open path untouched.
        ''' </summary>
        Private Sub MoveHoverToBoundary(ByVal first As Boolean)
            Dim oldHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim oldOpenPath As Integer() = _m.OpenPath.ToArray()

            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then
                Return
            End If

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then
                Return
            End If

            Dim idx As Integer = If(first, FindNextAction(rows, -1, 1), FindNextAction(rows, rows.Count, -1))
            If idx < 0 Then
                Return
            End If

            EnsureListSize(_m.HoverPath, level + 1, -1)
            _m.HoverPath(level) = idx
            TrimList(_m.HoverPath, level + 1)
            _controller.EnsureRowVisible(_m, level, idx, _dpi)
            StartMenuBarDropDownInteractionMotion(oldHoverPath, oldOpenPath)
        End Sub

        ''' <summary>
        ''' Opens the submenu only when the deepest level has a hover entry that points to an
        ''' enabled submenu row. Otherwise the Right key changes nothing.
        ''' </summary>
        Private Sub OpenHoveredSubMenu()
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then
                Return
            End If

            If level >= _m.HoverPath.Count Then
                Return
            End If

            Dim rowIdx As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= rows.Count Then
                Return
            End If

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIdx)
            If node Is Nothing OrElse Not node.Enabled OrElse node.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then
                Return
            End If

            OpenSubMenuAt(level, rowIdx)
        End Sub

        ''' <summary>
        ''' The paths are copied before editing so the pulse logic can see what changed. Setting the
        ''' open entry at this level discards any deeper open entries. For example, OpenPath [2,5]
        ''' opening row 3 at level 0 becomes [3].
        ''' </summary>
        Private Sub OpenSubMenuAt(
            ByVal level As Integer,
            ByVal idx As Integer)
            Dim oldHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim oldOpenPath As Integer() = _m.OpenPath.ToArray()

            EnsureListSize(_m.OpenPath, level + 1, -1)
            _m.OpenPath(level) = idx
            TrimList(_m.OpenPath, level + 1)
            _controller.EnsureRowVisible(_m, level, idx, _dpi)
            StartMenuBarDropDownInteractionMotion(oldHoverPath, oldOpenPath)
        End Sub

        ''' <summary>
        ''' Removes the last open entry and keeps hover entries down to the level that remains open,
        ''' with at least the root entry kept. For example, OpenPath [2,5] becomes [2] with
        ''' HoverPath trimmed to two entries, and OpenPath [2] becomes empty with HoverPath trimmed
        ''' to one.
        ''' </summary>
        Private Function CloseCurrentSubMenu() As Boolean
            If _m.OpenPath.Count <= 0 Then
                Return False
            End If

            Dim oldHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim oldOpenPath As Integer() = _m.OpenPath.ToArray()

            Dim lvl As Integer = Math.Max(0, _m.OpenPath.Count - 1)
            TrimList(_m.OpenPath, lvl)
            TrimList(_m.HoverPath, Math.Max(1, lvl + 1))
            StartMenuBarDropDownInteractionMotion(oldHoverPath, oldOpenPath)
            Return True
        End Function

        ''' <summary>
        ''' Activates the hovered row at the deepest level. A disabled row is consumed with no
        ''' action, and a missing row or a kind other than action or submenu returns False.
        ''' </summary>
        Private Function InvokeHovered() As Boolean
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then
                Return False
            End If

            If level >= _m.HoverPath.Count Then
                Return False
            End If

            Dim rowIdx As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= rows.Count Then
                Return False
            End If

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIdx)
            If node Is Nothing Then
                Return False
            End If

            If Not node.Enabled Then
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(level, rowIdx)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Searches from startIndex exclusively in the given direction, skipping null rows,
        ''' separators and disabled rows. It returns -1 at either edge or for a zero direction. A
        ''' start of -1 or of rows.Count lets callers search from either end.
        ''' </summary>
        Private Shared Function FindNextAction(
            ByVal rows As List(Of DRAVOLIODropDownMenuNode),
            ByVal startIndex As Integer,
            ByVal direction As Integer) As Integer

            If rows Is Nothing OrElse rows.Count = 0 Then
                Return -1
            End If

            If direction = 0 Then
                Return -1
            End If

            Dim i As Integer = startIndex
            Do
                i += direction
                If i < 0 OrElse i >= rows.Count Then
                    Exit Do
                End If

                Dim node As DRAVOLIODropDownMenuNode = rows(i)
                If node Is Nothing OrElse node.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                    Continue Do
                End If

                If node.Enabled Then
                    Return i
                End If
            Loop

            Return -1
        End Function

        ''' <summary>
        ''' A blank or whitespace-only command id returns early, so the menu stays open and nothing
        ''' runs.
        ''' </summary>
        Private Sub FireCommandAndClose(ByVal commandId As String)
            Dim cmd As String = (If(commandId, String.Empty)).Trim()
            If cmd.Length = 0 Then
                Return
            End If

            ' The command is only stored here. It runs after closing, through DetachSession, or
            ' directly in RequestClose when no session exists.
            _pendingCommand = cmd
            RequestClose(DRAVOLIOFloatCloseReason.Programmatic)
        End Sub

        ''' <summary>
        ''' Does nothing if already closed. With no session, it marks the float closed and runs the
        ''' stored command at once. With a session, it asks the session to close and leaves _closed
        ''' and the command to DetachSession.
        ''' </summary>
        Private Sub RequestClose(ByVal reason As DRAVOLIOFloatCloseReason)
            If _closed Then
                Return
            End If

            Dim session As IMASFloatSession = _session
            If session Is Nothing Then
                _closed = True
                CommitPendingCommand()
                Return
            End If

            Try
                session.Close(reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(RequestClose))
            End Try
        End Sub

        ''' <summary>
        ''' The field is cleared before invoking, so a reentrant or repeated call cannot run the
        ''' same command twice. An exception from the callback is swallowed rather than escaping
        ''' into detach or close.
        ''' </summary>
        Private Sub CommitPendingCommand()
            Dim cmd As String = _pendingCommand
            _pendingCommand = String.Empty
            If String.IsNullOrEmpty(cmd) Then
                Return
            End If

            cmd = cmd.Trim()
            If cmd.Length = 0 Then
                Return
            End If

            Try
                _executeCommand.Invoke(cmd)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(CommitPendingCommand))
            End Try
        End Sub

        ''' <summary>
        ''' When the state is marked not open, leftover hover and open entries are cleared before
        ''' layout or hit testing reads them.
        ''' </summary>
        Private Sub NormalizePaths()
            If Not _m.IsOpen Then
                _m.ResetInteractionState()
            End If
        End Sub

        ''' <summary>
        ''' Pads the list with fillValue up to size entries and never shrinks it. A null list is
        ''' ignored.
        ''' </summary>
        Private Shared Sub EnsureListSize(ByVal list As List(Of Integer), ByVal size As Integer, ByVal fillValue As Integer)
            If list Is Nothing Then
                Return
            End If

            Do While list.Count < size
                list.Add(fillValue)
            Loop
        End Sub

        ''' <summary>
        ''' Removes entries from the end until at most size remain. A negative size is treated as
        ''' zero, which empties the list.
        ''' </summary>
        Private Shared Sub TrimList(ByVal list As List(Of Integer), ByVal size As Integer)
            If list Is Nothing Then
                Return
            End If

            If size < 0 Then
                size = 0
            End If

            Do While list.Count > size
                list.RemoveAt(list.Count - 1)
            Loop
        End Sub

        ''' <summary>
        ''' Compares a snapshot with the live path element by element. A null on either side counts
        ''' as an empty path, so null and [] compare as equal.
        ''' </summary>
        Private Shared Function PathsEqual(ByVal before As Integer(), ByVal afterPath As List(Of Integer)) As Boolean
            Dim bCount As Integer = If(afterPath Is Nothing, 0, afterPath.Count)
            Dim rCount As Integer = If(before Is Nothing, 0, before.Length)
            If rCount <> bCount Then
                Return False
            End If

            For i As Integer = 0 To rCount - 1
                If before(i) <> afterPath(i) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Dispose runs only once. It discards any command that has not run yet, so disposing
        ''' before detach means the chosen command never executes, and a later DetachSession only
        ''' drops the session.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            StopMenuBarDropDownContentMotion(resetState:=True)
            _session = Nothing
            _pendingCommand = String.Empty

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    NameOf(Dispose))
            End Try
        End Sub

        ''' <summary>
        ''' Starts a pulse on the row the latest path change points to, and only when hover or open
        ''' state really differs from the snapshots. When no target row exists, any pulse is stopped
        ''' and its state reset.
        ''' </summary>
        Private Sub StartMenuBarDropDownInteractionMotion(ByVal oldHoverPath As Integer(), ByVal oldOpenPath As Integer())
            If _disposed OrElse _closed Then
                Return
            End If

            If PathsEqual(oldHoverPath, _m.HoverPath) AndAlso PathsEqual(oldOpenPath, _m.OpenPath) Then
                Return
            End If

            Dim targetLevel As Integer = -1
            Dim targetRowIndex As Integer = -1
            If Not TryResolveMenuBarDropDownMotionTarget(targetLevel, targetRowIndex) Then
                StopMenuBarDropDownContentMotion(resetState:=True)
                Return
            End If

            ' The old runner is disposed without resetting the state fields, because they are
            ' overwritten immediately with the new target and progress 0.
            StopMenuBarDropDownContentMotion(resetState:=False)
            _m.ContentMotionLevel = targetLevel
            _m.ContentMotionRowIndex = targetRowIndex
            _m.ContentMotionProgress = 0.0F
            _m.HasContentMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.HoverEnter,
                0.0F,
                1.0F)
            ' When the motion system declines to animate, the completion callback runs right away,
            ' which leaves progress at 1 and clears the target.
            If Not plan.ShouldAnimate Then
                CompleteMenuBarDropDownContentMotionFrame(Nothing)
                Return
            End If

            ' The runner calls back for frame requests, eased frames and completion. The first
            ' invalidate is requested right after Start, so the pulse's starting state gets drawn.
            _contentMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOMenuBarDropDownFloatContent.ItemPulse",
                plan,
                AddressOf RequestMenuBarDropDownContentFrame,
                AddressOf ApplyMenuBarDropDownContentMotionFrame,
                AddressOf CompleteMenuBarDropDownContentMotionFrame,
                Nothing)
            _contentMotionRunner.Start()
            RequestMenuBarDropDownContentFrame()
        End Sub

        ''' <summary>
        ''' Picks the deepest non-negative hover entry, or else the deepest non-negative open entry.
        ''' For example, HoverPath [1,-1] and OpenPath [1] give level 0 and row 1.
        ''' </summary>
        Private Function TryResolveMenuBarDropDownMotionTarget(ByRef level As Integer, ByRef rowIndex As Integer) As Boolean
            level = -1
            rowIndex = -1

            If _m.HoverPath IsNot Nothing Then
                For i As Integer = _m.HoverPath.Count - 1 To 0 Step -1
                    Dim idx As Integer = _m.HoverPath(i)
                    If idx >= 0 Then
                        level = i
                        rowIndex = idx
                        Return True
                    End If
                Next
            End If

            If _m.OpenPath IsNot Nothing Then
                For i As Integer = _m.OpenPath.Count - 1 To 0 Step -1
                    Dim idx As Integer = _m.OpenPath(i)
                    If idx >= 0 Then
                        level = i
                        rowIndex = idx
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Progress is clamped into the motion system's range before the renderer reads it.
        ''' </summary>
        Private Sub ApplyMenuBarDropDownContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            _m.ContentMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _m.HasContentMotion = True
            RequestMenuBarDropDownContentFrame()
        End Sub

        ''' <summary>
        ''' Completion marks the motion finished at full progress and drops the runner reference,
        ''' then requests one more frame so the final state is painted.
        ''' </summary>
        Private Sub CompleteMenuBarDropDownContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            _m.ContentMotionProgress = 1.0F
            _m.HasContentMotion = False
            _m.ContentMotionLevel = -1
            _m.ContentMotionRowIndex = -1
            _contentMotionRunner = Nothing
            RequestMenuBarDropDownContentFrame()
        End Sub

        ''' <summary>
        ''' Disposing the runner stops further callbacks. With resetState, the pulse fields also
        ''' return to their idle values, progress 1 and level and row -1.
        ''' </summary>
        Private Sub StopMenuBarDropDownContentMotion(ByVal resetState As Boolean)
            If _contentMotionRunner IsNot Nothing Then
                _contentMotionRunner.Dispose()
                _contentMotionRunner = Nothing
            End If

            If resetState Then
                _m.HasContentMotion = False
                _m.ContentMotionProgress = 1.0F
                _m.ContentMotionLevel = -1
                _m.ContentMotionRowIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Without a session there is nothing to invalidate, and errors from the session are
        ''' swallowed so motion callbacks never throw.
        ''' </summary>
        Private Sub RequestMenuBarDropDownContentFrame()
            Dim session As IMASFloatSession = _session
            If session Is Nothing Then
                Return
            End If

            Try
                session.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(RequestMenuBarDropDownContentFrame))
            End Try
        End Sub

    End Class

End Namespace
