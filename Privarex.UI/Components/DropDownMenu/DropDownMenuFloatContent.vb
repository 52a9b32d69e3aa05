' Shows a cascading drop-down menu on a floating surface and turns routed pointer and keyboard
' input into changes to a shared DropDownMenuState. That state holds the row lists for each level,
' a hover path and an open path, and both the controller (layout, hit tests, scrolling) and the
' renderer read it. Every input handler first rebuilds layout from the last known bounds, so hit
' tests match what was last drawn. Choosing an action row only stores its command id and asks the
' session to close; the command runs later, after DetachSession has marked the menu closed. Each
' change to either path also starts a short pulse animation on the affected row, which asks the
' session to repaint on each frame.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Components.DropDownMenu

    ''' <summary>
    ''' One instance serves one open menu, but AttachSession clears the closed flag and resets
    ''' interaction, so a detached instance can be attached again until Dispose runs.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' Optional source of the current theme context for input calls that pass no context;
        ''' _fallbackCtx, the constructor's context, is used when it is absent, returns Nothing or
        ''' throws.
        ''' </summary>
        Private ReadOnly _contextProvider As Func(Of DRAVOLIOThemeContext)
        Private ReadOnly _fallbackCtx As DRAVOLIOThemeContext

        Private ReadOnly _model As DRAVOLIODropDownMenuModel
        Private ReadOnly _executeCommand As Action(Of String)

        ''' <summary>
        ''' The renderer is owned here and disposed in Dispose; the controller and the
        ''' DropDownMenuState have no cleanup.
        ''' </summary>
        Private ReadOnly _renderer As DropDownMenuRenderer
        Private ReadOnly _controller As New DropDownMenuController()
        Private ReadOnly _m As New DropDownMenuState()

        Private _session As IMASFloatSession
        ''' <summary>
        ''' Command id held between choosing an action row and the close completing;
        ''' CommitPendingCommand runs it once and clears it.
        ''' </summary>
        Private _pendingCommand As String = String.Empty
        Private _anchorRectPx As SKRect

        ''' <summary>
        ''' Bounds from the latest paint, or from the first hit test if nothing has been painted
        ''' yet; EnsureLayout needs them, because input calls do not pass bounds.
        ''' </summary>
        Private _lastBoundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Starts as NaN, and NaN never compares equal, so the first real pointer move is never
        ''' treated as a repeat.
        ''' </summary>
        Private _lastPointerPx As New SKPoint(Single.NaN, Single.NaN)
        ''' <summary>
        ''' Scale factor used for hit tests, bridge checks and scroll steps; it comes from the
        ''' constructor's context and is refreshed by each layout pass.
        ''' </summary>
        Private _dpi As Single = 1.0F
        Private _disposed As Boolean
        ''' <summary>
        ''' Set when the menu closes or the session detaches; every handler then does nothing, and
        ''' later RequestClose calls are ignored.
        ''' </summary>
        Private _closed As Boolean
        Private _contentMotionRunner As DRAVOLIOMotionTimelineRunner

        Friend Sub New(ByVal ctx As DRAVOLIOThemeContext,
                       ByVal model As DRAVOLIODropDownMenuModel,
                       ByVal anchorRectPx As SKRect,
                       ByVal executeCommand As Action(Of String),
                       Optional ByVal contextProvider As Func(Of DRAVOLIOThemeContext) = Nothing)

            ' The theme context, model and command callback are required; contextProvider may be
            ' Nothing.
            If ctx Is Nothing Then Throw New System.ArgumentNullException(NameOf(ctx))
            If model Is Nothing Then Throw New System.ArgumentNullException(NameOf(model))
            If executeCommand Is Nothing Then Throw New System.ArgumentNullException(NameOf(executeCommand))

            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _model = model
            _anchorRectPx = anchorRectPx
            _executeCommand = executeCommand

            _renderer = New DropDownMenuRenderer()

            ' The constructor's context only seeds the scale factor; RenderFloat and EnsureLayout
            ' replace it with the scale factor from their layout plan.
            _dpi = PixelSnap.SafeDpi(ctx.Dpi)

            ' The state is marked open before any session exists, so hit tests work as soon as the
            ' host starts routing input.
            _m.Enabled = True
            _m.IsOpen = True
            _m.Model = _model
            _m.AnchorRectPx = _anchorRectPx
        End Sub

        Friend ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DropDownMenuFloatContent"
            End Get
        End Property

        Friend Sub AttachSession(ByVal session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
            _session = session
            _closed = False
            _m.IsOpen = True
            ' Attaching clears any hover, open path or motion left from an earlier session, so a
            ' reused menu starts at the root with nothing highlighted.
            _m.ResetInteractionState()
            StopDropDownContentMotion(True)
        End Sub

        Friend Sub DetachSession() Implements IMASFloatContent.DetachSession
            ' After Dispose the pending command has already been cleared, so detaching only drops
            ' the session and runs nothing.
            If _disposed Then
                _session = Nothing
                Return
            End If

            CancelInteraction()
            StopDropDownContentMotion(True)

            ' The menu is marked closed and the session dropped before the command runs. A command
            ' callback that closes or re-enters this menu then finds it closed and returns at
            ' once.
            _m.IsOpen = False
            _closed = True
            _session = Nothing
            CommitPendingCommand()
        End Sub

        Private Function MeasureFloatSurface(ByVal context As DRAVOLIOSizeContext, ByVal availableSize As SKSize, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            ' Size comes from the standard float-surface resolver for the drop-down kind, with the
            ' requested size normalized first, so this content adds no sizing rules of its own.
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(DRAVOLIOFloatSurfaceKind.DropDownMenu, context, availableSize, DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' The policy accepts pointer and key input but no text input. The host closes the menu on
        ''' an outside click or Escape and swallows that outside click.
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
                Return True
            End Get
        End Property

        Friend ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        Friend Sub RenderFloat(ByVal canvas As SKCanvas,
                               ByVal ctx As DRAVOLIOThemeContext,
                               ByVal boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed OrElse _closed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _model Is Nothing OrElse _model.Root Is Nothing Then Return
            ' Bounds of 1 px or less in either direction are skipped, and so is a missing model
            ' root, so degenerate surfaces never reach the layout code.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            _lastBoundsPx = boundsPx
            ' The plan is built only for its scale factor; panel geometry is computed by the
            ' controller from the bounds and that scale.
            Dim plan As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(ctx, boundsPx, DRAVOLIOSize.Default)

            _dpi = PixelSnap.SafeDpi(plan.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx
            ' Paths are reset here only if the state has been closed, so a closed menu is never
            ' painted with stale highlights.
            NormalizePaths()
            _controller.UpdateLayout(_m, boundsPx, _dpi)
            _renderer.Render(canvas, ctx, _dpi, _m)
        End Sub

        Friend Function HitTestFloat(ByVal ctx As DRAVOLIOThemeContext,
                                     ByVal boundsPx As SKRect,
                                     ByVal ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return False
            If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then Return False

            ' When input arrives before the first paint, the host's bounds are stored so that
            ' EnsureLayout has something to lay out against.
            If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then
                _lastBoundsPx = boundsPx
            End If
            EnsureLayout(ctx)

            ' Besides the panels, the bridge area that the controller reports between a row and
            ' its submenu counts as inside, so moving diagonally toward a submenu does not fall
            ' through to the host.
            If _m.HitTestAnyPanel(ptPx) Then Return True
            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then Return True

            Return False
        End Function

        Friend Sub PointerMoveFloat(ByVal ctx As DRAVOLIOThemeContext,
                                    ByVal ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            PointerMoveFloatVisualChanged(ctx, ptPx)
        End Sub

        Friend Function PointerMoveFloatVisualChanged(ByVal ctx As DRAVOLIOThemeContext,
                                                      ByVal ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False
            ' The host repeats the cursor's point before each frame; only a point that moved takes
            ' the highlight from the keys.
            If ptPx = _lastPointerPx Then Return False
            _lastPointerPx = ptPx

            ' Both paths are copied first, so the result can report whether anything visible
            ' changed and the pulse starts only on a real change.
            Dim beforeHover() As Integer = _m.HoverPath.ToArray()
            Dim beforeOpen() As Integer = _m.OpenPath.ToArray()

            EnsureLayout(ctx)
            NormalizePaths()

            ' A non-negative result is the level under the pointer, including its bridge. -2
            ' leaves both paths alone and reports no change. Any other negative value means the
            ' pointer is outside, and both paths are cleared.
            Dim levelHit As Integer = _controller.HitTestLevelOrBridge(_m, ptPx, _dpi)

            If levelHit >= 0 Then
                HandlePanelMove(levelHit, ptPx)

                ' Example: hover [0,2] becomes [0,3] with the open path unchanged. The paths
                ' differ, so the pulse starts and True tells the host to repaint.
                Dim moveVisualChanged As Boolean = (Not PathsEqual(beforeHover, _m.HoverPath)) OrElse
                                                   (Not PathsEqual(beforeOpen, _m.OpenPath))
                If moveVisualChanged Then
                    StartDropDownInteractionMotion(beforeHover, beforeOpen)
                End If

                Return moveVisualChanged
            End If
            If levelHit = -2 Then Return False

            ' When the pointer leaves every panel, the hover highlight is cleared and all open
            ' submenus collapse.
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()

            Dim clearVisualChanged As Boolean = (Not PathsEqual(beforeHover, _m.HoverPath)) OrElse
                                                (Not PathsEqual(beforeOpen, _m.OpenPath))
            If clearVisualChanged Then
                StopDropDownContentMotion(True)
            End If

            Return clearVisualChanged
        End Function

        Friend Function PointerDownFloat(ByVal ctx As DRAVOLIOThemeContext,
                                         ByVal ptPx As SKPoint,
                                         ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            ' Every outcome returns True, so a press that reaches a closed or disposed menu is
            ' still consumed.
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)
            NormalizePaths()

            Dim insideAnyPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim insideBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)

            ' A press outside every panel and bridge closes the menu; it is reported as consumed,
            ' to match SwallowOutsidePointer.
            If Not insideAnyPanel AndAlso Not insideBridge Then
                RequestClose(DRAVOLIOFloatCloseReason.OutsidePointer)
                Return True
            End If

            ' Only the left button chooses rows; other buttons inside the menu are consumed and do
            ' nothing.
            If button <> MouseButtons.Left Then Return True

            ' HitTestLevel is used here, not HitTestLevelOrBridge, so a press on a bridge is
            ' consumed without choosing a row.
            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit < 0 Then Return True

            Dim rowIndex As Integer = _controller.HitTestRowAtLevel(_m, levelHit, ptPx, _dpi)
            If levelHit < 0 OrElse levelHit >= _m.LevelRows.Count Then Return True

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(levelHit)
            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then Return True

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIndex)
            If node Is Nothing Then Return True
            If Not node.Enabled Then Return True

            ' Example: hover [1] and a press at level 2 row 4 pads the path to [1,-1,-1], then
            ' sets it to [1,-1,4] and trims it to three entries.
            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIndex
            TrimList(_m.HoverPath, levelHit + 1)

            ' Action rows close the menu and queue their command; submenu rows open on press; any
            ' other row kind keeps only the hover update.
            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIndex)
                Return True
            End If

            Return True
        End Function

        Friend Function PointerUpFloat(ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal ptPx As SKPoint,
                                       ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            ' Every path returns True, so button releases are consumed whether they land inside
            ' the menu or not.
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)

            Dim insideAnyPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim insideBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)

            If Not insideAnyPanel AndAlso Not insideBridge Then
                Return True
            End If

            Return True
        End Function

        Friend Function PointerWheelFloat(ByVal ctx As DRAVOLIOThemeContext,
                                          ByVal ptPx As SKPoint,
                                          ByVal delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)

            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit >= 0 Then
                ' The step is 28 px times the scale factor, never less than 12 px, and three steps
                ' scroll per 120-unit wheel notch. Example: delta 120 at scale 1 gives -(1 × 28 ×
                ' 3) = -84 px. At scale 0.25 the step rises from 7 px to the 12 px floor.
                Dim stepPx As Single = Math.Max(12.0F, 28.0F * _dpi)
                Dim wheelSteps As Single = If(delta = 0, 0.0F, CSng(delta) / 120.0F)
                Dim deltaPx As Single = -(wheelSteps * stepPx * 3.0F)

                ' Movements of 0.01 px or less, including a zero delta, do not call the
                ' controller.
                If Math.Abs(deltaPx) > 0.01F Then
                    _controller.ScrollLevel(_m, levelHit, deltaPx, _dpi)
                End If

                Return True
            End If

            ' A wheel over a bridge is consumed without scrolling; anywhere else it returns False,
            ' so the host may handle it.
            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then
                Return True
            End If

            Return False
        End Function

        Friend Function KeyDownFloat(ByVal ctx As DRAVOLIOThemeContext,
                                     ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False

            EnsureLayout(ctx)

            ' Arrow, Home, End and Enter/Space keys all act on the last level in LevelRows.
            ' Returning False for any other key lets the host process it.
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
                Case Keys.Left
                    ' Left reports False when no submenu is open, so at the root the key is left
                    ' unhandled.
                    Return CloseCurrentSubMenu()
                Case Keys.Enter, Keys.Space
                    Return InvokeHovered()
            End Select

            Return False
        End Function

        Friend Function KeyUpFloat(ByVal ctx As DRAVOLIOThemeContext,
                                   ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            ' Key releases, text and IME messages are never handled, which matches
            ' AcceptsTextInput being False.
            Return False
        End Function

        Friend Function TextInputFloat(ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ByVal ctx As DRAVOLIOThemeContext,
                                             ByVal hwnd As IntPtr,
                                             ByVal message As Integer,
                                             ByVal wParam As IntPtr,
                                             ByVal lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        Private Sub EnsureLayout(ByVal ctx As DRAVOLIOThemeContext)
            If _disposed OrElse _closed Then Return
            ' Input handlers may pass no context; the provider or the constructor's context then
            ' takes over.
            If ctx Is Nothing Then ctx = ResolveContext()
            If ctx Is Nothing OrElse _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then Return

            ' This repeats the layout step of RenderFloat against the last painted bounds, so hit
            ' tests between frames match the panels on screen.
            Dim plan As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(ctx, _lastBoundsPx, DRAVOLIOSize.Default)

            _dpi = PixelSnap.SafeDpi(plan.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx
            _controller.UpdateLayout(_m, _lastBoundsPx, _dpi)
        End Sub

        Private Function ResolveContext() As DRAVOLIOThemeContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim ctx As DRAVOLIOThemeContext = _contextProvider()
                    If ctx IsNot Nothing Then Return ctx
                Catch ex As Exception
                    ' A throwing provider is treated the same as a missing one, and the fallback
                    ' context is returned.
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                End Try
            End If

            Return _fallbackCtx
        End Function

        Private Sub CancelInteraction()
            If _disposed Then Return

            _m.ResetInteractionState()
        End Sub

        Private Sub HandlePanelMove(ByVal levelHit As Integer, ByVal pt As SKPoint)
            ' The row index is stored as returned, even if negative, so pointing at a panel's
            ' padding can leave a -1 hover at that level.
            Dim rowIdx As Integer = _controller.HitTestRowAtLevel(_m, levelHit, pt, _dpi)
            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIdx
            TrimList(_m.HoverPath, levelHit + 1)

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            If levelHit >= 0 AndAlso levelHit < _m.LevelRows.Count Then rows = _m.LevelRows(levelHit)

            Dim node As DRAVOLIODropDownMenuNode = Nothing
            If rows IsNot Nothing AndAlso rowIdx >= 0 AndAlso rowIdx < rows.Count Then node = rows(rowIdx)

            If node IsNot Nothing AndAlso node.Enabled AndAlso node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIdx)
            Else
                ' Hovering any row that is not an enabled submenu closes the submenus opened from
                ' this level or deeper. Example: open [1,4] while hovering at level 1 becomes [1].
                If _m.OpenPath.Count > levelHit Then TrimList(_m.OpenPath, levelHit)
            End If
        End Sub

        Private Sub MoveHover(ByVal direction As Integer)
            Dim beforeHover() As Integer = _m.HoverPath.ToArray()
            Dim beforeOpen() As Integer = _m.OpenPath.ToArray()
            ' The target is the last level in LevelRows. Math.Max keeps it at 0 when that list is
            ' empty, and the range check below then returns.
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)

            If level < 0 OrElse level >= _m.LevelRows.Count Then Return

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then Return

            EnsureListSize(_m.HoverPath, level + 1, -1)

            Dim cur As Integer = _m.HoverPath(level)
            ' FindNextAction skips separators, disabled rows and null entries. When it runs off
            ' either end, the search starts again from the opposite end, so the arrow keys wrap
            ' around.
            Dim nextIdx As Integer = FindNextAction(rows, cur, direction)

            ' Example: rows [separator, A, disabled B, C] with C (index 3) hovered. Down finds
            ' nothing past index 3, so the wrap search from -1 skips the separator and lands on A
            ' at index 1.
            If nextIdx < 0 Then
                nextIdx = If(direction >= 0,
                             FindNextAction(rows, -1, 1),
                             FindNextAction(rows, rows.Count, -1))
            End If

            If nextIdx < 0 Then Return

            _m.HoverPath(level) = nextIdx
            TrimList(_m.HoverPath, level + 1)
            ' Moving the keyboard highlight closes any submenu opened from this level, so the open
            ' path never points at a row that is no longer hovered.
            If _m.OpenPath.Count > level Then TrimList(_m.OpenPath, level)
            _controller.EnsureRowVisible(_m, level, nextIdx, _dpi)
            StartDropDownInteractionMotion(beforeHover, beforeOpen)
        End Sub

        Private Sub MoveHoverToBoundary(ByVal first As Boolean)
            Dim beforeHover() As Integer = _m.HoverPath.ToArray()
            Dim beforeOpen() As Integer = _m.OpenPath.ToArray()
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then Return

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then Return

            ' Home searches forward from -1 and End searches backward from rows.Count, so each
            ' lands on the first or last enabled non-separator row.
            Dim nextIdx As Integer = If(first,
                                        FindNextAction(rows, -1, 1),
                                        FindNextAction(rows, rows.Count, -1))

            If nextIdx < 0 Then Return

            EnsureListSize(_m.HoverPath, level + 1, -1)
            _m.HoverPath(level) = nextIdx
            TrimList(_m.HoverPath, level + 1)
            _controller.EnsureRowVisible(_m, level, nextIdx, _dpi)
            StartDropDownInteractionMotion(beforeHover, beforeOpen)
        End Sub

        Private Sub OpenHoveredSubMenu()
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then Return
            ' When no hover entry exists at the last level, Right does nothing, although
            ' KeyDownFloat still reports the key as handled.
            If level >= _m.HoverPath.Count Then Return

            Dim idx As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse idx < 0 OrElse idx >= rows.Count Then Return

            Dim node As DRAVOLIODropDownMenuNode = rows(idx)
            If node Is Nothing OrElse Not node.Enabled Then Return
            If node.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then Return

            OpenSubMenuAt(level, idx)
        End Sub

        Private Sub OpenSubMenuAt(ByVal level As Integer, ByVal idx As Integer)
            Dim beforeHover() As Integer = _m.HoverPath.ToArray()
            Dim beforeOpen() As Integer = _m.OpenPath.ToArray()
            ' Opening pads the open path with -1 up to this level, writes the row and drops deeper
            ' entries. This replaces any submenu already open from this level.
            EnsureListSize(_m.OpenPath, level + 1, -1)
            _m.OpenPath(level) = idx
            TrimList(_m.OpenPath, level + 1)
            ' The row that owns the submenu is scrolled into view so the new panel lines up with a
            ' row on screen.
            _controller.EnsureRowVisible(_m, level, idx, _dpi)
            StartDropDownInteractionMotion(beforeHover, beforeOpen)
        End Sub

        Private Function CloseCurrentSubMenu() As Boolean
            Dim beforeHover() As Integer = _m.HoverPath.ToArray()
            Dim beforeOpen() As Integer = _m.OpenPath.ToArray()

            If _m.OpenPath.Count <= 0 Then Return False

            ' Example: open path [2,4] becomes [2] and hover is cut to two entries. Open path [2]
            ' becomes empty and hover is cut to one entry, since Math.Max keeps at least the root
            ' hover.
            Dim level As Integer = Math.Max(0, _m.OpenPath.Count - 1)
            TrimList(_m.OpenPath, level)
            TrimList(_m.HoverPath, Math.Max(1, level + 1))
            StartDropDownInteractionMotion(beforeHover, beforeOpen)
            Return True
        End Function

        Private Function InvokeHovered() As Boolean
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If level < 0 OrElse level >= _m.LevelRows.Count Then Return False
            If level >= _m.HoverPath.Count Then Return False

            Dim rowIdx As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= rows.Count Then Return False

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIdx)
            If node Is Nothing Then Return False
            ' A disabled row still consumes the key but does nothing. A null row, or any kind
            ' other than action or submenu, returns False.
            If Not node.Enabled Then Return True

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

        Private Shared Function FindNextAction(ByVal rows As List(Of DRAVOLIODropDownMenuNode),
                                               ByVal startIndex As Integer,
                                               ByVal direction As Integer) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            If direction = 0 Then Return -1

            ' The search starts one step away from startIndex, so startIndex itself is never
            ' returned; -1 means every row in that direction was skipped.
            Dim i As Integer = startIndex
            Do
                i += direction
                If i < 0 OrElse i >= rows.Count Then Exit Do

                Dim n As DRAVOLIODropDownMenuNode = rows(i)
                If n Is Nothing OrElse n.Kind = DRAVOLIODropDownMenuNodeKind.Separator OrElse Not n.Enabled Then
                    Continue Do
                End If

                Return i
            Loop

            Return -1
        End Function

        Private Sub FireCommandAndClose(ByVal commandId As String)
            ' Command ids are trimmed; an empty or whitespace id does nothing and the menu stays
            ' open.
            Dim cid As String = If(commandId, String.Empty).Trim()
            If cid.Length = 0 Then Return
            _pendingCommand = cid

            RequestClose(DRAVOLIOFloatCloseReason.Programmatic)
        End Sub

        Private Sub RequestClose(ByVal reason As DRAVOLIOFloatCloseReason)
            If _closed Then Return

            Dim session As IMASFloatSession = _session
            ' With no session there is nothing to close, so the menu is marked closed and the
            ' queued command runs at once.
            If session Is Nothing Then
                _closed = True
                CommitPendingCommand()
                Return
            End If

            ' With a session, the command stays queued; it is run only when DetachSession calls
            ' CommitPendingCommand.
            Try
                session.Close(reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Private Sub CommitPendingCommand()
            Dim cid As String = If(_pendingCommand, String.Empty).Trim()
            ' The pending id is cleared before the callback runs, so a re-entrant detach or close
            ' cannot run the same command twice.
            _pendingCommand = String.Empty
            If cid.Length <= 0 Then Return

            Try
                ' Exceptions from the command callback are swallowed, so a failing command cannot
                ' break the close sequence that called it.
                _executeCommand.Invoke(cid)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Private Sub NormalizePaths()
            ' Paths are only reset when the state has been closed; while open this does nothing.
            If Not _m.IsOpen Then
                _m.ResetInteractionState()
                Return
            End If
        End Sub

        Private Shared Sub EnsureListSize(ByVal list As List(Of Integer), ByVal size As Integer, ByVal fillValue As Integer)
            If list Is Nothing Then Return
            ' Pads with fillValue until the list reaches size; a list already that long is left as
            ' it is.
            Do While list.Count < size
                list.Add(fillValue)
            Loop
        End Sub

        Private Shared Sub TrimList(ByVal list As List(Of Integer), ByVal size As Integer)
            If list Is Nothing Then Return
            ' A negative size is treated as zero and empties the list.
            If size < 0 Then size = 0
            Do While list.Count > size
                list.RemoveAt(list.Count - 1)
            Loop
        End Sub

        Private Shared Function PathsEqual(ByVal before() As Integer, ByVal afterPath As List(Of Integer)) As Boolean
            Dim afterCount As Integer = If(afterPath Is Nothing, 0, afterPath.Count)
            Dim beforeCount As Integer = If(before Is Nothing, 0, before.Length)
            ' Paths of different lengths are unequal, so [1] and [1,-1] count as a change even
            ' though the added entry is -1.
            If beforeCount <> afterCount Then Return False

            For index As Integer = 0 To beforeCount - 1
                If before(index) <> afterPath(index) Then Return False
            Next

            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            ' The running animation is disposed and the pending command dropped, so disposal never
            ' runs a command.
            StopDropDownContentMotion(True)
            _session = Nothing
            _pendingCommand = String.Empty

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

        Private Sub StartDropDownInteractionMotion(ByVal oldHoverPath() As Integer, ByVal oldOpenPath() As Integer)
            If _disposed OrElse _closed Then Return

            ' If neither path changed, the current animation is left to finish.
            If PathsEqual(oldHoverPath, _m.HoverPath) AndAlso PathsEqual(oldOpenPath, _m.OpenPath) Then Return

            Dim motionLevel As Integer = -1
            Dim motionRowIndex As Integer = -1
            ' When no hover or open entry is non-negative there is no row to pulse, and any
            ' running pulse is stopped and reset.
            If Not TryResolveContentMotionTarget(motionLevel, motionRowIndex) Then
                StopDropDownContentMotion(True)
                Return
            End If

            ' The old runner is discarded without resetting, because the fields below set the new
            ' target level and row straight away.
            StopDropDownContentMotion(False)

            _m.ContentMotionLevel = motionLevel
            _m.ContentMotionRowIndex = motionRowIndex
            _m.ContentMotionProgress = 0.0F
            _m.HasContentMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.HoverEnter, 0.0F, 1.0F)
            ' When the motion system declines to animate, the completion step runs at once,
            ' leaving progress at 1 and clearing the target.
            If Not plan.ShouldAnimate Then
                CompleteDropDownContentMotionFrame(Nothing)
                Return
            End If

            _contentMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DropDownMenuFloatContent.ItemPulse", plan,
                AddressOf RequestDropDownContentFrame,
                AddressOf ApplyDropDownContentMotionFrame,
                AddressOf CompleteDropDownContentMotionFrame,
                Nothing)

            ' The first repaint is requested right away, so the pulse's start state shows without
            ' waiting for the first runner frame.
            _contentMotionRunner.Start()
            RequestDropDownContentFrame()
        End Sub

        Private Function TryResolveContentMotionTarget(ByRef level As Integer, ByRef rowIndex As Integer) As Boolean
            level = -1
            rowIndex = -1

            ' The pulse target is the last non-negative hover entry. Only when no hover entry
            ' qualifies does it fall back to the last non-negative open entry.
            If _m.HoverPath IsNot Nothing Then
                For index As Integer = _m.HoverPath.Count - 1 To 0 Step -1
                    Dim candidate As Integer = _m.HoverPath(index)
                    If candidate >= 0 Then
                        level = index
                        rowIndex = candidate
                        Return True
                    End If
                Next
            End If

            If _m.OpenPath IsNot Nothing Then
                For index As Integer = _m.OpenPath.Count - 1 To 0 Step -1
                    Dim candidate As Integer = _m.OpenPath(index)
                    If candidate >= 0 Then
                        level = index
                        rowIndex = candidate
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        Private Sub ApplyDropDownContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' The eased progress is clamped before it is stored, so the renderer never sees a
            ' value outside the motion system's range.
            _m.ContentMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _m.HasContentMotion = True
            RequestDropDownContentFrame()
        End Sub

        ''' <summary>
        ''' Completion restores the idle values that StopDropDownContentMotion(True) also sets, then
        ''' asks for one more repaint to draw the final state.
        ''' </summary>
        Private Sub CompleteDropDownContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            _m.ContentMotionProgress = 1.0F
            _m.HasContentMotion = False
            _m.ContentMotionLevel = -1
            _m.ContentMotionRowIndex = -1
            _contentMotionRunner = Nothing
            RequestDropDownContentFrame()
        End Sub

        Private Sub StopDropDownContentMotion(ByVal resetState As Boolean)
            If _contentMotionRunner IsNot Nothing Then
                _contentMotionRunner.Dispose()
                _contentMotionRunner = Nothing
            End If

            ' With resetState False the runner stops but the motion fields keep their values,
            ' which the caller overwrites next.
            If resetState Then
                _m.HasContentMotion = False
                _m.ContentMotionProgress = 1.0F
                _m.ContentMotionLevel = -1
                _m.ContentMotionRowIndex = -1
            End If
        End Sub

        Private Sub RequestDropDownContentFrame()
            Dim session As IMASFloatSession = _session
            ' Without a session, repaint requests are dropped; exceptions from the session are
            ' swallowed so animation callbacks never throw.
            If session Is Nothing Then Return

            Try
                session.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

    End Class

End Namespace
