' A top bar component that wraps a TopBarEngine for drawing and hit-testing. It adds window
' attachment through a native window adapter for dragging and for minimize, maximize and close,
' plus a dropdown menu shown through a popup service on a float runtime. The host calls Render and
' then forwards pointer input. Render caches the theme context and bar rectangle, and the menu
' needs both before it can open. Menu command ids go to the standard window commands first and
' otherwise to MenuCommandInvoked. Events are raised through wrappers that swallow handler
' exceptions. After Dispose, almost every entry point returns early.
Option Strict On
Option Explicit On

Imports System
Imports System.Reflection
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Components
    Public NotInheritable Class DRAVOLIOTopBarComponent
        Implements System.IDisposable,
               Privarex.UI.Architecture.IMASArchitecturalComponent,
               ITopBarHostActions,
               ITopBarInvalidator,
               ITopBarMotionFrameClockProvider

        ''' <summary>
        ''' Resolved once for the type when the class is first used. If ResolveContractOrThrow
        ''' throws there, the failure shows up as a type initialization error on first use of the
        ''' class.
        ''' </summary>
        Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract = Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTopBarComponent))
        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _engine As TopBarEngine
        Private _windowAdapter As TopBarNativeWindowAdapter
        Private _floatRuntime As DRAVOLIOFloatRuntime
        Private _menuModel As DropDownMenu.DRAVOLIODropDownMenuModel
        Private _contextProvider As Func(Of DRAVOLIOThemeContext)

        ''' <summary>
        ''' Set only through SetMotionFrameClockProvider and read lazily, so the clock can change
        ''' without rebuilding the engine.
        ''' </summary>
        Private _motionFrameClockProvider As Func(Of DRAVOLIOMotionFrameClock)
        ''' <summary>
        ''' _lastCtx and _lastBarRectPx are written only by Render. A menu click is ignored until a
        ''' Render call has supplied a context. The viewport bounds for the popup are built from the
        ''' last bar rectangle.
        ''' </summary>
        Private _lastCtx As DRAVOLIOThemeContext
        Private _lastBarRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Created on first use by EnsureMenuPopupService and bound to the float runtime current at
        ''' that moment. It is dropped whenever FloatRuntime changes.
        ''' </summary>
        Private _menuPopup As DropDownMenu.DropDownMenuPopupService
        Private _disposed As Boolean

        Public Sub New()
            MyBase.New()
            _primitives = New DRAVOLIOVisualPrimitivesPainter()
            ' The component passes itself in all three callback roles it implements. The engine
            ' calls back into it to drag the window, to request a repaint and to fetch the motion
            ' clock.
            _engine = New TopBarEngine(_primitives, Me, Me, Me)
            ' Removed again in Dispose so the engine no longer calls back into a disposed
            ' component.
            AddHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
        End Sub

        Friend Event RequestInvalidate As EventHandler

        Public Event MenuCommandInvoked As EventHandler(Of DRAVOLIOTopBarCommandEventArgs)

        Public Event WindowCommandInvoked As EventHandler(Of DRAVOLIOTopBarWindowCommandEventArgs)
        Public Property EnableNativeWindowDrag As Boolean = True

        Public Property EnableStandardWindowCommands As Boolean = True

        Friend Property FloatRuntime As DRAVOLIOFloatRuntime
            Get
                Return _floatRuntime
            End Get
            Set(value As DRAVOLIOFloatRuntime)
                ' Assigning the same instance again does nothing. For a new runtime, any open menu
                ' is closed through the old service first, and then that service is dropped. The
                ' next menu click then builds a service on the new runtime.
                If ReferenceEquals(_floatRuntime, value) Then
                    Return
                End If

                CloseMenuFloat()
                ReleaseMenuPopupService()
                _floatRuntime = value
            End Set
        End Property

        Friend ReadOnly Property AttachedForm As Form
            Get
                Return _windowAdapter?.Form
            End Get
        End Property

        Public Property Title As String
            Get
                Return _engine.Title
            End Get
            Set(value As String)
                _engine.Title = value
            End Set
        End Property

        Public Property ShowLogo As Boolean
            Get
                Return _engine.ShowLogo
            End Get
            Set(value As Boolean)
                _engine.ShowLogo = value
            End Set
        End Property

        Public Property MenuModel As DropDownMenu.DRAVOLIODropDownMenuModel
            Get
                Return _menuModel
            End Get
            Set(value As DropDownMenu.DRAVOLIODropDownMenuModel)
                ' Closing the menu right away stops a popup that shows the old model from staying
                ' open after the swap.
                _menuModel = value
                CloseMenuFloat()
                Invalidate()
            End Set
        End Property

        Public Property SurfaceMaterial As String
            Get
                Return _engine.SurfaceMaterialKey
            End Get
            Set(value As String)
                _engine.SurfaceMaterialKey = value
            End Set
        End Property

        Public Shared Function Create() As DRAVOLIOTopBarComponent
            Return New DRAVOLIOTopBarComponent()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOTopBarComponent
            Return Create().
                WithNativeWindowDrag().
                WithStandardWindowCommands()
        End Function

        Public Function WithTitle(text As String) As DRAVOLIOTopBarComponent
            ' Converts null to an empty string here, while the Title setter passes null straight
            ' to the engine.
            Title = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithLogo(Optional visible As Boolean = True) As DRAVOLIOTopBarComponent
            ShowLogo = visible
            Return Me
        End Function

        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTopBarComponent
            SurfaceMaterial = materialKey
            Return Me
        End Function

        Public Function WithoutLogo() As DRAVOLIOTopBarComponent
            ShowLogo = False
            Return Me
        End Function

        Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOTopBarComponent
            FloatRuntime = runtime
            Return Me
        End Function

        Friend Sub SetThemeContextProvider(provider As Func(Of DRAVOLIOThemeContext))
            _contextProvider = provider
        End Sub

        Public Function WithMenu(model As DropDownMenu.DRAVOLIODropDownMenuModel) As DRAVOLIOTopBarComponent
            MenuModel = model
            Return Me
        End Function

        Public Function WithMenu(configure As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder)) As DRAVOLIOTopBarComponent
            ' A null configure delegate clears the menu. Otherwise a builder starting from
            ' Default() is filled in by the caller and built into the model.
            If configure Is Nothing Then
                MenuModel = Nothing
                Return Me
            End If

            Dim builder = DropDownMenu.DRAVOLIODropDownMenuBuilder.Default()
            configure(builder)
            MenuModel = builder.Build()
            Return Me
        End Function

        Public Function WithNativeWindowDrag(Optional enabled As Boolean = True) As DRAVOLIOTopBarComponent
            EnableNativeWindowDrag = enabled
            Return Me
        End Function

        Public Function WithoutNativeWindowDrag() As DRAVOLIOTopBarComponent
            EnableNativeWindowDrag = False
            Return Me
        End Function

        Public Function WithStandardWindowCommands(Optional enabled As Boolean = True) As DRAVOLIOTopBarComponent
            EnableStandardWindowCommands = enabled
            Return Me
        End Function

        Public Function WithoutStandardWindowCommands() As DRAVOLIOTopBarComponent
            EnableStandardWindowCommands = False
            Return Me
        End Function

        Friend Function AttachToWindow(form As Form) As DRAVOLIOTopBarComponent
            AttachWindow(form)
            Return Me
        End Function

        Friend Function DetachFromWindow() As DRAVOLIOTopBarComponent
            DetachWindow()
            Return Me
        End Function

        Friend Function SyncTitle() As DRAVOLIOTopBarComponent
            SyncTitleFromAttachedWindow()
            Return Me
        End Function

        Public Function WithMenuLottie(asm As Assembly, resourceName As String) As DRAVOLIOTopBarComponent
            ConfigureMenuLottie(asm, resourceName)
            Return Me
        End Function

        Friend Function OnRequestInvalidate(handler As EventHandler) As DRAVOLIOTopBarComponent
            If handler IsNot Nothing Then
                AddHandler Me.RequestInvalidate, handler
            End If

            Return Me
        End Function

        Friend Function OnMenuCommandInvoked(handler As EventHandler(Of DRAVOLIOTopBarCommandEventArgs)) As DRAVOLIOTopBarComponent
            If handler IsNot Nothing Then
                AddHandler Me.MenuCommandInvoked, handler
            End If

            Return Me
        End Function

        Friend Function OnMenuCommandInvoked(action As Action(Of DRAVOLIOTopBarComponent, String)) As DRAVOLIOTopBarComponent
            If action Is Nothing Then
                Return Me
            End If

            ' The handler ignores sender and passes this component, and it skips null event args.
            ' Because the lambda is anonymous, it cannot be removed later with RemoveHandler.
            AddHandler Me.MenuCommandInvoked,
            Sub(sender, e)
                If e Is Nothing Then
                    Return
                End If

                action(Me, e.CommandId)
            End Sub

            Return Me
        End Function

        Friend Function OnWindowCommandInvoked(handler As EventHandler(Of DRAVOLIOTopBarWindowCommandEventArgs)) As DRAVOLIOTopBarComponent
            If handler IsNot Nothing Then
                AddHandler Me.WindowCommandInvoked, handler
            End If

            Return Me
        End Function

        Friend Function OnWindowCommandInvoked(action As Action(Of DRAVOLIOTopBarComponent, DRAVOLIOTopBarWindowCommand)) As DRAVOLIOTopBarComponent
            If action Is Nothing Then
                Return Me
            End If

            AddHandler Me.WindowCommandInvoked,
            Sub(sender, e)
                If e Is Nothing Then
                    Return
                End If

                action(Me, e.Command)
            End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Does nothing once disposed and throws on a null form. Any previous adapter is disposed
        ''' before the new one is created. The form's text is copied only when the current title is
        ''' blank, so a title set earlier through WithTitle survives.
        ''' </summary>
        Friend Sub AttachWindow(form As Form)
            If _disposed Then
                Return
            End If

            If form Is Nothing Then
                Throw New ArgumentNullException(NameOf(form))
            End If

            DetachWindow()
            _windowAdapter = New TopBarNativeWindowAdapter(form)
            ' Host actions are set again on every attach, so the engine's drag callbacks always
            ' reach this component.
            _engine.HostActions = Me

            If String.IsNullOrWhiteSpace(Title) Then
                Title = form.Text
            End If
        End Sub

        Friend Sub DetachWindow()
            If _windowAdapter Is Nothing Then
                Return
            End If

            ' A failure while disposing the adapter is swallowed, and the field is cleared either
            ' way. Detaching therefore never leaves a half-released adapter in place.
            Try
                _windowAdapter.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DetachWindow))
            End Try

            _windowAdapter = Nothing
        End Sub

        Friend Sub SyncTitleFromAttachedWindow()
            If _disposed OrElse _windowAdapter Is Nothing Then
                Return
            End If

            Try
                ' Reading the form text can fail, for example on a form that is already disposed.
                ' Such a failure is swallowed and the current title is kept.
                Title = _windowAdapter.Form.Text
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(SyncTitleFromAttachedWindow))
            End Try
        End Sub

        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, barRectPx As SKRect, timeSeconds As Single)
            ' A null context never reaches _lastCtx through this path. After one good frame, the
            ' menu therefore keeps a usable fallback context.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' The context and rectangle are cached before the engine draws. A menu click raised
            ' during or after this frame then sees the geometry of the current frame.
            _lastCtx = ctx
            _lastBarRectPx = barRectPx
            _engine.Render(canvas, ctx, barRectPx, timeSeconds)
        End Sub

        Friend Sub PointerMove(ptPx As SKPoint)
            If _disposed Then
                Return
            End If

            _engine.PointerMove(ptPx)
        End Sub

        Friend Function PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing) As Boolean
            If _disposed Then
                Return False
            End If

            ' Returns the engine's answer, and False once disposed, so the host stops treating the
            ' press as handled.
            Return _engine.PointerDown(ptPx, screenPt)
        End Function

        Friend Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
            If _disposed Then
                Return
            End If

            _engine.PointerUp(ptPx, screenPt)
        End Sub

        Friend Sub PointerLeave()
            If _disposed Then
                Return
            End If

            _engine.PointerLeave()
        End Sub

        Friend Sub PointerMoveScreen(screenPt As SKPoint)
            If _disposed Then
                Return
            End If

            _engine.PointerMoveScreen(screenPt)
        End Sub

        ''' <summary>
        ''' After Dispose this reports False, so the host does not capture the pointer for a dead
        ''' component.
        ''' </summary>
        Friend Function WantsCaptureAt(ptPx As SKPoint) As Boolean
            If _disposed Then
                Return False
            End If

            Return _engine.WantsCaptureAt(ptPx)
        End Function

        Friend Sub ConfigureMenuLottie(asm As Assembly, resourceName As String)
            If _disposed Then
                Return
            End If

            _engine.ConfigureMenuLottie(asm, resourceName)
        End Sub

        Friend Sub SetMotionFrameClockProvider(provider As Func(Of DRAVOLIOMotionFrameClock))
            If _disposed Then
                Return
            End If

            _motionFrameClockProvider = provider
        End Sub

        Friend Function TryGetMotionFrameClock() As DRAVOLIOMotionFrameClock
            If _disposed OrElse _motionFrameClockProvider Is Nothing Then
                Return Nothing
            End If

            ' Both a missing provider and a provider that throws yield Nothing, and the exception
            ' is reported as diagnostic only.
            Try
                Return _motionFrameClockProvider()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOTopBarComponent) & ".MotionFrameClock", NameOf(TryGetMotionFrameClock))
                Return Nothing
            End Try
        End Function

        Private Function ITopBarMotionFrameClockProvider_TryGetMotionFrameClock() As DRAVOLIOMotionFrameClock Implements ITopBarMotionFrameClockProvider.TryGetMotionFrameClock
            Return TryGetMotionFrameClock()
        End Function

        Private Sub OnMenuButtonClicked(sender As Object, e As TopBarMenuButtonClickEventArgs)
            ' Opening needs all of these: not disposed, event args, a float runtime, a context
            ' cached by Render, and a model with a root. Without any one of them the click is
            ' ignored.
            If _disposed OrElse e Is Nothing OrElse _floatRuntime Is Nothing OrElse _lastCtx Is Nothing OrElse _menuModel Is Nothing OrElse _menuModel.Root Is Nothing Then
                Return
            End If

            Dim popupService = EnsureMenuPopupService()
            If popupService Is Nothing Then
                Return
            End If

            ' The button toggles the menu. A second click while the popup is visible closes it
            ' instead of opening it again.
            If popupService.HasActivePopupVisual Then
                CloseMenuFloat()
                Return
            End If

            Dim anchorRectPx = ResolveTopBarMenuAnchorRectPx(e.ButtonRectPx, e.BarRectPx)

            Try
                Dim presentation = CreateTopBarMenuPresentation()
                popupService.Show(anchorRectPx, _menuModel, AddressOf ExecuteMenuCommand, presentation)
                ' The open look follows whether Show actually produced a visible popup, so the
                ' button does not look open when nothing appeared.
                _engine.SetMenuButtonOpenVisual(popupService.HasActivePopupVisual)
                Invalidate()
            Catch ex As Exception
                ' If creating or showing the popup fails, the button is reset to its closed look
                ' and a repaint is requested.
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(OnMenuButtonClicked))
                _engine.SetMenuButtonOpenVisual(False)
                Invalidate()
            End Try
        End Sub

        Private Function EnsureMenuPopupService() As DropDownMenu.DropDownMenuPopupService
            If _disposed OrElse _floatRuntime Is Nothing Then
                Return Nothing
            End If

            If _menuPopup Is Nothing Then
                ' The popup service gets its context and viewport bounds as callbacks rather than
                ' values. It reads them at show time, so it sees the latest theme and bar
                ' geometry.
                _menuPopup = New DropDownMenu.DropDownMenuPopupService(
                    _floatRuntime,
                    AddressOf ResolveMenuContext,
                    AddressOf ResolveFloatViewportBoundsPx,
                    "DRAVOLIO.TopBar.Menu",
                    "DRAVOLIO.DropDownMenu")
                ' Closed resets the button's open look. This is how a menu closed by the popup
                ' itself, such as an outside click, updates the bar.
                AddHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
            End If

            Return _menuPopup
        End Function

        Private Function ResolveMenuContext() As DRAVOLIOThemeContext
            ' A live provider is preferred. When it returns null or throws, the context from the
            ' last Render is used instead, and that may still be Nothing.
            If _contextProvider IsNot Nothing Then
                Try
                    Dim ctx = _contextProvider()
                    If ctx IsNot Nothing Then
                        Return ctx
                    End If
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ResolveMenuContext))
                End Try
            End If

            Return _lastCtx
        End Function

        Private Function ResolveFloatViewportBoundsPx() As SKRect
            Dim ctx = ResolveMenuContext()
            ' Without any context there is no dpi, so the popup gets an empty viewport.
            If ctx Is Nothing Then
                Return SKRect.Empty
            End If

            ' SafeDpi turns an unusable dpi into 1 before the bounds are built, so bad theme data
            ' cannot produce NaN or zero-scaled bounds.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Return BuildSafeFloatInputBounds(_lastBarRectPx, dpi)
        End Function

        Private Shared Function CreateTopBarMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu()
        End Function

        ''' <summary>
        ''' Keeps the button's left, right and height but moves the anchor down to the bar's bottom
        ''' edge. Example: button (10,4,42,36) on bar (0,0,800,48) gives a common bottom of 48, and
        ''' 48 is above 36.01. The height is 32, so the anchor becomes (10,16,42,48).
        ''' </summary>
        Private Shared Function ResolveTopBarMenuAnchorRectPx(buttonRectPx As SKRect, barRectPx As SKRect) As SKRect
            Dim sourceRectPx = buttonRectPx
            ' With no button rectangle the whole bar is the anchor. Its bottom then equals the
            ' common bottom, so the bar rectangle is returned unchanged.
            If sourceRectPx.IsEmpty Then
                sourceRectPx = barRectPx
            End If

            If sourceRectPx.IsEmpty OrElse barRectPx.IsEmpty Then
                Return sourceRectPx
            End If

            Dim commonBottomPx = Math.Max(sourceRectPx.Bottom, barRectPx.Bottom)
            ' The 0.01 px tolerance treats bottoms that differ only by rounding as already
            ' aligned.
            If commonBottomPx <= sourceRectPx.Bottom + 0.01F Then
                Return sourceRectPx
            End If

            ' A height of at least 1 px keeps the anchor from collapsing to a zero-height
            ' rectangle.
            Dim anchorHeightPx = Math.Max(1.0F, sourceRectPx.Height)
            Return New SKRect(
                sourceRectPx.Left,
                commonBottomPx - anchorHeightPx,
                sourceRectPx.Right,
                commonBottomPx)
        End Function

        Private Shared Function BuildSafeFloatInputBounds(
        barRectPx As SKRect,
        dpi As Single) As SKRect

            Return DRAVOLIOTopBarChromePolicy.BuildSafeFloatInputBounds(barRectPx, dpi)
        End Function

        ''' <summary>
        ''' Only unsubscribes and forgets the service and does not close the popup. Callers run
        ''' CloseMenuFloat first while the old service is still reachable.
        ''' </summary>
        Private Sub ReleaseMenuPopupService()
            If _menuPopup IsNot Nothing Then
                Try
                    RemoveHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ReleaseMenuPopupService))
                End Try

                _menuPopup = Nothing
            End If
        End Sub

        Private Sub CloseMenuFloat()
            Try
                ' When a popup is visible, closing it raises Closed, and that event resets the
                ' button, so the method returns here.
                If _menuPopup IsNot Nothing AndAlso _menuPopup.HasActivePopupVisual Then
                    _menuPopup.Close()
                    Return
                End If
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(CloseMenuFloat))
            End Try

            ' Reached when there is no service, no visible popup, or Close threw. The button look
            ' is reset and a repaint is requested directly, so the bar never stays in its open
            ' look.
            OnMenuPopupClosed(Me, EventArgs.Empty)
        End Sub

        Private Sub OnMenuPopupClosed(sender As Object, e As EventArgs)
            ' Dispose sets _disposed before it closes the menu, so during teardown no visual reset
            ' or invalidation is sent to the engine that is being disposed.
            If _disposed Then
                Return
            End If

            _engine.SetMenuButtonOpenVisual(False)
            Invalidate()
        End Sub

        Friend Sub Invalidate()
            RaiseRequestInvalidateSafe()
        End Sub

        Private Sub ITopBarInvalidator_Invalidate() Implements ITopBarInvalidator.Invalidate
            Invalidate()
        End Sub

        Friend Sub BeginDrag(screenPt As SKPoint)
            ' Each drag step is skipped unless native drag is enabled and a window is attached.
            ' Adapter exceptions are swallowed so pointer handling continues.
            If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then
                Return
            End If

            Try
                _windowAdapter.BeginDrag(screenPt)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(BeginDrag))
            End Try
        End Sub

        Private Sub ITopBarHostActions_BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
            BeginDrag(screenPt)
        End Sub

        Friend Sub DragTo(screenPt As SKPoint)
            If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then
                Return
            End If

            Try
                _windowAdapter.DragTo(screenPt)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(DragTo))
            End Try
        End Sub

        Private Sub ITopBarHostActions_DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
            DragTo(screenPt)
        End Sub

        Friend Sub EndDrag()
            If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then
                Return
            End If

            Try
                _windowAdapter.EndDrag()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(EndDrag))
            End Try
        End Sub

        Private Sub ITopBarHostActions_EndDrag() Implements ITopBarHostActions.EndDrag
            EndDrag()
        End Sub

        Private Sub ExecuteMenuCommand(commandId As String)
            ' Ids are trimmed and blank ids ignored. The button's open look is cleared before
            ' routing, so it is reset even when a handler closes the window.
            Dim stableId = If(commandId, String.Empty).Trim()
            If stableId.Length = 0 Then
                Return
            End If

            _engine.SetMenuButtonOpenVisual(False)

            ' A recognized standard window command is consumed here and never reaches
            ' MenuCommandInvoked.
            If TryExecuteStandardWindowCommand(stableId) Then
                Return
            End If

            RaiseMenuCommandInvokedSafe(stableId)
        End Sub

        Private Sub RaiseRequestInvalidateSafe()
            Try
                ' Exceptions from subscribers are swallowed as diagnostic only. A failing repaint
                ' handler therefore cannot break engine callbacks or menu handling.
                RaiseEvent RequestInvalidate(Me, EventArgs.Empty)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOTopBarComponent) & ".RequestInvalidate", Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseRequestInvalidateSafe))
            End Try
        End Sub

        Private Sub RaiseMenuCommandInvokedSafe(commandKey As String)
            Try
                RaiseEvent MenuCommandInvoked(Me, New DRAVOLIOTopBarCommandEventArgs(commandKey))
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOTopBarComponent) & ".MenuCommandInvoked", Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseMenuCommandInvokedSafe))
            End Try
        End Sub

        Private Sub RaiseWindowCommandInvokedSafe(command As DRAVOLIOTopBarWindowCommand)
            Try
                RaiseEvent WindowCommandInvoked(Me, New DRAVOLIOTopBarWindowCommandEventArgs(command))
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOTopBarComponent) & ".WindowCommandInvoked", Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseWindowCommandInvokedSafe))
            End Try
        End Sub

        Private Function TryExecuteStandardWindowCommand(commandId As String) As Boolean
            ' When standard commands are disabled, every id, including ones that look like
            ' Minimize or Close, is passed on as an ordinary menu command.
            If Not EnableStandardWindowCommands Then
                Return False
            End If

            Dim command = DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(commandId)
            If Not command.HasValue Then
                Return False
            End If

            ' Subscribers hear about the command before the window acts on it. For CloseWindow
            ' they run while the form is still open.
            RaiseWindowCommandInvokedSafe(command.Value)

            If _windowAdapter IsNot Nothing Then
                Select Case command.Value
                    Case DRAVOLIOTopBarWindowCommand.Minimize
                        _windowAdapter.Minimize()
                    Case DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore
                        _windowAdapter.ToggleMaximizeRestore()
                    Case DRAVOLIOTopBarWindowCommand.CloseWindow
                        _windowAdapter.CloseWindow()
                End Select
            End If

            ' Returns True even when no window is attached. The command counts as handled and is
            ' still kept from MenuCommandInvoked.
            Return True
        End Function

        Friend Function CreateTopBarReadinessManifest() As DRAVOLIOTopBarReadinessManifest
            Return DRAVOLIOTopBarReadinessManifest.CreateCurrent()
        End Function

        Public Sub Dispose() Implements System.IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' Set first, so callbacks fired during teardown, such as a Closed event, see the
            ' component as disposed and return early.
            _disposed = True

            ' Each teardown step has its own Try, so a failure in one does not skip the ones after
            ' it. The engine is unhooked before the menu closes, the menu closes before its
            ' service is released, and the window is detached before the engine and painter are
            ' disposed.
            Try
                RemoveHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                CloseMenuFloat()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ReleaseMenuPopupService()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                DetachWindow()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _engine.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _primitives.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            ' References are cleared last so that no stale runtime, model, popup or context keeps
            ' the objects alive after Dispose.
            _floatRuntime = Nothing
            _menuModel = Nothing
            _menuPopup = Nothing
            _contextProvider = Nothing
            _lastCtx = Nothing
            _lastBarRectPx = SKRect.Empty
        End Sub
    End Class
End Namespace
