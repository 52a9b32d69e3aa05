Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace Host

    ''' <summary>
    ''' This host owns every coordinator it builds and releases them in Dispose. Public members
    ''' mostly delegate to a coordinator and turn into no-ops once disposed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaRootHost

        Implements IDisposable

#Region " Fields "

        ''' <summary>
        ''' The owner form passed to the constructor. It is handed to the surface coordinator, the
        ''' core service builder, the runtime environment coordinator and the top bar coordinator,
        ''' and it is returned unchanged by OwnerForm. It is checked for Nothing before anything is
        ''' built, so a constructed host always has one.
        ''' </summary>
        Private ReadOnly _form As Form
        ''' <summary>
        ''' Built first in the constructor because it creates the SKGLControl that every later part
        ''' is given. Dispose releases it last, after the services that were built on top of that
        ''' control.
        ''' </summary>
        Private ReadOnly _surfaceCoordinator As DRAVOLIOSkiaHostSurfaceCoordinator
        ''' <summary>
        ''' This is the same control instance exposed by _surfaceCoordinator. It is not created
        ''' here.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' The result of DRAVOLIOSkiaHostCoreServiceBuilder.Build. It supplies Input, ThemeHost,
        ''' Runtime, ControlsLayer and ControlsWinForms. Several properties read through it without
        ''' a Nothing check. Dispose releases it but does not clear the field, so those properties
        ''' still return the released objects afterwards.
        ''' </summary>
        Private ReadOnly _services As DRAVOLIOSkiaHostServices
        ''' <summary>
        ''' A cached copy of _services.Input, taken right after the services are built. The
        ''' input-facing members, the composition, float runtime, top bar and main menu bar
        ''' coordinators all share this one instance.
        ''' </summary>
        Private ReadOnly _rootInput As DRAVOLIOSkiaRootInputCoordinator
        ''' <summary>
        ''' May be Nothing. RebuildCore runs it before the composition coordinator rebuilds, so
        ''' caller state is updated before the current composition is rebuilt from it.
        ''' </summary>
        Private ReadOnly _rebuildCallback As Action
        ''' <summary>
        ''' Supplies the DPI and the theme context. The viewport coordinator's DPI provider and the
        ''' top bar's context provider both reach this field through lambdas, so it has to be
        ''' assigned before either of them is first called.
        ''' </summary>
        Private ReadOnly _themeCoordinator As DRAVOLIOSkiaHostThemeCoordinator
        ''' <summary>
        ''' Converts between logical and pixel rectangles and computes the surface viewport. It
        ''' reads DPI from the theme coordinator and the surface size from the render coordinator,
        ''' both lazily.
        ''' </summary>
        Private ReadOnly _viewportCoordinator As DRAVOLIOSkiaHostViewportCoordinator
        ''' <summary>
        ''' Built with this host, the root input and the viewport coordinator. It backs the
        ''' Composition, Layout, Page and Screen properties. Its RebuildCurrent is the rebuild step
        ''' used both by RebuildCore and by the retained size-layout refresh.
        ''' </summary>
        Private ReadOnly _compositionCoordinator As DRAVOLIOSkiaHostCompositionCoordinator
        ''' <summary>
        ''' Holds the float runtime that FloatRuntimeCore returns. It gets the root input, the
        ''' invalidate callback, the motion frame clock and a UI-thread post function.
        ''' </summary>
        Private ReadOnly _floatRuntimeCoordinator As DRAVOLIOSkiaHostFloatRuntimeCoordinator
        ''' <summary>
        ''' Manages the attached top bar. It is Nothing only while the constructor has not reached
        ''' it, which is why the top bar members check it before use.
        ''' </summary>
        Private ReadOnly _topBarCoordinator As DRAVOLIOSkiaHostTopBarCoordinator
        ''' <summary>
        ''' Manages the attached main menu bar. It is checked for Nothing in the same way as the top
        ''' bar coordinator and is drawn right after the top bar in the before-overlay stage.
        ''' </summary>
        Private ReadOnly _mainMenuBarCoordinator As DRAVOLIOSkiaHostMainMenuBarCoordinator
        ''' <summary>
        ''' Built with this host. Every message box, file explorer, toast and drop-down popup member
        ''' here is a one-line delegation to this coordinator, with the arguments passed through
        ''' unchanged.
        ''' </summary>
        Private ReadOnly _floatServicesCoordinator As DRAVOLIOSkiaHostFloatServicesCoordinator
        ''' <summary>
        ''' Assigned near the end of the constructor. Until then it is Nothing, and each
        ''' surface-size lambda and SurfaceSizePx return SKSizeI.Empty instead of reading it.
        ''' </summary>
        Private ReadOnly _renderCoordinator As DRAVOLIOSkiaHostRenderCoordinator
        ''' <summary>
        ''' The last coordinator built. It is given the runtime and the render coordinator, and it
        ''' does its work only when Setup is called.
        ''' </summary>
        Private ReadOnly _lifecycleCoordinator As DRAVOLIOSkiaHostLifecycleCoordinator
        ''' <summary>
        ''' Reports runtime environment changes through
        ''' RequestSizeLayoutRefreshFromRuntimeEnvironment and posts its localization work through
        ''' PostToUiThreadCore. ObserveRuntimeEnvironmentForRender asks it to observe the current
        ''' state on each render.
        ''' </summary>
        Private ReadOnly _runtimeEnvironmentCoordinator As DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator
        ''' <summary>
        ''' Built with this host after the top bar and main menu bar coordinators, and released by
        ''' Dispose after the lifecycle coordinator.
        ''' </summary>
        Private ReadOnly _tooltips As DRAVOLIOTooltips
        ''' <summary>
        ''' One instance is created per host. It is handed to the controls layer through
        ''' SetRuntimeServices and is also returned by ControlRuntimeServicesCore, so both see the
        ''' same providers.
        ''' </summary>
        Private ReadOnly _controlRuntimeServices As Controls.DRAVOLIOControlRuntimeServices
        ''' <summary>
        ''' Flipped to True once, at the very start of Dispose, and never cleared. Most entry points
        ''' return early, return False or return a fallback when it is set.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' This is read by BeginApplicationSurfaceMaterialRuntimeScope. Assignments go through the
        ''' property setter, which normalizes the value.
        ''' </summary>
        Private _applicationSurfaceMaterialKeyCore As String = "auto"

#End Region

