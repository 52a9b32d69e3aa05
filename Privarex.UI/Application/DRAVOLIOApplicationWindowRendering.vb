' Bridges a Skia root host's four render phases to application-level events, and offers draw
' helpers for card surfaces, chrome surface styles, backgrounds and the top bar. The constructor
' subscribes to the host's phases. Each callback wraps the host's canvas, image info and theme
' context in a fresh render context, raises the matching event, and hands any exception to the
' render fallback silencer so the frame is not aborted. The draw helpers read canvas, theme and
' DPI from that context and return silently on disposal or unusable input. Dispose detaches all
' four handlers and disposes the card painter, guarding each step separately.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace Application
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationWindowRendering
    Implements IDisposable

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    ''' <summary>
    ''' Created and owned by this instance and disposed in Dispose; the draw helpers check _disposed
    ''' before reaching it.
    ''' </summary>
    Private ReadOnly _cardPainter As DRAVOLIOCardSurfacePainter
    ''' <summary>
    ''' Checked first by every draw helper and host callback, so nothing is drawn or raised after
    ''' Dispose.
    ''' </summary>
    Private _disposed As Boolean

    Friend Delegate Sub DRAVOLIOApplicationRenderHandler(context As DRAVOLIOApplicationRenderContext)

    ''' <summary>
    ''' Each of these four events is raised only from the host phase of the same name, with a new
    ''' render context built for that single raise.
    ''' </summary>
    Friend Event BeforeControls As DRAVOLIOApplicationRenderHandler
    Friend Event AfterControls As DRAVOLIOApplicationRenderHandler
    Friend Event BeforeOverlay As DRAVOLIOApplicationRenderHandler
    Friend Event AfterOverlay As DRAVOLIOApplicationRenderHandler

    ''' <summary>
    ''' The handlers attached here are detached in Dispose using the same AddressOf targets, which
    ''' match the subscribed delegates because they name the same instance and method.
    ''' </summary>
    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

        _rootHost = rootHost
        _cardPainter = New DRAVOLIOCardSurfacePainter()
        AddHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls
        AddHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls
        AddHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay
        AddHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay
    End Sub

    Friend ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    Friend Sub DrawCardSurface(renderContext As DRAVOLIOApplicationRenderContext,
                               boundsPx As SkiaSharp.SKRect,
                               Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
                               Optional dpi As Single = 0,
                               Optional surfaceMaterialKey As String = Nothing)
        If _disposed Then Return
        If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
        ' Both sides must exceed one pixel: a 1.0 x 50 rect is skipped, while 1.5 x 50 is drawn.
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return

        Dim ctx As DRAVOLIOThemeContext = renderContext.ThemeContext
        If ctx Is Nothing Then Return

        Dim drawDpi As Single = dpi
        ' A dpi that is not positive, including the default 0, falls back to the context's dpi,
        ' which is then used unchecked.
        If drawDpi <= 0 Then drawDpi = renderContext.Dpi

        _cardPainter.Draw(renderContext.Canvas, ctx, boundsPx, drawDpi, visualStyle, surfaceMaterialKey)
    End Sub

    ''' <summary>
    ''' Draws the Default card style only when showBackground is True; otherwise it does nothing, so
    ''' callers can pass their visibility flag straight through.
    ''' </summary>
    Friend Sub DrawCommandBackground(renderContext As DRAVOLIOApplicationRenderContext,
                                     boundsPx As SkiaSharp.SKRect,
                                     showBackground As Boolean,
                                     Optional dpi As Single = 0,
                                     Optional surfaceMaterialKey As String = Nothing)
        If Not showBackground Then Return
        DrawCardSurface(renderContext, boundsPx, DRAVOLIOCardVisualStyle.Default, dpi, surfaceMaterialKey)
    End Sub

    ''' <summary>
    ''' Resolves a named surface style from the registry and draws it as an application chrome
    ''' surface. The corner radius is given in DIP and scaled by the resolved dpi, and both strength
    ''' levels are clamped to 1..6 before use.
    ''' </summary>
    Friend Sub DrawSurfaceVisualStyle(renderContext As DRAVOLIOApplicationRenderContext,
                                      boundsPx As SkiaSharp.SKRect,
                                      styleKey As String,
                                      Optional cornerRadiusDip As Single = 12.0F,
                                      Optional borderStrengthLevel As Integer = 4,
                                      Optional surfaceStrengthLevel As Integer = 4,
                                      Optional dpi As Single = 0)
        If _disposed Then Return
        If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return

        Dim ctx As DRAVOLIOThemeContext = renderContext.ThemeContext
        If ctx Is Nothing Then Return

        Dim drawDpi As Single = dpi
        ' This is a two-step fallback: the argument is used first, then the context's dpi, then
        ' 1.0. For example, dpi = NaN with a context dpi of 0 ends at 1.0.
        If drawDpi <= 0 OrElse Single.IsNaN(drawDpi) OrElse Single.IsInfinity(drawDpi) Then drawDpi = renderContext.Dpi
        If drawDpi <= 0 OrElse Single.IsNaN(drawDpi) OrElse Single.IsInfinity(drawDpi) Then drawDpi = 1.0F

        ' Null, blank or "auto" in any case becomes "platform.dialog-frame". For example, " Auto "
        ' trims to "Auto" and matches.
        Dim resolvedStyleKey As String = (If(styleKey, String.Empty)).Trim()
        If resolvedStyleKey.Length = 0 OrElse String.Equals(resolvedStyleKey, "auto", StringComparison.OrdinalIgnoreCase) Then
            resolvedStyleKey = "platform.dialog-frame"
        End If

        Dim visualStyle As Rendering.DRAVOLIOSurfaceVisualStyle = Rendering.DRAVOLIOSurfaceVisualStyleRegistry.Resolve(resolvedStyleKey)
        ' When the registry yields no style for the key, nothing is drawn.
        If visualStyle Is Nothing Then Return

        ' For example, the default 12 DIP at dpi 1.5 gives 18 px, and a negative or NaN radius
        ' gives 0.
        Dim radiusPx As Single = SafeNonNegative(cornerRadiusDip) * drawDpi
        ' The clamped border level is passed twice: once as an integer and once converted to the
        ' frame strength enum.
        Rendering.DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
            renderContext.Canvas,
            ctx,
            boundsPx,
            Rendering.DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
            visualStyle.SurfaceMaterialKey,
            drawDpi,
            radiusPx,
            1.0F,
            visualStyle.SurfaceRole,
            ClampLevel(surfaceStrengthLevel),
            ClampLevel(borderStrengthLevel),
            ToFrameStrength(ClampLevel(borderStrengthLevel)),
            False,
            True)
    End Sub

    ''' <summary>
    ''' Maps NaN, both infinities and negatives to 0, and leaves every other value unchanged.
    ''' </summary>
    Private Shared Function SafeNonNegative(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function

    ''' <summary>
    ''' Keeps strength levels within 1..6: 0 becomes 1, 9 becomes 6, and 4 stays 4.
    ''' </summary>
    Private Shared Function ClampLevel(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 6 Then Return 6
        Return value
    End Function

    Private Shared Function ToFrameStrength(value As Integer) As Rendering.DRAVOLIOSurfaceFrameStrength
        ' Clamps again so that any integer maps to a level: 4 gives Level4, and anything at or
        ' above 6 falls to Case Else and gives Level6.
        Select Case ClampLevel(value)
            Case 1
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level1
            Case 2
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level2
            Case 3
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level3
            Case 4
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level4
            Case 5
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level5
            Case Else
                Return Rendering.DRAVOLIOSurfaceFrameStrength.Level6
        End Select
    End Function

    ''' <summary>
    ''' Renders the background over the whole render target, using the context's pixel width and
    ''' height rather than a bounds rectangle.
    ''' </summary>
    Friend Sub DrawBackground(renderContext As DRAVOLIOApplicationRenderContext, background As DRAVOLIOBackground)
        If _disposed Then Return
        If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
        If background Is Nothing Then Return

        Dim ctx As DRAVOLIOThemeContext = renderContext.ThemeContext
        If ctx Is Nothing Then Return

        background.Render(renderContext.Canvas, ctx, renderContext.WidthPx, renderContext.HeightPx)
    End Sub

    Friend Sub DrawTopBar(renderContext As DRAVOLIOApplicationRenderContext,
                          topBar As DRAVOLIOTopBarComponent,
                          boundsPx As SkiaSharp.SKRect,
                          elapsedSeconds As Single)
        If _disposed Then Return
        If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
        If topBar Is Nothing Then Return
        ' Unlike the card helpers, any positive size is accepted here, so a 1 x 1 rect is still
        ' passed to the top bar.
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 0 OrElse boundsPx.Height <= 0 Then Return

        Dim ctx As DRAVOLIOThemeContext = renderContext.ThemeContext
        If ctx Is Nothing Then Return

        topBar.Render(renderContext.Canvas, ctx, boundsPx, elapsedSeconds)
    End Sub

    Private Sub OnRootBeforeControls(canvas As SkiaSharp.SKCanvas,
                                     info As SkiaSharp.SKImageInfo,
                                     ctx As DRAVOLIOThemeContext)
        If _disposed Then Return

        ' RaiseEvent calls the handlers synchronously, so this catch also receives exceptions
        ' thrown by listeners. When one listener throws, the listeners after it get nothing for
        ' this phase.
        Try
            RaiseEvent BeforeControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                "DRAVOLIOApplicationWindow.Rendering.BeforeControls",
                "OnRootBeforeControls")
        End Try
    End Sub

    Private Sub OnRootAfterControls(canvas As SkiaSharp.SKCanvas,
                                    info As SkiaSharp.SKImageInfo,
                                    ctx As DRAVOLIOThemeContext)
        If _disposed Then Return

        Try
            RaiseEvent AfterControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                "DRAVOLIOApplicationWindow.Rendering.AfterControls",
                "OnRootAfterControls")
        End Try
    End Sub

    Private Sub OnRootBeforeOverlay(canvas As SkiaSharp.SKCanvas,
                                    info As SkiaSharp.SKImageInfo,
                                    ctx As DRAVOLIOThemeContext)
        If _disposed Then Return

        Try
            RaiseEvent BeforeOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                "DRAVOLIOApplicationWindow.Rendering.BeforeOverlay",
                "OnRootBeforeOverlay")
        End Try
    End Sub

    Private Sub OnRootAfterOverlay(canvas As SkiaSharp.SKCanvas,
                                   info As SkiaSharp.SKImageInfo,
                                   ctx As DRAVOLIOThemeContext)
        If _disposed Then Return

        Try
            RaiseEvent AfterOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                "DRAVOLIOApplicationWindow.Rendering.AfterOverlay",
                "OnRootAfterOverlay")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set first, so the host callbacks and draw helpers stop as soon as disposal
        ' begins, even if a later step throws.
        _disposed = True

        ' Each RemoveHandler is wrapped in its own Try, so a failure detaching one phase does not
        ' skip the others or the painter disposal.
        Try
            RemoveHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            RemoveHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            RemoveHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            RemoveHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            _cardPainter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try
    End Sub
End Class
End Namespace
