Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Theming

Namespace Host

    ''' <summary>
    ''' Owns the host's composition runtime and routes surface pointer input, converted to logical
    ''' units, to its scroll regions.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostCompositionCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Kept so Dispose can hand this instance back to ClearCompositionPointerRouter and detach
        ''' the closures that the constructor registered.
        ''' </summary>
        Private ReadOnly _rootInput As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _viewport As DRAVOLIOSkiaHostViewportCoordinator
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime
        Private _disposed As Boolean

        ''' <summary>
        ''' All three arguments are required. The runtime is built from rootHost before the router
        ''' closures are attached, so that _runtime already exists when the root input first calls
        ''' into it.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                       rootInput As DRAVOLIOSkiaRootInputCoordinator,
                       viewport As DRAVOLIOSkiaHostViewportCoordinator)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If rootInput Is Nothing Then Throw New ArgumentNullException(NameOf(rootInput))
            If viewport Is Nothing Then Throw New ArgumentNullException(NameOf(viewport))
            _rootInput = rootInput
            _viewport = viewport
            _runtime = New DRAVOLIOCompositionHostRuntime(rootHost)
            ' Each position closure converts surface pixels to logical units when the event
            ' arrives, because PxToLogical reads the current DPI on every call. At a DPI scale of
            ' 1.5, a press at (300, 150) px reaches the runtime as (200, 100). The button argument
            ' is ignored, the wheel delta is passed on unscaled, and leave and cancel carry no
            ' position. Each closure returns the runtime's answer as its own result.
            _rootInput.AttachCompositionPointerRouter(
                Me,
                Function(x, y, button) _runtime.RoutePointerDown(_viewport.PxToLogical(x, y)),
                Function(x, y) _runtime.RoutePointerMove(_viewport.PxToLogical(x, y)),
                Function(x, y, button) _runtime.RoutePointerUp(_viewport.PxToLogical(x, y)),
                Function(x, y, delta) _runtime.RoutePointerWheel(_viewport.PxToLogical(x, y), delta),
                Function() _runtime.RoutePointerLeave(),
                Function() _runtime.RoutePointerCancel())
        End Sub

        Friend ReadOnly Property Runtime As DRAVOLIOCompositionHostRuntime
            Get
                Return _runtime
            End Get
        End Property

        ''' <summary>
        ''' This property and the Layout, Page and Screen properties forward to the runtime without
        ''' checking _disposed, so they still answer after Dispose.
        ''' </summary>
        Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                Return _runtime.Layout
            End Get
        End Property

        Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                Return _runtime.Page
            End Get
        End Property

        Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                Return _runtime.Screen
            End Get
        End Property

        ''' <summary>
        ''' After Dispose this answers False without touching the runtime. Otherwise it returns
        ''' whatever the runtime reports.
        ''' </summary>
        Friend Function RebuildCurrent() As Boolean
            If _disposed Then Return False
            Return _runtime.RebuildCurrent()
        End Function

        ''' <summary>
        ''' A disposed coordinator, a missing canvas or a missing theme context makes this a silent
        ''' no-op.
        ''' </summary>
        Friend Sub RenderScrollIndicators(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            _runtime.RenderScrollIndicators(canvas, ctx)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' The router is cleared before the runtime is disposed, so the root input stops
            ' calling closures that reach into _runtime before it goes away.
            _rootInput.ClearCompositionPointerRouter(Me)
            _runtime.Dispose()
        End Sub

    End Class

End Namespace