#Region " Internal Events "

        ''' <summary>
        ''' These render events are raised by the render coordinator in stage order: input sync,
        ''' before controls, after controls, before overlay, after overlay.
        ''' </summary>
        Friend Event SyncInputBeforeRender()
        ''' <summary>
        ''' Handlers get the canvas, image info and theme context that the render coordinator passes
        ''' to RaiseRenderBeforeControls. The four Raise methods for these render events do not test
        ''' _disposed before RaiseEvent, so they reach handlers whenever the render coordinator
        ''' calls them.
        ''' </summary>
        Friend Event RenderBeforeControls(canvas As SKCanvas,
                                          info As SKImageInfo,
                                          ctx As Theming.DRAVOLIOThemeContext)
        Friend Event RenderAfterControls(canvas As SKCanvas,
                                         info As SKImageInfo,
                                         ctx As Theming.DRAVOLIOThemeContext)
        Friend Event RenderBeforeOverlay(canvas As SKCanvas,
                                         info As SKImageInfo,
                                         ctx As Theming.DRAVOLIOThemeContext)
        Friend Event RenderAfterOverlay(canvas As SKCanvas,
                                        info As SKImageInfo,
                                        ctx As Theming.DRAVOLIOThemeContext)
        ''' <summary>
        ''' Raised from OnSurfaceMeasuredCore with the pixel size the render coordinator measured.
        ''' It is suppressed once the host is disposed.
        ''' </summary>
        Friend Event SurfaceMeasured(sizePx As SKSizeI)
        ''' <summary>
        ''' Raised from OnResizeBeginCore, the callback handed to the core service builder. That
        ''' path does not check _disposed.
        ''' </summary>
        Friend Event ResizeBegin()
        ''' <summary>
        ''' The reason is never Nothing when raised; it is an empty string when none was given.
        ''' </summary>
        Friend Event SizeLayoutRefreshRequested(reason As String)

#End Region

#Region " Ctor "

        ''' <summary>
        ''' Builds every part in dependency order inside one Try. If any step throws, Dispose runs
        ''' on the partly built host and the original exception propagates. dockStyle goes only to
        ''' the surface coordinator and autoHookPointerInput only to the service builder. The
        ''' default DockStyle.Fill makes the Skia control fill the form.
        ''' </summary>
        Friend Sub New(owner As Form,
                       Optional dockStyle As DockStyle = DockStyle.Fill,
                       Optional autoHookPointerInput As Boolean = True,
                       Optional rebuildCallback As Action = Nothing)

            ' This is checked before the Try, so a missing owner throws without running the
            ' rollback Dispose.
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            ' Runs before the Try, so a failure here also skips the rollback Dispose. Nothing has
            ' been built or subscribed at that point, so there is nothing to roll back.
            UI.Theming.PrivarexUIRuntimeBootstrap.EnsureInitialized()

            Try

                ' ReadOnly fields can be assigned only inside the constructor. Each field below is
                ' therefore set exactly once, even when it is set inside this Try block.
                _form = owner
                _rebuildCallback = rebuildCallback

                _surfaceCoordinator = New DRAVOLIOSkiaHostSurfaceCoordinator(_form, dockStyle)
                ' The control is taken from the surface coordinator rather than created here, so
                ' both of them refer to the same control.
                _sk = _surfaceCoordinator.SkControl
                ' The builder gets three callbacks on this host: RebuildCore, RequestInvalidate
                ' and OnResizeBeginCore. They may run while later fields are still Nothing, which
                ' is why RebuildCore checks _compositionCoordinator and RequestInvalidate has a
                ' control-level fallback.
                _services = DRAVOLIOSkiaHostCoreServiceBuilder.Build(
                _form,
                _sk,
                AddressOf RebuildCore,
                AddressOf RequestInvalidate,
                AddressOf OnResizeBeginCore,
                autoHookPointerInput)

                _rootInput = _services.Input
                ' th and runtime are locals, so the lambdas below capture these references instead
                ' of reading _services each time. The ThemeHost captured here is also the key for
                ' the overflow presenter registration.
                Dim th As UI.Theming.ThemeHost = _services.ThemeHost
                Dim runtime As DRAVOLIOSkiaHostRuntime = _services.Runtime

                ' The surface-size provider is called lazily. It returns SKSizeI.Empty until
                ' _renderCoordinator is assigned further down, so the theme coordinator must
                ' tolerate an empty size while the host is being built.
                _themeCoordinator = New DRAVOLIOSkiaHostThemeCoordinator(
                th,
                _sk,
                Function() If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx),
                AddressOf RequestInvalidate,
                AddressOf RequestSizeLayoutRefreshFromTheme)

                ' This must come after _themeCoordinator is assigned, because the DPI provider
                ' reads that field. The surface-size provider returns SKSizeI.Empty until
                ' _renderCoordinator exists, just as it does for the theme coordinator.
                _viewportCoordinator = New DRAVOLIOSkiaHostViewportCoordinator(
                _sk,
                Function() If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx),
                Function() _themeCoordinator.GetDpi())

                ' The post function passes a fixed diagnostic name, so failures in the work this
                ' coordinator posts are reported under that name. It returns the Boolean result
                ' from PostToUiThreadCore, which is False when the host is disposed or the control
                ' has no handle yet.
                _runtimeEnvironmentCoordinator = New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(
                _form,
                _sk,
                th,
                AddressOf RequestSizeLayoutRefreshFromRuntimeEnvironment,
                Function(action As Action) PostToUiThreadCore(action, "RuntimeEnvironment.LocalizationRuntime"))

                ' The coordinator gets this host itself, so anything it reads back through host
                ' members during its own construction sees only the fields assigned above.
                _compositionCoordinator = New DRAVOLIOSkiaHostCompositionCoordinator(
                Me,
                _rootInput,
                _viewportCoordinator)

                ' MotionFrameClock is read once here and passed as a value. The control runtime
                ' services and the top bar coordinator below get lambdas instead, which read
                ' runtime.MotionFrameClock on every call.
                _floatRuntimeCoordinator = New DRAVOLIOSkiaHostFloatRuntimeCoordinator(
                _rootInput,
                AddressOf RequestInvalidate,
                runtime.MotionFrameClock,
                Function(action As Action) PostToUiThreadCore(action, "DRAVOLIOFloatRuntime.PostToUiThread"))

                ' Each provider is a lambda or a method reference on this host, so
                ' FloatRuntimeCore and SurfaceSizePx are read when the services use them, not now.
                ' SurfaceSizePx yields SKSizeI.Empty if it is read before the render coordinator
                ' is assigned.
                _controlRuntimeServices = New Controls.DRAVOLIOControlRuntimeServices(
                    Function() FloatRuntimeCore,
                    Function() SurfaceSizePx,
                    AddressOf RequestSizeLayoutRefreshFromControl,
                    AddressOf PostToUiThreadCore,
                    Function() runtime.MotionFrameClock)
                ' The controls layer receives the same instance that ControlRuntimeServicesCore
                ' returns, so controls and float content built for this host share one set of
                ' providers.
                _services.ControlsLayer.SetRuntimeServices(_controlRuntimeServices)
                ' Built after _controlRuntimeServices, so ControlRuntimeServicesCore is already
                ' set if this coordinator reads it while being constructed.
                _floatServicesCoordinator = New DRAVOLIOSkiaHostFloatServicesCoordinator(Me)
                ' The presenter is keyed by the theme host, and Dispose unregisters it with the
                ' same key.
                UI.Composition.DRAVOLIOCommandActionsOverflowPresenterRegistry.Register(
                    th,
                    AddressOf PresentCommandActionsOverflow)

                ' The top bar reads the theme context through TryGetContext on each use, and reads
                ' the float runtime and clock through lambdas, so it always sees the current
                ' values.
                _topBarCoordinator = New DRAVOLIOSkiaHostTopBarCoordinator(
                _form,
                _rootInput,
                Function() _themeCoordinator.TryGetContext(),
                Function() FloatRuntimeCore,
                Function() runtime.MotionFrameClock,
                AddressOf RequestInvalidate)


                ' Unlike the top bar, the main menu bar coordinator gets the theme host directly
                ' rather than a context provider.
                _mainMenuBarCoordinator = New DRAVOLIOSkiaHostMainMenuBarCoordinator(
                _rootInput,
                th,
                AddressOf RequestInvalidate)

                ' Built before the render coordinator, so SurfaceSizePx still returns
                ' SKSizeI.Empty if it is read during this construction.
                _tooltips = New DRAVOLIOTooltips(Me)

                ' The render coordinator receives one delegate per stage and calls back into this
                ' host for the viewport, every render event, the material scope and environment
                ' observation. Once this field is assigned, the surface-size lambdas given to the
                ' theme and viewport coordinators start returning the measured size.
                _renderCoordinator = New DRAVOLIOSkiaHostRenderCoordinator(
                _sk,
                th,
                _services,
                _compositionCoordinator,
                _floatRuntimeCoordinator,
                Function() GetSurfaceViewportPx(0F),
                AddressOf RaiseSyncInputBeforeRender,
                AddressOf OnSurfaceMeasuredCore,
                AddressOf RaiseRenderBeforeControls,
                AddressOf RaiseRenderAfterControls,
                AddressOf RaiseRenderBeforeOverlay,
                AddressOf RaiseRenderAfterOverlay,
                AddressOf BeginApplicationSurfaceMaterialRuntimeScope,
                AddressOf ObserveRuntimeEnvironmentForRender)

                ' Built last, from the render coordinator. It only stores its inputs here; the
                ' lifecycle work starts when Setup is called.
                _lifecycleCoordinator = New DRAVOLIOSkiaHostLifecycleCoordinator(
                _sk,
                runtime,
                _renderCoordinator,
                AddressOf RequestInvalidate)

                ' The subscription is the last step, so a failure earlier in the constructor never
                ' leaves a handler on this shared event. The shared event keeps this host
                ' reachable until Dispose removes the handler.
                AddHandler UI.Layout.DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf RuntimeSizeProfile_CurrentChanged

            Catch
                ' Dispose copes with a partly built host because every step in it checks its field
                ' for Nothing. It also sets _disposed, so the half-built instance rejects later
                ' use.
                Try
                    Dispose()
                Catch ex As Exception
                    ' A failure during rollback is swallowed so that it cannot replace the
                    ' exception that caused the rollback.
                    UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Ctor.Rollback",
                    ".ctor",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.vb",
                    204)
                End Try
                ' A bare Throw rethrows the original constructor exception with its stack trace
                ' intact.
                Throw
            End Try

        End Sub


#End Region

#Region " Public API "

        ''' <summary>
        ''' Not gated on _disposed. It reads the runtime from the coordinator on every call, so it
        ''' reflects whatever the coordinator currently holds.
        ''' </summary>
        Friend ReadOnly Property FloatRuntimeCore As FloatRuntime.DRAVOLIOFloatRuntime
            Get
                Return _floatRuntimeCoordinator.Runtime
            End Get
        End Property

        ''' <summary>
        ''' This returns Nothing when the services or their runtime are missing, instead of
        ''' throwing.
        ''' </summary>
        Friend ReadOnly Property MotionFrameClockCore As Motion.DRAVOLIOMotionFrameClock
            Get
                ' Nothing checks keep this safe to call during construction, when _services may
                ' not yet be assigned.
                Return If(_services Is Nothing OrElse _services.Runtime Is Nothing, Nothing, _services.Runtime.MotionFrameClock)
            End Get
        End Property

        ''' <summary>
        ''' The services of the root layer, which float content built for this host shares.
        ''' </summary>
        Friend ReadOnly Property ControlRuntimeServicesCore As Controls.DRAVOLIOControlRuntimeServices
            Get
                ' The same instance given to the controls layer in the constructor. Float services
                ' read it from here, so popups share the root layer's providers.
                Return _controlRuntimeServices
            End Get
        End Property

        ''' <summary>
        ''' The True argument makes any use a compile error. Framework code uses FloatRuntimeCore,
        ''' and the other Obsolete members follow the same pattern.
        ''' </summary>
        <Obsolete("FloatRuntime is raw RootHost runtime access. Prefer DRAVOLIOApplicationWindow.Services/Shell/Rendering facades for SDK code.", True)>
        Friend Overloads ReadOnly Property FloatRuntime As FloatRuntime.DRAVOLIOFloatRuntime
            Get
                ' Forwards to FloatRuntimeCore. Because the Obsolete attribute is set to error,
                ' code that still compiles cannot reach this getter.
                Return FloatRuntimeCore
            End Get
        End Property

        ''' <summary>
        ''' The tooltips instance built in the constructor. It is still returned after Dispose has
        ''' released it.
        ''' </summary>
        Friend ReadOnly Property TooltipsCore As DRAVOLIOTooltips
            Get
                Return _tooltips
            End Get
        End Property

        ''' <summary>
        ''' Goes from False to True once and never back, so a caller that sees True can rely on it
        ''' staying True.
        ''' </summary>
        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        ''' <summary>
        ''' Members of this class return early or return a fallback instead of throwing. This is the
        ''' throwing alternative for callers that want to fail fast on a disposed host.
        ''' </summary>
        Friend Sub ThrowIfDisposedCore()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOSkiaRootHost))
            End If
        End Sub

        ''' <summary>
        ''' Returns the constructor's owner. This is never Nothing, because the constructor throws
        ''' first when owner is missing.
        ''' </summary>
        Friend ReadOnly Property OwnerForm As Form
            Get
                Return _form
            End Get
        End Property

        <Obsolete("SkControl is raw native-host access. Prefer DRAVOLIOApplicationWindow.Geometry/Input/Rendering facades for SDK code.", True)>
        Friend Overloads ReadOnly Property SkControl As SKGLControl
            Get
                ' Returns the control taken from the surface coordinator. The getter is
                ' unreachable from compiling code because the Obsolete attribute is set to error.
                Return _sk
            End Get
        End Property

        Friend ReadOnly Property ServicesCore As DRAVOLIOSkiaHostServices
            Get
                ' Returns the services reference as stored. It is not gated on _disposed, so after
                ' Dispose it returns the released services.
                Return _services
            End Get
        End Property

        <Obsolete("Services is raw host-services access. Prefer DRAVOLIOApplicationWindow typed facades for SDK code.", True)>
        Friend Overloads ReadOnly Property Services As DRAVOLIOSkiaHostServices
            Get
                Return _services
            End Get
        End Property

        Friend ReadOnly Property ThemeHostCore As UI.Theming.ThemeHost
            Get
                ' Reads through _services without a Nothing check. This is the ThemeHost used as
                ' the overflow presenter registry key.
                Return _services.ThemeHost
            End Get
        End Property

        <Obsolete("Advanced raw ThemeHost access. Prefer DRAVOLIOApplicationWindow.Theme for SDK code and use AdvancedRootHost.ThemeHost only for deep framework extensions.", True)>
        Friend Overloads ReadOnly Property ThemeHost As UI.Theming.ThemeHost
            Get
                Return ThemeHostCore
            End Get
        End Property

        Friend ReadOnly Property ControlsLayerCore As Controls.ControlsLayer
            Get
                ' Shares the one ControlsLayer with the obsolete ControlsLayer property. Both read
                ' _services at each call.
                Return _services.ControlsLayer
            End Get
        End Property

        <Obsolete("ControlsLayer is raw RootHost controls access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", True)>
        Friend Overloads ReadOnly Property ControlsLayer As Controls.ControlsLayer
            Get
                Return _services.ControlsLayer
            End Get
        End Property

        Friend ReadOnly Property ControlsWinFormsCore As DRAVOLIOSkiaWinFormsControlsLayer
            Get
                ' Returns the WinForms controls layer from the services. Like the other Core
                ' accessors, it has no disposed check.
                Return _services.ControlsWinForms
            End Get
        End Property

        <Obsolete("ControlsWinForms is raw host integration access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", True)>
        Friend Overloads ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
            Get
                Return _services.ControlsWinForms
            End Get
        End Property

        Friend ReadOnly Property Composition As Composition.DRAVOLIOCompositionHostRuntime
            Get
                ' Each composition facade reads from the composition coordinator on every call.
                ' None of them checks _disposed.
                Return _compositionCoordinator.Runtime
            End Get
        End Property

        Friend ReadOnly Property Layout As Composition.DRAVOLIOHostLayoutFacade
            Get
                Return _compositionCoordinator.Layout
            End Get
        End Property

        Friend ReadOnly Property Page As Composition.DRAVOLIOHostPageFacade
            Get
                Return _compositionCoordinator.Page
            End Get
        End Property

        Friend ReadOnly Property Screen As Composition.DRAVOLIOHostScreenFacade
            Get
                Return _compositionCoordinator.Screen
            End Get
        End Property

        Friend ReadOnly Property RuntimeCore As DRAVOLIOSkiaHostRuntime
            Get
                ' The same runtime that RequestInvalidate and InvalidateNow prefer over a direct
                ' control invalidate.
                Return _services.Runtime
            End Get
        End Property

        <Obsolete("Runtime is raw host runtime access. Prefer DRAVOLIOApplicationWindow.Rendering/Geometry and Refresh for SDK code.", True)>
        Friend Overloads ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
            Get
                Return _services.Runtime
            End Get
        End Property

        Friend ReadOnly Property InputCore As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _rootInput
            End Get
        End Property

        <Obsolete("Input is raw RootHost input coordinator access. Prefer DRAVOLIOApplicationWindow.Input for SDK code.", True)>
        Friend Overloads ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _rootInput
            End Get
        End Property

        Friend ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                ' Returns SKSizeI.Empty until the render coordinator is assigned late in the
                ' constructor. The same guard appears in the two surface-size lambdas passed to
                ' the theme and viewport coordinators.
                Return If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx)
            End Get
        End Property

        Friend ReadOnly Property AttachedTopBar As Components.DRAVOLIOTopBarComponent
            Get
                ' Returns Nothing both when the coordinator is missing and when no top bar is
                ' attached.
                Return If(_topBarCoordinator Is Nothing, Nothing, _topBarCoordinator.Current)
            End Get
        End Property


        ''' <summary>
        ''' The owner identifies this registration; ClearApplicationScrollPointerRouter must be
        ''' given the same owner. Both calls do nothing after Dispose.
        ''' </summary>
        Friend Sub AttachApplicationScrollPointerRouter(owner As Object,
                                                    pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                    pointerMove As Func(Of Integer, Integer, Boolean),
                                                    pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                    pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                    pointerLeave As Func(Of Boolean),
                                                    pointerCancel As Func(Of Boolean),
                                                    wantsPointer As Func(Of Integer, Integer, Boolean),
                                                    hasCapture As Func(Of Boolean))

            If IsDisposed Then
                Return
            End If

            ' All eight callbacks go to the root input coordinator unchanged. Nothing is validated
            ' here, so how Nothing callbacks are handled is up to that coordinator.
            _rootInput.AttachApplicationScrollPointerRouter(owner,
                                                            pointerDown,
                                                            pointerMove,
                                                            pointerUp,
                                                            pointerWheel,
                                                            pointerLeave,
                                                            pointerCancel,
                                                            wantsPointer,
                                                            hasCapture)

        End Sub

        Friend Sub ClearApplicationScrollPointerRouter(owner As Object)

            If IsDisposed Then
                Return
            End If

            ' The registration is matched by the owner object, so callers pass the instance they
            ' used when attaching.
            _rootInput.ClearApplicationScrollPointerRouter(owner)

        End Sub


