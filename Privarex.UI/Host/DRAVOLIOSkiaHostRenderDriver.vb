' Paints one frame of a GL-backed Skia control. It works out the drawable pixel size, wraps the
' frame in frame diagnostics, then runs the optional callbacks given to the constructor in a fixed
' order: surface-size notice, theme host DPI update, theme context lookup, input sync, clear to
' the theme background, then the before, content and after stages. Each stage runs inside the
' canvas state guard. A stage exception goes to the render-failure reporter, so later stages still
' run. A failed DPI update or context lookup ends the frame before anything is drawn.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports MainInternal = Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming

Namespace Host
Friend NotInheritable Class DRAVOLIOSkiaHostRenderDriver
    ''' <summary>
    ''' Signature shared by the three optional drawing stages; each gets the same canvas, image info
    ''' and theme context for the frame.
    ''' </summary>
    Friend Delegate Sub RenderStage(canvas As SKCanvas,
                                    info As SKImageInfo,
                                    ctx As DRAVOLIOThemeContext)

    Private ReadOnly _sk As SKGLControl
    Private ReadOnly _host As ThemeHost
    Private ReadOnly _syncInputBeforeRender As Action
    Private ReadOnly _onSurfaceMeasured As Action(Of SKSizeI)
    Private ReadOnly _beforeContent As RenderStage
    Private ReadOnly _renderContent As RenderStage
    Private ReadOnly _afterContent As RenderStage

    ''' <summary>
    ''' Only the control and the theme host are required; any callback left as Nothing is skipped
    ''' every frame.
    ''' </summary>
    Friend Sub New(sk As SKGLControl,
                   host As ThemeHost,
                   Optional syncInputBeforeRender As Action = Nothing,
                   Optional onSurfaceMeasured As Action(Of SKSizeI) = Nothing,
                   Optional beforeContent As RenderStage = Nothing,
                   Optional renderContent As RenderStage = Nothing,
                   Optional afterContent As RenderStage = Nothing)
        If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
        If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
        Me._sk = sk
        Me._host = host
        Me._syncInputBeforeRender = syncInputBeforeRender
        Me._onSurfaceMeasured = onSurfaceMeasured
        Me._beforeContent = beforeContent
        Me._renderContent = renderContent
        Me._afterContent = afterContent
    End Sub

    Friend Sub OnPaintSurface(e As SKPaintGLSurfaceEventArgs)
        If e Is Nothing Then Return
        If e.Surface Is Nothing Then Return
        Dim canvas As SKCanvas = e.Surface.Canvas
        If canvas Is Nothing Then Return

        ' Negative sizes clamp to 0. When the image info has no area, the canvas device clip
        ' bounds are tried as a second source for the pixel size.
        Dim wpx As Integer = Math.Max(0, e.Info.Width)
        Dim hpx As Integer = Math.Max(0, e.Info.Height)
        If wpx <= 0 OrElse hpx <= 0 Then
            Dim bounds As SKRectI = canvas.DeviceClipBounds
            wpx = Math.Max(0, bounds.Width)
            hpx = Math.Max(0, bounds.Height)
        End If
        ' A frame with no measurable area is dropped before a diagnostics frame is opened.
        If wpx <= 0 OrElse hpx <= 0 Then Return

        ' The token from BeginFrame goes back to EndFrame in Finally, so the frame is closed even
        ' if rendering throws.
        Dim frameToken As Long = MainInternal.DRAVOLIOFrameDiagnostics.BeginFrame(wpx, hpx)
        Try
            RenderSurfaceCore(canvas, e.Info, wpx, hpx)
        Finally
            MainInternal.DRAVOLIOFrameDiagnostics.EndFrame(frameToken, wpx, hpx)
        End Try
    End Sub

    Private Sub RenderSurfaceCore(canvas As SKCanvas,
                                  info As SKImageInfo,
                                  wPx As Integer,
                                  hPx As Integer)
        Dim surfaceSize As New SKSizeI(wPx, hPx)
        ' A failure in the size callback is reported and the frame carries on.
        If Me._onSurfaceMeasured IsNot Nothing Then
            Try
                Me._onSurfaceMeasured.Invoke(surfaceSize)
            Catch ex As Exception
                ReportRenderFailure("Render.OnSurfaceMeasured", ex)
            End Try
        End If

        ' The client size is in control units while wPx and hPx are surface pixels; both feed the
        ' DPI fallback in ResolveControlDpiScale.
        Dim clientW As Integer = Me._sk.ClientSize.Width
        Dim clientH As Integer = Me._sk.ClientSize.Height
        Try
            ' Without an updated DPI or a theme context the frame cannot be themed, so these two
            ' failures end the frame instead of continuing.
            _host.Ensure(ResolveControlDpiScale(clientW, clientH, wPx, hPx))
        Catch ex As Exception
            ReportRenderFailure("ThemeHost.EnsureDeviceDpi", ex)
            Return
        End Try

        Dim ctx As DRAVOLIOThemeContext = Nothing
        Try
            ctx = _host.Context
        Catch ex As Exception
            ReportRenderFailure("ThemeHost.Context", ex)
            Return
        End Try
        ' A null context also ends the frame, without reporting and without clearing the surface.
        If ctx Is Nothing Then Return
        ' Input is synced after the context is known and before the clear, so every stage of this
        ' frame sees the same synced state.
        If Me._syncInputBeforeRender IsNot Nothing Then
            Try
                Me._syncInputBeforeRender.Invoke()
            Catch ex As Exception
                ReportRenderFailure("Render.SyncInputBeforeRender", ex)
            End Try
        End If

        Dim stageTimestamp As Long = MainInternal.DRAVOLIOFrameDiagnostics.Timestamp()
        ' The same color is assigned to the control and its parent BackColor and used to clear the
        ' canvas.
        Dim clear As SKColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveForContextOrFallback(ctx)
        DRAVOLIOSkiaHostSurfaceClearPolicy.ApplyToControlAndOwner(_sk, clear)
        canvas.Clear(clear)
        ' Only the Clear and BeforeContent steps are timed; Content and AfterContent run without a
        ' RecordRenderStage entry.
        MainInternal.DRAVOLIOFrameDiagnostics.RecordRenderStage("Clear", stageTimestamp)

        stageTimestamp = MainInternal.DRAVOLIOFrameDiagnostics.Timestamp()
        InvokeRenderStageOnce("Render.BeforeContent", Me._beforeContent, canvas, info, ctx)
        MainInternal.DRAVOLIOFrameDiagnostics.RecordRenderStage("BeforeContent",
                                                           stageTimestamp)
        InvokeRenderStageOnce("Render.Content", Me._renderContent, canvas, info, ctx)
        InvokeRenderStageOnce("Render.AfterContent", Me._afterContent, canvas, info, ctx)
    End Sub

    ''' <summary>
    ''' Uses the control DeviceDpi over 96 first, so 144 DPI gives 1.5. If the control is disposed
    ''' or reports no DPI, it falls back to surface width over client width (1920 over 1280 gives
    ''' 1.5), then the height ratio, then 1.0. Every result except that final 1.0 passes through
    ''' PixelSnap.NormalizeDpiScale.
    ''' </summary>
    Private Function ResolveControlDpiScale(clientW As Integer,
                                            clientH As Integer,
                                            surfaceW As Integer,
                                            surfaceH As Integer) _
                                            As Single
        If Me._sk IsNot Nothing AndAlso Not Me._sk.IsDisposed Then
            Dim deviceDpi As Integer = Me._sk.DeviceDpi
            If deviceDpi > 0 Then
                Return PixelSnap.NormalizeDpiScale(CSng(deviceDpi) / 96.0F)
            End If
        End If

        If clientW > 0 AndAlso surfaceW > 0 Then
            Return PixelSnap.NormalizeDpiScale(CSng(surfaceW) / CSng(clientW))
        ElseIf clientH > 0 AndAlso surfaceH > 0 Then
            Return PixelSnap.NormalizeDpiScale(CSng(surfaceH) / CSng(clientH))
        End If
        Return 1.0F
    End Function

    ''' <summary>
    ''' Wraps the stage in a closure so the state guard can restore clip and matrix afterwards. An
    ''' exception from the stage leaves the guard after the restore and is reported here under the
    ''' stage's context name.
    ''' </summary>
    Private Sub InvokeRenderStageOnce(context As String,
                                      stage As RenderStage,
                                      canvas As SKCanvas,
                                      info As SKImageInfo,
                                      ctx As DRAVOLIOThemeContext)
        If stage Is Nothing Then Return
        Try
            DRAVOLIOSkiaCanvasStateIsolation.Invoke(context,
                                               canvas,
                                               Sub() stage(canvas, info, ctx))
        Catch ex As Exception
            ReportRenderFailure(context, ex)
        End Try
    End Sub

    ''' <summary>
    ''' All per-frame failures in this driver go through this one method.
    ''' </summary>
    Private Sub ReportRenderFailure(context As String, ex As Exception)
        DRAVOLIOSkiaHostRenderFailureDiagnostics.Report(context, ex)
    End Sub
End Class

End Namespace
