' Drives a window top bar. Each Render call recomputes the menu-button rectangle and the bar
' layout, then paints the bar through TopBarPainter and the menu button through the nested
' TopBarMenuButtonPainter. Pointer calls from the owning component hit-test against the last
' rendered menu-button rectangle, so the button cannot be hovered or pressed before the first
' render. A press and release inside the button raises MenuButtonClicked, and presses in the
' controller's drag zone are passed to the host's drag actions. Opening or closing the menu visual
' starts a timeline that scrubs the button's Lottie animation between its closed and open
' positions, and state changes end with a guarded invalidation request.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports Privarex.UI.Animation.Lottie
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Internal runtime engine for <see cref="DRAVOLIOTopBarComponent"/>.
    '''
    ''' Owns shared TopBar rendering and interaction ownership for the public
    ''' browser/options windows.
    ''' All drawing is delegated to <see cref="TopBarPainter"/>.
    ''' All interaction logic is delegated to <see cref="TopBarController"/>.
    '''
    ''' Exposes only the internal API that <see cref="DRAVOLIOTopBarComponent"/>
    ''' requires.
    ''' </summary>
    Friend NotInheritable Class TopBarEngine : Implements IDisposable

        ''' <summary>
        ''' Paints the bar itself. It is built in the constructor from the supplied primitives
        ''' painter and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _painter As TopBarPainter
        ''' <summary>
        ''' Computes the bar layout and drag-zone hover state into _item. Render feeds it the space
        ''' reserved for the menu button.
        ''' </summary>
        Private ReadOnly _controller As New TopBarController()
        ''' <summary>
        ''' Holds the per-frame bar state shared by painter and controller: title, logo flag,
        ''' material key, bar rectangle and drag-zone hover.
        ''' </summary>
        Private ReadOnly _item As New TopBarItem()
        ''' <summary>
        ''' Resolved once per type at class initialisation. If no contract exists for the component,
        ''' type initialisation throws, so no engine can be created.
        ''' </summary>
        Private Shared ReadOnly _topBarContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTopBarComponent))

        ''' <summary>
        ''' Owns the menu button's paints and Lottie player. It lives as long as the engine and is
        ''' disposed with it.
        ''' </summary>
        Private ReadOnly _menuButtonPainter As New TopBarMenuButtonPainter()
        ''' <summary>
        ''' Holds the menu morph timeline while it runs. It is Nothing when idle and cleared on
        ''' completion, stop or dispose.
        ''' </summary>
        Private _menuButtonMotionRunner As DRAVOLIOMotionTimelineRunner

        ' -------------------------------------------------------------------------
        ' Injected
        ' -------------------------------------------------------------------------

        Private _host As ITopBarHostActions
        ' Mutable: DRAVOLIOTopBarComponent may supply a different ITopBarHostActions.
        ' The most recent non-null value wins.

        Private ReadOnly _inv As ITopBarInvalidator
        ''' <summary>
        ''' Optional. When it is absent or returns no clock, menu morphs jump straight to their end
        ''' pose and are not animated.
        ''' </summary>
        Private ReadOnly _motionFrameClockProvider As ITopBarMotionFrameClockProvider
        ''' <summary>
        ''' Last DPI scale seen by Render, normalised through the chrome policy. Menu-button
        ''' geometry is scaled by it.
        ''' </summary>
        Private _dpi As Single = 1.0F
        Private _disposed As Boolean

        ' -------------------------------------------------------------------------
        ' Drag ownership
        ' -------------------------------------------------------------------------

        Private _dragging As Boolean
        ''' <summary>
        ''' Recomputed on every Render. Hit tests use this cached rectangle, so pointer input
        ''' between renders sees the last painted layout, and the empty default rejects every hit.
        ''' </summary>
        Private _menuButtonRectPx As SKRect = SKRect.Empty
        Private _menuButtonHover As Boolean
        Private _menuButtonPressed As Boolean
        ''' <summary>
        ''' Logical open state of the menu visual. The Lottie target and the pressed-look overlay in
        ''' the fallback chrome both follow it.
        ''' </summary>
        Private _menuButtonOpen As Boolean

        ' -------------------------------------------------------------------------
        ' Events
        ' -------------------------------------------------------------------------

        ''' <summary>
        ''' Raised when the current TopBar menu button receives a completed click.
        ''' </summary>
        Friend Event MenuButtonClicked As EventHandler(Of TopBarMenuButtonClickEventArgs)

        ' =============================================================================
        ' Construction
        ' =============================================================================

        ''' <summary>
        ''' Creates the engine with its owning primitives painter, host action
        ''' surface, invalidator, and host-scoped motion clock provider.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter,
                       host As ITopBarHostActions,
                       Optional invalidator As ITopBarInvalidator = Nothing,
                       Optional motionFrameClockProvider As ITopBarMotionFrameClockProvider = Nothing)

            ' Both arguments are required, because painting needs primitives and drag calls go to
            ' the host without null checks.
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

            _painter = New TopBarPainter(primitives)
            _host = host
            _inv = invalidator
            _motionFrameClockProvider = motionFrameClockProvider
            Try
                ' Tries a default animation resource from this library's own assembly. If loading
                ' fails, the error is swallowed and the button falls back to the drawn chrome and
                ' hamburger.
                _menuButtonPainter.TryLoadMenuLottieFromResource(GetType(TopBarEngine).Assembly, "menubutton.json")
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                    memberName:=".ctor")
            End Try
        End Sub

        ' =============================================================================
        ' Public API (called by DRAVOLIOTopBarComponent)
        ' =============================================================================

        Friend Property HostActions As ITopBarHostActions
            Get
                ' Never Nothing: the constructor rejects Nothing and the setter ignores it.
                Return _host
            End Get
            Set(value As ITopBarHostActions)
                ' Assigning Nothing leaves the current host in place, so the drag calls in the
                ' pointer handlers can always dereference _host.
                If value IsNot Nothing Then _host = value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets whether the left-side application identity is painted
        ''' in the center brand stage.
        ''' </summary>
        Friend Property ShowLogo As Boolean
            Get
                Return _item.ShowLogo
            End Get
            Set(value As Boolean)
                ' The early return skips a repaint when the value does not change.
                If _item.ShowLogo = value Then Return
                _item.ShowLogo = value
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Loads the TopBar menu-button animation from an embedded resource owned by
        ''' the concrete host assembly. Privarex.UI provides player/rendering/bounds
        ''' contracts but does not implicitly assume a host-specific resource name.
        ''' </summary>
        Friend Sub ConfigureMenuLottie(asm As Reflection.Assembly, resourceName As String)
            ' After Dispose the painter is gone, so configuration is ignored.
            If _disposed Then Return
            Try
                ' A successful load resets the painter's progress to 0 and marks its state
                ' uninitialised. A blank name or missing assembly leaves the current animation as
                ' it is.
                _menuButtonPainter.TryLoadMenuLottieFromResource(asm, resourceName)
                ' Puts the newly loaded animation straight at the pose for the current open state
                ' instead of its closed start frame.
                _menuButtonPainter.InitializeMenuLottieState(_menuButtonOpen)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                    memberName:="ConfigureMenuLottie")
            End Try
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Updates the visual menu state managed by the TopBar menu button. This
        ''' does not change drag/host ownership by itself.
        ''' </summary>
        Friend Sub SetMenuButtonOpenVisual(isOpen As Boolean)
            ' Repeating the current state is a no-op, so no morph restarts from the middle.
            If _disposed OrElse _menuButtonOpen = isOpen Then Return
            Dim previous As Boolean = _menuButtonOpen
            _menuButtonOpen = isOpen
            ' The previous state is passed so an animation that has never been positioned starts
            ' from the old pose before morphing to the new one.
            StartMenuButtonMotion(previous)
            SafeInvalidate()
        End Sub

        ' =============================================================================
        ' Title property
        ' =============================================================================

        Friend Property Title As String
            Get
                Return _item.Title
            End Get
            Set(value As String)
                ' The title is normalised by the chrome policy and always repaints, even when the
                ' value did not change.
                _item.Title = DRAVOLIOTopBarChromePolicy.NormalizeTitle(value)
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the TopBar chrome surface material. Cards use this to
        ''' request a TopBar look that matches their own material without making
        ''' TopBar inherit card transparency, border, hardness, or brightness.
        ''' </summary>
        Friend Property SurfaceMaterialKey As String
            Get
                Return _item.SurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String =
                    DRAVOLIOTopBarChromePolicy.NormalizeSurfaceMaterial(value)
                ' The comparison runs after normalising and ignores case, so keys that differ only
                ' in letter case keep the stored spelling and trigger no repaint.
                If String.Equals(_item.SurfaceMaterialKey,
                                 normalized,
                                 StringComparison.OrdinalIgnoreCase) Then Return

                _item.SurfaceMaterialKey = normalized
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Shared so the static ResolveMenuButtonRect can use the same DPI rule as instance code.
        ''' </summary>
        Private Shared Function NormalizeDpi(dpi As Single) As Single
            Return DRAVOLIOTopBarChromePolicy.NormalizeDpi(dpi)
        End Function

        ' =============================================================================
        ' Render
        ' =============================================================================

        ''' <summary>
        ''' Renders the TopBar bar into the supplied canvas within the supplied
        ''' bounding rectangle (physical pixels).
        ''' The rendered fill extends to the top of the window client area via
        ''' <paramref name="barRectPx"/> supplied by the component.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          barRectPx As SKRect,
                          timeSeconds As Single)

            ' Render is a no-op after disposal or without a canvas or theme context. The cached
            ' layout then keeps its previous values.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bars 1 px or less in either dimension are skipped, which also leaves the cached
            ' menu-button rectangle unchanged.
            If barRectPx.IsEmpty OrElse barRectPx.Width <= 1F OrElse barRectPx.Height <= 1F Then Return

            ' Cached so later geometry uses the DPI of the most recent frame.
            _dpi = NormalizeDpi(ctx.Dpi)

            _item.BarRectPx = barRectPx
            _item.Enabled = True

            ' Layout owns the title-safe/menu-protected content rect so paint
            ' and hit testing cannot fall back to the full bar width or the
            ' window centre.
            _menuButtonRectPx = ResolveMenuButtonRect(barRectPx, _dpi)
            Dim leftReservedPx As Single = 0F
            ' The reserved width runs from the bar's left edge to the button's right edge plus a 3
            ' px gap at 1x. Example: bar left 0, dpi 1, height 48 gives a button about 8..44, so
            ' roughly 47 px is reserved. With no button nothing is reserved.
            If Not _menuButtonRectPx.IsEmpty Then leftReservedPx = _menuButtonRectPx.Right - barRectPx.Left + 3.0F * _dpi
            _controller.UpdateLayout(_item, barRectPx, _dpi, leftReservedPx)

            ' The bar is painted first, so the menu button drawn next sits on top of it.
            _painter.Render(canvas, ctx, _topBarContract, _item, _dpi, timeSeconds)
            ' Enabled is always passed as True here, so the fallback chrome never uses its
            ' disabled look from this call.
            _menuButtonPainter.Render(canvas, ctx, _dpi, _menuButtonRectPx, _menuButtonHover, _menuButtonPressed, _menuButtonOpen, True)
        End Sub

        ' =============================================================================
        ' Pointer API (called by DRAVOLIOTopBarComponent from manual window events)
        ' =============================================================================

        Friend Sub PointerMove(ptPx As SKPoint)
            If _disposed Then Return
            Dim changed As Boolean = False

            ' The menu button has priority over the drag zone. While the pointer is over it, the
            ' drag-zone hover is not updated.
            Dim prevMenuHover As Boolean = _menuButtonHover
            _menuButtonHover = HitTestMenuButton(ptPx)
            If prevMenuHover <> _menuButtonHover Then changed = True
            If _menuButtonHover Then
                ' The repaint is requested only when the menu hover flipped, which avoids a
                ' repaint on every move inside the button.
                If changed Then SafeInvalidate()
                Return
            End If

            ' Drag-zone hover is only recomputed when no drag is active.
            If Not _dragging Then
                Dim prevDrag As Boolean = _item.IsHoveringDragZone
                _controller.UpdateHover(_item, ptPx)
                ' The controller writes the hover result into _item, so the change is found by
                ' comparing against the value captured before the call.
                If _item.IsHoveringDragZone <> prevDrag Then changed = True
                If changed Then SafeInvalidate()
            End If
        End Sub

        Friend Function PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing) As Boolean
            If _disposed Then Return False
            ' The press is recorded only when it lands inside the button. Any other press clears a
            ' stale pressed flag.
            _menuButtonPressed = HitTestMenuButton(ptPx)
            If _menuButtonPressed Then
                SafeInvalidate()
                ' True tells the caller the press was taken by the menu button. Every other path
                ' returns False, including drag-zone presses.
                Return True
            End If

            If _item.HitTestDragZone(ptPx) Then
                _dragging = False
                ' The host drag starts only when the caller supplies a screen-space point. Without
                ' one, the press in the drag zone only repaints.
                If screenPt.HasValue Then _host.BeginDrag(screenPt.Value)
            End If

            SafeInvalidate()
            Return False
        End Function

        Friend Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
            If _disposed Then Return

            ' The pressed flag is cleared on every release, whether or not a click follows.
            Dim wasMenuPressed As Boolean = _menuButtonPressed
            _menuButtonPressed = False

            ' A click needs both the press and the release inside the button. Pressing, sliding
            ' out and releasing cancels the click.
            If wasMenuPressed AndAlso HitTestMenuButton(ptPx) Then
                ' Listeners receive the bar rectangle and the button rectangle from the last
                ' render, which is enough to position a menu against the button.
                RaiseEvent MenuButtonClicked(Me, New TopBarMenuButtonClickEventArgs(_item.BarRectPx, _menuButtonRectPx))
                SafeInvalidate()
                ' The early return keeps a menu click from also ending a host drag.
                Return
            End If

            If _dragging Then
                _dragging = False
                ' The host is told the drag ended only when this engine's dragging flag is set.
                _host.EndDrag()
            End If

            SafeInvalidate()
        End Sub

        Friend Sub PointerLeave()
            If _disposed Then Return
            ' Leaving the surface drops all hover and press state, so a release outside cannot
            ' complete a click.
            _menuButtonHover = False
            _menuButtonPressed = False
            _item.IsHoveringDragZone = False
            If _dragging Then
                _dragging = False
                ' An active drag is ended with the host when the pointer leaves.
                _host.EndDrag()
            End If
            SafeInvalidate()
        End Sub

        Friend Sub PointerMoveScreen(screenPt As SKPoint)
            If _disposed Then Return
            ' Screen moves are forwarded only while the dragging flag is set. Otherwise they are
            ' ignored.
            If _dragging Then _host.DragTo(screenPt)
        End Sub

        Friend Function WantsCaptureAt(ptPx As SKPoint) As Boolean
            If _disposed Then Return False

            ' Only the menu button asks for pointer capture. The drag zone does not.
            Return HitTestMenuButton(ptPx)
        End Function

        ' =============================================================================
        ' Private helpers
        ' =============================================================================

        Private Sub StartMenuButtonMotion(previousOpen As Boolean)
            If _disposed Then Return

            ' Any running morph is disposed first, so two timelines never write progress at the
            ' same time, and a reversal starts from the current mid-way pose.
            StopMenuButtonMotion()
            ' Without a loaded animation, only the open flag changes. The fallback chrome reads
            ' that flag on the next paint.
            If Not _menuButtonPainter.IsLottieLoaded Then Return

            If Not _menuButtonPainter.IsMenuLottieStateInitialized Then
                _menuButtonPainter.InitializeMenuLottieState(previousOpen)
            End If

            ' The morph starts from where the animation is now, not from a fixed end pose, so
            ' reversing mid-way continues smoothly.
            Dim startProgress As Single = _menuButtonPainter.CurrentMenuLottieProgress
            Dim target As Single = TopBarMenuButtonPainter.ResolveMenuLottieTarget(_menuButtonOpen)
            ' A distance within 0.0001 counts as already there. The target is snapped to avoid
            ' starting an empty timeline.
            If Math.Abs(startProgress - target) <= 0.0001F Then
                _menuButtonPainter.SetMenuLottieProgress(target)
                SafeInvalidate()
                Return
            End If

            ' The morph distance constant is passed as the span of a full closed-to-open move (0
            ' to 0.5), alongside the actual start and target, when the transition plan is built.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateDistanceScaledTransitionPlan(
                DRAVOLIOMotionTokenId.MenuButtonMorph,
                startProgress,
                target,
                TopBarMenuButtonPainter.MenuLottieMorphDistance)
            ' When the plan says not to animate, the animation jumps to the final pose at once.
            If Not plan.ShouldAnimate Then
                _menuButtonPainter.SetMenuLottieProgress(target)
                SafeInvalidate()
                Return
            End If

            Dim frameClock As DRAVOLIOMotionFrameClock = ResolveMotionFrameClock()
            ' A missing host clock is logged as a diagnostic and the animation jumps to the end
            ' pose instead of running unclocked.
            If frameClock Is Nothing Then
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    New InvalidOperationException("TopBar menu-button Lottie motion requested without a host-scoped DRAVOLIOMotionFrameClock."),
                    context:="TopBar.MenuButtonMorph.MissingHostFrameClock",
                    memberName:="StartMenuButtonMotion")
                _menuButtonPainter.SetMenuLottieProgress(target)
                SafeInvalidate()
                Return
            End If

            ' The runner reports each frame through ApplyMenuButtonMotionFrame, requests repaints
            ' through SafeInvalidate, and finishes through CompleteMenuButtonMotionFrame, all on
            ' the host's frame clock.
            _menuButtonMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "TopBar.MenuButtonMorph",
                plan,
                AddressOf SafeInvalidate,
                AddressOf ApplyMenuButtonMotionFrame,
                AddressOf CompleteMenuButtonMotionFrame,
                frameClock)
            _menuButtonMotionRunner.Start()
        End Sub

        Private Sub ApplyMenuButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Frames that arrive after disposal are dropped, since the painter's player is already
            ' released.
            If _disposed OrElse frame Is Nothing Then Return
            _menuButtonPainter.SetMenuLottieProgress(frame.Value)
            SafeInvalidate()
        End Sub

        Private Sub CompleteMenuButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            If _disposed Then Return
            ' Completion snaps to the target for the open state as it is now, not the target
            ' captured at start, so the pose matches the latest SetMenuButtonOpenVisual.
            _menuButtonPainter.SetMenuLottieProgress(
                TopBarMenuButtonPainter.ResolveMenuLottieTarget(_menuButtonOpen))
            ' Clearing the runner here marks the morph as idle, so StopMenuButtonMotion has
            ' nothing to dispose later.
            _menuButtonMotionRunner = Nothing
            SafeInvalidate()
        End Sub

        Private Sub StopMenuButtonMotion()
            If _menuButtonMotionRunner Is Nothing Then Return
            ' Disposing the runner ends the timeline. The field is cleared so a second stop does
            ' nothing.
            _menuButtonMotionRunner.Dispose()
            _menuButtonMotionRunner = Nothing
        End Sub

        Private Function HitTestMenuButton(ptPx As SKPoint) As Boolean
            ' An empty rectangle, as before the first render, rejects every point.
            If _menuButtonRectPx.IsEmpty Then Return False
            Return _menuButtonRectPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Shared Function ResolveMenuButtonRect(barRectPx As SKRect, dpi As Single) As SKRect
            dpi = NormalizeDpi(dpi)
            ' The button is a square, at most 40 px at 1x and 6 px inset top and bottom, with a
            ' floor of 1 px. At dpi 1 with height 48, min(40, 36) = 36. At dpi 2 with height 96,
            ' min(80, 72) = 72.
            Dim buttonSizePx As Single = Math.Min(40.0F * dpi, Math.Max(1.0F, barRectPx.Height - 12.0F * dpi))
            Dim left As Single = barRectPx.Left + 8.0F * dpi
            ' The square is centred vertically: at height 48 with a 36 px button, the top is bar
            ' top + 6.
            Dim top As Single = barRectPx.Top + (barRectPx.Height - buttonSizePx) * 0.5F
            ' The corners are snapped to half pixels so the square's edges render crisply.
            Return PixelSnap.SnapRectHalf(New SKRect(left,
                                                    top,
                                                    left + buttonSizePx,
                                                    top + buttonSizePx))
        End Function

        Private Function ResolveMotionFrameClock() As DRAVOLIOMotionFrameClock
            ' Without a provider, or after disposal, no clock is returned and callers fall back to
            ' an instant jump.
            If _disposed OrElse _motionFrameClockProvider Is Nothing Then Return Nothing
            Try
                ' A throwing provider is logged as a diagnostic only and treated the same as
                ' having no clock.
                Return _motionFrameClockProvider.TryGetMotionFrameClock()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    context:="TopBarEngine.MotionFrameClock",
                    memberName:="ResolveMotionFrameClock")
                Return Nothing
            End Try
        End Function

        Private Sub SafeInvalidate()
            ' The invalidator is optional, so a missing invalidator means no repaint request, and
            ' its failures are swallowed at the input boundary.
            Try : _inv?.Invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, memberName:="SafeInvalidate")
            End Try
        End Sub

        ' =============================================================================
        ' IDisposable
        ' =============================================================================

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated Dispose calls return at once.
            If _disposed Then Return
            ' The runner is stopped before _disposed is set, because StopMenuButtonMotion itself
            ' does not check the flag.
            StopMenuButtonMotion()
            _disposed = True
            ' Each disposal has its own guard, so a failure in one does not skip the other.
            Try : _menuButtonPainter.Dispose() : Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:="Dispose")
            End Try
            Try : _painter.Dispose() : Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:="Dispose")
            End Try
        End Sub

        ''' <summary>
        ''' Draws the menu button either as a Lottie animation clipped to a rounded square, or as
        ''' themed button chrome with a drawn hamburger when no animation is loaded. It also tracks
        ''' the animation's progress between the closed pose (0) and the open pose (0.5).
        ''' </summary>
        Private NotInheritable Class TopBarMenuButtonPainter
            Implements IDisposable

            ''' <summary>
            ''' The three paints are reused on every frame. Shader, color and stroke width are reset
            ''' before each use.
            ''' </summary>
            Private ReadOnly _fill As SKPaint
            Private ReadOnly _stroke As SKPaint
            Private ReadOnly _icon As SKPaint
            Private ReadOnly _lottie As New DRAVOLIOLottiePlayer()
            Private _lottieLoaded As Boolean
            ''' <summary>
            ''' Tells whether the animation has been positioned for an open state since its last
            ''' load. InitializeMenuLottieState acts only while it is False.
            ''' </summary>
            Private _stateInitialized As Boolean
            ''' <summary>
            ''' Clamped to the range 0 to 0.5 by SetMenuLottieProgress. Reset to 0 by each load.
            ''' </summary>
            Private _currentProgress As Single = 0.0F
            Private _disposed As Boolean
            Friend Const MenuLottieClosedProgress As Single = 0.0F
            ''' <summary>
            ''' The open pose sits at the midpoint of the normalised timeline, so only its first
            ''' half is ever shown.
            ''' </summary>
            Friend Const MenuLottieOpenProgress As Single = 0.5F
            Friend Const MenuLottieMorphDistance As Single = 0.5F

            ''' <summary>
            ''' Resolved once per class from the GlyphButton contract, so the fallback chrome's
            ''' overlays use that contract's hover and pressed layers.
            ''' </summary>
            Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract =
                DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))

            Public Sub New()
                _fill = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill
            }

                _stroke = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke
            }

                _icon = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round
            }
            End Sub

            Friend Sub TryLoadMenuLottieFromResource(asm As Reflection.Assembly, resourceName As String)
                ' Returns with no change after disposal, without an assembly, or for a blank
                ' resource name.
                If _disposed OrElse asm Is Nothing OrElse String.IsNullOrWhiteSpace(resourceName) Then Return
                Try
                    _lottie.LoadFromEmbeddedResource(asm, resourceName)
                    ' The loaded flag follows what the player reports after loading, not merely
                    ' the absence of an exception.
                    _lottieLoaded = _lottie.IsLoaded
                    _stateInitialized = False
                    _currentProgress = 0.0F
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, memberName:=NameOf(TryLoadMenuLottieFromResource))
                    ' A failed load turns off the Lottie path, so Render falls back to the drawn
                    ' chrome and hamburger.
                    _lottieLoaded = False
                    _stateInitialized = False
                End Try
            End Sub

            Friend ReadOnly Property IsLottieLoaded As Boolean
                Get
                    Return _lottieLoaded
                End Get
            End Property

            Friend ReadOnly Property IsMenuLottieStateInitialized As Boolean
                Get
                    Return _stateInitialized
                End Get
            End Property

            Friend ReadOnly Property CurrentMenuLottieProgress As Single
                Get
                    Return _currentProgress
                End Get
            End Property

            Friend Shared Function ResolveMenuLottieTarget(isOpen As Boolean) As Single
                ' Example: True returns 0.5, False returns 0.
                Return If(isOpen, MenuLottieOpenProgress, MenuLottieClosedProgress)
            End Function

            Friend Sub InitializeMenuLottieState(isOpen As Boolean)
                ' Runs once per load. Later calls are ignored until a new load resets the flag, so
                ' it never overrides progress set by a running morph.
                If _disposed OrElse Not _lottieLoaded OrElse _stateInitialized Then Return
                _stateInitialized = True
                SetMenuLottieProgress(ResolveMenuLottieTarget(isOpen))
            End Sub

            Friend Sub SetMenuLottieProgress(progress As Single)
                If _disposed OrElse Not _lottieLoaded Then Return
                ' Non-finite values fall to 0, the closed pose. The value is then clamped to
                ' 0..0.5. Example: 0.7 becomes 0.5, and -0.2 becomes 0.
                If Single.IsNaN(progress) OrElse Single.IsInfinity(progress) Then progress = 0F
                If progress < 0F Then progress = 0F
                If progress > MenuLottieOpenProgress Then progress = MenuLottieOpenProgress
                _currentProgress = progress
                ' The player is seeked to the stored progress, so the next render shows exactly
                ' this pose.
                _lottie.SeekNormalized(_currentProgress)
            End Sub

            Friend Sub Render(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              dpi As Single,
                              boundsPx As SKRect,
                              isHovered As Boolean,
                              isPressed As Boolean,
                              isOpen As Boolean,
                              isEnabled As Boolean)

                If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
                ' Bounds that are empty or 1 px or less in either dimension draw nothing.
                If boundsPx.IsEmpty OrElse boundsPx.Width <= 1F OrElse boundsPx.Height <= 1F Then Return

                dpi = NormalizeDpi(dpi)
                Dim r As SKRect = PixelSnap.SnapRectHalf(boundsPx)
                ' The corner radius is 7.5 px at 1x, so 15 px at dpi 2.
                Dim radius As Single = PixelSnap.SafeRadius(7.5F * dpi)

                ' When the animation is loaded, it alone is drawn, with no chrome, hover, pressed
                ' or open overlays.
                If _lottieLoaded Then
                    RenderLottie(canvas, r, dpi, isOpen)
                    Return
                End If

                ' The fallback draws the chrome first and the hamburger lines on top of it.
                DrawButtonChrome(canvas, ctx, dpi, r, radius, isHovered, isPressed, isOpen, isEnabled)
                DrawFallbackHamburger(canvas, ctx, dpi, r, isEnabled)
            End Sub

            Private Sub RenderLottie(canvas As SKCanvas, boundsPx As SKRect, dpi As Single, isOpen As Boolean)
                ' Makes sure the first Lottie frame matches the current open state, even if no
                ' morph has run yet.
                InitializeMenuLottieState(isOpen)
                ' Saving here and restoring in Finally keeps the rounded clip from affecting later
                ' drawing on the shared canvas, even if the player throws.
                canvas.Save()
                Try
                    Using roundRect As New SKRoundRect()
                    dpi = NormalizeDpi(dpi)
                    Dim radius As Single = PixelSnap.SafeRadius(7.5F * dpi)
                    roundRect.SetRectRadii(boundsPx, New SKPoint() {
                    New SKPoint(radius, radius),
                    New SKPoint(radius, radius),
                    New SKPoint(radius, radius),
                    New SKPoint(radius, radius)
                })
                    ' The animation is clipped to the same rounded square as the fallback chrome,
                    ' with antialiasing turned off for the clip.
                    canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, False)

                    _lottie.Render(canvas, boundsPx)
                    End Using
                Finally
                    canvas.Restore()
                End Try
            End Sub

            Private Sub DrawButtonChrome(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         dpi As Single,
                                         r As SKRect,
                                         radius As Single,
                                         isHovered As Boolean,
                                         isPressed As Boolean,
                                         isOpen As Boolean,
                                         isEnabled As Boolean)

                ' Without a theme, or a theme family with no menu theme, no chrome is drawn.
                Dim menuTheme As IMASMenuTheme = If(ctx.Theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(ctx.Theme).Menu)
                If menuTheme Is Nothing Then Return

                ' Menu-catalog parity: the same GlyphButton state layers that
                ' ActionMenu uses for its close affordance are applied here for
                ' TopBar's hamburger/title_left_window affordance.
                Dim buttonSurface As DRAVOLIOMenuItemSurfaceTheme = menuTheme.ItemSurface
                ' The fill is skipped when both gradient ends are fully transparent.
                If buttonSurface.FillTop.Alpha > 0 OrElse buttonSurface.FillBottom.Alpha > 0 Then
                    ' A three-stop vertical gradient with its middle stop at 52%, colored with a
                    ' mix of the two ends at that point.
                    Using gradient As SKShader =
                    SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Left, r.Bottom),
                        New SKColor() {
                            buttonSurface.FillTop,
                            ColorMath.Mix(buttonSurface.FillTop, buttonSurface.FillBottom, 0.52F),
                            buttonSurface.FillBottom
                        },
                        New Single() {0F, 0.52F, 1F},
                        SKShaderTileMode.Clamp)
                        _fill.Shader = gradient
                        _fill.Color = SKColors.White
                        ' White paint color with Multiply blending, so the gradient multiplies
                        ' onto whatever the bar painted underneath.
                        _fill.BlendMode = SKBlendMode.Multiply
                        canvas.DrawRoundRect(r, radius, radius, _fill)
                        ' The shader is detached before the Using block disposes it, so the reused
                        ' paint never keeps a disposed shader.
                        _fill.Shader = Nothing
                    End Using
                End If

                If buttonSurface.Border.Alpha > 0 Then
                    _stroke.Shader = Nothing
                    _stroke.Color = buttonSurface.Border
                    ' The border is at least 1 px and scales with DPI. At dpi 1.5 it is 1.5 px
                    ' wide.
                    _stroke.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                    ' The rectangle is inset by half the stroke width so the whole border stays
                    ' inside the button. A 1.5 px stroke gives a 0.75 px inset.
                    Dim strokeRect As SKRect = PixelSnap.InsetAll(r, _stroke.StrokeWidth * 0.5F)
                    canvas.DrawRoundRect(strokeRect, radius, radius, _stroke)
                End If

                ' Priority is disabled, then pressed or open, then hover. An open menu keeps the
                ' button looking pressed.
                Dim state As DRAVOLIOVisualInteractionState = DRAVOLIOVisualInteractionState.Normal
                If Not isEnabled Then
                    state = DRAVOLIOVisualInteractionState.Disabled
                ElseIf isPressed OrElse isOpen Then
                    state = DRAVOLIOVisualInteractionState.Pressed
                ElseIf isHovered Then
                    state = DRAVOLIOVisualInteractionState.Hover
                End If

                If state <> DRAVOLIOVisualInteractionState.Normal Then
                    Dim interactionState As DRAVOLIOInteractionState = ToDRAVOLIOInteractionState(state)
                    ' States that map to Enabled get no overlay.
                    If interactionState <> DRAVOLIOInteractionState.Enabled Then
                        Dim overlay As DRAVOLIOVisualInteractionOverlaySpec =
                            DRAVOLIOInteractionResolver.Build(_buttonContract,
                                                         interactionState,
                                                         ctx.Theme,
                                                         DRAVOLIOVisualInteractionIntent.Normal)
                        ' The overlay is drawn only when its spec enables a fill or a ring.
                        If overlay.FillEnabled OrElse overlay.RingEnabled Then
                            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, r, radius, overlay, dpi)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Maps visual states onto the resolver's states. Normal and any unmatched value become
            ''' Enabled, which DrawButtonChrome treats as needing no overlay.
            ''' </summary>
            Private Shared Function ToDRAVOLIOInteractionState(state As DRAVOLIOVisualInteractionState) As DRAVOLIOInteractionState
                Select Case state
                    Case DRAVOLIOVisualInteractionState.Hover
                        Return DRAVOLIOInteractionState.Hovered
                    Case DRAVOLIOVisualInteractionState.Pressed
                        Return DRAVOLIOInteractionState.Pressed
                    Case DRAVOLIOVisualInteractionState.Selected
                        Return DRAVOLIOInteractionState.Selected
                    Case DRAVOLIOVisualInteractionState.Focused
                        Return DRAVOLIOInteractionState.Focused
                    Case DRAVOLIOVisualInteractionState.Disabled
                        Return DRAVOLIOInteractionState.Disabled
                    Case Else
                        Return DRAVOLIOInteractionState.Enabled
                End Select
            End Function

            Private Sub DrawFallbackHamburger(canvas As SKCanvas,
                                              ctx As DRAVOLIOThemeContext,
                                              dpi As Single,
                                              r As SKRect,
                                              isEnabled As Boolean)

                ' The lines need the menu theme's icon colors, so nothing is drawn without a
                ' theme.
                Dim menuTheme As IMASMenuTheme = If(ctx.Theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(ctx.Theme).Menu)
                If menuTheme Is Nothing Then Return

                ' Non-animated fallback for hosts without menubutton.json.
                Dim itemText As DRAVOLIOMenuItemTextTheme = menuTheme.ItemText

                ' The centre is snapped to half pixels so the horizontal lines land crisply.
                Dim cx As Single = PixelSnap.SnapHalf(r.MidX)
                Dim cy As Single = PixelSnap.SnapHalf(r.MidY)
                ' The half-length of each line is 28% of the button width. A 36 px button gives
                ' about 10 px each side of centre.
                Dim marker As Single = r.Width * 0.28F
                ' The vertical gap between lines is at least 2 px: 2.5 px at dpi 1 and 5 px at dpi
                ' 2.
                Dim spacing As Single = Math.Max(2.0F, 2.5F * dpi)

                ' The stroke is at least 1.75 px: 1.85 px at dpi 1 and 3.7 px at dpi 2.
                _icon.StrokeWidth = Math.Max(1.75F, 1.85F * dpi)
                ' The muted icon color is used when disabled.
                _icon.Color = If(isEnabled, itemText.Icon, itemText.IconMuted)
                _icon.Shader = Nothing

                canvas.DrawLine(PixelSnap.SnapHalf(cx - marker), PixelSnap.SnapHalf(cy - spacing),
                                PixelSnap.SnapHalf(cx + marker), PixelSnap.SnapHalf(cy - spacing), _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - marker), PixelSnap.SnapHalf(cy),
                                PixelSnap.SnapHalf(cx + marker), PixelSnap.SnapHalf(cy), _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - marker), PixelSnap.SnapHalf(cy + spacing),
                                PixelSnap.SnapHalf(cx + marker), PixelSnap.SnapHalf(cy + spacing), _icon)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                ' The flag is set before releasing resources, so later load, seek and render calls
                ' return early.
                _disposed = True
                ' Each resource is released under its own guard, so one failure does not leak the
                ' rest.
                Try : _fill.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:=NameOf(Dispose))
                End Try
                Try : _stroke.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:=NameOf(Dispose))
                End Try
                Try : _icon.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:=NameOf(Dispose))
                End Try
                Try : _lottie.Dispose() : Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, memberName:=NameOf(Dispose))
                End Try
            End Sub
        End Class
    End Class

End Namespace