#Region " CommandActions Overflow "

        ''' <summary>
        ''' No popup is shown for an empty overflow list, an anchor that resolves to an empty
        ''' logical rectangle, or a missing popup service.
        ''' </summary>
        Private Sub PresentCommandActionsOverflow(anchorControl As Controls.DRAVOLIOControlBase,
                                                  overflowActions As IReadOnlyList(Of Controls.DRAVOLIOControlBase))

            ' The checks run in order: disposal first, then the arguments. An empty overflow list
            ' returns before any anchor resolution or popup service creation.
            If _disposed OrElse anchorControl Is Nothing OrElse overflowActions Is Nothing OrElse overflowActions.Count = 0 Then
                Return
            End If

            ' An anchor with no resolvable layout slot yields an empty rectangle. The IsEmpty test
            ' below then ends the call before a popup service is created.
            Dim anchorRect As SKRect = UI.Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(anchorControl)
            If anchorRect.IsEmpty Then
                Return
            End If

            ' A new popup service is created for each presentation with no viewport provider, so
            ' the float services coordinator applies its default viewport.
            Dim popupService As Components.DropDownMenu.DropDownMenuPopupService =
            CreateDropDownMenuPopupServiceCore()

            If popupService Is Nothing Then
                Return
            End If

            ' The anchor is resolved in logical units and converted to pixels, because the popup
            ' service is given a pixel rectangle.
            popupService.Show(LogicalToPx(anchorRect),
                              Sub(menu)
                                  ' The builder runs with the menu builder that Show supplies.
                                  ' overflowActions is captured by this lambda, so the list as it
                                  ' stands when the builder runs is the one used.
                                  BuildCommandActionsOverflowMenu(menu, overflowActions)
                              End Sub)

            ' A redraw is requested after Show returns. It goes through the runtime's coalesced
            ' invalidate when the runtime exists.
            RequestInvalidate()

        End Sub

        Private Shared Sub BuildCommandActionsOverflowMenu(menu As Components.DropDownMenu.DRAVOLIODropDownMenuBuilder,
                                                           overflowActions As IReadOnlyList(Of Controls.DRAVOLIOControlBase))

            If menu Is Nothing OrElse overflowActions Is Nothing Then
                Return
            End If

            ' Iterates by index instead of For Each, because the index feeds both the item key and
            ' the fallback text.
            For i As Integer = 0 To overflowActions.Count - 1

                ' action is declared inside the loop body, so each iteration gets its own
                ' variable. Each menu lambda therefore invokes its own action, not the last one in
                ' the list.
                Dim action As Controls.DRAVOLIOControlBase = overflowActions(i)
                If action Is Nothing Then
                    Continue For
                End If

                ' The key uses the index in the original list, including skipped Nothing entries.
                ' With Nothing at index 1, the keys are _0 and _2. The invariant culture keeps the
                ' digits independent of the user locale.
                Dim itemKey As String = "dravolio_command_overflow_" & i.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' For a button whose text is "  Save  ", this gives "Save". For a control with a
                ' blank Name at index 2, it gives "Action 3".
                Dim text As String = ResolveCommandActionsOverflowText(action, i)
                ' Enabled is captured when the menu is built. InvokeCommandAction checks Enabled
                ' again at click time, so an action disabled in between does nothing.
                Dim enabled As Boolean = action.Enabled AndAlso CanInvokeCommandAction(action)
                ' The item is added even when disabled, so every non-Nothing action appears in the
                ' overflow menu whether or not it can be invoked.
                menu.AddAction(
                    text,
                    itemKey,
                    Sub()
                        InvokeCommandAction(action)
                    End Sub,
                    enabled)

            Next

        End Sub

        ''' <summary>
        ''' Trimmed button text comes first, then the trimmed Name, then a one-based fallback. Index
        ''' 0 gives "Action 1".
        ''' </summary>
        Private Shared Function ResolveCommandActionsOverflowText(action As Controls.DRAVOLIOControlBase,
                                                                 index As Integer) As String

            ' This branch is not reached from BuildCommandActionsOverflowMenu, because that loop
            ' skips Nothing entries. It keeps the fallback usable for any other caller.
            If action Is Nothing Then
                Return "Action " & (index + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' Button text wins over Name, but only when it has non-whitespace content. A button
            ' with text "   " falls through to Name.
            Dim button As Controls.DRAVOLIOButton = TryCast(action, Controls.DRAVOLIOButton)
            If button IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(button.Text) Then
                Return button.Text.Trim()
            End If

            If Not String.IsNullOrWhiteSpace(action.Name) Then
                Return action.Name.Trim()
            End If

            Return "Action " & (index + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)

        End Function

        ''' <summary>
        ''' Any DRAVOLIOButton counts as invokable. Other types qualify only with a public, parameterless
        ''' instance PerformClick; overloads that take parameters or are not public leave the item
        ''' disabled.
        ''' </summary>
        Private Shared Function CanInvokeCommandAction(action As Controls.DRAVOLIOControlBase) As Boolean

            ' A Nothing action is reported as not invokable, which keeps its menu item disabled.
            If action Is Nothing Then
                Return False
            End If

            ' DRAVOLIOButton is accepted without reflection because InvokeCommandAction calls its
            ' PerformClick directly.
            If TypeOf action Is Controls.DRAVOLIOButton Then
                Return True
            End If

            ' Type.EmptyTypes selects only the parameterless overload. Instance together with
            ' Public excludes static and non-public methods, while inherited public instance
            ' methods are still found.
            Dim performClickMethod As MethodInfo = action.GetType().GetMethod(
                "PerformClick",
                BindingFlags.Instance Or BindingFlags.Public,
                Nothing,
                Type.EmptyTypes,
                Nothing)

            Return performClickMethod IsNot Nothing

        End Function

        Private Shared Sub InvokeCommandAction(action As Controls.DRAVOLIOControlBase)

            ' Enabled is checked again here, so a control disabled after the menu was built is
            ' skipped on click.
            If action Is Nothing OrElse Not action.Enabled Then
                Return
            End If

            Dim button As Controls.DRAVOLIOButton = TryCast(action, Controls.DRAVOLIOButton)
            If button IsNot Nothing Then
                ' Buttons are clicked through the strongly typed call, so their exceptions are not
                ' wrapped as they are on the reflection path.
                button.PerformClick()
                Return
            End If

            ' The method lookup repeats the one in CanInvokeCommandAction. If none is found,
            ' nothing happens. An exception thrown inside a reflected PerformClick arrives wrapped
            ' in TargetInvocationException.
            Dim performClickMethod As MethodInfo = action.GetType().GetMethod(
                "PerformClick",
                BindingFlags.Instance Or BindingFlags.Public,
                Nothing,
                Type.EmptyTypes,
                Nothing)

            ' An empty argument array matches the parameterless method found above. The
            ' null-conditional call does nothing when no such method exists.
            performClickMethod?.Invoke(action, New Object() {})

        End Sub

#End Region

        ''' <summary>
        ''' Message boxes default to QueueAfterCurrentClosed. File explorers default to
        ''' CloseSameOwnerThenShow.
        ''' </summary>
        Friend Function CreateMessageBoxFloatRequest(ownerKey As String,
                                             messageBox As Components.MessageBoxRequest,
                                             Optional initialBoundsPx As SKRect = Nothing,
                                             Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                             Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                             Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                             Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatRequest

            ' Passes every argument through to the float services coordinator. It returns that
            ' coordinator's DRAVOLIOFloatRequest and neither a handle nor a show result. An
            ' omitted initialBoundsPx arrives as the default SKRect, with all four edges zero.
            Return _floatServicesCoordinator.CreateMessageBoxRequest(
                ownerKey,
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function

        Friend Function ShowMessageBoxFloat(ownerKey As String,
                                            messageBox As Components.MessageBoxRequest,
                                            Optional initialBoundsPx As SKRect = Nothing,
                                            Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                            Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                            Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                            Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The handle-returning form of the message box call. Its defaults match
            ' CreateMessageBoxFloatRequest, so a request built there and this call agree when the
            ' same arguments are given.
            Return _floatServicesCoordinator.ShowMessageBox(
                ownerKey,
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function

        ''' <summary>
        ''' The Ex variants return a DRAVOLIOFloatShowResult instead of a handle.
        ''' </summary>
        Friend Function ShowMessageBoxFloatEx(ownerKey As String,
                                              messageBox As Components.MessageBoxRequest,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                              Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Same arguments and defaults as ShowMessageBoxFloat. Only the return type differs,
            ' coming from the coordinator's ShowMessageBoxEx.
            Return _floatServicesCoordinator.ShowMessageBoxEx(
                ownerKey,
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function

        Friend Function ShowInformationMessageBox(ownerKey As String,
                                          message As String,
                                          Optional title As String = "Information",
                                          Optional detail As String = "",
                                          Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The "Information" default is used only when the argument is omitted. An explicit
            ' Nothing title is passed through as Nothing, and detail defaults to an empty string.
            Return _floatServicesCoordinator.ShowInformation(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowInformationMessageBoxEx(ownerKey As String,
                                                    message As String,
                                                    Optional title As String = "Information",
                                                    Optional detail As String = "",
                                                    Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowInformationMessageBox, with the same argument order and
            ' defaults.
            Return _floatServicesCoordinator.ShowInformationEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowSuccessMessageBox(ownerKey As String,
                                      message As String,
                                      Optional title As String = "Success",
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The same shape as the information variant, with a "Success" default title, forwarded
            ' to ShowSuccess.
            Return _floatServicesCoordinator.ShowSuccess(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowSuccessMessageBoxEx(ownerKey As String,
                                                message As String,
                                                Optional title As String = "Success",
                                                Optional detail As String = "",
                                                Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowSuccessMessageBox, forwarded to ShowSuccessEx.
            Return _floatServicesCoordinator.ShowSuccessEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowWarningMessageBox(ownerKey As String,
                                      message As String,
                                      Optional title As String = "Warning",
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The same shape as the information variant, with a "Warning" default title, forwarded
            ' to ShowWarning.
            Return _floatServicesCoordinator.ShowWarning(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowWarningMessageBoxEx(ownerKey As String,
                                                message As String,
                                                Optional title As String = "Warning",
                                                Optional detail As String = "",
                                                Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowWarningMessageBox, forwarded to ShowWarningEx.
            Return _floatServicesCoordinator.ShowWarningEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowErrorMessageBox(ownerKey As String,
                                    message As String,
                                    Optional title As String = "Error",
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The same shape as the information variant, with an "Error" default title, forwarded
            ' to ShowError.
            Return _floatServicesCoordinator.ShowError(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        Friend Function ShowErrorMessageBoxEx(ownerKey As String,
                                              message As String,
                                              Optional title As String = "Error",
                                              Optional detail As String = "",
                                              Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowErrorMessageBox, forwarded to ShowErrorEx.
            Return _floatServicesCoordinator.ShowErrorEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed)

        End Function

        ''' <summary>
        ''' Question and confirm take title before message, and title is required. The information,
        ''' success, warning and error variants take message first, with an optional title.
        ''' </summary>
        Friend Function ShowQuestionMessageBox(ownerKey As String,
                                       title As String,
                                       message As String,
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' Title and message are passed in that order, matching this method's parameter order.
            ' Swapping them at a call site would not be caught, since both are strings.
            Return _floatServicesCoordinator.ShowQuestion(
                ownerKey,
                title,
                message,
                detail,
                onClosed)

        End Function

        Friend Function ShowQuestionMessageBoxEx(ownerKey As String,
                                                 title As String,
                                                 message As String,
                                                 Optional detail As String = "",
                                                 Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowQuestionMessageBox, with the same title-first order.
            Return _floatServicesCoordinator.ShowQuestionEx(
                ownerKey,
                title,
                message,
                detail,
                onClosed)

        End Function

        Friend Function ShowConfirmMessageBox(ownerKey As String,
                                      title As String,
                                      message As String,
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The same title-first order as the question variant, forwarded to ShowConfirm.
            Return _floatServicesCoordinator.ShowConfirm(
                ownerKey,
                title,
                message,
                detail,
                onClosed)

        End Function

        Friend Function ShowConfirmMessageBoxEx(ownerKey As String,
                                                title As String,
                                                message As String,
                                                Optional detail As String = "",
                                                Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowConfirmMessageBox, forwarded to ShowConfirmEx.
            Return _floatServicesCoordinator.ShowConfirmEx(
                ownerKey,
                title,
                message,
                detail,
                onClosed)

        End Function

        Friend Function CreateFileExplorerFloatRequest(ownerKey As String,
                                               Optional options As FloatRuntime.DRAVOLIOFileExplorerFloatOptions = Nothing,
                                               Optional initialBoundsPx As SKRect = Nothing,
                                               Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                               Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                               Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                               Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatRequest

            ' options may be Nothing and is passed through as is. The CloseSameOwnerThenShow
            ' default differs from the message box default.
            Return _floatServicesCoordinator.CreateFileExplorerRequest(
                ownerKey,
                options,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function

        Friend Function ShowFileExplorerFloat(ownerKey As String,
                                              Optional options As FloatRuntime.DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatHandle

            ' The handle-returning file explorer call, with the same defaults as
            ' CreateFileExplorerFloatRequest.
            Return _floatServicesCoordinator.ShowFileExplorer(
                ownerKey,
                options,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function


        Friend Function ShowFileExplorerFloatEx(ownerKey As String,
                                                Optional options As FloatRuntime.DRAVOLIOFileExplorerFloatOptions = Nothing,
                                                Optional initialBoundsPx As SKRect = Nothing,
                                                Optional showPolicy As FloatRuntime.DRAVOLIOFloatShowPolicy = UI.FloatRuntime.DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                Optional shield As FloatRuntime.DRAVOLIOFloatShieldOptions = Nothing,
                                                Optional onOpened As Action(Of FloatRuntime.DRAVOLIOFloatHandle) = Nothing,
                                                Optional onClosed As Action(Of FloatRuntime.DRAVOLIOFloatClosedEventArgs) = Nothing) As FloatRuntime.DRAVOLIOFloatShowResult

            ' Ex counterpart of ShowFileExplorerFloat, returning the coordinator's show result.
            Return _floatServicesCoordinator.ShowFileExplorerEx(
                ownerKey,
                options,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)

        End Function

        Friend Function CreateToastFloatServiceCore() As Controls.DRAVOLIOToastFloatService

            ' A new toast service is created on each call; this host keeps no reference to it.
            Return _floatServicesCoordinator.CreateToastService()

        End Function

        Friend Sub AttachTopBar(topBar As Components.DRAVOLIOTopBarComponent,
                        getTopBarLogicalRect As Func(Of SKRect),
                        Optional attachWindow As Boolean = True)

            ' Attaching is refused after Dispose. The check for a missing coordinator also covers
            ' a call made before the constructor reaches it.
            If _disposed OrElse _topBarCoordinator Is Nothing Then
                Return
            End If

            ' The rectangle provider returns logical units. It is converted with LogicalToPx when
            ' RaiseRenderBeforeOverlay draws the bar.
            _topBarCoordinator.Attach(
                topBar,
                getTopBarLogicalRect,
                attachWindow)

        End Sub

        Friend Sub DetachTopBar()

            ' Unlike AttachTopBar, this does not test _disposed, so it still reaches the
            ' coordinator after Dispose.
            If _topBarCoordinator Is Nothing Then
                Return
            End If

            _topBarCoordinator.Detach()

        End Sub

        Friend Sub AttachMainMenuBar(menuBar As Components.DRAVOLIOMenuBar,
                        getMainMenuBarLogicalRect As Func(Of SKRect))

            ' The same guard as AttachTopBar: attachment is refused after Dispose or while the
            ' coordinator is missing.
            If _disposed OrElse _mainMenuBarCoordinator Is Nothing Then
                Return
            End If

            _mainMenuBarCoordinator.Attach(
                menuBar,
                getMainMenuBarLogicalRect)

        End Sub

        Friend Sub DetachMainMenuBar()

            ' Like DetachTopBar, this is not gated on _disposed.
            If _mainMenuBarCoordinator Is Nothing Then
                Return
            End If

            _mainMenuBarCoordinator.Detach()

        End Sub

        Friend ReadOnly Property AttachedMainMenuBar As Components.DRAVOLIOMenuBar
            Get
                ' Returns Nothing both when the coordinator is missing and when no menu bar is
                ' attached.
                Return If(_mainMenuBarCoordinator Is Nothing, Nothing, _mainMenuBarCoordinator.Current)
            End Get
        End Property

        Friend Sub EnsureThemeContextForComposition()

            If Not _disposed Then
                ' This is skipped after Dispose, because the theme coordinator may already have
                ' been released.
                _themeCoordinator.EnsureForComposition()
            End If

        End Sub

        ''' <summary>
        ''' The inset is given in logical units. The render coordinator always asks for a zero
        ''' inset.
        ''' </summary>
        Friend Function GetSurfaceViewportPx(Optional topInsetLogical As Single = 0F) As SKRect
            ' Not gated on _disposed. The render coordinator's provider always calls it with 0F,
            ' so the render viewport has no top inset.
            Return _viewportCoordinator.GetSurfaceViewportPx(topInsetLogical)
        End Function

        Friend Function GetDpi() As Single
            ' The same DPI that the viewport coordinator reads through its provider, so values
            ' returned here match the scale used by LogicalToPx and PxToLogical.
            Return _themeCoordinator.GetDpi()
        End Function

        Friend Function LogicalToPx(boundsLogical As SKRect) As SKRect
            ' Uses the viewport coordinator's DPI-based scaling. The overflow popup and the
            ' attached bars rely on it to turn logical rectangles into pixels.
            Return _viewportCoordinator.LogicalToPx(boundsLogical)
        End Function

        Friend Function PxToLogical(boundsPx As SKRect) As SKRect
            ' The inverse of LogicalToPx, computed by the same viewport coordinator.
            Return _viewportCoordinator.PxToLogical(boundsPx)
        End Function

        Friend Function ScreenToClientPx(screenPoint As Point) As Point
            ' Maps a screen point into the Skia control's client pixel space through the surface
            ' coordinator that owns the control.
            Return _surfaceCoordinator.ScreenToClientPx(screenPoint)
        End Function

        Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As Components.DropDownMenu.DropDownMenuPopupService
            ' A Nothing viewportProvider is passed through as Nothing;
            ' PresentCommandActionsOverflow relies on this when it calls without one.
            Return _floatServicesCoordinator.CreateDropDownMenuPopupService(viewportProvider)
        End Function

        Friend Function CreateMenuBarDropDownPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As Components.DropDownMenu.DRAVOLIOMenuBarDropDownPopupService
            ' A separate service type from the drop-down popup service, used for menu bar
            ' drop-downs. It also passes viewportProvider through unchanged.
            Return _floatServicesCoordinator.CreateMenuBarDropDownPopupService(viewportProvider)
        End Function

        Friend Sub Setup()

            If Not _disposed Then
                ' Setup is separate from construction, so the caller decides when lifecycle work
                ' starts. It is ignored once disposed.
                _lifecycleCoordinator.Setup()
            End If

        End Sub


        ''' <summary>
        ''' The pointer state is refreshed from the cursor before handlers run, so
        ''' SyncInputBeforeRender subscribers see the current position.
        ''' </summary>
        Private Sub RaiseSyncInputBeforeRender()

            If _disposed Then
                Return
            End If

            If _rootInput IsNot Nothing Then
                ' The True argument is passed unchanged to the input coordinator. This same call
                ' is used after a runtime environment change to rebase hover.
                _rootInput.SyncMouseFromCursor(True)
            End If

            RaiseEvent SyncInputBeforeRender()

        End Sub

        Private Sub OnSurfaceMeasuredCore(sizePx As SKSizeI)

            If _disposed Then
                Return
            End If

            ' Forwards the measured pixel size to handlers unchanged.
            RaiseEvent SurfaceMeasured(sizePx)

        End Sub

        Private Sub RaiseRenderBeforeControls(canvas As SKCanvas,
                                      info As SKImageInfo,
                                      ctx As UI.Theming.DRAVOLIOThemeContext)

            ' No disposed check and no exception handling here, so a handler's exception
            ' propagates back into the render coordinator's stage.
            RaiseEvent RenderBeforeControls(canvas, info, ctx)

        End Sub

        Private Sub RaiseRenderAfterControls(canvas As SKCanvas,
                                     info As SKImageInfo,
                                     ctx As UI.Theming.DRAVOLIOThemeContext)

            ' Raised between the controls and overlay stages; it is ungated like
            ' RaiseRenderBeforeControls.
            RaiseEvent RenderAfterControls(canvas, info, ctx)

        End Sub

        ''' <summary>
        ''' The top bar is drawn first and the main menu bar second. Subscribers to
        ''' RenderBeforeOverlay then draw over both.
        ''' </summary>
        Private Sub RaiseRenderBeforeOverlay(canvas As SKCanvas,
                                     info As SKImageInfo,
                                     ctx As UI.Theming.DRAVOLIOThemeContext)

            If Not _disposed AndAlso _topBarCoordinator IsNot Nothing Then
                ' The top bar is given LogicalToPx so it can convert the logical rectangle from
                ' its provider into canvas pixels.
                _topBarCoordinator.RenderAttachedTopBar(
                    canvas,
                    ctx,
                    AddressOf LogicalToPx)
            End If

            ' Simple MenuBar dropdown list belongs to the same no-capture
            ' overlay stage as other immediate chrome-adjacent popups, but it
            ' raises after TopBar. This lets the TopBar SDR tint cover only
            ' higher-z chrome while simple menu lists read as top-surface panels.
            If Not _disposed AndAlso _mainMenuBarCoordinator IsNot Nothing Then
                _mainMenuBarCoordinator.RenderAttachedMainMenuBar(
                    canvas,
                    ctx,
                    AddressOf LogicalToPx)
            End If

            ' The event is raised even after Dispose. Only the bar drawing above it is gated.
            RaiseEvent RenderBeforeOverlay(canvas, info, ctx)

        End Sub

        Private Sub RaiseRenderAfterOverlay(canvas As SKCanvas,
                                    info As SKImageInfo,
                                    ctx As UI.Theming.DRAVOLIOThemeContext)

            ' The last render stage, raised without a disposed check.
            RaiseEvent RenderAfterOverlay(canvas, info, ctx)

        End Sub


        ''' <summary>
        ''' The caller's rebuild callback runs before the current composition is rebuilt.
        ''' </summary>
        Private Sub RebuildCore()

            ' The callback runs first, so any state it changes is already in place when
            ' RebuildCurrent runs. If it throws, the composition rebuild is skipped.
            If _rebuildCallback IsNot Nothing Then
                _rebuildCallback.Invoke()
            End If

            If _compositionCoordinator IsNot Nothing Then
                ' The Nothing check covers a call that arrives from the services before the
                ' composition coordinator is assigned in the constructor.
                _compositionCoordinator.RebuildCurrent()
            End If

        End Sub

        Private Sub OnResizeBeginCore()

            ' Raised for the service builder's resize-begin callback, with no disposed check.
            RaiseEvent ResizeBegin()

        End Sub

        Private Sub RuntimeSizeProfile_CurrentChanged(sender As Object,
                                                      e As Layout.DRAVOLIOSizeProfileChangedEventArgs)

            ' The sender and arguments are ignored; every profile change triggers the same full
            ' refresh. The handler runs on whatever thread raises the shared event.
            RefreshSizeLayoutForRuntimeProfile()

        End Sub

        Friend Sub RefreshSizeLayoutForRuntimeProfile()

            ' Rebuilds the composition and requests a redraw. It can also be called directly to
            ' force a refresh for the current size profile.
            RequestRetainedSizeLayoutRefresh("RuntimeSizeProfile", True, True, "RootHost.SizeProfile")

        End Sub

        Friend Sub RequestSizeLayoutRefreshFromControl(reason As String)

            ' The caller's reason is passed through and reaches SizeLayoutRefreshRequested
            ' handlers as given. Nothing becomes an empty string.
            RequestRetainedSizeLayoutRefresh(reason, True, True, "RootHost.Control")

        End Sub

        Private Sub RequestSizeLayoutRefreshFromTheme(reason As String)

            ' The theme path rebuilds the composition but requests no redraw here, unlike the
            ' control, profile and environment paths.
            RequestRetainedSizeLayoutRefresh(reason, True, False, "RootHost.Theme")

        End Sub

        Private Sub RequestSizeLayoutRefreshFromRuntimeEnvironment(reason As String)

            ' The steps run in a fixed order. Capture is released before the layout is rebuilt,
            ' the refresh runs, and then hover is taken from the current cursor against the new
            ' layout. A Nothing reason becomes "RuntimeEnvironment.Mutation".
            Dim refreshReason As String = If(reason, "RuntimeEnvironment.Mutation")
            ' Releasing capture first means no control keeps a pointer capture tied to layout that
            ' is about to be rebuilt.
            ReleaseInputCaptureForRuntimeEnvironmentMutation(refreshReason)
            RequestRetainedSizeLayoutRefresh(refreshReason, True, True, "RootHost.RuntimeEnvironment")
            ' Runs after the refresh, so hover is computed against the rebuilt layout.
            RebaseInputHoverForRuntimeEnvironmentMutation(refreshReason)

        End Sub

        ''' <summary>
        ''' The failure is swallowed so that the layout refresh and the hover rebase still run.
        ''' </summary>
        Private Sub ReleaseInputCaptureForRuntimeEnvironmentMutation(reason As String)

            Try
                If _rootInput IsNot Nothing Then
                    ' ForceReleaseAllCapture drops all capture at once instead of just one
                    ' owner's, so no capture survives the environment change.
                    _rootInput.ForceReleaseAllCapture()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    "RootHost.RuntimeEnvironment.ReleaseInputCapture",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ReleaseInputCaptureForRuntimeEnvironmentMutation",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    186)
            End Try

        End Sub

        Private Sub RebaseInputHoverForRuntimeEnvironmentMutation(reason As String)

            Try
                If _rootInput IsNot Nothing Then
                    ' The same cursor resync as RaiseSyncInputBeforeRender. Here it is wrapped so
                    ' that a failure is reported instead of thrown.
                    _rootInput.SyncMouseFromCursor(True)
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    "RootHost.RuntimeEnvironment.RebaseInputHover",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RebaseInputHoverForRuntimeEnvironmentMutation",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    196)
            End Try

        End Sub

        ''' <summary>
        ''' This is supplied to the render coordinator and is skipped once disposed.
        ''' </summary>
        Private Sub ObserveRuntimeEnvironmentForRender()

            If _disposed OrElse _runtimeEnvironmentCoordinator Is Nothing Then
                Return
            End If

            ' A fixed reason string is passed, which lets the coordinator tell render-time
            ' observation apart from other triggers.
            _runtimeEnvironmentCoordinator.ObserveCurrent("RuntimeEnvironment.RenderObservation")

        End Sub

        ''' <summary>
        ''' Each step is isolated, so a failure in one does not skip the later ones. The order is
        ''' slot invalidation, composition rebuild, the SizeLayoutRefreshRequested event, then an
        ''' optional redraw.
        ''' </summary>
        Private Sub RequestRetainedSizeLayoutRefresh(reason As String,
                                                     rebuildComposition As Boolean,
                                                     invalidateAfterRefresh As Boolean,
                                                     boundaryName As String)

            ' A disposed host skips the whole refresh, including the event and the redraw.
            If _disposed Then
                Return
            End If

            ' Handlers of SizeLayoutRefreshRequested never receive Nothing; a Nothing reason
            ' arrives as an empty string.
            Dim refreshReason As String = If(reason, String.Empty)
            ' A Nothing boundary name becomes "RootHost.SizeLayout", so the diagnostic names below
            ' always have a prefix. For the theme path, "RootHost.Theme" produces
            ' "RootHost.Theme.RebuildComposition".
            Dim safeBoundaryName As String = If(boundaryName, "RootHost.SizeLayout")

            Try
                If _services IsNot Nothing AndAlso _services.ControlsLayer IsNot Nothing Then
                    ' Slots are invalidated before the rebuild, so the rebuilt composition
                    ' resolves fresh slot bounds.
                    _services.ControlsLayer.InvalidateLayoutSlotsInternal()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    safeBoundaryName & ".InvalidateLayoutSlots",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RequestRetainedSizeLayoutRefresh",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    228)
            End Try

            If rebuildComposition Then
                Try
                    If _compositionCoordinator IsNot Nothing Then
                        ' Rebuilds the current composition without running _rebuildCallback,
                        ' unlike RebuildCore.
                        _compositionCoordinator.RebuildCurrent()
                    End If
                Catch ex As Exception
                    UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                        safeBoundaryName & ".RebuildComposition",
                        UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "RequestRetainedSizeLayoutRefresh",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                        237)
                End Try
            End If

            ' If a handler throws, the remaining handlers of this multicast event are not called
            ' for this refresh.
            Try
                RaiseEvent SizeLayoutRefreshRequested(refreshReason)
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    safeBoundaryName & ".SizeLayoutRefresh",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RequestRetainedSizeLayoutRefresh",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    244)
            End Try

            If invalidateAfterRefresh Then
                Try
                    ' Goes through RequestInvalidate, which itself returns early after Dispose and
                    ' prefers the runtime's invalidate.
                    RequestInvalidate()
                Catch ex As Exception
                    UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                        safeBoundaryName & ".SizeLayoutInvalidate",
                        UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "RequestRetainedSizeLayoutRefresh",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                        251)
                End Try
            End If

        End Sub

        Friend Sub RequestInvalidate()

            If _disposed Then
                Return
            End If

            ' When the runtime exists, its invalidate request is used. Calling the control
            ' directly is only the fallback for when services are absent.
            If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
                ' False is passed unchanged to the runtime. The call returns here, so the control
                ' is not also invalidated directly.
                _services.Runtime.RequestInvalidate(False)
                Return
            End If

            Try
                ' The control is invalidated only if it still exists and is not disposed, and any
                ' exception is swallowed.
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    _sk.Invalidate()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    Nothing,
                    "RequestInvalidate",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    273)
            End Try

        End Sub

        ''' <summary>
        ''' The same structure as RequestInvalidate, but it calls the runtime's InvalidateNow. When
        ''' the runtime is missing, the fallback is the same plain control Invalidate.
        ''' </summary>
        Friend Sub InvalidateNow()

            If _disposed Then
                Return
            End If

            If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
                _services.Runtime.InvalidateNow()
                Return
            End If

            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    _sk.Invalidate()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    Nothing,
                    "InvalidateNow",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    290)
            End Try

        End Sub

        ''' <summary>
        ''' Requests an exact redraw of the current host state without coalescing.
        ''' Host-owned sentinel paints use this to avoid marking animation frames as presented.
        ''' </summary>
        Friend Sub PresentFrameNow()

            ' A post that was already queued also ends here if the host was disposed before the
            ' post ran, because the repost calls back into this method.
            If _disposed Then
                Return
            End If

            ' Off the UI thread the call reposts itself and returns. If the control handle is not
            ' created, PostToUiThreadCore returns False and the frame request is silently dropped.
            If Not IsOnUiThreadCore() Then
                PostToUiThreadCore(
                    Sub()
                        ' The reposted call re-enters this method on the UI thread. There
                        ' IsOnUiThreadCore returns True, so it does not repost again unless the
                        ' handle has gone in between.
                        PresentFrameNow()
                    End Sub,
                    "DRAVOLIOSkiaRootHost.PresentFrameNow")
                Return
            End If

            Try
                ' InvalidateNow marks the control for repaint first, so the Update call below has
                ' an invalidated region to paint.
                InvalidateNow()
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    Nothing,
                    "PresentFrameNow",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    316)
            End Try

            ' Control.Update paints the invalidated region synchronously instead of waiting for
            ' the message queue. It needs a created handle.
            Try
                If _sk IsNot Nothing AndAlso
                   Not _sk.IsDisposed AndAlso
                   _sk.IsHandleCreated Then
                    ' Update does nothing useful without a pending invalidation, which is why
                    ' InvalidateNow runs first.
                    _sk.Update()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                    Nothing,
                    "PresentFrameNow",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    326)
            End Try

        End Sub

        ''' <summary>
        ''' False also covers the states where the thread cannot be determined: disposed, no
        ''' control, or no handle yet. Callers that repost on False therefore fail to schedule in
        ''' those states too.
        ''' </summary>
        Friend Function IsOnUiThreadCore() As Boolean

            If _disposed Then
                Return False
            End If

            ' These checks come before InvokeRequired, which needs a live handle to give a
            ' reliable answer.
            If _sk Is Nothing OrElse _sk.IsDisposed OrElse Not _sk.IsHandleCreated Then
                Return False
            End If

            Try
                ' InvokeRequired is False on the thread that owns the control's handle. That case
                ' is reported as True here.
                Return Not _sk.InvokeRequired
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                "DRAVOLIOSkiaRootHost.IsOnUiThread",
                UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "IsOnUiThreadCore",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                338)
            End Try

            ' Reached only when InvokeRequired threw, so that failure is also reported as not on
            ' the UI thread.
            Return False

        End Function

        Friend Function InvokeOnUiThreadCore(action As Action,
                                     Optional diagnosticName As String = Nothing) As Boolean

            ' The guards run before any thread check, so a Nothing action, a disposed host and a
            ' missing handle all return False without scheduling anything.
            If action Is Nothing Then
                Return False
            End If

            If _disposed Then
                Return False
            End If

            If _sk Is Nothing OrElse _sk.IsDisposed OrElse Not _sk.IsHandleCreated Then
                Return False
            End If

            ' A Nothing name becomes "DRAVOLIOSkiaRootHost.InvokeOnUiThread", and scheduling
            ' failures are reported under that name plus ".Schedule".
            Dim safeDiagnosticName As String =
            If(diagnosticName, "DRAVOLIOSkiaRootHost.InvokeOnUiThread")

            ' Control.Invoke blocks the calling thread until the UI thread has run the action.
            ' True means the action ran, not that it succeeded, because InvokeUiBoundary swallows
            ' its exceptions.
            Try
                ' On the UI thread the action runs inline, which avoids the marshalling that
                ' Invoke would do to the same thread.
                If _sk.InvokeRequired Then
                    _sk.Invoke(CType(
                        Sub()
                            InvokeUiBoundary(action, safeDiagnosticName)
                        End Sub,
                        MethodInvoker))
                Else
                    InvokeUiBoundary(action, safeDiagnosticName)
                End If

                ' Also reached when the action was dropped inside InvokeUiBoundary because the
                ' host was disposed by the time it ran.
                Return True
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    safeDiagnosticName & ".Schedule",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "InvokeOnUiThreadCore",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    367)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' The fallback is returned when func is Nothing, the host is disposed, the handle is
        ''' missing, scheduling fails, or func throws. A caller cannot tell these cases apart from a
        ''' real result equal to fallback.
        ''' </summary>
        Friend Function InvokeOnUiThreadCore(Of TResult)(func As Func(Of TResult),
                                                         fallback As TResult,
                                                         Optional diagnosticName As String = Nothing) As TResult

            ' These are the same guards as the Action overload, but each returns the caller's
            ' fallback instead of False.
            If func Is Nothing Then
                Return fallback
            End If

            If _disposed Then
                Return fallback
            End If

            If _sk Is Nothing OrElse _sk.IsDisposed OrElse Not _sk.IsHandleCreated Then
                Return fallback
            End If

            Dim safeDiagnosticName As String =
            If(diagnosticName, "DRAVOLIOSkiaRootHost.InvokeOnUiThread")

            Try
                If _sk.InvokeRequired Then
                    ' Invoke returns the function's result boxed as Object, and DirectCast turns
                    ' it back into TResult. The inner boundary already substitutes fallback when
                    ' func throws.
                    Return DirectCast(_sk.Invoke(
                        New Func(Of TResult)(
                            Function() As TResult
                                Return InvokeUiBoundary(Of TResult)(
                                    func,
                                    fallback,
                                    safeDiagnosticName)
                            End Function)),
                        TResult)
                End If

                ' On the UI thread the boundary runs directly, so the result or the fallback comes
                ' back without marshalling.
                Return InvokeUiBoundary(Of TResult)(
                    func,
                    fallback,
                    safeDiagnosticName)
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    safeDiagnosticName & ".Schedule",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "InvokeOnUiThreadCore",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    397)
            End Try

            ' Reached only after a scheduling exception has been swallowed.
            Return fallback

        End Function

        ''' <summary>
        ''' A Nothing diagnostic name falls back to the default post boundary name.
        ''' </summary>
        Friend Function PostToUiThreadCore(action As Action) As Boolean

            ' Calls the two-argument overload with Nothing, which later becomes
            ' "DRAVOLIOSkiaRootHost.PostToUiThread".
            Return PostToUiThreadCore(action, Nothing)

        End Function

        Friend Function PostToUiThreadCore(action As Action,
                                           diagnosticName As String) As Boolean

            ' The same guard order as the invoke overloads. A missing handle returns False, and
            ' PresentFrameNow relies on that when it reposts.
            If action Is Nothing Then
                Return False
            End If

            If _disposed Then
                Return False
            End If

            If _sk Is Nothing OrElse _sk.IsDisposed OrElse Not _sk.IsHandleCreated Then
                Return False
            End If

            ' Failures while running the action are reported under this name, and scheduling
            ' failures under this name plus ".Schedule".
            Dim safeDiagnosticName As String =
            If(diagnosticName, "DRAVOLIOSkiaRootHost.PostToUiThread")

            ' On the UI thread the action runs inline and synchronously, before this method
            ' returns. Off it, BeginInvoke only queues the action, and True means queued, not run.
            Try
                If _sk.InvokeRequired Then
                    ' BeginInvoke queues the work and returns at once, so the caller does not wait
                    ' for the UI thread.
                    _sk.BeginInvoke(CType(
                        Sub()
                            InvokeUiBoundary(action, safeDiagnosticName)
                        End Sub,
                        MethodInvoker))
                Else
                    InvokeUiBoundary(action, safeDiagnosticName)
                End If

                ' True only means the action ran inline or was queued. An exception from the
                ' action is swallowed by InvokeUiBoundary and is not reflected here.
                Return True
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    safeDiagnosticName & ".Schedule",
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PostToUiThreadCore",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    430)
            End Try

            Return False

        End Function

        Private Sub InvokeUiBoundary(action As Action,
                                     boundaryName As String)

            ' Queued work is checked again when it runs, so actions posted before Dispose and
            ' executed after it are dropped.
            If action Is Nothing OrElse _disposed Then
                Return
            End If

            Try
                ' The exception is swallowed and reported, so one failing action does not stop the
                ' message loop or the caller.
                action.Invoke()
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    If(boundaryName, "DRAVOLIOSkiaRootHost.UiAction"),
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "InvokeUiBoundary",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    444)
            End Try

        End Sub

        Private Function InvokeUiBoundary(Of TResult)(func As Func(Of TResult),
                                                      fallback As TResult,
                                                      boundaryName As String) As TResult

            ' The same checks as the Action version. Every early exit returns the caller's
            ' fallback.
            If func Is Nothing Then
                Return fallback
            End If

            If _disposed Then
                Return fallback
            End If

            Try
                ' A successful call returns the function's own value, which can equal fallback;
                ' the summary above covers that ambiguity.
                Return func.Invoke()
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    If(boundaryName, "DRAVOLIOSkiaRootHost.UiFunc"),
                    UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "InvokeUiBoundary",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    459)
            End Try

            ' Reached only after func threw and the exception was swallowed.
            Return fallback

        End Function

        ''' <summary>
        ''' Each step has its own Try, so one failing coordinator cannot stop the rest from being
        ''' released. The shared size-profile event is dropped first, so no layout refresh starts
        ''' during teardown. The services and the surface coordinator, which supplied _sk, go last
        ''' because the coordinators above were built from them.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            If _disposed Then
                ' Calling Dispose a second time returns here, so no coordinator is released twice
                ' by this host.
                Return
            End If

            ' The flag is set before any teardown. Every method gated on _disposed, including work
            ' already queued through PostToUiThreadCore, becomes a no-op while the coordinators
            ' are being disposed. A second call returns immediately.
            _disposed = True

            Try
                ' With the handler removed, the shared event no longer holds this host or starts
                ' refreshes against coordinators being torn down.
                RemoveHandler UI.Layout.DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf RuntimeSizeProfile_CurrentChanged
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.SizeProfile",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    477)
            End Try

            ' The presenter was registered against this theme host in the constructor and is
            ' removed by the same key.
            Try
                If _services IsNot Nothing Then
                    ' The registry is keyed by ThemeHost, so this removes exactly the
                    ' PresentCommandActionsOverflow registration made in the constructor.
                    UI.Composition.DRAVOLIOCommandActionsOverflowPresenterRegistry.Unregister(_services.ThemeHost)
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.CommandActionsOverflow",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    485)
            End Try

            Try
                If _topBarCoordinator IsNot Nothing Then
                    ' The top bar is released before the main menu bar and the lifecycle
                    ' coordinator. The Nothing check covers rollback from a constructor that
                    ' failed before this field was set.
                    _topBarCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.TopBar",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    493)
            End Try

            Try
                If _runtimeEnvironmentCoordinator IsNot Nothing Then
                    ' Released right after the top bar. Once the host is disposed,
                    ' ObserveRuntimeEnvironmentForRender stops calling it.
                    _runtimeEnvironmentCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.RuntimeEnvironment",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    501)
            End Try

            Try
                If _mainMenuBarCoordinator IsNot Nothing Then
                    ' Released before the lifecycle coordinator, while the root input it was built
                    ' with is still alive.
                    _mainMenuBarCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.MainMenuBar",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    511)
            End Try

            Try
                If _lifecycleCoordinator IsNot Nothing Then
                    ' Released before the tooltips and the float runtime, and before the
                    ' render-related services are released further down.
                    _lifecycleCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.Lifecycle",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    519)
            End Try

            Try
                If _tooltips IsNot Nothing Then
                    ' Tooltips were built with this host and are released before the float runtime
                    ' coordinator.
                    _tooltips.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.Tooltips",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    527)
            End Try

            Try
                If _floatRuntimeCoordinator IsNot Nothing Then
                    ' Releases the coordinator that holds the float runtime, after the tooltips
                    ' and bars that used it.
                    _floatRuntimeCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                "RootHost.Dispose.FloatRuntime",
                "Dispose",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                535)
            End Try

            Try
                If _themeCoordinator IsNot Nothing Then
                    ' The theme coordinator is released after every part that read its context or
                    ' DPI through lambdas.
                    _themeCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.Theme",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    543)
            End Try

            Try
                If _compositionCoordinator IsNot Nothing Then
                    ' Released after the float runtime and theme coordinators, and before the
                    ' services it was built on.
                    _compositionCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                "RootHost.Dispose.Composition",
                "Dispose",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                551)
            End Try

            Try
                If _services IsNot Nothing Then
                    ' Released after every coordinator built from its ThemeHost, Runtime and
                    ' Input.
                    _services.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.Services",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    559)
            End Try

            Try
                If _surfaceCoordinator IsNot Nothing Then
                    ' The last step. The Skia control it supplied outlives every part that was
                    ' given it.
                    _surfaceCoordinator.Dispose()
                End If
            Catch ex As Exception
                UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                    "RootHost.Dispose.Surface",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\DRAVOLIOSkiaRootHost.RuntimeLifecycle.vb",
                    567)
            End Try

        End Sub

        ''' <summary>
        ''' The value is normalized before comparing. The comparison ignores case, so assigning a
        ''' value that differs only in case neither stores it nor triggers a redraw.
        ''' </summary>
        Friend Property ApplicationSurfaceMaterialKeyCore As String
            Get
                Return _applicationSurfaceMaterialKeyCore
            End Get
            Set(value As String)
                ' Normalization comes first, so an equal-looking raw value that normalizes to the
                ' stored key is ignored.
                Dim normalized As String = Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_applicationSurfaceMaterialKeyCore,
                                 normalized,
                                 StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                ' The new key is stored before the redraw is requested, so the frame that redraw
                ' produces opens its scope with the new value.
                _applicationSurfaceMaterialKeyCore = normalized
                ' The redraw is requested only when the stored key actually changes. After
                ' Dispose, RequestInvalidate returns early but the new key is still stored.
                RequestInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' The field is read each time a scope begins, so a key change takes effect from the next
        ''' scope opened by the render coordinator. The caller disposes the returned scope to end
        ''' it.
        ''' </summary>
        Friend Function BeginApplicationSurfaceMaterialRuntimeScope() As IDisposable
            ' The scope is opened with the current field value, which starts as "auto" until the
            ' setter assigns a normalized key.
            Return Rendering.DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope(_applicationSurfaceMaterialKeyCore)
        End Function

#End Region

    End Class

End Namespace
